''' <summary>
''' Holds three text fields and an Integer IdAuditoria, with no logic.
''' </summary>
Public Class SRI_Sustento_Comprobante_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Sustento As String
    Public Property IdAuditoria As Integer
    Public Property Tipo_Sustento As String
End Class
