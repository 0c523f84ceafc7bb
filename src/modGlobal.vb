''' <summary>
''' Reads one value from an XML file: the public leerXml loads the file into a shared document with
''' external resolution disabled, then returns the inner text of the node the XPath selects. A
''' missing node throws.
''' </summary>
Public Module modGlobal
    Private objXMLDoc As Xml.XmlDocument

    Private Sub cargarXML(ByVal pathXml As String)
        objXMLDoc = New Xml.XmlDocument()
        objXMLDoc.XmlResolver = Nothing
        objXMLDoc.Load(pathXml)
    End Sub

    Private Function leerXml(ByVal nodo As String) As String
        Return objXMLDoc.SelectSingleNode(nodo).InnerText
    End Function

    Public Function leerXml(ByVal ruta As String, ByVal nodo As String) As String
        cargarXML(ruta)
        Return leerXml(nodo)
    End Function
End Module
