' Stand-in for AutoCAD's .NET API (ApplicationServices, EditorInput, Runtime): documents, the
' editor's selection and the command attribute. Only the members the plug-in calls; not AutoCAD.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        ''' <summary>
        ''' The form is shown with no owner window, unlike AutoCAD, which makes its main window the
        ''' owner.
        ''' </summary>
        Public Shared Function ShowModalDialog(ByVal formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Reads the drawing and makes it the active document.</summary>
        Public Function Open(ByVal fileName As String) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, True, "")
            MdiActiveDocument = New Document(db)
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Friend Sub New(ByVal db As Database)
            Database = db
            Editor = New EditorInput.Editor(db)
        End Sub

        Public Function LockDocument() As DocumentLock
            ' The lock here locks nothing, unlike AutoCAD, where the document stays locked until
            ' the lock is disposed.
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Conditions As TypedValue()
        Public Sub New(ByVal value As TypedValue())
            Conditions = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly Ids As ObjectId()
        Friend Sub New(ByVal ids As ObjectId())
            Me.Ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return Ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet
    End Class

    Public Class Editor
        Private ReadOnly Db As Database
        Friend Sub New(ByVal db As Database)
            Me.Db = db
        End Sub

        ''' <summary>The model-space entities that meet every condition; a condition's value is a comma
        ''' list of wildcard patterns (* and ?), compared case-insensitively.</summary>
        Public Function SelectAll(ByVal filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            ' This stub searches model space only and throws for DXF codes other than these four,
            ' while AutoCAD's SelectAll searches every layout and accepts many more codes.
            For Each ent As Entity In Db.ModelSpace.Entities
                If filter.Conditions.All(Function(c) Matches(c, ent)) Then ids.Add(ent.ObjectId)
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = New SelectionSet(ids.ToArray())}
        End Function

        Private Shared Function Matches(ByVal condition As TypedValue, ByVal ent As Entity) As Boolean
            Dim subject As String
            Select Case CType(condition.TypeCode, DxfCode)
                Case DxfCode.LayoutName : subject = "Model"
                Case DxfCode.LayerName : subject = ent.Layer
                Case DxfCode.Start : subject = ent.DxfName
                Case DxfCode.BlockName
                    If Not TypeOf ent Is BlockReference Then Return False
                    subject = CType(ent, BlockReference).Name
                Case Else : Throw New NotSupportedException("DXF code " & condition.TypeCode)
            End Select
            Return CStr(condition.Value).Split(","c).Any(Function(p) subject.ToUpper() Like p.Trim().ToUpper())
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace
