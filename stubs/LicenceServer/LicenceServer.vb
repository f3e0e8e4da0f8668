' Stand-in for the licence server that the check modules ask for their activation.
' The real server cannot be had here; this one refuses every request, so the licence
' check stays in force: no start, setting or date is granted an activation.
Namespace TORTERIO.LicenceServer

    Public NotInheritable Class LicenceServerClient

        ''' <summary>
        ''' Asks the server to activate a module (application name and ID, the module's assembly name,
        ''' and the licensee companies the module is limited to). The stand-in always refuses.
        ''' </summary>
        Public Shared Function RequestActivation(RegAppName As String, RegAppID As String, AssemblyName As String, LimitedToCompanies As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
