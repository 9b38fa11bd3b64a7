Imports System.Xml.Linq

''' <summary>
''' Every lookup pairs a local name with this namespace, because the written files put their
''' elements in it and a bare XName matches only elements in no namespace.
''' </summary>
Public Class Form1Tests
    Private Shared ReadOnly ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02"

    ''' <summary>
    ''' Ui's timer writes Folder into the folder dialog's tree and presses OK, so the path set here
    ''' is the one the dialog hands back to the form.
    ''' </summary>
    Public Sub Browse_puts_the_chosen_folder_in_RUTA()
        Ui.Folder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        WithForm1(
            Sub(form)
                form.BrowseButton.PerformClick()
                Same(Ui.Folder, form.ruta.Text, "RUTA")
            End Sub)
    End Sub

    ''' <summary>
    ''' Receipts are split into two files: here the ES debtor accounts go to remesa.xml and the FR
    ''' and DE ones go to remesa_extranjeros.xml, each file with its own count and sum.
    ''' </summary>
    Public Sub Generar_writes_the_domestic_and_the_foreign_file()
        Dim folder = NewFolder()
        ' Generar returns the texts of the message boxes shown during one press, in order, so a
        ' lone Fichero Creado means that no warning came before it.
        WithForm1(Sub(form) Same("Fichero Creado", String.Join("|", Generar(form, "remesa", folder, Date.Today)), "messages"))

        Dim domestic = XDocument.Load(Path.Combine(folder, "remesa.xml"))
        ' The digits between PRE and the date follow the chosen company: the next test picks the
        ' second company and expects 0102.
        Same("PRE0101" & Date.Today.ToString("yyyyMMdd"), Value(domestic, "MsgId"), "MsgId")
        Same("2", Value(domestic, "NbOfTxs"), "NbOfTxs")
        ' CtrlSum is the sum of the amounts checked below, 1234.50 + 30.00 = 1264.50, written with
        ' two decimals.
        Same("1264.50", Value(domestic, "CtrlSum"), "CtrlSum")
        ' The creation time is the picker's day at midnight, not the moment of the press.
        Same(Date.Today.ToString("yyyy-MM-dd") & "T00:00:00", Value(domestic, "CreDtTm"), "CreDtTm")
        ' The domestic file carries COR1, while the foreign file below carries CORE.
        Same("COR1", Value(domestic, "LclInstrm"), "domestic LclInstrm")
        Same("GESTION DEPORTIVA NORTE S.L.", Value(domestic, "Cdtr", "Nm"), "creditor")
        Same("ES9121000418450200051332", Value(domestic, "CdtrAcct"), "creditor IBAN")
        Same("CAIXESBBXXX", Value(domestic, "CdtrAgt"), "creditor BIC")
        Same("ES55001B12345678", Value(domestic, "PrvtId", "Othr", "Id"), "creditor Id")
        Dim debits = domestic.Descendants(ns + "DrctDbtTxInf").ToList()
        Same("1234.50|30.00", String.Join("|", debits.Select(Function(d) d.Element(ns + "InstdAmt").Value)), "amounts")
        ' The second debit's debtor agent is empty, so the joined text ends in a bare separator.
        Same("BSCHESMMXXX|", String.Join("|", debits.Select(Function(d) d.Descendants(ns + "DbtrAgt").Single().Value.Trim())), "debtor BICs")
        Same("ES8000491500051234567892", debits(0).Element(ns + "DbtrAcct").Value, "debtor IBAN")
        Same("PENA GARCIA,JOSE", debits(0).Element(ns + "Dbtr").Element(ns + "Nm").Value, "debtor")
        ' The suffix uses the month name of the current culture, so this check only holds when the
        ' program and the test format dates in the same culture.
        Dim month = " CON FECHA DE " & Date.Today.ToString("MMMM").ToUpper() & " DEL " & Date.Today.Year
        ' The ampersand in the second description reads back as one character because XDocument
        ' unescapes it on load.
        Same("CUOTA MENSUAL NATACIÓN" & month & "|CUOTA MENSUAL GIMNASIO & SPA MANANAS" & month,
             String.Join("|", debits.Select(Function(d) d.Descendants(ns + "Ustrd").Single().Value)), "descriptions")

        Dim foreign = XDocument.Load(Path.Combine(folder, "remesa_extranjeros.xml"))
        Same("2", Value(foreign, "NbOfTxs"), "foreign NbOfTxs")
        ' 75.25 is the total of the two foreign amounts only; it is kept apart from the domestic
        ' CtrlSum.
        Same("75.25", Value(foreign, "CtrlSum"), "foreign CtrlSum")
        Same("CORE", Value(foreign, "LclInstrm"), "foreign LclInstrm")
        Same("FR7630006000011234567890189|DE89370400440532013000",
             String.Join("|", foreign.Descendants(ns + "DbtrAcct").Select(Function(a) a.Value)), "foreign IBANs")
        ' Only one of the two foreign debits has a BIC element, so the join yields a single value.
        Same("SOGEFRPPXXX", String.Join("|", foreign.Descendants(ns + "DbtrAgt").Descendants(ns + "BIC").Select(Function(b) b.Value)), "foreign debtor BICs")
    End Sub

    Public Sub Generar_for_the_chosen_company_with_no_foreign_receipts_writes_one_file()
        Dim folder = NewFolder()
        WithForm1(
            Sub(form)
                ' Index 1 picks the second company of the first centre, which has no foreign
                ' receipts.
                form.comboEmpresas.SelectedIndex = 1
                ' A receipt with an empty IBAN raises a warning, and the file is still written
                ' after it.
                Same("EL IBAN NO PUEDE ESTAR VACIO|Fichero Creado", String.Join("|", Generar(form, "natacion", folder, Date.Today)), "messages")
            End Sub)
        Dim domestic = XDocument.Load(Path.Combine(folder, "natacion.xml"))
        Same("PRE0102" & Date.Today.ToString("yyyyMMdd"), Value(domestic, "MsgId"), "MsgId")
        Same("55.00", Value(domestic, "CtrlSum"), "CtrlSum")
        ' When the creditor's bank is missing from BANCOS, the creditor agent falls back to
        ' NOTPROVIDED.
        Same("NOTPROVIDED", Value(domestic, "CdtrAgt"), "creditor BIC of a bank missing from BANCOS")
        ' The second debtor account is written as it is stored, with a space where the check
        ' digits would be.
        Same("ES8000491500051234567892|ES 00490001510000000001",
             String.Join("|", domestic.Descendants(ns + "DbtrAcct").Select(Function(a) a.Value)), "debtor IBANs, the second with no check digits")
        ' The folder holds only natacion.xml, so no foreign file is created when there are no
        ' foreign receipts.
        Same("natacion.xml", String.Join("|", Directory.GetFiles(folder).Select(AddressOf Path.GetFileName)), "files")
    End Sub

    Public Sub Generar_without_a_name_or_receipts_writes_nothing()
        Dim folder = NewFolder()
        WithForm1(
            Sub(form)
                ' An empty name stops Generar with a single message.
                Same("EL ARCHIVO DEBE TENER UN NOMBRE", String.Join("|", Generar(form, "", folder, Date.Today)), "no name")
                ' A day with no receipts ends in an error message, and the folder stays empty.
                Same("ERROR AL GENERAR EL FICHERO", String.Join("|", Generar(form, "vacio", folder, Date.Today.AddDays(1))), "no receipts")
            End Sub)
        Same(0, Directory.GetFiles(folder).Length, "files written")
    End Sub

    Public Sub A_bank_error_or_a_failed_receipt_stops_Generar_and_a_later_Generar_still_writes()
        Dim folder = NewFolder()
        WithForm1(
            Sub(form)
                ' A bad account stops the run at that person, clears the file name box and writes
                ' no file.
                Same("LA PERSONA CON CÓDIGO 46 TIENE UN ERROR EN SU CUENTA", String.Join("|", Generar(form, "error", folder, Date.Today.AddDays(7))), "bank error")
                Same("", form.nombre_fichero.Text, "file name after the error")
                Same(0, Directory.GetFiles(folder).Length, "files written")
                ' A receipt with no amount ends the run with a bare ERROR message.
                Same("ERROR", String.Join("|", Generar(form, "incompleto", folder, Date.Today.AddDays(14))), "a receipt with no amount")
                ' A good run after both failures shows that neither failure leaves state that
                ' blocks the next press.
                Same("Fichero Creado", String.Join("|", Generar(form, "remesa", folder, Date.Today)), "after the error")
            End Sub)
        Check(File.Exists(Path.Combine(folder, "remesa.xml")), "remesa.xml")
    End Sub

    ''' <summary>
    ''' Each press overwrites remesa.xml; deleting the file before the 25th press shows that this
    ''' press, not an earlier one, writes it.
    ''' </summary>
    Public Sub Generar_still_writes_its_file_after_many_presses()
        Dim folder = NewFolder()
        WithForm1(
            Sub(form)
                For press = 1 To 24
                    Generar(form, "remesa", folder, Date.Today)
                Next
                File.Delete(Path.Combine(folder, "remesa.xml"))
                Same("Fichero Creado", String.Join("|", Generar(form, "remesa", folder, Date.Today)), "messages at the 25th press")
            End Sub)
        Check(File.Exists(Path.Combine(folder, "remesa.xml")), "remesa.xml")
    End Sub

    ''' <summary>
    ''' Takes the first element named path(0) anywhere in the document, then walks down the child
    ''' names; a missing name throws and fails the test rather than returning empty. Value joins all
    ''' descendant text, so CdtrAgt yields its BIC, and Trim drops the surrounding whitespace.
    ''' </summary>
    Private Shared Function Value(document As XDocument, ParamArray path As String()) As String
        Dim element As XElement = document.Descendants(ns + path(0)).First()
        For Each name In path.Skip(1)
            element = element.Element(ns + name)
        Next
        Return element.Value.Trim()
    End Function
End Class
