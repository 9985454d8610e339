' Stand-in for SQL Server and its OLE DB provider (a server that can't be had here): the OleDb
' classes and members that the sync library calls, handing each statement on to SQLite through
' Mono.Data.Sqlite. "Data Source" in the connection string names the SQLite file; a file that does
' not exist is refused on Open, as a server refuses an unknown database. Only the T-SQL forms that
' the library sends and SQLite lacks are rewritten (see SqlDialect).
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        VarChar = 200
    End Enum

    Public Class OleDbConnection
        Private ReadOnly _connectionString As String
        Private _sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(_sqlite Is Nothing, ConnectionState.Closed, _sqlite.State)
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return _sqlite
            End Get
        End Property

        Public Sub Open()
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = _connectionString}
            Dim file As String = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")
            If Not IO.File.Exists(file) Then Throw New InvalidOperationException("Cannot open database """ & file & """ requested by the login. The login failed.")
            _sqlite = New SqliteConnection("Data Source=" & file & ";BinaryGUID=False")
            _sqlite.Open()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    ''' <summary>A transaction as the library hands it to a command; statements run on their own.</summary>
    Public Class OleDbTransaction
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        ''' <summary>The statement as SQLite takes it, with the parameters bound in their order.</summary>
        Friend Function ToSqlite() As SqliteCommand
            Dim command As SqliteCommand = Connection.Sqlite.CreateCommand()
            command.CommandText = SqlDialect.ToSqlite(CommandText)
            For Each p As OleDbParameter In Parameters
                Dim value As Object = If(p.Value, DBNull.Value)
                If TypeOf value Is TimeSpan Then value = New Date(1900, 1, 1).Add(CType(value, TimeSpan))
                Dim bound As New SqliteParameter() With {.Value = value}
                If Not String.IsNullOrEmpty(p.ParameterName) AndAlso command.CommandText.Contains(p.ParameterName) Then bound.ParameterName = p.ParameterName
                command.Parameters.Add(bound)
            Next
            Return command
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String = ""
        Public Property OleDbType As OleDbType
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
            ParameterName = name
            OleDbType = dataType
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Implements IEnumerable
        Private ReadOnly _list As New List(Of OleDbParameter)

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
            _list.Add(value)
            Return value
        End Function

        Public Sub Clear()
            _list.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly _command As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            _command = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using command As SqliteCommand = _command.ToSqlite()
                Return New SqliteDataAdapter(command).Fill(dataTable)
            End Using
        End Function
    End Class
End Namespace
