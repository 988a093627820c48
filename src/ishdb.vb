' Wraps one OleDb connection built from a connection string and runs SQL through it. The query
' methods open the connection on demand and return a filled DataTable, or Nothing for blank SQL, a
' failed open or any error. RunNonQuery retries a failing statement and logs before and after
' through cMain.log. OpenConnection and TestConnection report failure through their return values
' rather than by throwing.
Imports System.Data.OleDb
Imports System.Threading
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Public Class ishdb
    ''' <summary>
    ''' Created in the constructor, so the members that read State directly rely on it not being
    ''' Nothing.
    ''' </summary>
    Private pConnection As OleDbConnection
    Private pConnstr As String
    Public Function RunQuery(SQL As String) As DataTable
        Try
            ' Because OrElse short-circuits, OpenConnection is only attempted when the connection
            ' is not already open.
            If pConnection.State = ConnectionState.Open OrElse OpenConnection() Then
                If SQL.Trim.Length > 0 Then
                    Dim tmpcommand As New OleDbCommand(SQL, pConnection)
                    Dim datatable As New DataTable
                    Dim sqlDA As New OleDbDataAdapter(tmpcommand)
                    sqlDA.Fill(datatable)
                    RunQuery = datatable
                Else
                    RunQuery = Nothing
                End If
            Else
                RunQuery = Nothing
            End If
        Catch ex As Exception
            RunQuery = Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Behaves the same as RunQuery. DebuggerHidden keeps the debugger out of it, which suits probe
    ''' queries such as FieldExists that may fail.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()>
    Public Function RunQueryNonDebug(SQL As String) As DataTable
        Try
            If pConnection.State = ConnectionState.Open OrElse OpenConnection() Then
                If SQL.Trim.Length > 0 Then
                    Dim tmpcommand As New OleDbCommand(SQL, pConnection)
                    Dim datatable As New DataTable
                    Dim sqlDA As New OleDbDataAdapter(tmpcommand)
                    sqlDA.Fill(datatable)
                    RunQueryNonDebug = datatable
                Else
                    RunQueryNonDebug = Nothing
                End If
            Else
                RunQueryNonDebug = Nothing
            End If
        Catch ex As Exception
            RunQueryNonDebug = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The result is preset to True, and only an exception from creating or opening the connection
    ''' turns it into False.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        OpenConnection = True
        Try
            If pConnection Is Nothing Then
                pConnection = New OleDbConnection(pConnstr)
            End If
            If Not pConnection.State = ConnectionState.Open Then
                pConnection.Open()
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens and then closes the shared connection, so a caller that had it open finds it closed
    ''' afterwards.
    ''' </summary>
    Public Function TestConnection() As String
        Try
            If pConnection Is Nothing Then
                pConnection = New OleDbConnection(pConnstr)
            End If
            If Not pConnection.State = ConnectionState.Open Then
                pConnection.Open()
            End If
            pConnection.Close()
            TestConnection = ""
        Catch ex As Exception
            TestConnection = ex.ToString
        End Try
    End Function

    Public Sub CloseConnection()
        Try
            If pConnection.State = ConnectionState.Open Then
                pConnection.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property state As ConnectionState
        Get
            state = pConnection.State
        End Get
    End Property

    ''' <summary>
    ''' The result of OpenConnection is ignored. If opening fails, every ExecuteNonQuery throws and
    ''' the retry loop runs out.
    ''' </summary>
    Public Sub RunNonQuery(sql As String)
        If Not pConnection.State = ConnectionState.Open Then
            OpenConnection()
        End If

        Dim tmpcommand As New OleDbCommand(sql, pConnection)
        cMain.log("Start: " & sql)
        ' Five attempts are made 500 ms apart, so a statement that always fails costs about 2.5 s.
        ' MessageAdd is then called once and the method returns without throwing.
        Dim trys As Integer = 5

        Dim success As Boolean = False
        While trys > 0 AndAlso Not success

            Try
                tmpcommand.ExecuteNonQuery()
                success = True
            Catch ex As Exception
                trys -= 1
                If trys = 0 Then
                    Call MessageAdd("Fehler beim schreiben der Tabelle", "RunNonQuery", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
                End If
                Thread.Sleep(500)
            End Try

        End While
        cMain.log("Ende: " & sql)
    End Sub

    ''' <summary>
    ''' Only builds the connection object. Nothing is opened until a query or OpenConnection runs.
    ''' </summary>
    Public Sub New(Connstr As String)
        Call cMain.log(pConnstr)
        pConnstr = Connstr
        pConnection = New OleDbConnection()
        pConnection.ConnectionString = pConnstr
    End Sub

    ''' <summary>
    ''' Builds a Jet 4.0 OLEDB connection string with the given .mdb path as the data source.
    ''' </summary>
    Public Function GetMDBConnstr(mdbName As String) As String
        GetMDBConnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mdbName

    End Function

End Class
