Imports System.Threading
Imports System.ServiceProcess
Imports RG.Functions
Imports RG.Functions.FLogs
Imports Tools.Tools
Imports System.Collections.Generic

Imports LANBETO.Service.Update.ServicioWeb
Imports System.Runtime.InteropServices
''' <summary>
''' Servicio de Actualizaciones
''' </summary>
Public Class Service1
    ''' <summary>
    ''' Runs as a Windows service that polls a web service for updates pending on this machine and
    ''' hands each one to a download-and-install object, which reports each stage back to the web
    ''' service. OnStart reads the poll interval from Config.xml, checks that the web service can be
    ''' reached and loads the download routes. It then starts a timer that fires at once and then
    ''' repeatedly. Each tick reloads configuration if needed and, unless a pass is still marked as
    ''' running, queries and processes updates. The Trabajando and ConfiguracionCargada flags are
    ''' shared by OnStart, the timer callback and the end of each pass, so every finished pass makes
    ''' the next tick reload configuration.
    ''' </summary>
    Private oTimer As Threading.Timer
    ''' <summary>
    ''' Marks a pass in progress: set at the start of ConsultarActualizaciones, and cleared by
    ''' VerificaActualizaciones or by the outer catch in OnTimedEvent.
    ''' </summary>
    Private Trabajando As Boolean = False

    Private Path_Actualizaciones As String
    Private Path_Local As String
    ''' <summary>
    ''' Timer period in seconds. If reading Config.xml throws, it stays 0, and a zero period makes
    ''' the timer fire only once.
    ''' </summary>
    Private Segundos As Integer


    Private fn As New FArchivos

    Private ConfiguracionCargada As Boolean = False
    ''' <summary>
    ''' Rebuilt by CargarConfiguracion, and every Parametros built in the same pass points to this
    ''' same list.
    ''' </summary>
    Private ListaRutas As List(Of Archivos)

    Private ws As New ServicioWeb.wsLanbeTo

    ''' <summary>
    ''' Carries one update's fields from the web-service item into ProcesaActualizacion. As a
    ''' Structure it is copied when passed ByVal, but Rutas still refers to the shared list.
    ''' </summary>
    Structure Parametros
        Property Nombre As String
        Property RutaLocal As String
        Property MD5 As String
        Property Rutas As List(Of Archivos)
        Property Tipo As String
        Property Maquina As String
        Property Descargado As Boolean
        Property Instalado As Boolean
        Property ConError As Boolean
        Property Critica As Boolean
    End Structure

    Private Sub DetectaServicio()
        ' A failed check throws, so the caller's catch logs it and ConfiguracionCargada stays
        ' False.
        If Not Tools.Tools.ValidaServicios(Me.ws, "/wsLanbeTo/wsLanbeto.asmx", "203.0.113.7", "203.0.113.44") Then
            Throw New Exception("No se pudo conectar con el servicio web")
        End If
    End Sub

    Public Sub CargarConfiguracion()
        ' Replaces the list rather than appending, copying only Ruta and Internet from each item.
        ListaRutas = New List(Of Archivos)
        Dim archivo As Archivos

        For Each item In ws.ObtenerRutasActualizaciones()
            archivo = New Archivos
            archivo.Ruta = item.Ruta
            archivo.Internet = item.Internet

            ListaRutas.Add(archivo)
        Next
    End Sub


    ''' <summary>
    ''' Evento de Inicio del Servicio
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim TiempoServicio As New TimerCallback(AddressOf OnTimedEvent)
        FLogs.Escribe("Inicia Servicio")

        ConfiguracionCargada = False


        ' Errors are logged and swallowed so the service still starts. The first tick then retries
        ' the check and the route load.
        Try
            Segundos = modGlobal.leerXml(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "Config.xml"), "/Configuracion/Segundos")
            DetectaServicio()


            CargarConfiguracion()


            ConfiguracionCargada = True
            Trabajando = False

            FLogs.Escribe("Configuracion Cargada")

        Catch ex As Exception
            FLogs.Escribe("Error #500: " & ex.Message, FLogs.TipoLogEnum.Errores)
        End Try


        ' A due time of 0 runs the first tick immediately. For example, Segundos = 30 gives a
        ' period of 30000 ms.
        oTimer = New Threading.Timer(TiempoServicio, Nothing, 0, Segundos * 1000)
    End Sub

    Private Sub OnTimedEvent(ByVal state As Object)
        Try
            ' Retries configuration on every tick until it succeeds. The inner catch keeps that
            ' failure away from the outer reset.
            If Not ConfiguracionCargada Then
                Try
                    DetectaServicio()
                    CargarConfiguracion()

                    ConfiguracionCargada = True
                    FLogs.Escribe("Configuracion Cargada")
                Catch ex As Exception
                    FLogs.Escribe("Error #500: " & ex.Message, FLogs.TipoLogEnum.Errores)
                End Try

            End If
            If ConfiguracionCargada Then
                If Not Trabajando Then
                    ConsultarActualizaciones()
                    ' Runs whenever ConsultarActualizaciones returns normally, even with zero
                    ' updates, so the notice is sent and configuration reloads after each pass.
                    VerificaActualizaciones()
                End If
            End If
        Catch ex As Exception
            ' Any error during a pass resets both flags, so the next tick reloads configuration
            ' and can start a new pass.
            Trabajando = False
            ConfiguracionCargada = False
            FLogs.Escribe("Error #501: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Evento que se ejecuta cuando se detiene el servicio
    ''' </summary>
    Protected Overrides Sub OnStop()
        oTimer.Dispose()
        FLogs.Escribe("Servicio Detenido")
    End Sub

    ''' <summary>
    ''' Sends one text message to a listener on localhost port 9005 and waits a second before
    ''' disconnecting. Any failure, including a missing listener, is ignored.
    ''' </summary>
    Private Sub Notificacion(ByVal Mensaje As String)
        Try
            Dim cliente As New RG.Functions.FCliente
            cliente.IPDelHost = "localhost"
            cliente.PuertoDelHost = 9005
            cliente.Conectar()

            cliente.EnviarDatos(Mensaje)
            Thread.Sleep(1000)
            cliente.Desconectar()
            cliente.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ends a pass: it notifies, frees the service for the next pass and forces a configuration
    ''' reload.
    ''' </summary>
    Private Sub VerificaActualizaciones()
        Notificacion("Se ha Actualizado el Sistema")
        Trabajando = False
        ConfiguracionCargada = False
        Return
    End Sub

    Private Sub ConsultarActualizaciones()
        Trabajando = True

        Dim actualizaciones = ws.ObtenerActualizacionesV2(My.Computer.Name)
        Dim parametro As Parametros
        ' Warns only when at least one update came back.
        If actualizaciones.Length > 0 Then
            Notificacion("Se instalaran actualizaciones, podria cerrarse el sistema varias veces")
        End If

        For Each item In actualizaciones
            ' Skips items the web service already reports as processed for this MD5, machine and
            ' type.
            If Not ws.ValidaProcesado(item.MD5, My.Computer.Name, item.Tipo) Then

                parametro = New Parametros
                parametro.Nombre = item.Nombre
                parametro.RutaLocal = item.RutaLocal
                parametro.MD5 = item.MD5
                parametro.Rutas = ListaRutas
                parametro.Maquina = My.Computer.Name
                parametro.Tipo = item.Tipo
                parametro.Descargado = item.Descargado
                parametro.Instalado = item.Instalado
                parametro.ConError = item.Errores
                parametro.Critica = item.Critico

                ProcesaActualizacion(parametro)


            End If

        Next
    End Sub

    Private Sub ProcesaActualizacion(ByVal P As Parametros)
        Dim Descarga As New clsDescarga

        ' Handlers are attached before Iniciar, so events raised during it reach the web-service
        ' markers below.
        AddHandler Descarga.MarcoError, AddressOf ErrArchivo
        AddHandler Descarga.Completa, AddressOf ActCompleta
        AddHandler Descarga.Procesando, AddressOf ActProcesando
        AddHandler Descarga.Descargando, AddressOf ActDescargando
        AddHandler Descarga.Instalando, AddressOf ActInstalando

        With Descarga
            .Nombre = P.Nombre
            .RutaLocal = P.RutaLocal
            .MD5 = P.MD5
            .RutasDescargas = P.Rutas
            .Tipo = P.Tipo
            .Maquina = P.Maquina
            .YaDescargado = P.Descargado
            .YaInstalado = P.Instalado
            .ConError = P.ConError
            .Critica = P.Critica
            .Iniciar()
        End With
        Descarga = Nothing
    End Sub

    Private Sub ErrArchivo(Sender As Object, err As String)
        ' Reads md5, maquina and tipo from Sender through late binding. It records the error first
        ' and then clears the processing mark.
        ws.MarcarError(Sender.md5, Sender.maquina, Sender.tipo, err)
        ws.QuitarProcesando(Sender.md5, Sender.maquina, Sender.tipo)
        FLogs.Escribe("Error #600:" & err, FLogs.TipoLogEnum.Errores)
    End Sub

    Private Sub ActCompleta(Sender)
        FLogs.Escribe("Actualizacion Correcta: " & Sender.nombre)
    End Sub

    Private Sub ActProcesando(Sender)
        ' This handler and the next two report one stage each, keyed by md5, machine and type.
        ws.MarcarProcesando(Sender.md5, Sender.maquina, Sender.tipo)
    End Sub

    Private Sub ActDescargando(Sender)

        ws.MarcarDescargado(Sender.md5, Sender.maquina, Sender.tipo)
    End Sub

    Private Sub ActInstalando(Sender)
        ws.MarcarInstalado(Sender.md5, Sender.maquina, Sender.tipo)
    End Sub


End Class
