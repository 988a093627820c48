' Writes records about a saved AutoCAD drawing and selected block references into database tables
' each time the drawing finishes saving. Initialize sets the log path and runs the load command,
' which opens the connection and hooks DocumentActivated so each newly active document gets a
' SaveComplete handler. DocSaved reconnects if needed and optionally inserts one T_DWG row. It
' then unlocks all locked layers, inserts one row per matching block into T_AEND and T_SCHK with
' their attributes, and relocks the same layers. Errors are gathered through MessageAdd and shown
' together once the save handling ends.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


Public Class cMain
    Implements IExtensionApplication

    ''' <summary>
    ''' These names are not used by the SQL text below, which spells out T_DWG, T_AEND and T_SCHK
    ''' literally.
    ''' </summary>
    Public Const TableName_DWG As String = "T_DWG"
    Public Const TableName_SCHRIFTKOPF As String = "T_SCHK"
    Public Const TableName_AENDERUNG As String = "T_AEND"

    ''' <summary>
    ''' Connection wrapper used by every save. It is replaced on each load and set to Nothing when a
    ''' reconnect in DocSaved fails, which makes that save log that the database is not connected.
    ''' </summary>
    Private db As ishdb
    ''' <summary>
    ''' Initialize sets this to Log.txt in the add-in directory. It is shared so that ishdb can
    ''' write to the same file through cMain.log.
    ''' </summary>
    Private Shared logfile As String = ""

    ''' <summary>
    ''' Holds the 14-digit timestamp of the last handled save. DocChanged clears it, so the first
    ''' save after switching documents is never treated as a repeat.
    ''' </summary>
    Private Shared LastSave As String = ""

    'Initialize your add-in
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' The log path must exist before AttSaveDBload runs, because that method logs on its first
        ' line.
        logfile = My.Application.Info.DirectoryPath & "\Log.txt"

        ' Runs the same setup as the AttSaveDBLoad command, so saves are tracked without the user
        ' typing anything.
        AttSaveDBload()
    End Sub

    Public Shared Sub log(logstr As String)
        ' Each call opens, appends one line to and closes the file.
        File.AppendAllText(logfile, logstr + Environment.NewLine)
    End Sub

    'Terminate your add-in
    Public Sub Terminate() Implements IExtensionApplication.Terminate
        myfinalize()
    End Sub

    Public Sub myfinalize()
    End Sub

    ''' <summary>
    ''' Handles DocumentActivated by moving save tracking to whichever document is now active.
    ''' </summary>
    Public Sub DocChanged(sender As Object, e As DocumentCollectionEventArgs)
        Try
            Dim adoc As Document = Core.Application.DocumentManager.MdiActiveDocument
            LastSave = ""
            If Not adoc Is Nothing Then
                ' Removing before adding keeps a document that is activated many times from
                ' holding the handler twice, which would write every row twice per save.
                RemoveHandler adoc.Database.SaveComplete, AddressOf DocSaved
                AddHandler adoc.Database.SaveComplete, AddressOf DocSaved
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Can also be run from the command line to reconnect. Any previous connection is closed before
    ''' it is replaced.
    ''' </summary>
    <CommandMethod("AttSaveDBLoad")>
    Public Sub AttSaveDBload()
        Try
            log("Start Load")
            If Not db Is Nothing Then db.CloseConnection()
            db = New ishdb(My.Settings.us_Connectionstring)
            db.OpenConnection()
            Dim adoc As Document = Core.Application.DocumentManager.MdiActiveDocument
            ' The remove-then-add pattern makes repeated loads leave exactly one subscription.
            RemoveHandler Core.Application.DocumentManager.DocumentActivated, AddressOf DocChanged
            AddHandler Core.Application.DocumentManager.DocumentActivated, AddressOf DocChanged
            ' The document that is already active at load time is hooked directly, instead of
            ' waiting for an activation event.
            If Not adoc Is Nothing Then
                RemoveHandler adoc.Database.SaveComplete, AddressOf DocSaved
                AddHandler adoc.Database.SaveComplete, AddressOf DocSaved
            End If
            log("End Load")
        Catch ex As Exception
            Call MessageAdd("Fehler beim laden von ObteVan", "cMain-->Load", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
            log("Fehler beim laden von ObteVan" + Environment.NewLine + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the configuration dialog, then tests My.Settings.us_Connectionstring with a separate
    ''' ishdb. It reloads even when the test fails, so a bad string only yields a message box.
    ''' </summary>
    <CommandMethod("AttSaveDBConf")>
    Public Sub AttSaveDBConfig()
        Try
            Dim config As New FConfig
            config.ShowDialog()
            Dim tmpdb As New ishdb(My.Settings.us_Connectionstring)
            ' TestConnection returns String.Empty on success and the full exception text
            ' otherwise.
            Dim ExMsg As String = tmpdb.TestConnection()
            If Not ExMsg = String.Empty Then
                MsgBox("Connectionstring nicht korrekt" & Environment.NewLine & ExMsg)
            End If
            AttSaveDBload()
        Catch ex As Exception
            Call MessageAdd("Fehler bei Konfiguration", "cMain-->Load", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Handles SaveComplete. MessageCount is captured first so that the check at the end only
    ''' concerns messages raised during this save.
    ''' </summary>
    Public Sub DocSaved(sender As Object, e As DatabaseIOEventArgs)
        Dim MessageCount As Integer = MessagesLastID(MsgTypes.Debug Or MsgTypes.Err)

        ' Saves made while PUBLISH runs are skipped. The whole uppercased CMDNAMES value must
        ' equal PUBLISH, so it must be the only active command name.
        If Not Core.Application.GetSystemVariable("CMDNAMES").ToString.ToUpper = "PUBLISH" Then
            ' Two SaveComplete events in the same second give the same 14-digit stamp, so the
            ' second one is dropped.
            If Not Now.ToString("yyyyMMddHHmmss") = LastSave Then
                LastSave = Now.ToString("yyyyMMddHHmmss")
                log("Saved - " & LastSave)
                ' Reconnects when the connection is missing or dropped. OpenConnection reports
                ' failure by returning False, not by throwing; then db is cleared and the save is
                ' logged as not connected.
                If db Is Nothing OrElse (db.state <> Data.ConnectionState.Open) Then
                    db = New ishdb(My.Settings.us_Connectionstring)
                    If db.OpenConnection() Then
                        log("DB-Connected")
                    Else
                        db = Nothing
                    End If
                End If
                ' Declared outside the Try so that the Catch can dispose whichever of the two was
                ' created.
                Dim ta As Transaction = Nothing
                Dim doclock As DocumentLock = Nothing
                Try
                    If Not db Is Nothing Then
                        ' sender is the Database that was saved, and GetDocument maps it back to
                        ' its document, which need not be the active one.
                        Dim acaddoc As Document = Core.Application.DocumentManager.GetDocument(sender)
                        ta = acaddoc.Database.TransactionManager.StartTransaction()
                        ' The layer records are opened for write from an event handler, not from a
                        ' command, so the document is locked first.
                        doclock = acaddoc.LockDocument
                        ' One stamp is shared by every row of this save, so T_DWG, T_AEND and
                        ' T_SCHK rows of the same save carry the same DATETIME value.
                        Dim savetime As String = Now.ToString("yyyyMMddHHmmss")

                        If My.Settings.us_SaveTDwg Then
                            Call Save_DwgTable(db, acaddoc, "SAVED", savetime)
                        End If

                        ' The returned names are exactly the layers relocked below. Layers that
                        ' were unlocked beforehand stay unlocked.
                        Dim lockedLayers As System.Collections.Specialized.StringCollection = UnLockLayers(acaddoc, ta)

                        Call Save_AenderungTable(ta, db, acaddoc, "SAVED", savetime)
                        Call Save_SchriftkopfTable(ta, db, acaddoc, "SAVED", savetime)

                        ReLockLayers(acaddoc, ta, lockedLayers)
                        ta.Dispose()
                        doclock.Dispose()
                    Else
                        log("DB nicht verbunden")
                    End If
                Catch ex As Exception
                    Call MessageAdd("Fehler beim Event: Gespeichert", "cMain-->DocSaved", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
                    If Not ta Is Nothing Then ta.Dispose()
                    If Not doclock Is Nothing Then doclock.Dispose()
                    log("Fehler beim speichern " + ex.ToString)
                End Try
            End If
        End If

        ' Runs for every SaveComplete event, including skipped PUBLISH and same-second ones, using
        ' the ID captured on entry.
        If MessagesErrOccured(MessageCount) Then MessagesShow(MessageCount, MsgTypes.Debug Or MsgTypes.Err, Nothing, False, False, False)

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal. For example, Plan 'A'
    ''' becomes Plan ''A''.
    ''' </summary>
    Private Shared Function SqlStr(value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Inserts one row with the file name, full path, action, Windows user, machine name and
    ''' timestamp. Errors are reported and swallowed, so DocSaved still goes on to the block tables.
    ''' </summary>
    Public Sub Save_DwgTable(db As ishdb, acaddoc As Document, Optional ActionStr As String = "", Optional savetime As String = "")
        Try

            Dim sql As String = "          INSERT INTO T_DWG"
            sql &= " ("
            sql &= "   DWG_Name, DWG_FullFileName, DWG_FUNC, DWG_USER, DWG_COMP, DWG_DATETIME"
            sql &= " )"
            sql &= " VALUES "
            sql &= " ("
            sql &= "   '" & SqlStr(Path.GetFileName(acaddoc.Name)) & "',"
            sql &= "   '" & SqlStr(acaddoc.Name) & "',"
            sql &= "   '" & SqlStr(Trim(ActionStr)) & "',"
            sql &= "   '" & SqlStr(My.User.Name) & "',"
            sql &= "   '" & SqlStr(My.Computer.Name) & "',"
            sql &= "   '" & SqlStr(savetime) & "'"
            sql &= " )"
            db.RunNonQuery(sql)

        Catch ex As Exception
            Call MessageAdd("Fehler beim schreiben der Zeichnungstabelle", "cMain-->Save_DwgTable", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
            log("Fehler beim schreiben der DWG-tabelle--" & ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Every reference of the configured block on layouts becomes one row. The fixed columns are
    ''' followed by one AEND_ATT_&lt;tag&gt; column for each attribute whose column exists, so
    ''' adding a column to T_AEND is enough to start storing that tag.
    ''' </summary>
    Public Sub Save_AenderungTable(ta As Transaction, db As ishdb, acaddoc As Document, Optional ActionStr As String = "", Optional savetime As String = "")
        Try
            Dim objIdsaendblock As ObjectIdCollection = getDBObjIDCol_ByBlockNamesLayoutsOnly(acaddoc, My.Settings.us_Aenderungsblock, "*")

            ' Only the column schema is used. Fill still sets the columns when the table has no
            ' rows. If RunQuery returns Nothing, reading Columns throws and the Catch ends this
            ' table's work.
            Dim dtexamp As DataTable = db.RunQuery("SELECT TOP(1) * from T_AEND")
            ' StringDictionary keys are case-insensitive, so a tag "rev" matches the column
            ' AEND_ATT_REV.
            Dim fieldnames As New Specialized.StringDictionary
            For Each col As DataColumn In dtexamp.Columns
                fieldnames.Add(col.ColumnName, col.ColumnName)
            Next

            If Not objIdsaendblock Is Nothing AndAlso objIdsaendblock.Count > 0 Then
                For Each objIdsaendbl As ObjectId In objIdsaendblock

                    Dim insert As BlockReference = ta.GetObject(objIdsaendbl, OpenMode.ForRead)
                    Dim SQLHead As String = "AEND_Name, AEND_FullFileName, AEND_Layout, AEND_LayoutNum, AEND_BlName, AEND_FUNC, AEND_USER, AEND_COMP, AEND_DATETIME, "
                    Dim SQLValues As String = ""
                    SQLValues &= " '" & SqlStr(Path.GetFileName(acaddoc.Name)) & "',"
                    SQLValues &= " '" & SqlStr(acaddoc.Name) & "',"
                    ' The reference's owner is a layout block record, and the layout name and tab
                    ' order are taken from it.
                    Dim btr As BlockTableRecord = DirectCast(ta.GetObject(insert.OwnerId, OpenMode.ForRead), BlockTableRecord)

                    Dim myLayout As Layout = ta.GetObject(btr.LayoutId, OpenMode.ForRead)
                    SQLValues &= " '" & SqlStr(myLayout.LayoutName) & "',"
                    ' TabOrder is numeric, so it goes in unquoted.
                    SQLValues &= " " & myLayout.TabOrder & ","
                    SQLValues &= " '" & SqlStr(insert.Name) & "',"
                    SQLValues &= " '" & SqlStr(Trim(ActionStr)) & "',"
                    SQLValues &= " '" & SqlStr(My.User.Name) & "',"
                    SQLValues &= " '" & SqlStr(My.Computer.Name) & "',"
                    SQLValues &= " '" & SqlStr(savetime) & "',"

                    'Das hinzufügen der Attribute
                    Dim atClt As AttributeCollection = insert.AttributeCollection
                    For Each atId As ObjectId In atClt
                        Dim acAttRef As AttributeReference = ta.GetObject(atId, OpenMode.ForRead)

                        ' For example, a tag of INDEX gives AEND_ATT_INDEX, which is only used if
                        ' T_AEND has that column.
                        Dim comparestr As String = "AEND_ATT_" & acAttRef.Tag
                        If fieldnames.ContainsKey(comparestr) Then
                            ' The trailing comma means only an exact column name counts as already
                            ' added, so the first attribute with a given tag supplies the value.
                            If InStr(SQLHead, comparestr & ",") < 1 Then
                                SQLHead = SQLHead & " " & comparestr & ", "
                                SQLValues = SQLValues & " '" & SqlStr(Trim(acAttRef.TextString)) & "', "
                            End If
                        End If

                    Next
                    ' Every piece appended ends with a comma, so one trailing comma is removed.
                    ' With no matching attributes, this removes the comma after AEND_DATETIME and
                    ' its value.
                    If Right(Trim(SQLHead), 1) = "," Then
                        SQLHead = Left(Trim(SQLHead), Len(Trim(SQLHead)) - 1)
                    End If
                    If Right(Trim(SQLValues), 1) = "," Then
                        SQLValues = Left(Trim(SQLValues), Len(Trim(SQLValues)) - 1)
                    End If

                    ' The column and value lists grow in step, so the counts match. A failing row
                    ' is retried inside RunNonQuery, and the loop then carries on with the next
                    ' block.
                    Dim sql As String = "INSERT INTO T_AEND (" & SQLHead & ") VALUES (" & SQLValues & ")"
                    db.RunNonQuery(sql)
                Next
            Else
                ' Only this table logs when no block is found. Save_SchriftkopfTable stays silent
                ' in that case.
                log("Keine Änderungsblöcke")
            End If
        Catch ex As Exception
            Call MessageAdd("Fehler beim schreiben der Anderungstabelle", "cMain-->Save_AenderungTable", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
            log("Fehler beim schreiben der Änderungstabelle--" & ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as Save_AenderungTable, using the title-block name setting, table T_SCHK
    ''' and SCHK_ATT_&lt;tag&gt; attribute columns.
    ''' </summary>
    Public Sub Save_SchriftkopfTable(ta As Transaction, db As ishdb, acaddoc As Document, Optional ActionStr As String = "", Optional savetime As String = "")
        Try
            Dim objIdsschkblock As ObjectIdCollection = getDBObjIDCol_ByBlockNamesLayoutsOnly(acaddoc, My.Settings.us_Schriftblockname, "*")
            Dim dtexamp As DataTable = db.RunQuery("SELECT TOP(1) * from T_SCHK")
            Dim fieldnames As New Specialized.StringDictionary
            For Each col As DataColumn In dtexamp.Columns
                fieldnames.Add(col.ColumnName, col.ColumnName)
            Next

            If Not objIdsschkblock Is Nothing AndAlso objIdsschkblock.Count > 0 Then
                For Each objIdsschkbl As ObjectId In objIdsschkblock
                    Dim insert As BlockReference = ta.GetObject(objIdsschkbl, OpenMode.ForRead)
                    Dim SQLHead As String = "SCHK_Name, SCHK_FullFileName, SCHK_Layout, SCHK_LayoutNum, SCHK_BlName, SCHK_FUNC, SCHK_USER, SCHK_COMP, SCHK_DATETIME, "
                    Dim SQLValues As String = ""
                    SQLValues &= " '" & SqlStr(Path.GetFileName(acaddoc.Name)) & "',"
                    SQLValues &= " '" & SqlStr(acaddoc.Name) & "',"

                    Dim btr As BlockTableRecord = DirectCast(ta.GetObject(insert.OwnerId, OpenMode.ForRead), BlockTableRecord)

                    Dim myLayout As Layout = ta.GetObject(btr.LayoutId, OpenMode.ForRead)
                    SQLValues &= " '" & SqlStr(myLayout.LayoutName) & "',"
                    SQLValues &= " " & myLayout.TabOrder & ","
                    SQLValues &= " '" & SqlStr(insert.Name) & "',"

                    SQLValues &= " '" & SqlStr(Trim(ActionStr)) & "',"
                    SQLValues &= " '" & SqlStr(My.User.Name) & "',"
                    SQLValues &= " '" & SqlStr(My.Computer.Name) & "',"
                    SQLValues &= " '" & SqlStr(savetime) & "',"
                    'Das hinzufügen der Attribute

                    Dim atClt As AttributeCollection = insert.AttributeCollection
                    For Each atId As ObjectId In atClt
                        Dim acAttRef As AttributeReference = ta.GetObject(atId, OpenMode.ForRead)

                        Dim comparestr As String = "SCHK_ATT_" & acAttRef.Tag
                        If fieldnames.ContainsKey(comparestr) Then
                            If InStr(SQLHead, comparestr & ",") < 1 Then
                                SQLHead = SQLHead & " " & comparestr & ", "
                                SQLValues = SQLValues & " '" & SqlStr(Trim(acAttRef.TextString)) & "', "
                            End If
                        End If

                    Next
                    If Right(Trim(SQLHead), 1) = "," Then
                        SQLHead = Left(Trim(SQLHead), Len(Trim(SQLHead)) - 1)
                    End If
                    If Right(Trim(SQLValues), 1) = "," Then
                        SQLValues = Left(Trim(SQLValues), Len(Trim(SQLValues)) - 1)
                    End If
                    Dim sql As String = "INSERT INTO T_SCHK (" & SQLHead & ") VALUES (" & SQLValues & ")"
                    db.RunNonQuery(sql)

                Next

            End If

        Catch ex As Exception
            Call MessageAdd("Fehler beim schreiben der Schriftkopftabelle", "cMain-->Save_SchriftkopfTable", ex, MsgTypes.Debug Or MsgTypes.Err, False, Nothing)
            log("Fehler beim schreiben der Schriftkopftabelle--" & ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a one-row select of the column gives back a table. RunQueryNonDebug turns
    ''' a missing column into Nothing, so the result is False. The Catch leaves the default False.
    ''' </summary>
    Private Function FieldExists(db As ishdb, tablename As String, fieldname As String) As Boolean
        Try
            Dim dt As DataTable = db.RunQueryNonDebug("select TOP(1)" & fieldname & " from " & tablename)
            If dt Is Nothing Then
                FieldExists = False
                Exit Function
            End If

            FieldExists = True
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Opens the layer table and every record for write. It clears each lock and returns the
    ''' affected names in layer-table order.
    ''' </summary>
    Public Function UnLockLayers(doc As Document, ta As Transaction) As Specialized.StringCollection
        Dim lt As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
        UnLockLayers = New Specialized.StringCollection

        For Each item As ObjectId In lt
            Dim ltr As LayerTableRecord = ta.GetObject(item, OpenMode.ForWrite)
            If ltr.IsLocked Then
                ltr.IsLocked = False
                UnLockLayers.Add(ltr.Name)
            End If
        Next


    End Function

    ''' <summary>
    ''' Relocks layers by name. StringCollection.Contains compares with case, and names not in the
    ''' list are left untouched.
    ''' </summary>
    Public Sub ReLockLayers(doc As Document, ta As Transaction, LockedLayers As Specialized.StringCollection)
        Dim lt As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
        For Each item As ObjectId In lt
            Dim ltr As LayerTableRecord = ta.GetObject(item, OpenMode.ForWrite)
            If LockedLayers.Contains(ltr.Name) Then
                ltr.IsLocked = True
            End If
        Next

    End Sub


End Class
