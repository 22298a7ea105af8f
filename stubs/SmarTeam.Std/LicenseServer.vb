' Stand-in for the licence server. There is none to be had here, so it refuses every request and
' says why; no key, setting or date changes that.
Namespace Licensing

    Public Class LicenseServer
        Public Shared Function RequestLicense(ByVal Feature As String, ByVal Login As String, ByRef Reason As String) As Boolean
            Reason = "no licence server grants " & Feature & " to " & Login
            Return False
        End Function
    End Class

End Namespace
