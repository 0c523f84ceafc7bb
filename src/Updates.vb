''' <summary>
''' Plain data holders: Updates pairs a file name with a numeric state and description, and
''' Actualizaciones wraps a list of Archivo records.
''' </summary>
Public Class Updates
    Public Property Archivo As String
    Public Property Estado As Integer
    Public Property Descripcion As String
End Class
Public Class Actualizaciones
    Public Property Archivos As List(Of Archivo)
End Class
Public Class Archivo
    Public Property Tipo As Integer
    Public Property Nombre As String
    Public Property Critica As Boolean
    Public Property MD5 As String
End Class
