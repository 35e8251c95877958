Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>Collects the messages of a run for the CBox to show after it.</summary>
    Public Module TORTERIOMessaging
        ''' <summary>
        ''' The values are single bits so that they can be combined; All is 1 + 2 + 4 = 7, every bit
        ''' set.
        ''' </summary>
        <Flags>
        Public Enum MsgTypes
            Wrn_1 = 1
            Err_2 = 2
            Err_3 = 4
            All = Wrn_1 + Err_2 + Err_3
        End Enum

        Public Class Message
            Public Text As String
            Public ExceptionMessage As String
            Public MsgType As MsgTypes

            Public Overrides Function ToString() As String
                ' With no exception message the text stands alone, else it reads "Text (message)".
                If String.IsNullOrEmpty(ExceptionMessage) Then Return Text
                Return Text & " (" & ExceptionMessage & ")"
            End Function
        End Class

        ''' <summary>
        ''' One list for the whole session, filled by MessageAdd2 and emptied by the CBox dialog
        ''' before each run.
        ''' </summary>
        Public ReadOnly Messages As New List(Of Message)

        ''' <summary>Adds a message; ShowNow also shows it at once in a message box owned by Owner.</summary>
        Public Sub MessageAdd2(ByVal Text As String, Optional ByVal Ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.All,
                               Optional ByVal ShowNow As Boolean = False, Optional ByVal Owner As IWin32Window = Nothing)
            ' Only the exception's message is kept, not its type or stack trace; the default type
            ' is All.
            Dim Msg As New Message With {.Text = Text, .ExceptionMessage = If(Ex Is Nothing, "", Ex.Message), .MsgType = MsgType}
            Messages.Add(Msg)
            If ShowNow Then MessageBox.Show(Owner, Msg.ToString())
        End Sub
    End Module

End Namespace

Namespace Global.TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcTools
        Public Function getModelSpaceID(ByVal DB As Database) As ObjectId
            ' The transaction only reads the block table; it is disposed without Commit, and the
            ' returned ObjectId stays usable afterwards.
            Using TrAct As Transaction = DB.TransactionManager.StartTransaction
                Dim BlkTbl As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead)
                Return BlkTbl(BlockTableRecord.ModelSpace)
            End Using
        End Function

        ''' <summary>
        ''' Model space is opened in the caller's transaction with the caller's mode, so it lives as
        ''' long as that transaction; getModelSpaceID starts and ends its own transaction inside it.
        ''' </summary>
        Public Function getModelSpace(ByVal TrAct As Transaction, ByVal DB As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Return TrAct.GetObject(getModelSpaceID(DB), Mode)
        End Function

        ''' <summary>The TextString of the attribute with that tag; "" when there is none.</summary>
        Public Function BlockRefGetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As String
            For Each AttId As ObjectId In AttColl
                Dim Att As AttributeReference = TrAct.GetObject(AttId, OpenMode.ForRead)
                ' Both tags are upper-cased, so "name" finds the attribute "NAME"; the first match
                ' wins.
                If Att.Tag.ToUpper = Tag.ToUpper Then Return Att.TextString
            Next
            Return ""
        End Function

        ''' <summary>Sets the TextString of the attributes with that tag, also on a locked layer when ForceOpenOnLockedLayer.</summary>
        Public Sub BlockRefSetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String, ByVal ForceOpenOnLockedLayer As Boolean)
            For Each AttId As ObjectId In AttColl
                ' Every attribute is opened for write, not only the matching ones; the last
                ' argument lets an attribute on a locked layer open, which AutoCAD otherwise
                ' refuses. Unlike the getter, every attribute with the tag gets the value.
                Dim Att As AttributeReference = TrAct.GetObject(AttId, OpenMode.ForWrite, False, ForceOpenOnLockedLayer)
                If Att.Tag.ToUpper = Tag.ToUpper Then Att.TextString = Value
            Next
        End Sub
    End Module

End Namespace
