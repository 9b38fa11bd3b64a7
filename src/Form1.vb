' Builds SEPA direct-debit files in ISO 20022 pain.008.001.02 XML for one company and one
' installation on the day picked in DateTimePicker1, reading company, bank, receipt and subscriber
' rows from Oracle. btn_Generar_Click drives the run: it formats the date strings, loads the
' company and its creditor account into form fields, totals the receipts, checks for subscribers
' whose bank is unknown, then writes a header and one transaction per receipt. Receipts of
' subscribers with CLAVEPAIS 'ES' go to <name>.xml, and all others, when there are any, go to
' <name>_extranjeros.xml. The query methods and the XML writers pass data only through the form's
' public fields, so each writer reads whatever the queries before it left there, and the order of
' calls in btn_Generar_Click matters.
Imports Oracle.DataAccess.Client
Imports System.Text
Public Class Form1
    ''' <summary>
    ''' Control sum and transaction count for receipts of non-'ES' subscribers, filled by
    ''' Suma_Extranjeros and written into the header of the _extranjeros file. btn_Generar_Click
    ''' writes that file only when one of them is non-zero.
    ''' </summary>
    Public suma_total2 As Double = 0
    Public contar2 As Integer
    ''' <summary>
    ''' Shared error flag. Consultar_errores_bancos resets it to "" and then sets it for each
    ''' subscriber it reports, Recibos and Recibos_Extranjeros set it to "ERROR" when a row fails,
    ''' and btn_Generar_Click stops whenever it is non-empty after those calls.
    ''' </summary>
    Public mensaje As String = ""
    ''' <summary>
    ''' CONTROL column read by ConsultarNIF. It follows "ES" in the creditor identifier written
    ''' twice in each header.
    ''' </summary>
    Public codigo_control As String = ""
    ''' <summary>
    ''' CODEMPRESA as read back by Consultar_Empresa. It is formatted to two digits inside MsgId,
    ''' InstrId and EndToEndId.
    ''' </summary>
    Public codemp As Integer = 0
    Public nombre As String = ""
    Public nif As String = ""
    ''' <summary>
    ''' Read by ConsultarNIF only to decide whether to show its no-records message. The NIF written
    ''' to the files is nif, which Consultar_Empresa fills.
    ''' </summary>
    Public nif_codigo As String = ""
    Public direccion As String = ""
    Public poblacion As String = ""
    Public codPostal As String = ""
    ''' <summary>
    ''' "dd/MM/yyyy" form of the picked day, bound only by Consultar_errores_bancos.
    ''' </summary>
    Public fecha_formato As String = ""
    ''' <summary>
    ''' "yyyyMMdd" form of the picked day, appended to MsgId.
    ''' </summary>
    Private fechasolo As String = ""
    ''' <summary>
    ''' "ddMMyyyy" form of the picked day. The totals and receipt queries compare it with
    ''' TO_CHAR(FECHA,'DDMMYYYY'), so a receipt matches whatever time of day FECHA holds.
    ''' </summary>
    Private fechasolo_normal As String = ""
    Public fecha_sin_hora As String = ""
    ''' <summary>
    ''' swift holds the creditor bank's BIC from Consultar_swift. swift1 holds the current debtor
    ''' row's SWIFT, or a single space when it is null, which the writers read as "omit the BIC".
    ''' </summary>
    Public swift As String = ""
    Public swift1 As String = ""
    ''' <summary>
    ''' Creditor account parts set by Consultar_Banco and joined in this order into the CdtrAcct
    ''' IBAN: country, check digits (two), bank (four), branch (four), control digits (two) and
    ''' account (ten), each zero-padded to those widths.
    ''' </summary>
    Public codpais As String = ""
    Public tipo_cd As String = ""
    Public codcontrol As String = ""
    Public codbanco As String = ""
    Public codagencia As String = ""
    Public dc As String = ""
    Public cuenta As String = ""
    ''' <summary>
    ''' Debtor IBAN check digits of the current row, two digits, or " " when CODCONTROLIBAN is null.
    ''' </summary>
    Public codcontrol1 As String = ""
    Public codbanco1 As String = ""
    Public codagencia1 As String = ""
    Public dc1 As String = ""
    Public cuenta1 As String = ""
    Public nombre_emp As String = ""
    ''' <summary>
    ''' Count and control sum of the 'ES' receipts, filled by Suma. They go into NbOfTxs and CtrlSum
    ''' of the main file, and btn_Generar_Click refuses to generate when either is zero.
    ''' </summary>
    Public contar As Integer = 0
    Public suma_total As Double
    ''' <summary>
    ''' Amount of the receipt currently being written.
    ''' </summary>
    Public importe_rec As Double
    Public suma_total_2 As Double
    Public importe_rec_2 As Double
    ''' <summary>
    ''' The per-receipt fields from here down to desc_recibo4 are overwritten for every row by
    ''' Recibos or Recibos_Extranjeros just before the matching writer runs. A writer therefore sees
    ''' only the current row.
    ''' </summary>
    Public numero_rec As String = ""
    Public cod_usr As String = ""
    Public nombre_usr As String = ""
    Public apellidos_usr As String = ""
    Public dni_usr As String = ""
    ''' <summary>
    ''' Mandate identifier rebuilt by each writer from letras_emp and cod_usr.
    ''' </summary>
    Public mandato As String = ""
    Public fecha_firma As String = ""
    Public direccion_usr As String = ""
    Public cod_postal_usr As String = ""
    Public poblacion_usr As String = ""
    Public desc_recibo1 As String = ""
    Public desc_recibo2 As String = ""
    Public desc_recibo3 As String = ""
    Public desc_recibo4 As String = ""
    ''' <summary>
    ''' obj is the Scripting.FileSystemObject, and archivo and archivo_extranjeros are the text
    ''' streams it creates. All three are typed Object, so every call on them is late-bound and
    ''' resolved at run time, which needs Option Strict Off.
    ''' </summary>
    Public obj As Object
    Public archivo As Object
    Public archivo_extranjeros As Object
    Public x As Integer = 0
    ''' <summary>
    ''' Creation timestamp and requested collection date written in each header. btn_Generar_Click
    ''' sets them before any writer runs.
    ''' </summary>
    Public fecha_actual As String
    Public fecha_cobro As String
    ''' <summary>
    ''' Three-digit creditor suffix and mandate prefix letters of the company, both read by
    ''' Consultar_Banco.
    ''' </summary>
    Public sufijo_emp As String
    Public letras_emp As String
    ''' <summary>
    ''' Country code and IBAN body of the current debtor row. Joined with codcontrol1, they form the
    ''' debtor IBAN.
    ''' </summary>
    Public clavepais As String
    Public cuentaiban As String
    ''' <summary>
    ''' Company and installation chosen in the two combo boxes. Every query in the run filters by
    ''' them, and gnINSTALACION also prefixes MsgId and InstrId.
    ''' </summary>
    Public empresa As Integer
    Public gnINSTALACION As Integer

    ''' <summary>
    ''' Lets the user pick the output folder. The chosen path goes into ruta, to which the file name
    ''' and ".xml" or "_extranjeros.xml" are appended.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Dim folderDialog As New FolderBrowserDialog
        folderDialog.ShowNewFolderButton = True
        If folderDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ruta.Text = folderDialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Loads the creditor account, suffix and mandate letters of the company from the bank account
    ''' that EMPRESAS.BANCOREMESA points to. The installation bound is the gnINSTALACION field.
    ''' </summary>
    Public Sub Consultar_Banco(ByRef identificacion As String, ByVal codInstalacion As String)

        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()

        Dim comando As OracleCommand
        Dim consulta As String = "SELECT C.CODPAIS,C.DC,C.CUENTA,C.CODAGENCIA,C.CODCONTROL,C.CODBANCO,E.SUFIJO,E.LETRAS " &
                                "FROM EMPRESAS E INNER JOIN CUENTASBANCARIAS C ON E.BANCOREMESA = C.BANCOID " &
                                " WHERE E.CODEMPRESA =  :codempresa AND CODINSTALACION = :codinstalacion"

        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        ' Parameters are matched by name instead of by position. The same pattern is repeated in
        ' every query method of the form.
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        Try

            ' The result of Read is not tested. With no matching row, the first column access
            ' throws, the catch closes the connection, and the account fields keep whatever values
            ' they held before.
            leer_temp.Read()
            codpais = leer_temp("CODPAIS")
            ' Numeric columns are zero-padded to fixed widths. For example, a CODBANCO of 81
            ' becomes "0081", and a CUENTA of 12345 becomes "0000012345".
            codbanco = String.Format("{0:0000}", leer_temp("CODBANCO"))
            cuenta = String.Format("{0:0000000000}", leer_temp("CUENTA"))
            codagencia = String.Format("{0:0000}", leer_temp("CODAGENCIA"))
            dc = String.Format("{0:00}", leer_temp("DC"))
            sufijo_emp = String.Format("{0:000}", leer_temp("SUFIJO"))
            letras_emp = leer_temp("LETRAS")

            ' A null CODCONTROL becomes "00", so the IBAN still has two check-digit characters.
            If IsDBNull(leer_temp("CODCONTROL")) Then
                codcontrol = "00"
            Else
                codcontrol = String.Format("{0:00}", leer_temp("CODCONTROL"))
            End If
        Catch ex As Exception
            ' Any failure while reading ends the method silently, with no message shown.
            conexion.Close()
            Exit Sub
        End Try


        conexion.Close()
    End Sub

    ''' <summary>
    ''' Reads the NIF and CONTROL columns of the company. It stores them in nif_codigo and
    ''' codigo_control and returns codigo_control. Both header writers call it before writing.
    ''' </summary>
    Public Function ConsultarNIF(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()

        Dim comando As OracleCommand

        Dim consulta As String = "SELECT NIF,CONTROL FROM EMPRESAS WHERE CODEMPRESA = :codempresa AND CODINSTALACION = :codinstalacion"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        Try
            ' A missing row makes the column access throw. The catch then reports an error only if
            ' nif_codigo is empty, and because nif_codigo is a form field, that depends on what
            ' earlier calls left in it.
            leer_temp.Read()
            nif_codigo = leer_temp("NIF")
            codigo_control = leer_temp("CONTROL")

        Catch ex As Exception
            If nif_codigo = "" Then
                MsgBox("NO HAY REGISTROS DISPONIBLES")
            End If
        End Try
        conexion.Close()
        Return codigo_control
    End Function

    ''' <summary>
    ''' Loads the company's name, NIF, address, town, postcode and CD into form fields, which
    ''' Cabecera and the writers read afterwards. Callers use the fields, not the return value.
    ''' </summary>
    Public Function Consultar_Empresa(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand
        Dim consulta As String = "SELECT CODEMPRESA,NOMBRE,NIF,DIRECCION,POBLACION,CODPOSTAL,CD FROM EMPRESAS WHERE CODEMPRESA = :codempresa AND CODINSTALACION = :codinstalacion"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader
        Try
            ' Fields are assigned one at a time. A null or missing column throws part-way through,
            ' leaving the earlier fields updated and the later ones unchanged.
            leer_temp.Read()
            nombre = leer_temp("NOMBRE")

            codemp = leer_temp("CODEMPRESA")
            nif = leer_temp("NIF")
            direccion = leer_temp("DIRECCION")
            poblacion = leer_temp("POBLACION")
            codPostal = leer_temp("CODPOSTAL")
            tipo_cd = leer_temp("CD")

        Catch ex As Exception
            ' These checks read the form fields, which still hold whatever earlier calls left in
            ' them, so a stale value can hide a failed read.
            If nombre = "" Or nif = "" Or direccion = "" Or poblacion = "" Or codPostal = "" Then
                MsgBox("NO HAY REGISTROS DISPONIBLES")
            End If
            ' tipo_cd becomes the LclInstrm code of the main file, so an empty value is reported
            ' separately.
            If tipo_cd = "" Then
                MsgBox("LA EMPRESA NO TIENE CUBIERTO EL CD")
            End If
            ' The value returned on failure is the fields joined with no separator.
            Return tipo_cd & codemp & nombre & nif & direccion & poblacion & codPostal

        End Try

        conexion.Close()
    End Function

    ''' <summary>
    ''' Returns the BIC of the creditor bank. A null SWIFT, or a bank missing from BANCOS, fails
    ''' the string assignment, and the catch then returns "NOTPROVIDED".
    ''' </summary>
    Public Function Consultar_swift(ByRef codigo_banco As String) As String
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand
        Dim consulta As String = "SELECT SWIFT FROM BANCOS WHERE CODBANCO = :codbanco"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        ' codigo_banco arrives as the four-digit zero-padded codbanco, and it is compared with
        ' BANCOS.CODBANCO.
        comando.Parameters.Add(New OracleParameter("codbanco", codigo_banco))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader
        Try
            leer_temp.Read()
            swift = leer_temp("SWIFT")
        Catch ex As Exception
            If Not leer_temp.HasRows OrElse IsDBNull(leer_temp("SWIFT")) Then
                swift = "NOTPROVIDED"
            Else
                swift = codigo_banco


            End If


        End Try


        conexion.Close()
        Return swift
    End Function

    ''' <summary>
    ''' Counts and sums the receipts of the picked day for the company and installation whose
    ''' subscriber has CLAVEPAIS 'ES', leaving out CODDEVOLUCION 10, 93 and 94. NVL makes the sum 0
    ''' when no receipt matches. The result goes into suma_total and contar, and the returned string
    ''' is the two joined with no separator: a total of 20 and a count of 4 give "204".
    ''' </summary>
    Public Function Suma(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand
        ' Unlike Recibos, this query does not join BANCOS. Receipts whose subscriber's bank code
        ' has no BANCOS row are counted here but are not written by Recibos.
        Dim consulta As String = "SELECT COUNT(*) NUMERO_RECIBOS, NVL(SUM(IMPORTE),0) TOTAL_IMPORTE  " &
                                 "FROM RECIBOS R INNER JOIN ABONADOS A ON (R.CODINSTALACION = A.CODINSTALACION AND R.CODIGO = A.CODIGO) " &
                                 "WHERE CODEMPRESA = :codempresa AND CODDEVOLUCION <> 10 AND CODDEVOLUCION <> 93 AND CODDEVOLUCION <> 94 " & _
                                 "AND A.CLAVEPAIS = 'ES' " & _
                                 "AND A.CODINSTALACION = :codinstalacion AND TO_CHAR(FECHA,'DDMMYYYY') = :fecha"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        comando.Parameters.Add(New OracleParameter("fecha", fechasolo_normal))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        Try
            leer_temp.Read()
            ' A failure here leaves suma_total and contar at their previous values and shows only
            ' a generic message.
            suma_total = leer_temp("TOTAL_IMPORTE")
            contar = leer_temp("NUMERO_RECIBOS")
        Catch ex As Exception
            MsgBox("ERROR")
        End Try

        conexion.Close()
        Return suma_total & contar
    End Function

    ''' <summary>
    ''' Same totals as Suma, but for subscribers whose CLAVEPAIS is not 'ES', stored in suma_total2
    ''' and contar2. Under SQL rules a null CLAVEPAIS matches neither = 'ES' nor &lt;&gt; 'ES', so
    ''' such receipts are counted by neither method.
    ''' </summary>
    Public Function Suma_Extranjeros(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand
        Dim consulta As String = "SELECT COUNT(*) NUMERO_RECIBOS, NVL(SUM(IMPORTE),0) TOTAL_IMPORTE  " &
                                 "FROM RECIBOS R INNER JOIN ABONADOS A ON (R.CODINSTALACION = A.CODINSTALACION AND R.CODIGO = A.CODIGO) " &
                                 "WHERE CODEMPRESA = :codempresa AND CODDEVOLUCION <> 10 AND CODDEVOLUCION <> 93 AND CODDEVOLUCION <> 94 " & _
                                 "AND A.CLAVEPAIS <> 'ES' " & _
                                 "AND A.CODINSTALACION = :codinstalacion AND TO_CHAR(FECHA,'DDMMYYYY') = :fecha"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        comando.Parameters.Add(New OracleParameter("fecha", fechasolo_normal))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        Try
            leer_temp.Read()
            suma_total2 = leer_temp("TOTAL_IMPORTE")
            contar2 = leer_temp("NUMERO_RECIBOS")
        Catch ex As Exception
            MsgBox("ERROR")
        End Try

        conexion.Close()
        Return suma_total2 & contar2
    End Function

    ''' <summary>
    ''' Maps "Ñ" to "N", "ª" to ".", "º" to a space, and the uppercase accented vowels to plain
    ''' ones, leaving lowercase letters unchanged. For example, "ÁVILA Nº 3" becomes "AVILA N  3".
    ''' </summary>
    Public Function Cambiar_char(ByRef cadena As String)
        Dim cadena_salida As String

        cadena_salida = cadena
        cadena_salida = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(cadena_salida.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")
        Return cadena_salida

    End Function

    ''' <summary>
    ''' Reads every 'ES' receipt of the day together with its subscriber and debtor bank, copies
    ''' each row into the shared fields and calls Recibos_Bucle to append one transaction to
    ''' archivo. Cabecera must have opened archivo first.
    ''' </summary>
    Public Sub Recibos(ByRef identificacion As String, ByVal codInstalacion As String)
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand

        ' SUBSTR(A.CUENTAIBAN,0,4) is treated by Oracle as starting at position 1, so it takes the
        ' first four characters, the bank code, and matches them with BANCOS.CODBANCO.
        ' SUBSTR(R.NUMRECIBO,3) drops the first two characters of the receipt number. TRIM removes
        ' the sign space that TO_CHAR puts before the ten-digit zero-padded code. ORDER BY
        ' A.CODIGO sets the order of transactions in the file.
        Dim consulta As String = "SELECT IMPORTE,SUBSTR(R.NUMRECIBO,3) NRECIBO,TRIM(TO_CHAR(A.CODIGO,'0000000000')) COD,R.DESCRIPCION1,R.DESCRIPCION2,R.DESCRIPCION3,R.DESCRIPCION4,A.NOMBRE,A.APELLIDOS,A.DIRECCION," & _
                                "A.CODCONTROLIBAN,A.CUENTAIBAN,A.CLAVEPAIS,A.CODPOSTAL,A.POBLACION,A.DNI,A.MANDATO,A.FECHAFIRMA,B.SWIFT FROM RECIBOS R,BANCOS B," & _
                                "ABONADOS A WHERE R.CODIGO = A.CODIGO AND R.CODINSTALACION = A.CODINSTALACION AND SUBSTR(A.CUENTAIBAN,0,4) = " & _
                                " B.CODBANCO AND CODEMPRESA = :codempresa AND A.CODINSTALACION = :codinstalacion  AND R.CODDEVOLUCION <> 10 AND A.CLAVEPAIS = 'ES' AND CODDEVOLUCION <> 93 AND CODDEVOLUCION <> 94 AND " & _
                                "TO_CHAR(FECHA,'DDMMYYYY') = :fecha ORDER BY A.CODIGO"

        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        comando.Parameters.Add(New OracleParameter("fecha", fechasolo_normal))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        ' With no rows nothing is written and mensaje is untouched, so btn_Generar_Click still
        ' closes the file with only the header and closing tags.
        If leer_temp.HasRows Then
            Try

                While leer_temp.Read()

                    ' IMPORTE is not null-checked. A null amount throws and ends the loop through
                    ' the catch below.
                    importe_rec = leer_temp("IMPORTE")

                    ' Null text columns become a single space, so the writers' ToString and
                    ' Replace calls always get a string. The spaces of the four descriptions are
                    ' trimmed later in Ustrd.
                    If IsDBNull(leer_temp("DESCRIPCION1")) Then
                        desc_recibo1 = " "
                    Else
                        desc_recibo1 = leer_temp("DESCRIPCION1")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION2")) Then
                        desc_recibo2 = " "
                    Else
                        desc_recibo2 = leer_temp("DESCRIPCION2")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION3")) Then
                        desc_recibo3 = " "
                    Else
                        desc_recibo3 = leer_temp("DESCRIPCION3")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION4")) Then
                        desc_recibo4 = " "
                    Else
                        desc_recibo4 = leer_temp("DESCRIPCION4")
                    End If

                    If IsDBNull(leer_temp("NRECIBO")) Then
                        numero_rec = " "
                    Else
                        numero_rec = leer_temp("NRECIBO")
                    End If

                    If IsDBNull(leer_temp("COD")) Then
                        cod_usr = " "
                    Else
                        cod_usr = leer_temp("COD")

                    End If

                    If IsDBNull(leer_temp("NOMBRE")) Then
                        nombre_usr = " "
                    Else
                        nombre_usr = leer_temp("NOMBRE")
                    End If

                    If IsDBNull(leer_temp("APELLIDOS")) Then
                        apellidos_usr = " "
                    Else
                        apellidos_usr = leer_temp("APELLIDOS")
                    End If

                    If IsDBNull(leer_temp("DNI")) Then
                        dni_usr = " "
                    Else
                        dni_usr = leer_temp("DNI")
                    End If

                    If IsDBNull(leer_temp("DIRECCION")) Then
                        direccion_usr = " "
                    Else
                        direccion_usr = leer_temp("DIRECCION")
                    End If

                    If IsDBNull(leer_temp("CODPOSTAL")) Then
                        cod_postal_usr = " "
                    Else
                        cod_postal_usr = leer_temp("CODPOSTAL")
                    End If

                    If IsDBNull(leer_temp("POBLACION")) Then
                        poblacion_usr = " "
                    Else
                        poblacion_usr = leer_temp("POBLACION")
                    End If

                    ' The single space is the marker Recibos_Bucle tests to leave out the debtor
                    ' BIC.
                    If IsDBNull(leer_temp("SWIFT")) Then
                        swift1 = " "
                    Else
                        swift1 = leer_temp("SWIFT")
                    End If

                    If IsDBNull(leer_temp("CLAVEPAIS")) Then
                        clavepais = " "
                    Else
                        clavepais = leer_temp("CLAVEPAIS")
                    End If

                    ' A missing IBAN part is reported for each row, but the row is still written,
                    ' with " " in its place.
                    If IsDBNull(leer_temp("CUENTAIBAN")) Then
                        MsgBox("EL IBAN NO PUEDE ESTAR VACIO")
                        cuentaiban = " "
                    Else
                        cuentaiban = leer_temp("CUENTAIBAN")
                    End If

                    If IsDBNull(leer_temp("CODCONTROLIBAN")) Then
                        MsgBox("EL IBAN NO PUEDE ESTAR VACIO")
                        codcontrol1 = " "
                    Else
                        ' Check digits are padded to two places. For example, 5 becomes "05".
                        codcontrol1 = String.Format("{0:00}", leer_temp("CODCONTROLIBAN"))
                    End If

                    ' Called only after every field of the row has been set, because the writer
                    ' reads nothing but those fields.
                    Recibos_Bucle()

                End While

            Catch ex As Exception
                ' An exception stops the loop at the failing row. Transactions already written
                ' stay in the file, and mensaje makes btn_Generar_Click close it without the
                ' closing tags.
                MsgBox("ERROR")
                mensaje = "ERROR"
            End Try

        End If
        conexion.Close()
    End Sub

    ''' <summary>
    ''' Same flow as Recibos, but for subscribers whose CLAVEPAIS is not 'ES'. It writes through
    ''' Recibos_Bucle_extranjeros into archivo_extranjeros, which Cabecera_Extranjeros must have
    ''' opened.
    ''' </summary>
    Public Sub Recibos_Extranjeros(ByRef identificacion As String, ByVal codInstalacion As String)
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand

        Dim consulta As String = "SELECT IMPORTE,SUBSTR(R.NUMRECIBO,3) NRECIBO,TRIM(TO_CHAR(A.CODIGO,'0000000000')) COD,R.DESCRIPCION1,R.DESCRIPCION2,R.DESCRIPCION3,R.DESCRIPCION4,A.NOMBRE,A.APELLIDOS,A.DIRECCION," & _
                                "A.CODCONTROLIBAN,A.CUENTAIBAN,A.CLAVEPAIS,A.CODPOSTAL,A.POBLACION,A.DNI,A.MANDATO,A.FECHAFIRMA,B.SWIFT " & _
                                "FROM RECIBOS R,BANCOS B,ABONADOS A " & _
                                "WHERE R.CODIGO = A.CODIGO AND R.CODINSTALACION = A.CODINSTALACION AND SUBSTR(A.CUENTAIBAN,0,4) =  B.CODBANCO AND CODEMPRESA = :codempresa AND A.CODINSTALACION = :codinstalacion  AND R.CODDEVOLUCION <> 10 AND A.CLAVEPAIS <> 'ES' AND CODDEVOLUCION <> 93 AND CODDEVOLUCION <> 94 AND " & _
                                "TO_CHAR(FECHA,'DDMMYYYY') = :fecha ORDER BY A.CODIGO"

        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        comando.Parameters.Add(New OracleParameter("codempresa", identificacion))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        comando.Parameters.Add(New OracleParameter("fecha", fechasolo_normal))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader

        ' As in Recibos, no rows means nothing is written and mensaje stays as it was.
        If leer_temp.HasRows Then
            Try

                While leer_temp.Read()

                    importe_rec = leer_temp("IMPORTE")

                    If IsDBNull(leer_temp("DESCRIPCION1")) Then
                        desc_recibo1 = " "
                    Else
                        desc_recibo1 = leer_temp("DESCRIPCION1")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION2")) Then
                        desc_recibo2 = " "
                    Else
                        desc_recibo2 = leer_temp("DESCRIPCION2")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION3")) Then
                        desc_recibo3 = " "
                    Else
                        desc_recibo3 = leer_temp("DESCRIPCION3")
                    End If

                    If IsDBNull(leer_temp("DESCRIPCION4")) Then
                        desc_recibo4 = " "
                    Else
                        desc_recibo4 = leer_temp("DESCRIPCION4")
                    End If

                    If IsDBNull(leer_temp("NRECIBO")) Then
                        numero_rec = " "
                    Else
                        numero_rec = leer_temp("NRECIBO")
                    End If

                    If IsDBNull(leer_temp("COD")) Then
                        cod_usr = " "
                    Else
                        cod_usr = leer_temp("COD")

                    End If

                    If IsDBNull(leer_temp("NOMBRE")) Then
                        nombre_usr = " "
                    Else
                        nombre_usr = leer_temp("NOMBRE")
                    End If

                    If IsDBNull(leer_temp("APELLIDOS")) Then
                        apellidos_usr = " "
                    Else
                        apellidos_usr = leer_temp("APELLIDOS")
                    End If

                    If IsDBNull(leer_temp("DNI")) Then
                        dni_usr = " "
                    Else
                        dni_usr = leer_temp("DNI")
                    End If

                    If IsDBNull(leer_temp("DIRECCION")) Then
                        direccion_usr = " "
                    Else
                        direccion_usr = leer_temp("DIRECCION")
                    End If

                    If IsDBNull(leer_temp("CODPOSTAL")) Then
                        cod_postal_usr = " "
                    Else
                        cod_postal_usr = leer_temp("CODPOSTAL")
                    End If

                    If IsDBNull(leer_temp("POBLACION")) Then
                        poblacion_usr = " "
                    Else
                        poblacion_usr = leer_temp("POBLACION")
                    End If

                    If IsDBNull(leer_temp("SWIFT")) Then
                        swift1 = " "
                    Else
                        swift1 = leer_temp("SWIFT")
                    End If

                    If IsDBNull(leer_temp("CLAVEPAIS")) Then
                        clavepais = " "
                    Else
                        clavepais = leer_temp("CLAVEPAIS")
                    End If

                    If IsDBNull(leer_temp("CUENTAIBAN")) Then
                        MsgBox("EL IBAN NO PUEDE ESTAR VACIO")
                        cuentaiban = " "
                    Else
                        cuentaiban = leer_temp("CUENTAIBAN")
                    End If

                    If IsDBNull(leer_temp("CODCONTROLIBAN")) Then
                        MsgBox("EL IBAN NO PUEDE ESTAR VACIO")
                        codcontrol1 = " "
                    Else
                        codcontrol1 = String.Format("{0:00}", leer_temp("CODCONTROLIBAN"))
                    End If

                    ' The shared fields now hold this row, and the foreign writer reads them the
                    ' same way Recibos_Bucle does.
                    Recibos_Bucle_extranjeros()

                End While

            Catch ex As Exception
                ' A failure here leaves the main file already complete. Only the foreign file is
                ' closed unfinished.
                MsgBox("ERROR")
                mensaje = "ERROR"
            End Try

        End If
        conexion.Close()
    End Sub

    ''' <summary>
    ''' Returns the full month name in the current culture ("MMMM").
    ''' monthNum must be 1 to 12. Callers pass the "MM" string, which converts implicitly, so "03"
    ''' becomes 3.
    ''' </summary>
    Private Function GetMonthName(ByVal monthNum As Integer) As String
        Return New DateTime(1, monthNum, 1).ToString("MMMM")

    End Function

    ''' <summary>
    ''' Opens the main output file and writes everything from the XML declaration to the end of
    ''' CdtrSchmeId. PmtInf is left open for the transactions, and btn_Generar_Click writes the
    ''' closing tags. It reads the company, account and totals already loaded, and it re-reads the
    ''' NIF and the company row itself.
    ''' </summary>
    Private Sub Cabecera()
        ConsultarNIF(empresa, gnINSTALACION)
        Consultar_Empresa(empresa, gnINSTALACION)
        obj = CreateObject("Scripting.FileSystemObject")

        ' The True argument of CreateTextFile overwrites an existing file of the same name. The
        ' third argument is omitted, so the stream is not created as Unicode, which is why names
        ' have accents replaced before writing.
        archivo = obj.CreateTextFile(ruta.Text & "\" & nombre_fichero.Text & ".xml", True)


        archivo.WriteLine("<?xml version = " & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "windows-1252" & Chr(34) & "?>")
        archivo.WriteLine("<Document xmlns=" & Chr(34) & "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02" & Chr(34) & " xmlns:xsi = " & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & ">")
        archivo.WriteLine(Chr(9) & "<CstmrDrctDbtInitn>")
        archivo.WriteLine(Chr(9) & Chr(9) & "<GrpHdr>")
        ' MsgId is "PRE", then the installation and the company, each padded to two digits, then
        ' the picked day as yyyyMMdd. For example, installation 3 and company 7 give "PRE0307"
        ' followed by the eight date digits.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<MsgId>" & "PRE" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & fechasolo & "</MsgId>")
        ' Date.Today carries no time part, so the time in CreDtTm is always midnight.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CreDtTm>" & fecha_actual & "</CreDtTm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<NbOfTxs>" & contar.ToString & "</NbOfTxs>")
        ' "###0.00" keeps at least one integer digit and exactly two decimals without a group
        ' separator, so the Replace can only touch the decimal mark. For example, 0.5 gives
        ' "0.50".
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CtrlSum>" & Replace(suma_total.ToString("###0.00"), ",", ".") & "</CtrlSum>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<InitgPty>")
        ' This name only has the uppercase Spanish letters replaced, unlike the Cdtr name below.
        ' SecurityElement.Escape then turns &, <, >, " and ' into XML entities.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</Nm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<OrgId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Othr>")
        ' The creditor identifier is "ES", then CONTROL, then the three-digit suffix (1 becomes
        ' "001"), then the NIF. The same value is written again in CdtrSchmeId.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>ES" & codigo_control & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Othr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</OrgId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</InitgPty>")
        archivo.WriteLine(Chr(9) & Chr(9) & "</GrpHdr>")
        archivo.WriteLine(Chr(9) & Chr(9) & "<PmtInf>")
        ' The company NIF also serves as the payment information identifier.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtInfId>" & nif.ToString & "</PmtInfId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtMtd>DD</PmtMtd>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtTpInf>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SvcLvl>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Cd>SEPA</Cd>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</SvcLvl>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<LclInstrm>")
        ' The local instrument code comes from the company's CD column, read by Consultar_Empresa.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Cd>" & tipo_cd & "</Cd>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</LclInstrm>")
        ' Every transaction in the file is declared as a recurring debit.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SeqTp>RCUR</SeqTp>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</PmtTpInf>")
        ' The requested collection date is the day picked in DateTimePicker1, in yyyy-MM-dd form.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<ReqdColltnDt>" & fecha_cobro & "</ReqdColltnDt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Cdtr>")
        ' Lowercase accented letters and "ñ" are also replaced here, before escaping.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</Nm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PstlAdr>")
        ' The creditor country is always ES, and its only address line is the town.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ctry>ES</Ctry>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PstlAdr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Cdtr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrAcct>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        ' Built from the zero-padded parts. For example, "ES", "91", "0081", "0123", "45" and
        ' "0000012345" join into a 24-character IBAN.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<IBAN>" & codpais.ToString & codcontrol.ToString & codbanco.ToString & codagencia.ToString & dc.ToString & cuenta.ToString & "</IBAN>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrAcct>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrAgt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<FinInstnId>")
        ' Looks up the BIC of the creditor bank again for every header. The value can come out as
        ' "NOTPROVIDED" or as the bank code itself.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<BIC>" & Consultar_swift(codbanco).ToString & "</BIC>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</FinInstnId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrAgt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrSchmeId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PrvtId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Othr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>ES" & codigo_control & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SchmeNm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Prtry>SEPA</Prtry>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</SchmeNm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Othr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PrvtId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrSchmeId>")
    End Sub


    ''' <summary>
    ''' Writes the header of the _extranjeros file with the same layout as Cabecera. It differs in
    ''' three ways: it uses contar2 and suma_total2, it fixes LclInstrm to CORE, and it re-reads
    ''' only the NIF, relying on the company row that btn_Generar_Click loaded earlier.
    ''' </summary>
    Private Sub Cabecera_Extranjeros()
        ConsultarNIF(empresa, gnINSTALACION)
        obj = CreateObject("Scripting.FileSystemObject")

        ' The same folder and base name as the main file, with "_extranjeros" added before the
        ' extension.
        archivo_extranjeros = obj.CreateTextFile(ruta.Text & "\" & nombre_fichero.Text & "_extranjeros.xml", True)


        archivo_extranjeros.WriteLine("<?xml version = " & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "windows-1252" & Chr(34) & "?>")
        archivo_extranjeros.WriteLine("<Document xmlns=" & Chr(34) & "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02" & Chr(34) & " xmlns:xsi = " & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & ">")
        archivo_extranjeros.WriteLine(Chr(9) & "<CstmrDrctDbtInitn>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & "<GrpHdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<MsgId>" & "PRE" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & fechasolo & "</MsgId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CreDtTm>" & fecha_actual & "</CreDtTm>")
        ' Totals come from Suma_Extranjeros, so NbOfTxs and CtrlSum cover only non-'ES' receipts.
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<NbOfTxs>" & contar2.ToString & "</NbOfTxs>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CtrlSum>" & Replace(suma_total2.ToString("###0.00"), ",", ".") & "</CtrlSum>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<InitgPty>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</Nm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<OrgId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Othr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>ES" & codigo_control & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Othr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</OrgId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</InitgPty>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & "</GrpHdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & "<PmtInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtInfId>" & nif.ToString & "</PmtInfId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtMtd>DD</PmtMtd>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<PmtTpInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SvcLvl>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Cd>SEPA</Cd>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</SvcLvl>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<LclInstrm>")
        ' Unlike the main file, the code here does not come from the company's CD column.
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Cd>CORE</Cd>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</LclInstrm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SeqTp>RCUR</SeqTp>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</PmtTpInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<ReqdColltnDt>" & fecha_cobro & "</ReqdColltnDt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Cdtr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</Nm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PstlAdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ctry>ES</Ctry>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PstlAdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Cdtr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrAcct>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<IBAN>" & codpais.ToString & codcontrol.ToString & codbanco.ToString & codagencia.ToString & dc.ToString & cuenta.ToString & "</IBAN>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrAcct>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrAgt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<FinInstnId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<BIC>" & Consultar_swift(codbanco).ToString & "</BIC>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</FinInstnId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrAgt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<CdtrSchmeId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PrvtId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Othr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>ES" & codigo_control & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<SchmeNm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Prtry>SEPA</Prtry>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</SchmeNm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Othr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PrvtId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</CdtrSchmeId>")
    End Sub
    ''' <summary>
    ''' Appends one DrctDbtTxInf element for the current row to archivo. It reads only the shared
    ''' fields that Recibos set just before the call, plus the company fields and the picker.
    ''' </summary>
    Private Sub Recibos_Bucle()

        ' The mandate identifier is the company's prefix letters, the ten-digit subscriber code
        ' and a fixed run of trailing spaces. For example, a CODIGO of 4521 contributes
        ' "0000004521".
        mandato = letras_emp.ToString & cod_usr & "                       "

        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<DrctDbtTxInf>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PmtId>")
        ' InstrId and EndToEndId are identical: "R", the two-digit installation, the two-digit
        ' company, then the receipt number without its first two characters.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<InstrId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</InstrId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<EndToEndId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</EndToEndId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PmtId>")
        ' Formatted as CtrlSum is. Under a comma-decimal culture 1234.5 formats as "1234,50",
        ' and the Replace gives "1234.50".
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<InstdAmt Ccy=" & Chr(34) & "EUR" & Chr(34) & ">" & Replace(importe_rec.ToString("###0.00"), ",", ".") & "</InstdAmt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DrctDbtTx>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<MndtRltdInf>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<MndtId>" & mandato & "</MndtId>")
        ' The signature date and the amendment flag are fixed literals, the same for every
        ' mandate.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DtOfSgntr>2009-10-31</DtOfSgntr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AmdmntInd>false</AmdmntInd>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</MndtRltdInf>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DrctDbtTx>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DbtrAgt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<FinInstnId>")

        ' The single space is set by Recibos for a null SWIFT. The BIC element is then omitted and
        ' FinInstnId is written empty. The foreign writer does the same.
        If Not swift1 = " " Then
            archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<BIC>" & swift1.ToString & "</BIC>")
        End If

        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</FinInstnId>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DbtrAgt>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Dbtr>")
        ' The debtor name is "surname,first name", with Spanish accents, "Ü" and ordinal signs
        ' replaced before the whole string is XML-escaped. A null surname gives " ," before the
        ' first name.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(apellidos_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u") & "," & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</Nm>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PstlAdr>")
        ' The country is the subscriber's CLAVEPAIS, which is always 'ES' here because of the
        ' filter in Recibos.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ctry>" & clavepais.ToString & "</Ctry>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(direccion_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        ' The second address line is the postcode, one space, then the town.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(cod_postal_usr.ToString & " " & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PstlAdr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Dbtr>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DbtrAcct>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        ' The debtor IBAN is CLAVEPAIS, the two check digits and CUENTAIBAN. For example, "ES",
        ' "05" and a 20-character CUENTAIBAN give 24 characters.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<IBAN>" & clavepais.ToString & codcontrol1.ToString & cuentaiban.ToString & "</IBAN>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DbtrAcct>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<RmtInf>")
        ' The four descriptions are joined with spaces and trimmed, then followed by the month
        ' name of the picked day in upper case and its four-digit year. For example, "CUOTA" with
        ' three empty descriptions gives "CUOTA CON FECHA DE " followed by the month and year. The
        ' month name follows the current culture.
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ustrd>" & System.Security.SecurityElement.Escape(Trim(Replace(desc_recibo1.ToString, "Ñ", "N") & " " & Replace(desc_recibo2.ToString, "Ñ", "N") & " " & Replace(desc_recibo3.ToString, "Ñ", "N") & " " & Replace(desc_recibo4.ToString, "Ñ", "N")) + " CON FECHA DE " & UCase(GetMonthName(DateTimePicker1.Value.Date.ToString("MM"))) & " DEL " & DateTimePicker1.Value.Date.ToString("yyyy")) & "</Ustrd>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</RmtInf>")
        archivo.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</DrctDbtTxInf>")
    End Sub


    ''' <summary>
    ''' Writes the same transaction element as Recibos_Bucle, built the same way from the same
    ''' shared fields, but into archivo_extranjeros. Here Ctry and the IBAN carry the subscriber's
    ''' own non-'ES' country code.
    ''' </summary>
    Private Sub Recibos_Bucle_extranjeros()

        mandato = letras_emp.ToString & cod_usr & "                       "

        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<DrctDbtTxInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PmtId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<InstrId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</InstrId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<EndToEndId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</EndToEndId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PmtId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<InstdAmt Ccy=" & Chr(34) & "EUR" & Chr(34) & ">" & Replace(importe_rec.ToString("###0.00"), ",", ".") & "</InstdAmt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DrctDbtTx>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<MndtRltdInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<MndtId>" & mandato & "</MndtId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DtOfSgntr>2009-10-31</DtOfSgntr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AmdmntInd>false</AmdmntInd>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</MndtRltdInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DrctDbtTx>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DbtrAgt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<FinInstnId>")
        If Not swift1 = " " Then
            archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<BIC>" & swift1.ToString & "</BIC>")
        End If
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</FinInstnId>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DbtrAgt>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Dbtr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Nm>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(apellidos_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u") & "," & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</Nm>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<PstlAdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ctry>" & clavepais.ToString & "</Ctry>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(direccion_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<AdrLine>" & System.Security.SecurityElement.Escape(cod_postal_usr.ToString & " " & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion_usr.ToString, "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U"), "Ü", "U"), "ñ", "n"), "í", "i"), "á", "a"), "é", "e"), "ó", "o"), "ú", "u")) & "</AdrLine>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</PstlAdr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Dbtr>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<DbtrAcct>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<IBAN>" & clavepais.ToString & codcontrol1.ToString & cuentaiban.ToString & "</IBAN>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</Id>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</DbtrAcct>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<RmtInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "<Ustrd>" & System.Security.SecurityElement.Escape(Trim(Replace(desc_recibo1.ToString, "Ñ", "N") & " " & Replace(desc_recibo2.ToString, "Ñ", "N") & " " & Replace(desc_recibo3.ToString, "Ñ", "N") & " " & Replace(desc_recibo4.ToString, "Ñ", "N")) + " CON FECHA DE " & UCase(GetMonthName(DateTimePicker1.Value.Date.ToString("MM"))) & " DEL " & DateTimePicker1.Value.Date.ToString("yyyy")) & "</Ustrd>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</RmtInf>")
        archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</DrctDbtTxInf>")
    End Sub

    ''' <summary>
    ''' Shows one message per subscriber found and clears nombre_fichero. The value returned is the
    ''' last message built by this call, or "" when none is found.
    ''' </summary>
    Public Function Consultar_errores_bancos() As String
        ' Cleared first, so an "ERROR" left by an earlier run cannot stop this one before the
        ' subscriber check.
        mensaje = ""
        Dim conexion As New Oracle.DataAccess.Client.OracleConnection(Accesos.oradb)
        conexion.ConnectionString = Accesos.oradb
        conexion.Open()
        Dim comando As OracleCommand
        ' Finds subscribers that have a receipt with CODDEVOLUCION 99 on the day in this
        ' installation and whose first four IBAN characters match no row in BANCOS. The LEFT JOIN
        ' keeps them with a null B.BANCO, and a null CUENTAIBAN also ends up here.
        Dim consulta As String = "SELECT A.CODINSTALACION, A.CODIGO CODIGO, A.CUENTAIBAN , B.BANCO, B.SWIFT " & _
                                 "FROM ABONADOS A " & _
                                 "LEFT JOIN BANCOS B ON (SUBSTR(A.CUENTAIBAN,0,4)=B.CODBANCO) " & _
                                 "WHERE (A.CODINSTALACION, A.CODIGO) IN " & _
                                 "(SELECT CODINSTALACION, CODIGO FROM RECIBOS WHERE FECHA = :fecha AND CODDEVOLUCION = 99 AND CODINSTALACION = :codinstalacion) AND B.BANCO IS NULL"
        comando = New OracleCommand(consulta, conexion)
        comando.CommandType = CommandType.Text
        comando.BindByName = True
        ' Unlike the other date queries, the string is compared with FECHA directly, so its
        ' conversion to a date is left to the Oracle session.
        comando.Parameters.Add(New OracleParameter("fecha", fecha_formato))
        comando.Parameters.Add(New OracleParameter("codinstalacion", gnINSTALACION))
        Dim leer_temp As OracleDataReader
        leer_temp = comando.ExecuteReader
        Try
            While leer_temp.Read()

                ' Each subscriber found shows its own message and sets mensaje, which makes
                ' btn_Generar_Click stop before any file is created.
                If Not IsDBNull(leer_temp("CODIGO")) Then
                    mensaje = "LA PERSONA CON CÓDIGO " & leer_temp("CODIGO") & " TIENE UN ERROR EN SU CUENTA"
                    MsgBox(mensaje)
                    ' Emptying the file name means the user must type it again before the next
                    ' try.
                    nombre_fichero.Clear()
                End If

            End While
        Catch ex As Exception

            MsgBox("ERROR")

        End Try
        conexion.Close()
        Return mensaje
    End Function

    ''' <summary>
    ''' Runs a whole generation: date strings, company and account, totals, the check for unknown
    ''' banks, then the main file, then the optional foreign file. Each step reads fields that
    ''' earlier steps filled, so they cannot be reordered freely.
    ''' </summary>
    Private Sub btn_Generar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Generar.Click

        ' The name is checked first because it is used to build both output paths.
        If nombre_fichero.Text = "" Then
            MsgBox("EL ARCHIVO DEBE TENER UN NOMBRE")
            Exit Sub
        End If

        ' All date strings are derived from the picker's date part, one for each query and XML
        ' field that needs it.
        fecha_formato = DateTimePicker1.Value.Date.ToString("dd/MM/yyyy")
        fechasolo_normal = DateTimePicker1.Value.Date.ToString("ddMMyyyy")
        fechasolo = DateTimePicker1.Value.Date.ToString("yyyyMMdd")
        fecha_cobro = DateTimePicker1.Value.Date.ToString("yyyy-MM-dd")
        fecha_actual = Date.Today().ToString("yyyy-MM-ddTHH:mm:ss")
        fecha_sin_hora = Date.Today().ToString("yyyy-MM-dd")

        Accesos.leer_config()
        ' These four calls fill the company, account and totals fields that every later step
        ' reads.
        Consultar_Empresa(empresa, gnINSTALACION)
        Consultar_Banco(empresa, gnINSTALACION)
        Suma(empresa, gnINSTALACION)
        Suma_Extranjeros(empresa, gnINSTALACION)
        'No permitimos generar si el total es 0.
        If suma_total = 0 Or contar = 0 Then
            MsgBox("ERROR AL GENERAR EL FICHERO")
            Exit Sub
        End If
        ' Runs after the totals and before any file is created, so a reported subscriber leaves no
        ' output file.
        Consultar_errores_bancos()
        If Not mensaje = "" Then
            Exit Sub
        End If

        ' The header must come first. Recibos appends to the stream Cabecera opens.
        Cabecera()
        Recibos(empresa, gnINSTALACION)
        ' A receipt that failed in Recibos has set mensaje: the file is closed unfinished and no
        ' success is shown.
        If Not mensaje = "" Then
            archivo.Close()
            Exit Sub
        End If

        ' Closes PmtInf and the two outer elements that Cabecera left open.
        archivo.WriteLine(Chr(9) & Chr(9) & "</PmtInf>")
        archivo.WriteLine(Chr(9) & "</CstmrDrctDbtInitn>")
        archivo.WriteLine("</Document>")
        archivo.Close()

        ' The foreign file is written when either its count or its sum is non-zero.
        If Not suma_total2 = 0 Or Not contar2 = 0 Then

            Cabecera_Extranjeros()
            Recibos_Extranjeros(empresa, gnINSTALACION)
            ' At this point the main file is already complete on disk. Only the foreign file is
            ' left unfinished.
            If Not mensaje = "" Then
                archivo_extranjeros.Close()
                Exit Sub
            End If

            archivo_extranjeros.WriteLine(Chr(9) & Chr(9) & "</PmtInf>")
            archivo_extranjeros.WriteLine(Chr(9) & "</CstmrDrctDbtInitn>")
            archivo_extranjeros.WriteLine("</Document>")
            archivo_extranjeros.Close()

        End If

        MsgBox("Fichero Creado")

    End Sub
    ''' <summary>
    ''' Installations are loaded before companies, because Empresas filters by the current
    ''' gnINSTALACION.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        llenarCentrosDeportivos()
        Empresas()

    End Sub

    ''' <summary>
    ''' Fills centroComboBox with the installations linked to LogIn.gnCODUSUARIO in
    ''' USUARIOSINSTALACIONES. NOMBRE is shown, and CODINSTALACION is kept as the value.
    ''' </summary>
    Public Sub llenarCentrosDeportivos()
        Dim sqlConsulta1 As String
        Dim sqlConsulta2 As String
        Dim tablaCentros As DataTable

        sqlConsulta1 = "SELECT CODINSTALACION FROM USUARIOSINSTALACIONES WHERE CODUSUARIO=" & LogIn.gnCODUSUARIO
        sqlConsulta2 = "SELECT CODINSTALACION, NOMBRE FROM INSTALACIONES WHERE CODINSTALACION IN (" & sqlConsulta1 & ")"

        tablaCentros = LogIn.ConsultaSQL(sqlConsulta2)

        ' Because the source is a DataTable, SelectedItem is a DataRowView, which the selection
        ' handler depends on. Assigning DataSource can itself raise SelectedIndexChanged.
        centroComboBox.DataSource = tablaCentros
        centroComboBox.DisplayMember = "NOMBRE"
        centroComboBox.ValueMember = "CODINSTALACION"
    End Sub

    ''' <summary>
    ''' Refills comboEmpresas with the companies of the current gnINSTALACION, limited to
    ''' installations linked to the logged-in user. It is called again every time the installation
    ''' changes.
    ''' </summary>
    Public Sub Empresas()
        Dim sqlConsulta1 As String
        Dim sqlConsulta2 As String
        Dim tablaEmpresas As DataTable

        sqlConsulta1 = "SELECT CODINSTALACION FROM USUARIOSINSTALACIONES WHERE CODUSUARIO=" & LogIn.gnCODUSUARIO
        sqlConsulta2 = "SELECT CODEMPRESA, NOMBRE FROM EMPRESAS WHERE CODINSTALACION IN (" & sqlConsulta1 & ") AND CODINSTALACION=" & gnINSTALACION

        tablaEmpresas = LogIn.ConsultaSQL(sqlConsulta2)


        comboEmpresas.DataSource = tablaEmpresas
        comboEmpresas.DisplayMember = "NOMBRE"
        comboEmpresas.ValueMember = "CODEMPRESA"
    End Sub

    ''' <summary>
    ''' Takes the installation from the selected row only while no text is highlighted in the
    ''' combo's edit box, then reloads the company list for it.
    ''' </summary>
    Private Sub centroComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles centroComboBox.SelectedIndexChanged
        If String.IsNullOrEmpty(centroComboBox.SelectedText) Then
            ' The value is read as text and parsed, so a CODINSTALACION that is not an integer
            ' throws here.
            gnINSTALACION = Int32.Parse(DirectCast(centroComboBox.SelectedItem, DataRowView)("CODINSTALACION").ToString)
        End If
        Debug.WriteLine(gnINSTALACION)
        Empresas()
    End Sub
    ''' <summary>
    ''' Stores the chosen company code in empresa, which every query of the next generation run
    ''' binds.
    ''' </summary>
    Private Sub comboEmpresas_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboEmpresas.SelectedIndexChanged
        If String.IsNullOrEmpty(comboEmpresas.SelectedText) Then
            empresa = Int32.Parse(DirectCast(comboEmpresas.SelectedItem, DataRowView)("CODEMPRESA").ToString)
        End If
        Debug.WriteLine(empresa)
    End Sub

End Class
