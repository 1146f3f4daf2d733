''' <summary>
''' An integer id and a string name, with no logic.
''' </summary>
Public Class Zonas_BE

    Public Property IdZona As Integer
    Public Property Zona As String
End Class
