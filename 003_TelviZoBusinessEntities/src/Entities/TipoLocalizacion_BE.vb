''' <summary>
''' Holds an Integer key, an Integer Nivel and the Tipo_Localizacion text.
''' </summary>
Public Class TipoLocalizacion_BE

    Public Property IdTipo_Localizacion As Integer
    Public Property Nivel As Integer
    Public Property Tipo_Localizacion As String
End Class
