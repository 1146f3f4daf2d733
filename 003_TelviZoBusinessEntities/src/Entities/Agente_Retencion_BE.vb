''' <summary>
''' The same two text fields as Agente_Percepcion_BE: RUC and Razon_Social.
''' </summary>
Public Class Agente_Retencion_BE

    Public Property Razon_Social As String
    Public Property RUC As String
End Class
