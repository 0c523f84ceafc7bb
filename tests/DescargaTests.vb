Imports LANBETO.Service.Update
Imports LANBETO.Service.Update.ServicioWeb
Imports Xunit

Public Class DescargaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder, removed
    ''' in Dispose.
    ''' </summary>
    Private ReadOnly Carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private ReadOnly Nombre As String = IO.Path.GetRandomFileName()
    ''' <summary>
    ''' Matches the RutaLocal that Iniciar sets plus Nombre, where a successful run installs the
    ''' file.
    ''' </summary>
    Private ReadOnly Instalado As String = IO.Path.Combine(Carpeta, "instalado", Nombre)
    Private ReadOnly Eventos As New List(Of String)

    ' A folder route; Contenido, when given, is written there as the update
    Private Function Ruta(ByVal Carpeta As String, Optional ByVal Contenido As String = Nothing) As Archivos
        IO.Directory.CreateDirectory(Carpeta)
        ' Without Contenido the folder exists but lacks the file, so Descargar's copy fails and
        ' the route is passed over.
        If Contenido IsNot Nothing Then IO.File.WriteAllText(IO.Path.Combine(Carpeta, Nombre), Contenido)
        Return New Archivos With {.Ruta = Carpeta}
    End Function

    Private Sub Iniciar(ByVal MD5 As String, ByVal ParamArray Rutas() As Archivos)
        ' YaDescargado and YaInstalado stay False, so each run downloads and installs.
        Dim descarga As New clsDescarga With {.Nombre = Nombre, .MD5 = MD5, .RutaLocal = IO.Path.Combine(Carpeta, "instalado"), .RutasDescargas = Rutas.ToList()}
        AddHandler descarga.Procesando, Sub(s) Eventos.Add("Procesando")
        AddHandler descarga.Descargando, Sub(s) Eventos.Add("Descargando")
        AddHandler descarga.Instalando, Sub(s) Eventos.Add("Instalando")
        AddHandler descarga.Completa, Sub(s) Eventos.Add("Completa")
        AddHandler descarga.MarcoError, Sub(s, err) Eventos.Add("MarcoError")
        descarga.Iniciar()
    End Sub

    <Fact>
    Public Sub RutaSinElArchivoSePasaPorAltoYSeInstalaDeLaSiguiente()
        ' The first route lacks the file; the second supplies "hola", whose hash the test expects
        ' to equal the given MD5.
        Iniciar("4D186321C1A7F0F354B297E8914AB240", Ruta(IO.Path.Combine(Carpeta, "vacia")), Ruta(IO.Path.Combine(Carpeta, "lan"), "hola"))

        Assert.Equal({"Procesando", "Descargando", "Instalando", "Completa"}, Eventos)
        Assert.Equal("hola", IO.File.ReadAllText(Instalado))
    End Sub

    <Fact>
    Public Sub RutaDeInternetSeDescargaPorSuUrl()
        Dim internet = Ruta(IO.Path.Combine(Carpeta, "web"), "hola")
        ' A folder's Uri becomes a file URI that WebClient can fetch; the slash is needed because
        ' Descargar appends the name directly.
        internet.Ruta = New Uri(internet.Ruta & "/").AbsoluteUri
        internet.Internet = True
        ' Lowercase hex, which still matches because Iniciar upper-cases MD5.
        Iniciar("4d186321c1a7f0f354b297e8914ab240", internet)

        Assert.Equal("hola", IO.File.ReadAllText(Instalado))
    End Sub

    <Fact>
    Public Sub MD5DistintoONingunaRutaConElArchivoMarcaErrorSinInstalar()
        ' A hash the content doesn't match: the download succeeds, then the check throws before
        ' installing.
        Iniciar("00000000000000000000000000000000", Ruta(IO.Path.Combine(Carpeta, "lan"), "hola"))
        Assert.Equal({"Procesando", "Descargando", "MarcoError"}, Eventos)

        Eventos.Clear()
        ' No route has the file, so Descargando never fires.
        Iniciar("4D186321C1A7F0F354B297E8914AB240", Ruta(IO.Path.Combine(Carpeta, "vacia")))
        Assert.Equal({"Procesando", "MarcoError"}, Eventos)
        Assert.False(IO.File.Exists(Instalado))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Carpeta, True)
    End Sub
End Class
