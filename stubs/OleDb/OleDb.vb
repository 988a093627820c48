' OleDb stand-in: Mono's System.Data.OleDb only throws, and OLE DB providers are Windows DLLs. These
' classes, with only the members that ishdb calls, stand for the SQL Server that ObteVan's SQL is
' written for and hand on to SQLite (Mono.Data.Sqlite). ObteVan.vbproj compiles them in off Windows.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    ''' <summary>"Data Source" names the SQLite file; Provider and the other keys are ignored.</summary>
    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub New(Optional connectionString As String = "")
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, Sqlite.State)
            End Get
        End Property

        ''' <summary>A file that does not exist is refused, as an unknown database is; none is created.</summary>
        Public Sub Open()
            Dim keys As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim file As String = If(keys.ContainsKey("Data Source"), CStr(keys("Data Source")), "")
            If Not IO.File.Exists(file) Then
                Throw New InvalidOperationException("Cannot open database """ & file & """: no such database.")
            End If
            Sqlite = New SqliteConnection("Data Source=" & file)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly CommandText As String
        Private ReadOnly Connection As OleDbConnection

        ''' <summary>SQL Server's "SELECT TOP(n) …" runs as SQLite's "SELECT … LIMIT n".</summary>
        Public Sub New(sql As String, connection As OleDbConnection)
            CommandText = Regex.Replace(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Me.Connection = connection
        End Sub

        Friend Function ToSqlite() As SqliteCommand
            Return New SqliteCommand(CommandText, Connection.Sqlite)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Command As OleDbCommand

        Public Sub New(command As OleDbCommand)
            Me.Command = command
        End Sub

        ''' <summary>The table gets its columns even when no row comes back.</summary>
        Public Function Fill(table As DataTable) As Integer
            Return New SqliteDataAdapter(Command.ToSqlite()).Fill(table)
        End Function
    End Class
End Namespace
