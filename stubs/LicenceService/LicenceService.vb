' Stand-in for the CBox licence service, which can't be had here. It always refuses: no module is
' activated for any company. Compiled into the AutoCAD stand-in project.
Namespace TORTERIO.Licensing

    Public NotInheritable Class LicenceService
        ''' <summary>Whether the module assembly of the application is activated for one of the companies.</summary>
        Public Shared Function IsActivated(ByVal regAppName As String, ByVal assemblyName As String, ByVal companies As String) As Boolean
            Return False
        End Function
    End Class

End Namespace
