Namespace ServicioWeb

    <System.Web.Services.WebServiceBindingAttribute(Name:="wsLanbeToSoap", [Namespace]:="http://tempuri.org/")> _
    Partial Public Class wsLanbeTo
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint comes from the application settings when the proxy is built, so each call
        ''' goes to that URL unless Url is set afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.LANBETO.Service.Update.My.MySettings.Default.LANBETO_Service_Update_ServicioWeb_wsLanbeTo
        End Sub

        ''' <summary>
        ''' Each method posts a SOAP document request with the action URI in its attribute; Invoke
        ''' sends the object array's items, in order, as the parameters and returns the reply's
        ''' values as an array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ObtenerRutasActualizaciones")> _
        Public Function ObtenerRutasActualizaciones() As Archivos()
            ' Element 0 of Invoke's result is the deserialized reply, cast here to an array of
            ' Archivos.
            Return CType(Me.Invoke("ObtenerRutasActualizaciones", New Object() {})(0), Archivos())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ObtenerActualizacionesV2")> _
        Public Function ObtenerActualizacionesV2(ByVal Maquina As String) As Actualizacion()
            Return CType(Me.Invoke("ObtenerActualizacionesV2", New Object() {Maquina})(0), Actualizacion())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ValidaProcesado")> _
        Public Function ValidaProcesado(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String) As Boolean
            ' The reply's first value is cast to Boolean; a reply of another type makes the cast
            ' throw.
            Return CType(Me.Invoke("ValidaProcesado", New Object() {MD5, Maquina, Tipo})(0), Boolean)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MarcarProcesando")> _
        Public Sub MarcarProcesando(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String)
            ' The Marcar and Quitar methods discard Invoke's result and send MD5, Maquina and Tipo
            ' in that order.
            Me.Invoke("MarcarProcesando", New Object() {MD5, Maquina, Tipo})
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MarcarDescargado")> _
        Public Sub MarcarDescargado(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String)
            Me.Invoke("MarcarDescargado", New Object() {MD5, Maquina, Tipo})
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MarcarInstalado")> _
        Public Sub MarcarInstalado(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String)
            Me.Invoke("MarcarInstalado", New Object() {MD5, Maquina, Tipo})
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/MarcarError")> _
        Public Sub MarcarError(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String, ByVal Mensaje As String)
            ' MarcarError sends Mensaje as a fourth value after the same three.
            Me.Invoke("MarcarError", New Object() {MD5, Maquina, Tipo, Mensaje})
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/QuitarProcesando")> _
        Public Sub QuitarProcesando(ByVal MD5 As String, ByVal Maquina As String, ByVal Tipo As String)
            Me.Invoke("QuitarProcesando", New Object() {MD5, Maquina, Tipo})
        End Sub
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")> _
    Partial Public Class Archivos
        ''' <summary>
        ''' clsDescarga.Descargar appends the file name straight onto Ruta when Internet is True, so
        ''' such a route needs its trailing slash; otherwise the two are joined as a path.
        ''' </summary>
        Public Property Ruta As String
        Public Property Internet As Boolean
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")> _
    Partial Public Class Actualizacion
        ''' <summary>
        ''' Each property maps to an XML element of the same name when the reply is deserialized.
        ''' </summary>
        Public Property Nombre As String
        Public Property RutaLocal As String
        Public Property MD5 As String
        Public Property Tipo As String
        Public Property Descargado As Boolean
        Public Property Instalado As Boolean
        Public Property Errores As Boolean
        Public Property Critico As Boolean
    End Class
End Namespace
