Imports LANBETO.Service.Update.ServicioWeb
''' <summary>
''' Descarga, verifica e instala una actualizacion
''' </summary>
Public Class clsDescarga
    Public Event Procesando(ByVal Sender As Object)
    Public Event Descargando(ByVal Sender As Object)
    Public Event Instalando(ByVal Sender As Object)
    Public Event Completa(ByVal Sender As Object)
    Public Event MarcoError(ByVal Sender As Object, ByVal err As String)

    Property Nombre As String
    Property RutaLocal As String
    Property MD5 As String
    Property RutasDescargas As List(Of Archivos)
    Property Tipo As String
    Property Maquina As String
    Property YaDescargado As Boolean
    Property YaInstalado As Boolean
    Property ConError As Boolean
    Property Critica As Boolean

    ''' <summary>
    ''' Raises Procesando first, then Descargando only if it downloaded and Instalando only if it
    ''' copied, and ends with Completa; any exception becomes MarcoError with its message instead,
    ''' so callers learn the outcome only through events.
    ''' </summary>
    Public Sub Iniciar()
        RaiseEvent Procesando(Me)
        Try
            ' The download sits under Descargas beside the program; with YaDescargado set that
            ' file must already exist, or OpenRead fails into MarcoError.
            Dim Descargado = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Descargas", Nombre)
            If Not YaDescargado Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Descargado))
                ' Exists stops at the first route whose Descargar returns True, so later routes
                ' are not tried; an empty list throws.
                If Not RutasDescargas.Exists(Function(ruta) Descargar(ruta, Descargado)) Then
                    Throw New Exception("No se encontro " & Nombre & " en las rutas de descarga")
                End If
                RaiseEvent Descargando(Me)
            End If

            Using Calculo = Security.Cryptography.MD5.Create(), Archivo = IO.File.OpenRead(Descargado)
                ' BitConverter writes uppercase pairs with dashes, as bytes 0x4D 0x18 give
                ' "4D-18"; stripping the dashes and upper-casing MD5 lets a lowercase expected
                ' hash match.
                If BitConverter.ToString(Calculo.ComputeHash(Archivo)).Replace("-", "") <> UCase(MD5) Then
                    Throw New Exception("El MD5 de " & Nombre & " no coincide")
                End If
            End Using

            If Not YaInstalado Then
                IO.Directory.CreateDirectory(RutaLocal)
                IO.File.Copy(Descargado, IO.Path.Combine(RutaLocal, Nombre), True)
                RaiseEvent Instalando(Me)
            End If
            RaiseEvent Completa(Me)
        Catch ex As Exception
            RaiseEvent MarcoError(Me, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Trae el archivo de una ruta; False si la ruta no lo tiene
    ''' </summary>
    Private Function Descargar(ByVal Ruta As Archivos, ByVal Destino As String) As Boolean
        Try
            If Ruta.Internet Then
                Using cliente As New Net.WebClient
                    ' The name is concatenated, not path-combined, so the URL prefix must end in a
                    ' slash.
                    cliente.DownloadFile(Ruta.Ruta & Nombre, Destino)
                End Using
            Else
                IO.File.Copy(IO.Path.Combine(Ruta.Ruta, Nombre), Destino, True)
            End If
            Return True
        Catch
            ' Any failure counts as this route not having the file, so the next route is tried.
            Return False
        End Try
    End Function
End Class
