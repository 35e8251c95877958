' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices.Database). Not AutoCAD and
' not DWG: a drawing here is a plain text file, one record a line, fields separated by tabs,
' numbers in the invariant culture, points as x,y,z. Entities stand in model space.
'   INSUNITS  <Undefined|Millimeters|Meters>
'   LAYER     <name>  ON|OFF  THAWED|FROZEN
'   BLOCK     <name>  [<xref path>]            (an xref when a path is given)
'   LINE      <layer>  <x,y,z>  <x,y,z>
'   INSERT    <layer>  <block>  <x,y,z>  [<TAG>=<value>]...
' Layers and blocks that a record names are added where missing. A relative xref path resolves
' against the drawing's folder; backslashes are read as folder separators.
Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Database
        Implements IDisposable
        Friend ReadOnly Blocks As New BlockTable
        Friend ReadOnly Layers As New LayerTable
        Private pInput As FileStream
        Public Property Filename As String = ""
        Public Property Insunits As UnitsValue = UnitsValue.Undefined
        Public ReadOnly TransactionManager As New TransactionManager

        ''' <summary>Every drawing here has layer "0" and a model space.</summary>
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            Layer("0")
            Block(BlockTableRecord.ModelSpace)
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property
        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return Blocks.Find(BlockTableRecord.ModelSpace)
            End Get
        End Property

        Friend Function Layer(ByVal name As String) As LayerTableRecord
            Dim rec As LayerTableRecord = Layers.Find(name)
            If rec Is Nothing Then
                rec = New LayerTableRecord With {.Name = name}
                Layers.Records.Add(rec)
            End If
            Return rec
        End Function

        Friend Function Block(ByVal name As String) As BlockTableRecord
            Dim rec As BlockTableRecord = Blocks.Find(name)
            If rec Is Nothing Then
                rec = New BlockTableRecord With {.Db = Me, .Name = name}
                Blocks.Records.Add(rec)
            End If
            Return rec
        End Function

        ''' <summary>With the NoShare mode the file stays locked until Dispose.</summary>
        Public Sub ReadDwgFile(ByVal fileName As String, ByVal mode As FileOpenMode, ByVal allowCPConversion As Boolean, ByVal password As String)
            Dim noShare As Boolean = (mode = FileOpenMode.OpenForReadAndWriteNoShare)
            Dim stream As New FileStream(fileName, FileMode.Open, If(noShare, FileAccess.ReadWrite, FileAccess.Read), If(noShare, FileShare.None, FileShare.ReadWrite))
            Dim reader As New StreamReader(stream)
            Me.Filename = Path.GetFullPath(fileName)
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                If line.Trim() <> "" Then ReadRecord(line.Split(ControlChars.Tab))
            Loop
            If noShare Then pInput = stream Else stream.Dispose()
        End Sub

        Private Sub ReadRecord(ByVal f As String())
            Select Case f(0)
                Case "INSUNITS"
                    Insunits = CType([Enum].Parse(GetType(UnitsValue), f(1)), UnitsValue)
                Case "LAYER"
                    Dim lay As LayerTableRecord = Layer(f(1))
                    lay.IsOff = (f(2) = "OFF")
                    lay.IsFrozen = (f(3) = "FROZEN")
                Case "BLOCK"
                    Block(f(1)).PathName = If(f.Length > 2, f(2), "")
                Case "LINE"
                    ModelSpace.AppendEntity(New Line With {.Layer = Layer(f(1)).Name, .StartPoint = ParsePoint(f(2)), .EndPoint = ParsePoint(f(3))})
                Case "INSERT"
                    Dim ref As New BlockReference With {.Layer = Layer(f(1)).Name, .Block = Block(f(2)), .Position = ParsePoint(f(3))}
                    For Each att As String In f.Skip(4)
                        Dim eq As Integer = att.IndexOf("="c)
                        ref.AttributeCollection.Add(New AttributeReference With {.Tag = att.Substring(0, eq), .TextString = att.Substring(eq + 1)}.ObjectId)
                    Next
                    ModelSpace.AppendEntity(ref)
                Case Else
                    Throw New InvalidDataException("Unknown drawing record: " & f(0))
            End Select
        End Sub

        Private Shared Function ParsePoint(ByVal text As String) As Point3d
            Dim c As Double() = text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
            Return New Point3d(c(0), c(1), c(2))
        End Function

        Private Shared Function FormatPoint(ByVal p As Point3d) As String
            Return String.Join(",", {p.X, p.Y, p.Z}.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>The drawing is read whole by ReadDwgFile; a NoShare lock is released by Dispose.</summary>
        Public Sub CloseInput(ByVal closeFile As Boolean)
        End Sub

        Public Sub SaveAs(ByVal fileName As String, ByVal version As DwgVersion)
            Dim lines As New List(Of String) From {"INSUNITS" & vbTab & Insunits.ToString()}
            For Each lay As LayerTableRecord In Layers.Records
                lines.Add(String.Join(vbTab, "LAYER", lay.Name, If(lay.IsOff, "OFF", "ON"), If(lay.IsFrozen, "FROZEN", "THAWED")))
            Next
            For Each btr As BlockTableRecord In Blocks.Records.Where(Function(b) b IsNot ModelSpace)
                lines.Add("BLOCK" & vbTab & btr.Name & If(btr.PathName <> "", vbTab & btr.PathName, ""))
            Next
            For Each ent As Entity In ModelSpace.Entities
                If TypeOf ent Is Line Then
                    Dim ln As Line = ent
                    lines.Add(String.Join(vbTab, "LINE", ln.Layer, FormatPoint(ln.StartPoint), FormatPoint(ln.EndPoint)))
                Else
                    Dim ref As BlockReference = ent
                    Dim fields As New List(Of String) From {"INSERT", ref.Layer, ref.Name, FormatPoint(ref.Position)}
                    For Each id As ObjectId In ref.AttributeCollection
                        Dim att As AttributeReference = id.Target
                        fields.Add(att.Tag & "=" & att.TextString)
                    Next
                    lines.Add(String.Join(vbTab, fields))
                End If
            Next
            File.WriteAllLines(fileName, lines)
            Me.Filename = Path.GetFullPath(fileName)
        End Sub

        ''' <summary>An xref is a block with a PathName; a relative one resolves against this drawing's folder.</summary>
        Private Function XrefFile(ByVal btr As BlockTableRecord) As String
            Dim p As String = btr.PathName.Replace("\"c, Path.DirectorySeparatorChar)
            Return If(Path.IsPathRooted(p), p, Path.Combine(Path.GetDirectoryName(Filename), p))
        End Function

        ''' <summary>Reads the xref's file, if it exists, and puts its layers in as "BLOCK|L".
        ''' resetLayers sets layers that are present already to the file's state; otherwise they stay.</summary>
        Private Sub LoadXref(ByVal btr As BlockTableRecord, ByVal resetLayers As Boolean)
            btr.XrefDatabase = Nothing
            Dim file As String = XrefFile(btr)
            If Not IO.File.Exists(file) Then Return
            Dim xdb As New Database(False, True)
            xdb.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, True, "")
            btr.XrefDatabase = xdb
            For Each src As LayerTableRecord In xdb.Layers.Records
                Dim name As String = btr.Name & "|" & src.Name
                Dim isNew As Boolean = Not Layers.Has(name)
                Dim lay As LayerTableRecord = Layer(name)
                If isNew OrElse resetLayers Then
                    lay.IsOff = src.IsOff
                    lay.IsFrozen = src.IsFrozen
                End If
            Next
        End Sub

        Private ReadOnly Property Xrefs As IEnumerable(Of BlockTableRecord)
            Get
                Return Blocks.Records.Where(Function(b) b.PathName <> "").ToList()
            End Get
        End Property

        ''' <summary>An xref that no block reference uses stays unloaded, as in AutoCAD.</summary>
        Public Sub ResolveXrefs(ByVal useThreadEngine As Boolean, ByVal doNewOnly As Boolean)
            For Each btr As BlockTableRecord In Xrefs
                If btr.GetBlockReferenceIds(True, True).Count > 0 Then LoadXref(btr, False)
            Next
        End Sub

        Public Sub ReloadXrefs(ByVal xrefIds As ObjectIdCollection)
            For Each id As ObjectId In xrefIds
                LoadXref(id.Target, True)
            Next
        End Sub

        ''' <summary>Node 0 is this drawing; then one node per xref block, with its status.</summary>
        Public Function GetHostDwgXrefGraph(ByVal includeGhosts As Boolean) As XrefGraph
            Dim graph As New XrefGraph
            graph.Nodes.Add(New XrefGraphNode With {.Name = Path.GetFileNameWithoutExtension(Filename)})
            For Each btr As BlockTableRecord In Xrefs
                Dim status As XrefStatus = If(btr.XrefDatabase IsNot Nothing, XrefStatus.Resolved,
                    If(btr.GetBlockReferenceIds(True, True).Count = 0, XrefStatus.Unreferenced, XrefStatus.FileNotFound))
                graph.Nodes.Add(New XrefGraphNode With {.Name = btr.Name, .BlockTableRecordId = btr.ObjectId, .XrefStatus = status})
            Next
            Return graph
        End Function

        ''' <summary>Copies the entities into the owner block of the target drawing. Layers and blocks
        ''' they use are added to the target by name where it lacks them; the target's own are kept.</summary>
        Public Sub WblockCloneObjects(ByVal identifiers As ObjectIdCollection, ByVal id As ObjectId, ByVal mapping As IdMapping, ByVal cloning As DuplicateRecordCloning, ByVal deferTranslation As Boolean)
            Dim owner As BlockTableRecord = id.Target
            Dim target As Database = owner.Db
            For Each srcId As ObjectId In identifiers
                Dim ent As Entity = srcId.Target
                Dim copy As Entity = ent.Clone()
                If Not target.Layers.Has(ent.Layer) Then
                    Dim src As LayerTableRecord = Layers.Find(ent.Layer)
                    target.Layer(src.Name).IsOff = src.IsOff
                    target.Layer(src.Name).IsFrozen = src.IsFrozen
                End If
                If TypeOf copy Is BlockReference Then
                    Dim ref As BlockReference = copy
                    Dim isNew As Boolean = Not target.Blocks.Has(ref.Block.Name)
                    Dim blk As BlockTableRecord = target.Block(ref.Block.Name)
                    If isNew Then blk.PathName = ref.Block.PathName
                    ref.Block = blk
                End If
                owner.AppendEntity(copy)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If pInput IsNot Nothing Then pInput.Dispose()
            pInput = Nothing
        End Sub
    End Class

End Namespace
