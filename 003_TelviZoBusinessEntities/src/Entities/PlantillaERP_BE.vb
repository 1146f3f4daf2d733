''' <summary>
''' Holds Archivo, IDTipo and Plantilla as three plain properties with no logic.
''' </summary>
Public Class PlantillaERP_BE

    Public Property Archivo As String
    Public Property IDTipo As Integer
    Public Property Plantilla As String
End Class
