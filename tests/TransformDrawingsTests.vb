Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Xunit

Public Class TransformDrawingsTests
    Inherits TestDrawings

    ''' <summary>
    ''' Writes the records as a drawing file in the temporary folder, then reads that file into a
    ''' fresh Database, so each test builds its input from text.
    ''' </summary>
    Private Function Open(ByVal name As String, ByVal ParamArray records As String()) As Database
        Dim Db As New Database(False, True)
        Db.ReadDwgFile(Write(name, records), FileOpenMode.OpenForReadAndAllShare, True, "")
        Return Db
    End Function

    <Fact>
    Public Sub ExecuteStopsAtTheLicenceCheck()
        Dim Doc As Document = Application.DocumentManager.Open(Write("Plan.dwg", "LINE;0;0,0,0;1,1,0"))

        ' LicenceService.IsActivated returns False for every input, so executeFunction stops at
        ' the check and returns False.
        Assert.False(New AcScriptObjects_USERSPECOMV_TransformDrawings().executeFunction(Doc))
        ' The message names the registered application and the assembly that were passed to the
        ' licence check.
        Assert.Equal("Module not activated (TORTERIO_CBOX/TORTERIOCBox).", Messages())
        ' The folder still holds only the input drawing, which shows that nothing was exported
        ' before the refusal.
        Assert.Equal({"Plan.dwg"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName))
    End Sub

    ''' <summary>Behind the licence check: each transfer moves its reference point onto its partner.</summary>
    <Theory>
    <InlineData("transferModelspace_toGKM34", "ELVONIA-Schwechat-West (mm)", "GK-M34 (m)", 12004041.7564277, 333816730.420314, 4560578.0, 5339804.0, True)>
    <InlineData("transferModelspace_toGKM34", "ELVONIA-Schwechat-Ost (m)", "GK-M34 (m)", 11621.9840372637, 334671.315508356, 4561276.52, 5339843.61, True)>
    <InlineData("transferModelspace_toGKM34", "ELVONIA-Lobau (m)", "GK-M34 (m)", 9870.668621, 336334.893728, 12370.668621, 336334.893728, True)>
    <InlineData("transferModelspace_toGKM34", "Burghausen (m)", "GK-M34 (m)", 1.0, 2.0, 1.0, 2.0, False)>
    <InlineData("transferModelspace_toDHDN3GKZone4", "Burghausen (mm)", "DHDN/3 GK Zone 4", 2263275.0, 1324563.0, 4563017.962, 5339555.453, True)>
    <InlineData("transferModelspace_toSchwechatWest", "GK-M34 (m)", "ELVONIA-Schwechat-West (mm)", 4560578.0, 5339804.0, 12004041.7564277, 333816730.420314, True)>
    <InlineData("transferModelspace_toSchwechatWest", "GK-M34 (m)", "ELVONIA-Schwechat-Ost (m)", 4561276.52, 5339843.61, 11621.9840372637, 334671.315508356, True)>
    <InlineData("transferModelspace_toLobau", "GK-M34 (m)", "ELVONIA-Lobau (m)", 12370.668621, 336334.893728, 9870.668621, 336334.893728, True)>
    Public Sub TransferMovesTheReferencePointOntoItsPartner(ByVal func As String, ByVal csCurrent As String, ByVal csDestination As String,
                                                            ByVal fromX As Double, ByVal fromY As Double, ByVal toX As Double, ByVal toY As Double, ByVal supported As Boolean)
        ' The line starts at the reference point of the source system and ends at the origin.
        ' InvariantCulture keeps "." as the decimal separator, so the record reads the same under
        ' de-DE.
        Dim Db As Database = Open("in.dwg", String.Format(CultureInfo.InvariantCulture, "LINE;0;{0},{1},0;0,0,0", fromX, fromY))
        Dim M As New AcScriptObjects_USERSPECOMV_TransformDrawings With {.CSCurrent = csCurrent, .CSDestination = csDestination}
        Using Tr As Transaction = Db.TransactionManager.StartTransaction
            ' The private transfer methods are called by reflection with the database and
            ' transaction, which skips executeFunction and its licence check. Each method returns
            ' whether it handles the source/destination pair. For Burghausen to GK-M34 it returns
            ' False and the point stays at 1,2.
            Assert.Equal(supported, GetType(AcScriptObjects_USERSPECOMV_TransformDrawings).GetMethod(func, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(M, {Db, Tr}))
            ' Single also checks that model space still holds exactly the one line.
            Dim Ln As Line = Tr.GetObject(getModelSpace(Tr, Db, OpenMode.ForRead).Single(), OpenMode.ForRead)
            ' The coordinates are compared to 3 decimal places. For Lobau the move is pure
            ' arithmetic: 12370.668621 − 9870.668621 = 2500 in X, with Y unchanged. The reverse
            ' row moves by −2500.
            Assert.Equal(toX, Ln.StartPoint.X, 3)
            Assert.Equal(toY, Ln.StartPoint.Y, 3)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertFileNameFillsTheDrawingNameAndRefusesAnUnsavedDrawing()
        Dim Saved As Database = Open("Plan.dwg", "LINE;0;0,0,0;1,1,0")

        ' <<DRAWINGNAME>> becomes the drawing's file name without extension, and the result sits
        ' in the drawing's folder. The template's own text comes back upper-cased ("_EXPORT.DWG"),
        ' while the substituted name keeps its case ("Plan").
        Assert.Equal(Path.Combine(Folder, "Plan_EXPORT.DWG"), AcScriptObjects_USERSPECOMV_TransformDrawings.convertFileName("<<DRAWINGNAME>>_export.dwg", Saved, MsgTypes.Err_2))
        ' A database never read from or saved to a file has no file name, so the call returns ""
        ' and posts the error message checked next.
        Assert.Equal("", AcScriptObjects_USERSPECOMV_TransformDrawings.convertFileName("<<DRAWINGNAME>>_export.dwg", New Database(True, True), MsgTypes.Err_2))
        Assert.Equal("Current drawing is not saved, and so has no valid filename, yet. Function cancelled!", Messages())
    End Sub
End Class
