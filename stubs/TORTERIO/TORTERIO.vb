' TORTERIO replacement: a small working replacement for the maker's TORTERIO libraries, which can't be
' had here. It holds only the members that ObteVan calls, written from those calls.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIO.TORTERIOTools
    ''' <summary>
    ''' Keeps the add-in's messages, each with a rising id, and shows them on the console, which
    ''' stands for AutoCAD's command line.
    ''' </summary>
    Public Module TORTERIOMessaging
        <Flags>
        Public Enum MsgTypes
            Debug = 1
            Err = 2
        End Enum

        Private Class Message
            Public Id As Integer
            Public Text As String
            Public Source As String
            Public Ex As Exception
            Public Types As MsgTypes
        End Class

        Private ReadOnly Messages As New List(Of Message)

        Public Sub MessageAdd(text As String, source As String, ex As Exception, types As MsgTypes, show As Boolean, owner As Object)
            Messages.Add(New Message With {.Id = Messages.Count + 1, .Text = text, .Source = source, .Ex = ex, .Types = types})
            If show Then MessagesShow(Messages.Count - 1, types, owner)
        End Sub

        ''' <summary>The id of the last message of one of these types; 0 when there is none.</summary>
        Public Function MessagesLastID(types As MsgTypes) As Integer
            Dim last = Messages.LastOrDefault(Function(m) (m.Types And types) <> 0)
            Return If(last Is Nothing, 0, last.Id)
        End Function

        ''' <summary>True when an Err message came after the message with this id.</summary>
        Public Function MessagesErrOccured(id As Integer) As Boolean
            Return Messages.Any(Function(m) m.Id > id AndAlso (m.Types And MsgTypes.Err) <> 0)
        End Function

        ''' <summary>
        ''' Shows the messages of these types that came after the message with this id. The flags that
        ''' ObteVan passes after the owner change nothing here.
        ''' </summary>
        Public Sub MessagesShow(id As Integer, types As MsgTypes, owner As Object, ParamArray flags() As Boolean)
            For Each m In Messages.Where(Function(x) x.Id > id AndAlso (x.Types And types) <> 0)
                Console.WriteLine(m.Source & ": " & m.Text & If(m.Ex Is Nothing, "", " - " & m.Ex.Message))
            Next
        End Sub
    End Module
End Namespace

Namespace TORTERIO.TORTERIOAcadConn
    Public Module TORTERIOAcTools
        ''' <summary>
        ''' The ids of the block references on the drawing's paper-space layouts (never Model) whose
        ''' layout name matches layoutNames and whose block name matches blockNames.
        ''' </summary>
        Public Function getDBObjIDCol_ByBlockNamesLayoutsOnly(doc As Document, blockNames As String, layoutNames As String) As ObjectIdCollection
            getDBObjIDCol_ByBlockNamesLayoutsOnly = New ObjectIdCollection
            Using ta = doc.Database.TransactionManager.StartTransaction()
                For Each lay In doc.Database.Layouts.Where(Function(l) l.TabOrder > 0 AndAlso Matches(l.LayoutName, layoutNames))
                    For Each id As ObjectId In DirectCast(ta.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                        Dim ref = TryCast(ta.GetObject(id, OpenMode.ForRead), BlockReference)
                        If ref IsNot Nothing AndAlso Matches(ref.Name, blockNames) Then getDBObjIDCol_ByBlockNamesLayoutsOnly.Add(id)
                    Next
                Next
            End Using
        End Function

        ''' <summary>An AutoCAD-style wildcard list: patterns separated by commas, with * and ?; case is ignored.</summary>
        Private Function Matches(name As String, patterns As String) As Boolean
            Return patterns.Split(","c).Any(Function(p) name.ToUpper Like p.ToUpper)
        End Function
    End Module
End Namespace
