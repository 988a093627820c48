Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

''' <summary>What a save of the active drawing writes.</summary>
Public Class SaveTests
    ''' <summary>
    ''' Model holds references too, and the tests expect them left out; Blatt1's revision block has
    ''' a TEXT attribute with no column, and Blatt2 holds both block kinds.
    ''' </summary>
    Private ReadOnly Drawing As String() = {
        "LAYER;Rahmen;LOCKED", "LAYER;Text",
        "LAYOUT;Blatt1", "LAYOUT;Blatt2",
        "INSERT;Model;AENDERUNG;REV=0", "INSERT;Model;SCHRIFTKOPF;TITEL=Modell",
        "INSERT;Blatt1;AENDERUNG;REVDATE=2026-01-05;REV=A;TEXT=ohne Spalte",
        "INSERT;Blatt2;AENDERUNG;REV=B",
        "INSERT;Blatt2;SCHRIFTKOPF;TITEL=Halle 3;ZEICHNER=mk"}

    <Fact>
    Public Sub SaveWritesTDwgRowOnlyWhenSwitchedOn()
        Dim dbFile = NewDatabase()
        Configure(dbFile)
        Dim doc = Start(Drawing)
        doc.Database.Save("QSAVE")

        Dim row = Query(dbFile, "SELECT * FROM T_DWG").Rows.Cast(Of DataRow).Single()
        ' Document.Name is the full path that Open made with GetFullPath; DWG_Name keeps only the
        ' file name.
        Assert.Equal(Path.GetFileName(doc.Name), row("DWG_Name"))
        Assert.Equal(doc.Name, row("DWG_FullFileName"))
        Assert.Equal("SAVED", row("DWG_FUNC"))
        Assert.Equal(Environment.MachineName, row("DWG_COMP"))
        ' The timestamp must be exactly 14 digits, with nothing around them.
        Assert.Matches("^\d{14}$", row("DWG_DATETIME"))

        Settings.us_SaveTDwg = False
        ' Setting MdiActiveDocument raises DocumentActivated; after it the next save of the same
        ' drawing is expected to be handled, adding 2 more T_AEND rows for 4 in all.
        Core.Application.DocumentManager.MdiActiveDocument = doc
        doc.Database.Save("QSAVE")
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
        Assert.Equal(4, Query(dbFile, "SELECT * FROM T_AEND").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveWritesRevisionBlocksOfPaperSpaceLayouts()
        ' The extra column gives REVDATE a place; TEXT still has none, and the rows must be
        ' written anyway.
        Dim dbFile = NewDatabase("ALTER TABLE T_AEND ADD AEND_ATT_REVDATE VARCHAR(20);")
        Configure(dbFile)
        Start(Drawing).Database.Save("QSAVE")

        Dim rows = Query(dbFile, "SELECT * FROM T_AEND ORDER BY AEND_LayoutNum").Rows
        Assert.Equal(2, rows.Count)
        ' Layout numbers follow tab order, Blatt1 1 and Blatt2 2; Model's AENDERUNG reference is
        ' not among the two rows.
        Assert.Equal({"Blatt1", "1", "AENDERUNG", "A", "2026-01-05"}, {rows(0)("AEND_Layout"), rows(0)("AEND_LayoutNum").ToString, rows(0)("AEND_BlName"), rows(0)("AEND_ATT_REV"), rows(0)("AEND_ATT_REVDATE")})
        ' Blatt2's block has no REVDATE, so its column holds a null, which ToString turns into an
        ' empty string.
        Assert.Equal({"Blatt2", "2", "B", ""}, {rows(1)("AEND_Layout"), rows(1)("AEND_LayoutNum").ToString, rows(1)("AEND_ATT_REV"), rows(1)("AEND_ATT_REVDATE").ToString})
        ' Revision rows take the same timestamp as the save's T_DWG row.
        Assert.Equal(Query(dbFile, "SELECT DWG_DATETIME FROM T_DWG").Rows(0)(0), rows(0)("AEND_DATETIME"))
    End Sub

    <Fact>
    Public Sub SaveWritesTitleBlocksOfPaperSpaceLayouts()
        Dim dbFile = NewDatabase()
        Configure(dbFile)
        Start(Drawing).Database.Save("QSAVE")

        ' Only Blatt2's title block: the Model one is left out, and SCHK_FUNC reads SAVED as
        ' DWG_FUNC does.
        Dim row = Query(dbFile, "SELECT * FROM T_SCHK").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Blatt2", "2", "SCHRIFTKOPF", "Halle 3", "SAVED"}, {row("SCHK_Layout"), row("SCHK_LayoutNum").ToString, row("SCHK_BlName"), row("SCHK_ATT_TITEL"), row("SCHK_FUNC")})
    End Sub

    <Fact>
    Public Sub SaveKeepsLockedLayersLockedAndNoOthers()
        Configure(NewDatabase())
        Dim doc = Start(Drawing)
        doc.Database.Save("QSAVE")

        Using ta = doc.Database.TransactionManager.StartTransaction()
            ' Enumerating the layer table gives ObjectIds, each opened to its record to map layer
            ' name to lock state.
            Dim locked = DirectCast(ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable).Cast(Of ObjectId).
                Select(Function(id) DirectCast(ta.GetObject(id, OpenMode.ForRead), LayerTableRecord)).ToDictionary(Function(l) l.Name, Function(l) l.IsLocked)
            ' Rahmen was locked in the drawing and must still be locked after the save; Text must
            ' still be unlocked.
            Assert.True(locked("Rahmen"))
            Assert.False(locked("Text"))
        End Using
    End Sub

    <Fact>
    Public Sub SkipsPublishAndRepeatedSecondButNotAnotherDrawing()
        Dim dbFile = NewDatabase()
        Configure(dbFile)
        Dim doc = Start(Drawing)
        ' A save run as PUBLISH, which CMDNAMES reports during SaveComplete, is expected to write
        ' nothing.
        doc.Database.Save("PUBLISH")
        Assert.Equal(0, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
        doc.Database.Save("QSAVE")
        doc.Database.Save("QSAVE")
        ' Start waited for a fresh second, so both QSAVEs are expected to fall in one second and
        ' only the first counts; Open makes a new file name, so its save still writes.
        Open(Drawing).Database.Save("QSAVE")
        Assert.Equal(2, Query(dbFile, "SELECT DISTINCT DWG_Name FROM T_DWG").Rows.Count)
        Assert.Equal(2, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
    End Sub

    <Fact>
    Public Sub DatabaseErrorIsShownOnceAndLoggedWhileTheSaveGoesOn()
        Dim dbFile = NewDatabase("DROP TABLE T_AEND;")
        Configure(dbFile)
        Dim doc = Start(Drawing)
        Dim output = Shown(Sub() doc.Database.Save("QSAVE"))

        ' Without T_AEND the revision write fails, yet T_DWG and T_SCHK still get their rows; the
        ' error shows on one console line and reaches the log.
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_SCHK").Rows.Count)
        Assert.Single(output.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries), Function(l) l.Contains("Save_AenderungTable"))
        Assert.Contains("Fehler beim schreiben der Änderungstabelle", File.ReadAllText(LogFile))
    End Sub
End Class
