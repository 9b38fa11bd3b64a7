Imports System.Windows.Forms
Imports Oracle.DataAccess.Client


''' <summary>
''' Login form that checks a user name and password against the USUARIOS table and opens Form1 when
''' they match. On load it calls leer_config before any login can run. On accept, acceptButton_Click
''' calls consultarUsuario, which runs a bound-parameter query. A match stores the user's CODUSUARIO
''' and shows Form1 modally. Enter in either text box moves focus as Tab would.
''' </summary>
Public Class LogIn


    ''' <summary>
    ''' Set only when a login query returns a row, so a failed attempt leaves any earlier value in
    ''' place.
    ''' </summary>
    Public gnCODUSUARIO As Integer
    Public gnGRUPOTEC As Boolean
    Public gnGRUPOSALA As Boolean
    Public gnGRUPOAGUA As Boolean
    Public gnGRUPOACTDIR As Boolean


    'Llamada al evento al pulsar el botón aceptar
    Private Sub acceptButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles acptButton.Click
        userTextBox.Enabled = False
        passTextBox.Enabled = False
        statusLabel.Text = vbNullString

        ' Only the user name is checked here, so an empty password still reaches the query.
        If userTextBox.Text = vbNullString Then
            statusLabel.Text = "Nombre y contraseña necesarios"
        Else
            statusLabel.Text = "Cargando"

            Dim dtUsuario As DataTable
            dtUsuario = consultarUsuario(userTextBox.Text, passTextBox.Text)

            If dtUsuario.Rows.Count > 0 Then
                Dim f As New Form1
                Me.Visible = False
                ' ShowDialog blocks until Form1 closes, and only then is the login form closed.
                f.ShowDialog()
                Close()
            Else
                statusLabel.Text = "Nombre o contraseña incorrecto"
            End If
        End If
        ' Runs on every path, so the fields are re-enabled after an empty name or a failed match.
        userTextBox.Enabled = True
        passTextBox.Enabled = True

    End Sub


    'metodo para hacer consultas
    ''' <summary>
    ''' 'metodo para hacer consultas.
    ''' </summary>
    ''' <param name="consulta">consulta a realizar</param>
    Function ConsultaSQL(ByRef consulta As String) As DataTable
        ' Any failure jumps to error1, which closes the connection, reports the error and returns
        ' Nothing, so callers must handle a Nothing result.
        On Error GoTo error1
        Dim conn As New OracleConnection(oradb)
        conn.Open()
        Debug.WriteLine(consulta)
        Dim dt As New DataTable
        Dim da As OracleDataAdapter
        Dim cmd As OracleCommand
        cmd = New OracleCommand(consulta, conn)
        da = New OracleDataAdapter(cmd)
        da.Fill(dt)
        conn.Close()
        Return dt

error1:
        If Not conn Is Nothing Then conn.Close()
        controlErrores(Err)
        Return Nothing
    End Function


    ''' <summary>
    ''' Método de control de errores.
    ''' </summary>
    ''' <param name="tipoError">tipo de error a controlar</param>
    Public Sub controlErrores(ByVal tipoError As Object)
        ' Case Else is the only branch, so every error value ends up in a message box.
        Select Case tipoError
            Case Else
                MsgBox(tipoError)
        End Select
    End Sub


    Private Function consultarUsuario(ByRef nombre As String, ByRef contraseña As String) As DataTable
        Dim consulta As String
        consulta = "SELECT CODUSUARIO, USUARIO, PASSWORD " & _
                    "FROM USUARIOS " & _
                    "WHERE ACCESO IN (1,3,9) AND CODINSTALACION=:instalacion AND USUARIO=:usuario AND PASSWORD=:pass"
        Debug.WriteLine(consulta)

        Dim rs As New DataTable
        Dim conn As New OracleConnection(oradb)
        Dim cmd As New OracleCommand(consulta, conn)
        ' Matches the parameters by name rather than by the order they were added.
        cmd.BindByName = True
        cmd.Parameters.Add("instalacion", CStr(gnINSTALACION))
        ' The user name is upper-cased, but the password is passed exactly as typed.
        cmd.Parameters.Add("usuario", nombre.ToUpper)
        cmd.Parameters.Add("pass", contraseña)
        Dim da As New OracleDataAdapter(cmd)
        conn.Open()
        da.Fill(rs)
        conn.Close()
        ' Column 0 is CODUSUARIO, and only the first row is used.
        If rs.Rows.Count > 0 Then gnCODUSUARIO = Integer.Parse(rs.Rows(0).Item(0).ToString)
        Return rs
    End Function


    'Llamada al evento al pulsar ENTER
    Private Sub userTextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles userTextBox.KeyPress
        Form_KeyPress(e.KeyChar)
    End Sub

    Private Sub Form_KeyPress(ByVal KeyAscii As String)
        Select Case KeyAscii
            ' KeyChar arrives here as a String, and Enter compares equal to vbCr.
            Case Is = vbCr
                SendKeys.Send("{TAB}")
        End Select
    End Sub


    'Llamada al evento al pulsar ENTER
    Private Sub passTextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles passTextBox.KeyPress
        Form_KeyPress(e.KeyChar)
    End Sub


    Private Sub LogIn_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        leer_config()

    End Sub

    Private Sub userLabel_Click(sender As System.Object, e As System.EventArgs) Handles userLabel.Click

    End Sub

    Private Sub passLabel_Click(sender As System.Object, e As System.EventArgs) Handles passLabel.Click

    End Sub
End Class
