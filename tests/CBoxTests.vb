Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports Autodesk.AutoCAD.DatabaseServices
Imports CBoxToolsCAD
Imports Xunit

Public Class CBoxTests
    Inherits TestDrawings

    <Fact>
    Public Sub DialogListsBothModulesAndShowsTheMessagesOfARun()
        Using Dlg As New CBoxDialog
            ' The display names are sorted first, so the order in which the dialog fills
            ' ModuleList does not matter to the comparison.
            Assert.Equal({"Transform DWG (ELVONIA Coordinate Systems)", "XRef-version refresh"},
                         Dlg.ModuleList.Items.Cast(Of CBoxBase)().Select(Function(m) m.AcScriptItemName_DISPLAY).OrderBy(Function(n) n))
            ' The xref module is picked with no FileNamesMASTER set, so the run below has no
            ' master drawing to work on.
            Dlg.ModuleList.SelectedItem = Dlg.ModuleList.Items.OfType(Of AcScriptObjects_USERSPECOMV_XRefUpdateRevisions)().Single()
            Dlg.ExecuteModule()
            ' The dialog shows the module's own message first, then a CRLF and the overall failure
            ' line.
            Assert.Equal("No master-dwg files defined." & vbCrLf & "Run failed.", Dlg.RunMessages.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("en-US", "Absolute path", "Relative path")>
    <InlineData("de-DE", "Absoluter Pfad", "Relativer Pfad")>
    Public Sub XrefPathTypeConverterOffersAbsoluteAndRelative(ByVal culture As String, ByVal absolute As String, ByVal relative As String)
        ' The converter's labels follow the UI culture, so the culture is set before the converter
        ' is fetched and used. The base class resets it to en-US for the next test.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(culture)
        Dim Conv As TypeConverter = TypeDescriptor.GetProperties(GetType(AcScriptObjects_USERSPECOMV_XRefUpdateRevisions))("XRefPathType").Converter

        ' Only two of the four PathOption values are offered. NoPath and PathAndFile are left out,
        ' and the exclusive flag keeps the property grid from accepting free text.
        Assert.Equal({"AbsolutePath", "RelativePath"}, Conv.GetStandardValues().Cast(Of PathOption)().Select(Function(v) v.ToString()))
        Assert.True(Conv.GetStandardValuesExclusive())
        Assert.Equal(absolute, Conv.ConvertToString(PathOption.AbsolutePath))
        Assert.Equal(relative, Conv.ConvertToString(PathOption.RelativePath))
        ' ConvertFromString reverses ConvertToString for the current culture's labels.
        Assert.Equal(PathOption.AbsolutePath, Conv.ConvertFromString(absolute))
        Assert.Equal(PathOption.RelativePath, Conv.ConvertFromString(relative))
    End Sub

    <Fact>
    Public Sub CoordSystemConverterTurnsLabelsIntoValues()
        Dim Conv As TypeConverter = TypeDescriptor.GetProperties(GetType(AcScriptObjects_USERSPECOMV_TransformDrawings))("CSCurrent").Converter

        ' The English label "East" maps onto the stored value, which is spelt "Ost". An unknown
        ' label gives an empty string instead of throwing.
        Assert.Equal("ELVONIA-Schwechat-Ost (m)", Conv.ConvertFromString("ELVONIA-Schwechat-East (m)"))
        Assert.Equal("", Conv.ConvertFromString("Mars (m)"))
    End Sub
End Class
