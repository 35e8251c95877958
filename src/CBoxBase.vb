Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Global.CBoxToolsCAD

    ''' <summary>
    ''' The base of every CBox script module: its names and dates for the module list, its
    ''' initialisation and its task, and the licence check.
    ''' </summary>
    Public MustInherit Class CBoxBase
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemDescription As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemGroupName As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        <Browsable(False)> Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionIntroduction As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
        Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
        Public MustOverride Function executeFunction(Optional ByVal AcadDoc As Document = Nothing) As Boolean

        ''' <summary>The two-letter code of the current UI culture, e.g. "DE" or "EN".</summary>
        Public Shared ReadOnly Property LanguageCodeShort As String
            Get
                Return CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
            End Get
        End Property

        ''' <summary>The index of the current language into CBoxConstants' per-language arrays: 0 English, 1 German.</summary>
        Public Shared ReadOnly Property LanguageCodeAsInt As Integer
            Get
                If LanguageCodeShort.StartsWith("DE") Then Return 1
                Return 0
            End Get
        End Property

        ''' <summary>Asks the licence service whether this module's assembly is activated for one of ModuleLimitedToCompanies.</summary>
        Public Function IsActivated(ByVal ModuleAssembly As Assembly) As Boolean
            Return TORTERIO.Licensing.LicenceService.IsActivated(CBoxConstants.TORTERIORegAppName, ModuleAssembly.GetName().Name, ModuleLimitedToCompanies)
        End Function
    End Class

    Public Module CBoxConstants
        Public ReadOnly CBoxGroupName_USERSPECOMV() As String = {"User specific OMV", "Benutzerspezifisch OMV"}
        Public Const TORTERIORegAppName As String = "TORTERIO_CBOX"

        Public Function DEG2RAD(ByVal Degrees As Double) As Double
            Return Degrees * Math.PI / 180.0
        End Function
    End Module

End Namespace
