''' <summary>
''' Holds Codigo_Concepto_Retencion and Concepto_Retencion text with a Decimal Porcentaje,
''' Codigo_Estado and IdAuditoria.
''' </summary>
Public Class SRI_Concepto_Retencion_BE

    Public Property Codigo_Concepto_Retencion As String
    Public Property Codigo_Estado As String
    Public Property Concepto_Retencion As String
    Public Property IdAuditoria As Integer
    Public Property Porcentaje As Decimal
End Class
