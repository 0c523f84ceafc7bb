Imports Xunit

' Runs the service as users do: its build under mono-service, the web service stand-in, a listener on port 9005
Public Class ServicioTests
    Implements IDisposable

    Private ReadOnly Carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Holds the copied service, the Config.xml that Preparar writes and the .log files that Logs
    ''' reads; every started process runs with it as working directory.
    ''' </summary>
    Private ReadOnly Programa As String = IO.Path.Combine(Carpeta, "servicio")
    Private ReadOnly Datos As String = IO.Path.Combine(Carpeta, "datos.xml")
    ''' <summary>
    ''' Each connection's whole text, read until the sender closes it, is queued for the wait in the
    ''' first test.
    ''' </summary>
    Private ReadOnly Recibido As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 9005)
    Private Servicio, WebService As Process

    Public Sub New()
        IO.Directory.CreateDirectory(Programa)
        For Each archivo In {"LANBETOServiceUpdate.exe", "LANBETOServiceUpdate.exe.config", "RG.Functions.dll"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, archivo), IO.Path.Combine(Programa, archivo))
        Next
        IO.Directory.CreateDirectory(IO.Path.Combine(Carpeta, "rutas"))
        ' Both files hold "hola"; only the MD5 that Preparar pairs with each name makes one pass
        ' and one fail.
        IO.File.WriteAllText(IO.Path.Combine(Carpeta, "rutas", "bueno.txt"), "hola")
        IO.File.WriteAllText(IO.Path.Combine(Carpeta, "rutas", "malo.txt"), "hola")
        Escucha.Start()
        ' The accept loop never exits on its own; once Dispose stops Escucha, AcceptTcpClient
        ' throws and the task ends.
        Task.Run(Sub()
                     Do
                         Using cliente = Escucha.AcceptTcpClient(), lector As New IO.StreamReader(cliente.GetStream())
                             Recibido.Enqueue(lector.ReadToEnd())
                         End Using
                     Loop
                 End Sub)
    End Sub

    Private Sub Preparar(ByVal Segundos As Integer, ByVal ParamArray Actualizaciones() As String)
        IO.File.WriteAllText(IO.Path.Combine(Programa, "Config.xml"), $"<Configuracion><Segundos>{Segundos}</Segundos></Configuracion>")
        ' Each update is given as "name:md5", split at the colon into Nombre and MD5; all share
        ' Tipo 1 and the destino folder, and the single route is a local folder ending in a slash.
        IO.File.WriteAllText(Datos, $"<Datos><Ruta Ruta=""{Carpeta}/rutas/"" Internet=""false"" />" & String.Concat(Actualizaciones.Select(Function(a) $"<Actualizacion Nombre=""{a.Split(":")(0)}"" RutaLocal=""{Carpeta}/destino"" MD5=""{a.Split(":")(1)}"" Tipo=""1"" Critico=""false"" />")) & "</Datos>")
    End Sub

    Private Function Iniciar(ByVal Programa As String, ByVal Argumentos As String) As Process
        ' The parameter Programa shadows the field, so Me.Programa is needed to set the working
        ' directory.
        Return Process.Start(New ProcessStartInfo(Programa, Argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Me.Programa})
    End Function

    Private Sub IniciarServicio()
        ' --no-daemon keeps mono-service in the foreground, so Servicio.Id is the process that
        ' Detener signals; -l puts its lock file in the test folder.
        Servicio = Iniciar("mono-service", $"--no-daemon -l:{Carpeta}/lock LANBETOServiceUpdate.exe")
    End Sub

    Private Sub IniciarWebService()
        WebService = Iniciar("mono", $"{AppDomain.CurrentDomain.BaseDirectory}/wsLanbeTo.exe {Datos}")
    End Sub

    Private Function Logs() As String
        Return String.Concat(IO.Directory.GetFiles(Programa, "*.log").Select(Function(log) IO.File.ReadAllText(log)))
    End Function

    ''' <summary>
    ''' Polls every 200 ms; after 60 seconds the assert fails with the logs as its message.
    ''' </summary>
    Private Sub Esperar(ByVal Condicion As Func(Of Boolean))
        Dim limite = Now.AddSeconds(60)
        Do Until Condicion()
            Assert.True(Now < limite, Logs())
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Sub Detener()
        ' SIGTERM lets the service stop normally, as the "Servicio Detenido" log check needs; the
        ' second wait lets it finish first.
        Process.Start("kill", $"-TERM {Servicio.Id}").WaitForExit()
        Servicio.WaitForExit()
    End Sub

    <Fact>
    Public Sub InstalaLasActualizacionesYReportaCadaPaso()
        Preparar(60, "bueno.txt:4d186321c1a7f0f354b297e8914ab240", "malo.txt:00000000000000000000000000000000")
        IniciarWebService()
        IniciarServicio()
        Esperar(Function() String.Concat(Recibido).Contains("Se ha Actualizado el Sistema"))
        Detener()

        Assert.Equal("hola", IO.File.ReadAllText(IO.Path.Combine(Carpeta, "destino", "bueno.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(Carpeta, "destino", "malo.txt")))
        Dim estados = XDocument.Load(Datos).Descendants("Maquina").ToList()
        Assert.Equal({"true", "true", ""}, {estados(0).@Descargado, estados(0).@Instalado, estados(0).@Error})
        Assert.Equal({"false", "false", "El MD5 de malo.txt no coincide"}, {estados(1).@Procesando, estados(1).@Instalado, estados(1).@Error})
        Assert.Contains("Se instalaran actualizaciones", String.Concat(Recibido))
        Assert.Contains("Actualizacion Correcta: bueno.txt", Logs())
        Assert.Contains("Error #600:El MD5 de malo.txt no coincide", Logs())
        Assert.Contains("Servicio Detenido", Logs())
    End Sub

    <Fact>
    Public Sub SinServicioWebReintentaEnElSiguienteCiclo()
        Preparar(1, "bueno.txt:4d186321c1a7f0f354b297e8914ab240")
        IniciarServicio()
        Esperar(Function() Logs().Contains("Error #500"))
        IniciarWebService()
        Esperar(Function() Logs().Contains("Actualizacion Correcta: bueno.txt"))
        Assert.Equal("hola", IO.File.ReadAllText(IO.Path.Combine(Carpeta, "destino", "bueno.txt")))
    End Sub

    <Fact>
    Public Sub InstallutilEjecutaElInstaladorDelServicio()
        Dim instalador = Iniciar("mono", "/usr/lib/mono/4.5/installutil.exe LANBETOServiceUpdate.exe")
        Dim salida = instalador.StandardOutput.ReadToEnd()
        instalador.WaitForExit()

        Assert.True(instalador.ExitCode = 0, salida)
        Assert.Contains("OnCommitted", salida)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Servicio IsNot Nothing AndAlso Not Servicio.HasExited Then Detener()
        If WebService IsNot Nothing Then WebService.Kill()
        Escucha.Stop()
        IO.Directory.Delete(Carpeta, True)
    End Sub
End Class
