Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.CBoxToolsCAD.CBoxTypeConverters

    ''' <summary>Edits a list of file names, one a line, in a small dialog; Cancel keeps the value.</summary>
    Public Class FTextEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Modal makes the property grid show an ellipsis button that calls EditValue.
        ''' </summary>
        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim DE As Boolean = CBoxBase.LanguageCodeShort.StartsWith("DE")
            Using Dlg As New Form With {.Text = If(DE, "Dateien (eine je Zeile)", "Files (one a line)"), .Width = 600, .Height = 300,
                                        .StartPosition = FormStartPosition.CenterParent}
                ' CRLF is turned into LF first and every LF then into CRLF, so mixed endings all
                ' end as CRLF without doubling: "a\r\nb\nc" becomes "a\r\nb\r\nc".
                Dim Txt As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill,
                                             .AcceptsReturn = True, .Text = CStr(value).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)}
                ' With right-to-left flow the first control added sits at the right edge, so
                ' Cancel is rightmost and OK stands to its left.
                Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
                Dim BtnCancel As New Button With {.Text = If(DE, "Abbrechen", "Cancel"), .DialogResult = DialogResult.Cancel}
                Dim BtnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                Buttons.Controls.AddRange({BtnCancel, BtnOK})
                Dlg.Controls.AddRange({Txt, Buttons})
                ' Esc closes the dialog as Cancel; no AcceptButton is set, so Enter stays in the
                ' text box as a line break.
                Dlg.CancelButton = BtnCancel
                ' Returning inside Using still disposes the form.
                If Dlg.ShowDialog() = DialogResult.OK Then Return Txt.Text
            End Using
            ' Cancel or closing the window returns the old value, so the grid records no change.
            Return value
        End Function
    End Class

    ''' <summary>Picks a file in a file dialog that starts at the current value; Cancel keeps the value.</summary>
    Public MustInherit Class FileSelectTypeEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Subclasses choose the dialog kind, its title and filter; DE selects German texts.
        ''' </summary>
        Protected MustOverride Function CreateDialog(ByVal DE As Boolean) As FileDialog

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Using Dlg As FileDialog = CreateDialog(CBoxBase.LanguageCodeShort.StartsWith("DE"))
                Dim Current As String = CStr(value)
                If Not String.IsNullOrEmpty(Current) Then
                    ' GetFullPath resolves a relative value against the process's current
                    ' directory first; "C:\Plans\a.dwg" gives the folder "C:\Plans" and the name
                    ' "a.dwg".
                    Dlg.InitialDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Current))
                    Dlg.FileName = IO.Path.GetFileName(Current)
                End If
                ' FileName holds the full path of the chosen file.
                If Dlg.ShowDialog() = DialogResult.OK Then Return Dlg.FileName
            End Using
            Return value
        End Function
    End Class

    Public Class FileSelectTypeEditor_DWGDWT_OPEN
        Inherits FileSelectTypeEditor

        Protected Overrides Function CreateDialog(ByVal DE As Boolean) As FileDialog
            ' The filter text has the form label|patterns, and the patterns separated by
            ' semicolons allow both drawings and templates.
            Return New OpenFileDialog With {.Title = If(DE, "Vorlage wählen", "Select template"),
                                            .Filter = If(DE, "Zeichnung/Vorlage", "Drawing/template") & " (*.dwg;*.dwt)|*.dwg;*.dwt"}
        End Function
    End Class

    Public Class FileSelectTypeEditor_DWG_CREATE
        Inherits FileSelectTypeEditor

        Protected Overrides Function CreateDialog(ByVal DE As Boolean) As FileDialog
            ' A save dialog, so the destination file may not exist yet.
            Return New SaveFileDialog With {.Title = If(DE, "Zieldatei wählen", "Select destination file"),
                                            .Filter = If(DE, "Zeichnung", "Drawing") & " (*.dwg)|*.dwg"}
        End Function
    End Class

    ''' <summary>Offers the xref path types absolute and relative, labelled in German or English.</summary>
    Public Class AcXrefPathtypeConverter
        Inherits TypeConverter

        ''' <summary>
        ''' The three arrays are parallel: index i of pValuesToUse is labelled by index i of each
        ''' label array, so a new value needs a label in both languages.
        ''' </summary>
        Private Shared ReadOnly pValuesToUse() As PathOption = {PathOption.AbsolutePath, PathOption.RelativePath}
        Private Shared ReadOnly pValuesToShowDE() As String = {"Absoluter Pfad", "Relativer Pfad"}
        Private Shared ReadOnly pValuesToShowEN() As String = {"Absolute path", "Relative path"}

        Private Shared Function ValuesToShow() As String()
            If CBoxBase.LanguageCodeShort.StartsWith("DE") Then Return pValuesToShowDE
            Return pValuesToShowEN
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Exclusive values make the grid offer a drop-down list only, without free text.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            ' The grid gets the enum values here and shows them through ConvertTo.
            Return New StandardValuesCollection(pValuesToUse)
        End Function

        Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
            ' Only labels of the current language are looked up: under a German UI "Relativer
            ' Pfad" gives index 1 and so RelativePath, while the English label falls through to
            ' the base class, which throws for a string.
            Dim Idx As Integer = Array.IndexOf(ValuesToShow(), CStr(value))
            If Idx < 0 Then Return MyBase.ConvertFrom(context, culture, value)
            Return pValuesToUse(Idx)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            ' The cast selects the non-generic IndexOf, which compares the boxed value by Equals;
            ' a PathOption outside the list gives -1, and the base class then returns its
            ' ToString.
            Dim Idx As Integer = Array.IndexOf(CType(pValuesToUse, Array), value)
            If destinationType Is GetType(String) AndAlso Idx >= 0 Then Return ValuesToShow()(Idx)
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Namespace
