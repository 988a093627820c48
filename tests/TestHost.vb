Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Mono.Data.Sqlite
Imports ObteVan.My

''' <summary>Joins cMain as the stand-in host does, on drawings and SQLite databases made for each test.</summary>
Module TestHost
    Public ReadOnly Settings As MySettings = MySettings.Default
    Private ReadOnly AddinDir As String = Path.GetDirectoryName(GetType(cMain).Assembly.Location)
    Public ReadOnly LogFile As String = Path.Combine(AddinDir, "Log.txt")
    Public Addin As cMain

    ''' <summary>A database file made from src/schema.sql, then changed by extraSql.</summary>
    Function NewDatabase(Optional extraSql As String = "") As String
        Dim dbFile = Path.GetTempFileName()
        Query(dbFile, File.ReadAllText(Path.Combine(AddinDir, "schema.sql")) & extraSql)
        Return dbFile
    End Function

    Function Query(dbFile As String, sql As String) As DataTable
        Query = New DataTable
        Using connection As New SqliteConnection("Data Source=" & dbFile)
            connection.Open()
            Call New SqliteDataAdapter(sql, connection).Fill(Query)
        End Using
    End Function

    Sub Configure(dbFile As String)
        Settings.us_Connectionstring = "Provider=SQLOLEDB;Data Source=" & dbFile
        Settings.us_Aenderungsblock = "AEND*"
        Settings.us_Schriftblockname = "SCHRIFTKOPF"
        Settings.us_SaveTDwg = True
    End Sub

    ''' <summary>
    ''' As the host starts: a fresh document manager, the drawing (its lines) opened, the add-in loaded.
    ''' Then it waits for the next second, as a save in the second of the last handled one is skipped.
    ''' </summary>
    Function Start(ParamArray drawing() As String) As Document
        Core.Application.DocumentManager = New DocumentCollection
        Start = Open(drawing)
        Addin = New cMain
        Addin.Initialize()
        Dim second = Now.Second
        Do While Now.Second = second
            Threading.Thread.Sleep(10)
        Loop
    End Function

    Function Open(ParamArray drawing() As String) As Document
        Dim drawingFile = Path.GetTempFileName()
        File.WriteAllLines(drawingFile, drawing)
        Return Core.Application.DocumentManager.Open(drawingFile)
    End Function

    ''' <summary>What the action writes on the console, which stands for AutoCAD's command line.</summary>
    Function Shown(action As Action) As String
        Dim writer As New StringWriter, console = System.Console.Out
        System.Console.SetOut(writer)
        Try
            action()
        Finally
            System.Console.SetOut(console)
        End Try
        Return writer.ToString
    End Function
End Module
