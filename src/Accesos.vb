''' <summary>
''' Database connection string and the centre whose users may log in, read from the program's
''' settings by leer_config.
''' </summary>
Module Accesos
    Public oradb As String
    Public gnINSTALACION As Integer

    Public Sub leer_config()
        oradb = My.Settings.oradb
        gnINSTALACION = My.Settings.INSTALACION
    End Sub
End Module
