Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Mono.Data.Sqlite
Imports ObteVan.My

''' <summary>Joins cMain as the stand-in host does, on drawings and SQLite databases made for each test.</summary>
Module TestHost
    Public ReadOnly Settings As MySettings = MySettings.Default
    Private ReadOnly AddinDir As String = Path.GetDirectoryName(GetType(cMain).Assembly.Location)
    Public ReadOnly LogFile As String = Path.Combine(AddinDir, "Log.txt")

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

    Sub Configure(dbFile As String, Optional saveTDwg As Boolean = True)
        Settings.us_Connectionstring = "Provider=SQLOLEDB;Data Source=" & dbFile
        Settings.us_Aenderungsblock = "AEND*"
        Settings.us_Schriftblockname = "SCHRIFTKOPF"
        Settings.us_SaveTDwg = saveTDwg
    End Sub

    ''' <summary>A fresh document manager, the add-in loaded, then the drawing (its lines) opened and activated.</summary>
    Function Start(ParamArray drawing() As String) As Document
        Core.Application.DocumentManager = New DocumentCollection
        Call New cMain().Initialize()
        Return Open(drawing)
    End Function

    Function Open(ParamArray drawing() As String) As Document
        Dim drawingFile = Path.GetTempFileName()
        File.WriteAllLines(drawingFile, drawing)
        Return Core.Application.DocumentManager.Open(drawingFile)
    End Function
End Module
