' Stand-in for Oracle.DataAccess.Client, Oracle's Windows-only client for an Oracle server, which
' these machines cannot have. It holds only the members that SEPA calls and hands each call on to
' PostgreSQL through Npgsql; oracle.sql beside this file gives the database what the program's
' Oracle SQL needs and PostgreSQL lacks.
Imports System.Data
Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes

Namespace Oracle.DataAccess.Client

    Public Class OracleConnection
        Friend ReadOnly Inner As New NpgsqlConnection()

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OracleCommand
        Friend ReadOnly Inner As NpgsqlCommand

        Public Sub New(commandText As String, connection As OracleConnection)
            Inner = New NpgsqlCommand(commandText, connection.Inner)
            Parameters = New OracleParameterCollection(Inner.Parameters)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        ' Npgsql always matches the :name placeholders by name.
        Public Property BindByName As Boolean

        Public ReadOnly Property Parameters As OracleParameterCollection

        Public Function ExecuteReader() As OracleDataReader
            Return New OracleDataReader(Inner.ExecuteReader())
        End Function
    End Class

    Public Class OracleParameter
        Friend ReadOnly Inner As NpgsqlParameter

        ' The value goes to the server as untyped text, so that the server converts it to the type
        ' of the column it meets, as Oracle converts bound text.
        Public Sub New(parameterName As String, value As Object)
            Inner = New NpgsqlParameter(parameterName, NpgsqlDbType.Unknown) With {
                .Value = Convert.ToString(value, CultureInfo.InvariantCulture)}
        End Sub
    End Class

    Public Class OracleParameterCollection
        Private ReadOnly inner As NpgsqlParameterCollection

        Friend Sub New(inner As NpgsqlParameterCollection)
            Me.inner = inner
        End Sub

        Public Function Add(parameter As OracleParameter) As OracleParameter
            inner.Add(parameter.Inner)
            Return parameter
        End Function

        Public Function Add(parameterName As String, value As Object) As OracleParameter
            Return Add(New OracleParameter(parameterName, value))
        End Function
    End Class

    Public Class OracleDataReader
        Private ReadOnly inner As NpgsqlDataReader

        Friend Sub New(inner As NpgsqlDataReader)
            Me.inner = inner
        End Sub

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return inner.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(columnName As String) As Object
            Get
                Return inner(columnName)
            End Get
        End Property
    End Class

    Public Class OracleDataAdapter
        Private ReadOnly inner As NpgsqlDataAdapter

        Public Sub New(selectCommand As OracleCommand)
            inner = New NpgsqlDataAdapter(selectCommand.Inner)
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Dim rows As Integer = inner.Fill(dataTable)
            ' Oracle names unquoted columns in upper case, PostgreSQL in lower case.
            For Each column As DataColumn In dataTable.Columns
                column.ColumnName = column.ColumnName.ToUpperInvariant()
            Next
            Return rows
        End Function
    End Class
End Namespace
