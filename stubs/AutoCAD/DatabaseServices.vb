' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): ids, enums, drawing objects,
' symbol tables and transactions. Only the members the plug-in calls; not AutoCAD itself.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum
    Public Enum FileOpenMode
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
    End Enum
    Public Enum DwgVersion
        AC1032 = 33
        Current = 33
    End Enum
    Public Enum UnitsValue
        Undefined = 0
        Millimeters = 4
        Meters = 6
    End Enum
    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum
    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum
    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
        Unloaded = 2
        Unreferenced = 3
        FileNotFound = 4
        Unresolved = 5
    End Enum
    Public Enum PathOption
        NoPath = 1
        RelativePath = 2
        AbsolutePath = 3
        PathAndFile = 4
    End Enum

    ''' <summary>Here an id is the object itself; objects are never erased.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator
        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)

        Public Sub New()
        End Sub
        Public Sub New(ByVal values As ObjectId())
            MyBase.New(values)
        End Sub
    End Class

    Public Class IdMapping
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Integer
        Public ReadOnly Value As Object

        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            Me.TypeCode = typeCode : Me.Value = value
        End Sub
    End Structure

    Public Class DBObject
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        ''' <summary>Objects are always open for write here.</summary>
        Public Sub UpgradeOpen()
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String
        Friend Owner As BlockTableRecord

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return Owner.ObjectId
            End Get
        End Property

        Friend MustOverride ReadOnly Property DxfName As String
        Public MustOverride Sub TransformBy(ByVal transform As Matrix3d)
        Friend MustOverride Function Clone() As Entity
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property
        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform)
            EndPoint = EndPoint.TransformBy(transform)
        End Sub
        Friend Overrides Function Clone() As Entity
            Return New Line With {.Layer = Layer, .StartPoint = StartPoint, .EndPoint = EndPoint}
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Friend Block As BlockTableRecord
        Public ReadOnly AttributeCollection As New AttributeCollection

        Public ReadOnly Property Name As String
            Get
                Return Block.Name
            End Get
        End Property
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
        Friend Overrides Function Clone() As Entity
            Dim copy As New BlockReference With {.Layer = Layer, .Position = Position, .Block = Block}
            For Each id As ObjectId In AttributeCollection
                Dim att As AttributeReference = id.Target
                copy.AttributeCollection.Add(New AttributeReference With {.Tag = att.Tag, .TextString = att.TextString}.ObjectId)
            Next
            Return copy
        End Function
    End Class

    Public Class AttributeReference
        Inherits DBObject
        Public Property Tag As String
        Public Property TextString As String
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Public Property PathName As String = ""
        Friend Db As Database
        Friend XrefDatabase As Database
        Friend ReadOnly Entities As New List(Of Entity)
        Private pName As String

        ''' <summary>Renaming an xref block renames its dependent layers "OLD|L" to "NEW|L".</summary>
        Public Property Name As String
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                If PathName <> "" Then
                    For Each lay As LayerTableRecord In Db.Layers.Records
                        If lay.Name.StartsWith(pName & "|", StringComparison.OrdinalIgnoreCase) Then
                            lay.Name = value & lay.Name.Substring(pName.Length)
                        End If
                    Next
                End If
                pName = value
            End Set
        End Property

        ''' <summary>
        ''' Both flags are ignored. The scan covers every block record's entities and keeps only
        ''' references whose block is this record, so nested references never come back. AutoCAD,
        ''' when directOnly is False, also returns references nested inside other blocks.
        ''' </summary>
        Public Function GetBlockReferenceIds(ByVal directOnly As Boolean, ByVal forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each btr As BlockTableRecord In Db.Blocks.Records
                For Each ent As Entity In btr.Entities
                    If TypeOf ent Is BlockReference AndAlso CType(ent, BlockReference).Block Is Me Then ids.Add(ent.ObjectId)
                Next
            Next
            Return ids
        End Function

        Friend Sub AppendEntity(ByVal ent As Entity)
            ent.Owner = Me
            Entities.Add(ent)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
    End Class

    ''' <summary>A symbol table; names compare case-insensitively, as in AutoCAD.</summary>
    Public Class SymbolTable(Of T As DBObject)
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of T)
        Private ReadOnly GetName As Func(Of T, String)

        Friend Sub New(ByVal getName As Func(Of T, String))
            Me.GetName = getName
        End Sub

        Friend Function Find(ByVal name As String) As T
            Return Records.FirstOrDefault(Function(r) String.Equals(GetName(r), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(ByVal name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As ObjectId
            Get
                Dim rec As T = Find(name)
                ' An unknown name throws KeyNotFoundException here, whereas AutoCAD's indexer
                ' throws an Autodesk.AutoCAD.Runtime.Exception with eKeyNotFound.
                If rec Is Nothing Then Throw New KeyNotFoundException(name)
                Return rec.ObjectId
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable(Of BlockTableRecord)
        Friend Sub New()
            MyBase.New(Function(r) r.Name)
        End Sub
    End Class

    Public Class LayerTable
        Inherits SymbolTable(Of LayerTableRecord)
        Friend Sub New()
            MyBase.New(Function(r) r.Name)
        End Sub
    End Class

    Public Class XrefGraphNode
        Public Property Name As String
        Public Property BlockTableRecordId As ObjectId
        Public Property XrefStatus As XrefStatus
    End Class

    Public Class XrefGraph
        Friend ReadOnly Nodes As New List(Of XrefGraphNode)

        Public ReadOnly Property NumNodes As Integer
            Get
                Return Nodes.Count
            End Get
        End Property
        Public Function GetXrefNode(ByVal index As Integer) As XrefGraphNode
            Return Nodes(index)
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Changes apply as they are made; Commit and Dispose only end the transaction.</summary>
    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' The mode is ignored and the live object itself is returned, so an object opened ForRead
        ''' can still be changed. In AutoCAD, changing an object opened ForRead throws
        ''' eNotOpenForWrite.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New ArgumentException("Invalid object id.")
            Return id.Target
        End Function
        ''' <summary>
        ''' openErased and forceOpenOnLockedLayer are ignored too. AutoCAD refuses to open an entity
        ''' ForWrite on a locked layer unless forceOpenOnLockedLayer is True.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean, ByVal forceOpenOnLockedLayer As Boolean) As DBObject
            Return GetObject(id, mode)
        End Function
        Public Sub Commit()
        End Sub
        ''' <summary>
        ''' Disposing without Commit keeps every change here, whereas AutoCAD aborts a transaction
        ''' that is disposed before Commit.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
