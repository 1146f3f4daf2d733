''' <summary>
''' Same two properties as Zonas_BE, declared as a separate class.
''' </summary>
Public Class Zonas_Comercial_BE

    Public Property IdZona As Integer
    Public Property Zona As String
End Class
