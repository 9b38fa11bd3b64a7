''' <summary>
''' Plays the user's part in the dialogs that the program opens while a test runs: it presses OK
''' on each message box, keeping its text, and chooses Folder in the folder dialog.
''' </summary>
Module Ui
    Public ReadOnly Shown As New List(Of String)
    Public Folder As String
    Private ReadOnly answerer As New Timer With {.Interval = 50}

    Sub StartAnswering()
        AddHandler answerer.Tick, AddressOf Answer
        answerer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().ToList()
            Select Case dialog.GetType().Name
                Case "MessageBoxForm"
                    Shown.Add(CStr(dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)))
                Case "DialogForm"
                    Dim tree = dialog.Controls.OfType(Of TreeView)().Single()
                    tree.GetType().GetProperty("SelectedPath").SetValue(tree, Folder)
                Case Else
                    Continue For
            End Select
            dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
        Next
    End Sub

    ''' <summary>Shows LogIn, types the name and password and presses Aceptar.</summary>
    Function LogInAs(user As String, password As String) As LogIn
        Dim login = Global.SEPA.My.Forms.LogIn
        login.Show()
        login.userTextBox.Text = user
        login.passTextBox.Text = password
        login.acptButton.PerformClick()
        Return login
    End Function

    ''' <summary>Logs in as the sample user and runs body on the Form1 that LogIn opens.</summary>
    Sub WithForm1(body As Action(Of Form1))
        Dim failure As Exception = Nothing
        Dim form As Form1 = Nothing
        Dim waiter As New Timer With {.Interval = 50}
        AddHandler waiter.Tick,
            Sub()
                form = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                If form Is Nothing Then Return
                waiter.Stop()
                Try
                    body(form)
                Catch ex As Exception
                    failure = ex
                End Try
                form.Close()
            End Sub
        waiter.Start()
        LogInAs("admin", "sepa")
        waiter.Dispose()
        ' Mono fails when it finalizes an undisposed form at exit.
        form?.Dispose()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Fills the file name, folder and date and presses Generar.</summary>
    Function Generar(form As Form1, name As String, folder As String, day As Date) As List(Of String)
        form.nombre_fichero.Text = name
        form.ruta.Text = folder
        form.DateTimePicker1.Value = day
        Shown.Clear()
        form.btn_Generar.PerformClick()
        Return New List(Of String)(Shown)
    End Function

    Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "sepa-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(path)
        Return path
    End Function
End Module
