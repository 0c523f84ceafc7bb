' Stand-in for the maker's Tools library: only the member that the update service calls.
Namespace Tools

    Public Class Tools
        ' True when the web service's own host and port take a TCP connection; the addresses passed in are not contacted.
        Public Shared Function ValidaServicios(ByVal ws As Web.Services.Protocols.HttpWebClientProtocol, ByVal Ruta As String, ByVal ParamArray Servidores() As String) As Boolean
            Dim url As New Uri(ws.Url)
            Try
                Using cliente As New Net.Sockets.TcpClient(url.Host, url.Port)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

End Namespace
