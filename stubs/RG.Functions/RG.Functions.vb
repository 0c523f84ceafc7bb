' Stand-in for the maker's RG.Functions library: only the members that the update service calls.
Namespace RG.Functions

    Public Class FLogs
        Public Enum TipoLogEnum
            General
            Errores
        End Enum

        Private Shared ReadOnly Bloqueo As New Object

        ' Appends a dated line to the log of that kind in the program's folder.
        Public Shared Sub Escribe(ByVal Mensaje As String, Optional ByVal Tipo As TipoLogEnum = TipoLogEnum.General)
            SyncLock Bloqueo
                IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Tipo.ToString() & ".log"),
                                      Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Mensaje & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Class FCliente
        Implements IDisposable

        Private Cliente As Net.Sockets.TcpClient

        Public Property IPDelHost As String
        Public Property PuertoDelHost As Integer

        Public Sub Conectar()
            Cliente = New Net.Sockets.TcpClient(IPDelHost, PuertoDelHost)
        End Sub

        Public Sub EnviarDatos(ByVal Datos As String)
            Dim bytes = Text.Encoding.UTF8.GetBytes(Datos)
            Cliente.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub Desconectar()
            Cliente.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Cliente.Dispose()
        End Sub
    End Class

    Public Class FArchivos
    End Class

End Namespace
