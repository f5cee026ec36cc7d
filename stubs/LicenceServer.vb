' Stand-in for the maker's licence server, which can't be had here. It answers every request for
' a function's registration with a refusal: no key, setting or caller makes it say yes.
Namespace Global.LicenceServer

    Public NotInheritable Class LicenceServerClient

        ''' <summary>Asks for the registration of a function (reg app name and id, assembly name).</summary>
        Public Shared Function IsRegistered(ByVal RegAppName As String, ByVal RegAppID As String, ByVal AssemblyName As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
