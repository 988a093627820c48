Imports System.IO
Imports System.Reflection
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Xunit

''' <summary>Load, the two commands, unload and the database helper.</summary>
Public Class CommandTests
    ''' <summary>
    ''' One paper-space layout with one AENDERUNG reference, which the AEND* pattern that Configure
    ''' sets matches, so a handled save gives one T_AEND row.
    ''' </summary>
    Private ReadOnly Drawing As String() = {"LAYOUT;Blatt1", "INSERT;Blatt1;AENDERUNG;REV=A"}

    ''' <summary>
    ''' Runs ATTSAVEDBCONF while a timer on the dialog's message loop reads what the dialog shows, types
    ''' into it, clears "T_DWG schreiben" and clicks Speichern, and closes each message box. Gives what
    ''' the dialog showed, then the texts of the message boxes.
    ''' </summary>
    Private Function RunConfigDialog(connectionString As String) As List(Of String)
        RunConfigDialog = New List(Of String)
        ' The lambda adds through this alias, so every entry made on a tick lands in the list the
        ' function returns.
        Dim seen = RunConfigDialog
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    ' ToList copies first, since closing a form changes OpenForms while the loop
                    ' runs; forms that are not visible are passed over.
                    For Each form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList()
                        If TypeOf form Is FConfig Then
                            Dim saveTDwg = DirectCast(form.Controls("chk_SaveTDwg"), CheckBox)
                            seen.Add(String.Join("|", form.Text, form.Controls("txt_Connectionstring").Text, form.Controls("txt_Aenderungsblock").Text, form.Controls("txt_Schriftkopfblock").Text, saveTDwg.Checked))
                            form.Controls("txt_Connectionstring").Text = connectionString
                            form.Controls("txt_Aenderungsblock").Text = "AEND*"
                            form.Controls("txt_Schriftkopfblock").Text = "SCHRIFTKOPF"
                            saveTDwg.Checked = False
                            ' After Speichern the dialog is expected not to show again: the first
                            ' test expects one record in all, and the bad-string test expects one
                            ' record plus one message box.
                            DirectCast(form.Controls("cmdSave"), Button).PerformClick()
                        Else
                            ' Any other visible form is taken as a message box; its private
                            ' msgbox_text field is read by reflection before the form is closed.
                            seen.Add(form.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form))
                            form.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            Addin.AttSaveDBConfig()
        End Using
    End Function

    <Fact>
    Public Sub ConfigDialogShowsAndPersistsTheSettingsAndTheNextSaveUsesThem()
        Dim oldDb = NewDatabase()
        Configure(oldDb)
        ' ALT differs from what Configure sets, so the record shows whether the dialog displays
        ' the stored value.
        Settings.us_Aenderungsblock = "ALT"
        Dim doc = Start(Drawing)
        Dim dbFile = NewDatabase()

        Assert.Equal({"Konfiguration|Provider=SQLOLEDB;Data Source=" & oldDb & "|ALT|SCHRIFTKOPF|True"}, RunConfigDialog("Provider=SQLOLEDB;Data Source=" & dbFile))
        ' Reload rereads the persisted settings, so these asserts pass only if Speichern saved the
        ' typed values.
        Settings.Reload()
        Assert.Equal({"Provider=SQLOLEDB;Data Source=" & dbFile, "AEND*", "SCHRIFTKOPF", "False"}, {Settings.us_Connectionstring, Settings.us_Aenderungsblock, Settings.us_Schriftblockname, Settings.us_SaveTDwg.ToString})
        ' The cleared checkbox means no T_DWG row, but the revision row still goes to the database
        ' typed into the dialog.
        doc.Database.Save("QSAVE")
        Assert.Equal(0, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_AEND").Rows.Count)
    End Sub

    <Fact>
    Public Sub ConfigDialogReportsABadConnectionString()
        Configure(NewDatabase())
        Start(Drawing)
        ' No file of that name exists, so OleDbConnection.Open throws; the second entry must be
        ' the message box that reports it.
        Dim seen = RunConfigDialog("Provider=SQLOLEDB;Data Source=" & Path.GetTempPath() & "missing.db")
        Assert.Equal(2, seen.Count)
        Assert.StartsWith("Connectionstring nicht korrekt", seen(1))
    End Sub

    <Fact>
    Public Sub ReloadConnectsWithTheCurrentSettings()
        Configure(NewDatabase())
        Dim doc = Start(Drawing)
        Dim dbFile = NewDatabase()
        Configure(dbFile)
        ' Settings point to dbFile only after Initialize, so rows landing there show that
        ' AttSaveDBload connected anew with the current settings.
        Addin.AttSaveDBload()
        doc.Database.Save("QSAVE")
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_DWG").Rows.Count)
        Assert.Equal(1, Query(dbFile, "SELECT * FROM T_AEND").Rows.Count)
    End Sub

    <Fact>
    Public Sub LoadWithABadConnectionStringGoesOnAndTheFirstSaveLogsItAsNotConnected()
        Configure("")
        ' The log file is shared by every run; logStart skips what came before, and the pattern
        ' wants a 14-digit timestamp after Saved.
        Dim logStart = If(File.Exists(LogFile), File.ReadAllText(LogFile).Length, 0)
        Start(Drawing).Database.Save("QSAVE")
        Assert.Matches("Start Load\s+End Load\s+Saved - \d{14}\s+DB nicht verbunden", File.ReadAllText(LogFile).Substring(logStart))
        Addin.Terminate()
    End Sub

    <Fact>
    Public Sub IshdbGivesNothingOrTheErrorTextOnFailureAndGivesUpAfterItsTries()
        Dim dbFile = NewDatabase()
        Configure(dbFile)
        Start(Drawing)
        Dim db As New ishdb(Settings.us_Connectionstring)
        Assert.Null(db.RunQuery(" "))
        Assert.Null(db.RunQuery("SELECT * FROM T_MISSING"))
        ' TOP(1) is rewritten to LIMIT 1, and Fill gives T_AEND's 10 columns though no save has
        ' written a row yet.
        Assert.Equal(10, db.RunQuery("SELECT TOP(1) * FROM T_AEND").Columns.Count)
        Dim lastErr = MessagesLastID(MsgTypes.Err)
        db.RunNonQuery("INSERT INTO T_MISSING VALUES (1)")
        ' A failing RunNonQuery must add exactly one Err message, so the last Err id rises by one.
        Assert.Equal(lastErr + 1, MessagesLastID(MsgTypes.Err))
        Assert.Equal("", db.TestConnection())
        Assert.Equal("", New ishdb(db.GetMDBConnstr(dbFile)).TestConnection())
        ' An empty result means the connection opened; an empty connection string has no Data
        ' Source and gives an error text.
        Assert.NotEqual("", New ishdb("").TestConnection())
    End Sub
End Class
