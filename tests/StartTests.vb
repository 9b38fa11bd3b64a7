''' <summary>
''' Runs the program's entry point, which shows LogIn and returns only after LogIn closes. A 50 ms
''' timer waits for LogIn to be visible, records its title and background image, and closes it so
''' the call returns for the checks.
''' </summary>
Public Class StartTests
    Public Sub Start_shows_LogIn()
        Dim title As String = Nothing, background As Drawing.Image = Nothing
        Dim waiter As New Timer With {.Interval = 50}
        AddHandler waiter.Tick,
            Sub()
                Dim login = Application.OpenForms.OfType(Of LogIn)().FirstOrDefault()
                If login Is Nothing OrElse Not login.Visible Then Return
                waiter.Stop()
                title = login.Text
                background = login.BackgroundImage
                login.Close()
            End Sub
        waiter.Start()
        GetType(LogIn).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        waiter.Dispose()
        Same("GENERAROR FICHEROS SEPA", title, "title")
        Check(background IsNot Nothing, "the background image")
    End Sub
End Class
