''' <summary>
''' Drives the LogIn form through the default instance that My.Forms keeps, so each test closes it
''' and the next use gets a new one. A valid login hides LogIn and opens Form1, whose centre box
''' lists the user's centres and whose company box follows the chosen centre. An empty name, a wrong
''' password and a user without access each leave LogIn open with a message, and the last two share
''' one text. The Enter test shows LogIn modally while a 300 ms timer waits until LogIn is active,
''' or up to 20 ticks, then focuses the name box, sends Enter twice while recording the focused
''' control, and closes the form.
''' </summary>
Public Class LogInTests
    Public Sub Right_name_in_any_case_opens_Form1_with_the_users_centres_and_their_companies()
        WithForm1(
            Sub(form)
                Check(Not Global.SEPA.My.Forms.LogIn.Visible, "LogIn hidden")
                Same("CENTRO DEPORTIVO NORTE|PISCINA MUNICIPAL SUR", Names(form.centroComboBox), "centres")
                Same("GESTIÓN DEPORTIVA NORTE S.L.|ESCUELA DE NATACIÓN NORTE", Names(form.comboEmpresas), "companies")
                form.centroComboBox.SelectedIndex = 1
                Same("PISCINAS DEL SUR S.A.", Names(form.comboEmpresas), "companies of the second centre")
            End Sub)
    End Sub

    Public Sub Empty_name_asks_for_name_and_password()
        Dim login = LogInAs("", "sepa")
        Same("Nombre y contraseña necesarios", login.statusLabel.Text, "message")
        Check(login.Visible, "LogIn still shown")
        login.Close()
    End Sub

    Public Sub Wrong_password_or_a_user_without_access_is_refused()
        For Each user In {({"admin", "otra"}), ({"consulta", "sepa"})}
            Dim login = LogInAs(user(0), user(1))
            Same("Nombre o contraseña incorrecto", login.statusLabel.Text, "message for " & user(0))
            Check(login.Visible, "LogIn still shown")
            login.Close()
        Next
    End Sub

    Public Sub Enter_moves_to_the_next_box()
        Dim login = Global.SEPA.My.Forms.LogIn
        Dim focus As New List(Of String)
        Dim ticks = 0, steps = 0
        Dim typist As New Timer With {.Interval = 300}
        AddHandler typist.Tick,
            Sub()
                ticks += 1
                If Form.ActiveForm IsNot login AndAlso ticks < 20 Then Return
                If steps = 0 Then login.userTextBox.Focus() Else focus.Add(login.ActiveControl.Name)
                steps += 1
                If steps < 3 Then SendKeys.Send("{ENTER}") Else login.Close()
            End Sub
        typist.Start()
        login.ShowDialog()
        typist.Dispose()
        login.Dispose()
        Same("passTextBox|acptButton", String.Join("|", focus), "focus after each Enter")
    End Sub

    Private Shared Function Names(list As ComboBox) As String
        Return String.Join("|", list.Items.Cast(Of Object)().Select(Function(item) list.GetItemText(item)))
    End Function
End Class
