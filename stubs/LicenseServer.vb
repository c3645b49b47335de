' Stand-in for the licence server that the library's messages name (a network computer running the
' licence manager, reached by server name and TCP port). No such server exists here: this stand-in
' answers every request with a refusal, and holds no key, licence file or machine id that passes.
Namespace LicenseServerStandIn
    Public Class LicenseServer
        Public Shared Property ServerName As String = "localhost"
        Public Shared Property TcpPort As Integer = 0

        ''' <summary>Asks for a licence seat of the product; always refused.</summary>
        Public Shared Function Checkout(ByVal product As String, ByVal version As String, ByVal machineId As String) As Boolean
            Return False
        End Function

        ''' <summary>Hands a seat back; there is never one to hand back.</summary>
        Public Shared Function Release(ByVal product As String, ByVal machineId As String) As Boolean
            Return False
        End Function
    End Class
End Namespace
