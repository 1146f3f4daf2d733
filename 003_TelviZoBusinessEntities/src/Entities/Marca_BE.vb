''' <summary>
''' Holds one record keyed by the Integer Codigo_Marca, the same type as CODIGO_MARCA in
''' MotorPromocionesMarcas_BE.
''' </summary>
Public Class Marca_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Marca As Integer
    Public Property IdAuditoria As Integer
    Public Property Marca As String
End Class
