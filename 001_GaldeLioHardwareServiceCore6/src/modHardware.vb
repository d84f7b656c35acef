''' <summary>Addresses of the server's services, as clients reach them.</summary>
Public Module modHardware

    ''' <summary>
    ''' The base address of the v6 HTTP API on host and port: ("127.0.0.1", 9180, False) gives
    ''' http://127.0.0.1:9180/HardwareV6.
    ''' </summary>
    Public Function GetServiceAddressv6(host As String, port As Integer, secure As Boolean) As String
        Return $"{If(secure, "https", "http")}://{host}:{port}/{HardwareServer.ServiceBasePathv6}"
    End Function

End Module
