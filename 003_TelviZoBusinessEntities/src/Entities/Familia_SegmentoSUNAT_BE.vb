''' <summary>
''' Holds a SUNAT segment with its code, name and status.
''' </summary>
Public Class Familia_SegmentoSUNAT_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Segmento As String
    Public Property IdAuditoria As Integer
    Public Property Segmento_SUNAT As String
End Class
