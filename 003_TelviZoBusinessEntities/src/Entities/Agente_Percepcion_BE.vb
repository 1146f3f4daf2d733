''' <summary>
''' Holds only a RUC and a Razon_Social, both as plain text.
''' </summary>
Public Class Agente_Percepcion_BE

    Public Property Razon_Social As String
    Public Property RUC As String
End Class
