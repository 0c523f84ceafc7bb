' Stand-in for the wsLanbeTo SOAP web service: answers the proxy's calls on http://127.0.0.1:8089/ from the
' data file named on the command line, and writes each machine's state of each update back into that file.
Module Program
    Private ReadOnly Datos As New Xml.XmlDocument
    Private Archivo As String

    Sub Main(ByVal args() As String)
        Archivo = args(0)
        Dim servidor As New Net.HttpListener
        servidor.Prefixes.Add("http://127.0.0.1:8089/")
        servidor.Start()
        Do
            Dim contexto = servidor.GetContext()
            Dim peticion As New Xml.XmlDocument
            peticion.Load(contexto.Request.InputStream)
            Dim llamada = CType(peticion.DocumentElement("Body", "http://schemas.xmlsoap.org/soap/envelope/").FirstChild, Xml.XmlElement)
            Datos.Load(Archivo)
            Dim respuesta = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" &
                llamada.LocalName & "Response xmlns=""http://tempuri.org/"">" & Responder(llamada) & "</" & llamada.LocalName & "Response></soap:Body></soap:Envelope>")
            contexto.Response.ContentType = "text/xml; charset=utf-8"
            contexto.Response.OutputStream.Write(respuesta, 0, respuesta.Length)
            contexto.Response.Close()
        Loop
    End Sub

    Private Function Responder(ByVal P As Xml.XmlElement) As String
        Dim Metodo = P.LocalName
        Dim Resultado As String = Nothing
        Select Case Metodo
            Case "ObtenerRutasActualizaciones"
                Resultado = String.Concat(From ruta As Xml.XmlElement In Datos.SelectNodes("/Datos/Ruta")
                                          Select "<Archivos>" & Campos(ruta, "Ruta", "Internet") & "</Archivos>")
            Case "ObtenerActualizacionesV2"
                Resultado = String.Concat(From actualizacion As Xml.XmlElement In Datos.SelectNodes("/Datos/Actualizacion")
                                          Let maquina = Estado(actualizacion, Valor(P, "Maquina"))
                                          Select "<Actualizacion>" & Campos(actualizacion, "Nombre", "RutaLocal", "MD5", "Tipo", "Critico") &
                                              Campos(maquina, "Descargado", "Instalado") & "<Errores>" & LCase(maquina.GetAttribute("Error") <> "") & "</Errores></Actualizacion>")
            Case "ValidaProcesado"
                Resultado = Estado(P).GetAttribute("Instalado")
            Case "MarcarProcesando", "MarcarDescargado", "MarcarInstalado"
                Estado(P).SetAttribute(Metodo.Replace("Marcar", ""), "true")
            Case "QuitarProcesando"
                Estado(P).SetAttribute("Procesando", "false")
            Case "MarcarError"
                Estado(P).SetAttribute("Error", Valor(P, "Mensaje"))
        End Select
        If Resultado IsNot Nothing Then Return "<" & Metodo & "Result>" & Resultado & "</" & Metodo & "Result>"
        Datos.Save(Archivo)
        Return ""
    End Function

    Private Function Valor(ByVal P As Xml.XmlElement, ByVal Nombre As String) As String
        Return P(Nombre, "http://tempuri.org/")?.InnerText
    End Function

    Private Function Campos(ByVal Elemento As Xml.XmlElement, ByVal ParamArray Nombres() As String) As String
        Return String.Concat(Nombres.Select(Function(n) "<" & n & ">" & Security.SecurityElement.Escape(Elemento.GetAttribute(n)) & "</" & n & ">"))
    End Function

    ' The state of the update named by MD5 and Tipo on the machine named in the call
    Private Function Estado(ByVal P As Xml.XmlElement) As Xml.XmlElement
        Return Estado(Datos.SelectNodes("/Datos/Actualizacion").Cast(Of Xml.XmlElement).First(
            Function(a) a.GetAttribute("MD5") = Valor(P, "MD5") AndAlso a.GetAttribute("Tipo") = Valor(P, "Tipo")), Valor(P, "Maquina"))
    End Function

    Private Function Estado(ByVal Actualizacion As Xml.XmlElement, ByVal Maquina As String) As Xml.XmlElement
        For Each existente As Xml.XmlElement In Actualizacion.SelectNodes("Maquina")
            If existente.GetAttribute("Nombre") = Maquina Then Return existente
        Next
        Dim nuevo = Datos.CreateElement("Maquina")
        nuevo.SetAttribute("Nombre", Maquina)
        For Each campo In {"Procesando", "Descargado", "Instalado"}
            nuevo.SetAttribute(campo, "false")
        Next
        nuevo.SetAttribute("Error", "")
        Return CType(Actualizacion.AppendChild(nuevo), Xml.XmlElement)
    End Function
End Module
