' AutoCAD stand-in: a plain, in-memory stand-in for the few parts of AutoCAD's .NET API that ObteVan,
' the TORTERIO replacement and the stand-in host (stubs/AcadHost) use. It is not AutoCAD: a drawing is
' read from a small text file (see the README), and saving it only raises SaveComplete.

Namespace Autodesk.AutoCAD.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Registers a method as a command that the user types by its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared DocumentManager As New DocumentCollection
            ''' <summary>The command that is running, while Database.Save runs.</summary>
            Friend Shared CommandNames As String = ""

            ''' <summary>The stand-in knows one system variable, CMDNAMES.</summary>
            Public Shared Function GetSystemVariable(name As String) As Object
                Return If(name.ToUpper = "CMDNAMES", CommandNames, Nothing)
            End Function
        End Class
    End Namespace

    Public Class DocumentCollection
        Public Event DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
        Private active As Document
        Private ReadOnly opened As New List(Of Document)

        ''' <summary>Setting it activates that drawing.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return active
            End Get
            Set(value As Document)
                active = value
                RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs)
            End Set
        End Property

        ''' <summary>Opens a drawing file and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            Open = New Document(Path.GetFullPath(fileName))
            Open.Database.ReadDwgFile(fileName)
            opened.Add(Open)
            MdiActiveDocument = Open
        End Function

        ''' <summary>The open drawing whose database this is.</summary>
        Public Function GetDocument(db As DatabaseServices.Database) As Document
            Return opened.Find(Function(d) d.Database Is db)
        End Function
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New DatabaseServices.Database

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    ''' <summary>Stands for an object's id; here it holds the object itself.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObject
        Public Property OwnerId As ObjectId

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    ''' <summary>An object that holds the ids of others: the layer table, a block table record.</summary>
    Public Class DBObjectContainer
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Ids As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits DBObjectContainer
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property IsLocked As Boolean
    End Class

    ''' <summary>The entities of one layout.</summary>
    Public Class BlockTableRecord
        Inherits DBObjectContainer
        Public Property LayoutId As ObjectId
    End Class

    Public Class Layout
        Inherits DBObject
        Public Property LayoutName As String
        Public Property TabOrder As Integer
        Public Property BlockTableRecordId As ObjectId
    End Class

    Public Class BlockReference
        Inherits DBObject
        Public Property Name As String
        Public ReadOnly Property AttributeCollection As New AttributeCollection
    End Class

    Public Class AttributeReference
        Inherits DBObject
        Public Property Tag As String
        Public Property TextString As String
    End Class

    ''' <summary>Objects change at once: the stand-in neither commits nor rolls back.</summary>
    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class DatabaseIOEventArgs
        Inherits EventArgs
    End Class

    Public Class Database
        Public Event SaveComplete(sender As Object, e As DatabaseIOEventArgs)
        Public ReadOnly Property TransactionManager As New TransactionManager
        ''' <summary>Model (tab order 0) first, then the paper-space layouts in tab order.</summary>
        Public ReadOnly Property Layouts As New List(Of Layout)
        Private ReadOnly Layers As New LayerTable

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        ''' <summary>
        ''' Reads a drawing file: one item a line, fields separated by ";", blank lines and lines
        ''' starting with # skipped. LAYER;name[;LOCKED], LAYOUT;name and
        ''' INSERT;layout name or Model;block name;TAG=value;…
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String)
            AddLayout("Model")
            For Each line In File.ReadAllLines(fileName)
                Dim fields = line.Trim.Split(";"c)
                Select Case fields(0).ToUpper
                    Case "LAYER"
                        Dim layer As New LayerTableRecord With {.Name = fields(1), .IsLocked = fields.Length > 2 AndAlso fields(2).ToUpper = "LOCKED"}
                        Layers.Ids.Add(layer.ObjectId)
                    Case "LAYOUT"
                        AddLayout(fields(1))
                    Case "INSERT"
                        Insert(fields(1), fields(2), fields.Skip(3))
                End Select
            Next
        End Sub

        Private Sub AddLayout(name As String)
            Dim btr As New BlockTableRecord
            Dim lay As New Layout With {.LayoutName = name, .TabOrder = Layouts.Count, .BlockTableRecordId = btr.ObjectId}
            btr.LayoutId = lay.ObjectId
            Layouts.Add(lay)
        End Sub

        Private Sub Insert(layoutName As String, blockName As String, attributes As IEnumerable(Of String))
            Dim btr = DirectCast(Layouts.First(Function(l) l.LayoutName.ToUpper = layoutName.ToUpper).BlockTableRecordId.Target, BlockTableRecord)
            Dim ref As New BlockReference With {.Name = blockName, .OwnerId = btr.ObjectId}
            For Each att In attributes
                Dim tagValue = att.Split(New Char() {"="c}, 2)
                Dim attRef As New AttributeReference With {.Tag = tagValue(0), .TextString = tagValue(1), .OwnerId = ref.ObjectId}
                ref.AttributeCollection.Add(attRef.ObjectId)
            Next
            btr.Ids.Add(ref.ObjectId)
        End Sub

        ''' <summary>Saves the drawing as the named command (QSAVE, PUBLISH) does: SaveComplete is raised while CMDNAMES gives that command.</summary>
        Public Sub Save(command As String)
            ApplicationServices.Core.Application.CommandNames = command
            RaiseEvent SaveComplete(Me, New DatabaseIOEventArgs)
            ApplicationServices.Core.Application.CommandNames = ""
        End Sub
    End Class
End Namespace
