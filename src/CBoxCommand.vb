Imports System.Reflection
Imports System.Windows.Forms
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools

''' <summary>The command AutoCAD calls to start the CBox.</summary>
Public Class CBoxCommands
    ''' <summary>
    ''' AutoCAD registers CBOX through this attribute, and each call builds a new dialog, so every
    ''' module is created and initialised again and option values edited in an earlier run are not
    ''' kept.
    ''' </summary>
    <CommandMethod("CBOX")>
    Public Sub CBox()
        AcadApp.ShowModalDialog(New CBoxDialog)
    End Sub
End Class

''' <summary>Lists the script modules of this assembly, edits the selected one's options and runs it.</summary>
Public Class CBoxDialog
    Inherits Form

    Private ReadOnly DE As Boolean = CBoxBase.LanguageCodeShort.StartsWith("DE")
    ''' <summary>
    ''' DisplayMember makes the combo box show each module's AcScriptItemName_DISPLAY instead of its
    ''' ToString.
    ''' </summary>
    Friend ReadOnly ModuleList As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "AcScriptItemName_DISPLAY"}
    Friend ReadOnly ModuleInfo As New TextBox With {.Dock = DockStyle.Top, .Multiline = True, .ReadOnly = True, .Height = 110, .ScrollBars = ScrollBars.Vertical}
    Friend ReadOnly Grid As New PropertyGrid With {.Dock = DockStyle.Fill}
    Friend ReadOnly ExecuteButton As New Button With {.Dock = DockStyle.Bottom, .Height = 30}
    Friend ReadOnly RunMessages As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .ReadOnly = True, .Height = 130, .ScrollBars = ScrollBars.Vertical}

    Public Sub New()
        Text = "CBox"
        Width = 640
        Height = 640
        ExecuteButton.Text = If(DE, "Ausführen", "Execute")
        ' Docking runs from the last control to the first, so the grid fills what is left.
        Controls.AddRange({Grid, ModuleInfo, ModuleList, ExecuteButton, RunMessages})
        Dim Folder As String = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        ' Only public, non-abstract subclasses of CBoxBase are listed, in the order GetTypes
        ' returns them; CreateInstance needs a public parameterless constructor and throws without
        ' one.
        For Each T As Type In Assembly.GetExecutingAssembly().GetTypes()
            If T.IsPublic AndAlso Not T.IsAbstract AndAlso T.IsSubclassOf(GetType(CBoxBase)) Then
                Dim Item As CBoxBase = Activator.CreateInstance(T)
                ' A module is listed only when it reports itself enabled and its initAssembly
                ' accepts the assembly's folder; And Also skips initAssembly for disabled modules.
                If Item.AcScriptItemEnabled AndAlso Item.initAssembly(Folder) Then ModuleList.Items.Add(Item)
            End If
        Next
        ' The handler is attached before index 0 is selected, so that selection fills the grid and
        ' the info box for the first module.
        AddHandler ModuleList.SelectedIndexChanged, AddressOf ModuleSelected
        AddHandler ExecuteButton.Click, Sub() ExecuteModule()
        If ModuleList.Items.Count > 0 Then ModuleList.SelectedIndex = 0
    End Sub

    Private Sub ModuleSelected(ByVal sender As Object, ByVal e As EventArgs)
        Dim Item As CBoxBase = ModuleList.SelectedItem
        ' The grid edits the module object itself, so the values set here are the ones
        ' executeFunction reads; the Browsable(False) members of CBoxBase stay out of the grid.
        Grid.SelectedObject = Item
        ModuleInfo.Text = Item.AcScriptItemDescription & vbCrLf & vbCrLf & Item.AcScriptItemDescriptionsLong() & vbCrLf & vbCrLf &
            If(DE, "Eingeführt: ", "Introduced: ") & Item.DateFunctionIntroduction & ", " & If(DE, "letzte Änderung: ", "last update: ") & Item.DateFunctionLastUpdate
    End Sub

    ''' <summary>Runs the selected module on the active drawing and shows the messages of the run.</summary>
    Friend Sub ExecuteModule()
        Dim Item As CBoxBase = ModuleList.SelectedItem
        ' The shared list is emptied first so that only this run's messages are shown.
        TORTERIOMessaging.Messages.Clear()
        Dim Ok As Boolean = Item.executeFunction(AcadApp.DocumentManager.MdiActiveDocument)
        Dim Lines As List(Of String) = TORTERIOMessaging.Messages.Select(Function(M) M.ToString()).ToList()
        ' The outcome line goes after the module's own messages, e.g. two warnings and then "Run
        ' failed.".
        Lines.Add(If(Ok, If(DE, "Ausführung erfolgreich.", "Run succeeded."), If(DE, "Ausführung fehlgeschlagen.", "Run failed.")))
        RunMessages.Text = String.Join(vbCrLf, Lines)
    End Sub
End Class
