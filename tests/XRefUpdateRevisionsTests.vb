Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

Public Class XRefUpdateRevisionsTests
    Inherits TestDrawings

    ''' <summary>
    ''' Revision file names are this prefix plus a two-digit revision and "-PLAN", for example
    ''' XR-STATION-ELV-A03-PLAN.dwg.
    ''' </summary>
    Const XRef As String = "XR-STATION-ELV-A"
    Const Title As String = "sk-edms_elvonia-pk_standard_ohne-aenderungen"
    Const X3 As String = XRef & "03-PLAN"

    ''' <summary>A master whose xref revision 01 no longer exists, beside revisions 02 and 03, whose
    ''' layers are all on; in the master, WALLS is off and DOORS frozen.</summary>
    Private Function WriteMaster(ByVal name As String, ByVal ParamArray blocks As String()) As String
        ' Only revisions 02 and 03 exist on disk, so the master's link to revision 01 cannot
        ' resolve.
        For Each Revision As String In {"02", "03"}
            Write(XRef & Revision & "-PLAN.dwg", "LAYER;WALLS;ON;THAWED", "LAYER;DOORS;ON;THAWED")
        Next
        Dim X1 As String = XRef & "01-PLAN"
        ' The master keeps the xref's layer states under "<block>|<layer>" names. It also has the
        ' xref block with a relative ".\" path and one INSERT of it at the origin. The extra
        ' blocks of each test follow these records.
        Return Write(name, {"LAYER;" & X1 & "|WALLS;OFF;THAWED", "LAYER;" & X1 & "|DOORS;ON;FROZEN", "BLOCK;" & X1 & ";.\" & X1 & ".dwg",
                            "INSERT;0;" & X1 & ";0,0,0"}.Concat(blocks).ToArray())
    End Function

    Private Shared Function TitleBlock(ByVal revision As String) As String
        ' The title block's AE attribute holds the drawing's current revision.
        Return "INSERT;0;" & Title & ";0,0,0;AE=" & revision
    End Function

    Private Shared Function Row(ByVal y As Integer, Optional ByVal nr As String = "", Optional ByVal text As String = "", Optional ByVal dat As String = "",
                                Optional ByVal gez As String = "", Optional ByVal gepr As String = "") As String
        ' One revision-table row at height y. All five attributes default to empty, which makes an
        ' empty row.
        Return String.Format("INSERT;0;sk-edms_aenderung_block;0,{0},0;AENR={1};AEND-TEXT={2};DAT={3};GEZ={4};GEPR={5}", y, nr, text, dat, gez, gepr)
    End Function

    Private Shared Function Run(ByVal masters As String, Optional ByVal pathType As PathOption = PathOption.RelativePath) As Boolean
        ' The row text, date and both name fields are what the run writes into the next free
        ' revision row.
        Return New AcScriptObjects_USERSPECOMV_XRefUpdateRevisions With {.FileNamesMASTER = masters, .XRefPathType = pathType,
            .RevBlockModificationText = "XRef update", .RevBlockDate = "14.12.26", .RevBlockCreatorName = "JS", .RevBlockProved = "MK"}.executeFunction()
    End Function

    <Fact>
    Public Sub RelinksMissingXrefToNewestRevisionKeepsLayerStatesAndWritesNextRevision()
        ' The title is at revision 01, the row at y=10 is filled, and the rows at 20, 30 and 40
        ' are empty.
        Dim Master As String = WriteMaster("master.dwg", TitleBlock("01"), Row(10, "01", "First", "01.02.20"), Row(20), Row(30), Row(40))

        Assert.True(Run(Master))
        Dim Saved As String() = Records("master.dwg")
        ' The xref is relinked to 03, the newest file on disk, not to 02. The relative-path form
        ' of the link is kept.
        Assert.Contains("BLOCK;" & X3 & ";.\" & X3 & ".dwg", Saved)
        Assert.Contains("INSERT;0;" & X3 & ";0,0,0", Saved)
        ' The master's off and frozen states move to the new layer prefix, even though every layer
        ' in the 03 file is on and thawed.
        Assert.Contains("LAYER;" & X3 & "|WALLS;OFF;THAWED", Saved)
        Assert.Contains("LAYER;" & X3 & "|DOORS;ON;FROZEN", Saved)
        ' AE goes from 01 to 02: the run raises the drawing's own revision by one, independent of
        ' the xref's revision number.
        Assert.Contains(TitleBlock("02"), Saved)
        Assert.Contains(Row(10, "01", "First", "01.02.20"), Saved)
        ' The lowest empty row (y=20) receives revision 02 with the run's settings. The filled row
        ' below stays as it was, and the rows above stay empty.
        Assert.Contains(Row(20, "02", "XRef update", "14.12.26", "JS", "MK"), Saved)
        Assert.Contains(Row(30), Saved)
    End Sub

    <Fact>
    Public Sub UnreferencedXrefWhoseFileExistsIsLeftAndTheMasterNotSaved()
        ' The xref file exists, but the master has the block without any INSERT of it.
        Write(X3 & ".dwg", "LAYER;WALLS;ON;THAWED")
        Dim Master As String() = {"BLOCK;" & X3 & ";.\" & X3 & ".dwg", TitleBlock("01"), Row(10), Row(20), Row(30), Row(40)}

        ' The run still reports success, yet the master's records come back identical, so nothing
        ' was relinked, renumbered or saved.
        Assert.True(Run(Write("master.dwg", Master)))
        Assert.Equal(Master, Records("master.dwg"))
    End Sub

    <Fact>
    Public Sub AbsolutePathOptionLinksTheFullPath()
        Dim Master As String = WriteMaster("master.dwg", TitleBlock("01"), Row(10), Row(20), Row(30), Row(40))

        Assert.True(Run(Master, PathOption.AbsolutePath))
        Dim Saved As String() = Records("master.dwg")
        ' With AbsolutePath the block's path is the full folder path of the 03 file instead of
        ' ".\".
        Assert.Contains("BLOCK;" & X3 & ";" & Path.Combine(Folder, X3 & ".dwg"), Saved)
        ' With every row empty, the first row (y=10) takes revision 02.
        Assert.Contains(Row(10, "02", "XRef update", "14.12.26", "JS", "MK"), Saved)
    End Sub

    <Fact>
    Public Sub FullRevisionTableMovesRowsUp()
        ' The rows are written out of order. All four are filled, so no empty row is left for the
        ' new revision.
        Dim Master As String = WriteMaster("master.dwg", TitleBlock("04"), Row(40, "04", "d", "4"), Row(30, "03", "c", "3"), Row(20, "02", "b", "2"), Row(10, "01", "a", "1"))

        Assert.True(Run(Master))
        Dim Saved As String() = Records("master.dwg")
        ' Each row's contents move to the next lower row by y. Revision 01 at y=10 is dropped and
        ' y=40 receives the new revision 05.
        Assert.Contains(Row(10, "02", "b", "2"), Saved)
        Assert.Contains(Row(20, "03", "c", "3"), Saved)
        Assert.Contains(Row(30, "04", "d", "4"), Saved)
        Assert.Contains(Row(40, "05", "XRef update", "14.12.26", "JS", "MK"), Saved)
    End Sub

    <Fact>
    Public Sub BadMastersAreReportedAndTheOthersStillUpdated()
        ' These are a missing file, a master without a title block, one with only three rows, and
        ' one valid master.
        Dim Masters As String() = {Path.Combine(Folder, "missing.dwg"),
                                   WriteMaster("no-title.dwg", Row(10), Row(20), Row(30), Row(40)),
                                   WriteMaster("three-rows.dwg", TitleBlock("01"), Row(10), Row(20), Row(30)),
                                   WriteMaster("good.dwg", TitleBlock("01"), Row(10), Row(20), Row(30), Row(40))}

        ' One failing master makes the whole run return False, but the remaining masters are still
        ' processed.
        Assert.False(Run(String.Join(vbCrLf, Masters)))
        ' The missing file gives only the generic error text, and it comes first because the
        ' missing file is listed first.
        Assert.StartsWith("Unknown error occured. (", Messages())
        Assert.Contains("No valid blockdefinition for titleblock found (" & Masters(1) & ")", Messages())
        Assert.Contains("No valid number of revision blocks (<> 4 items) found (" & Masters(2) & ")", Messages())
        ' The master without a title block is still relinked to 03 and saved, even though its
        ' revision step failed.
        Assert.Contains("BLOCK;" & X3 & ";.\" & X3 & ".dwg", Records("no-title.dwg"))
        ' The master with three rows still has its title raised to 02, even though the row count
        ' was rejected.
        Assert.Contains(TitleBlock("02"), Records("three-rows.dwg"))
        Assert.Contains(Row(10, "02", "XRef update", "14.12.26", "JS", "MK"), Records("good.dwg"))
    End Sub
End Class
