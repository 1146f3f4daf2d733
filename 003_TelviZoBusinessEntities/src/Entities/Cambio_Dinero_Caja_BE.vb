''' <summary>
''' Holds origin and changed amounts, their currencies and Tipo_Cambio as separate values; nothing
''' here derives Importe_Cambio from Importe_Origen, so callers must keep them consistent.
''' </summary>
Public Class Cambio_Dinero_Caja_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Cambio As String
    Public Property Cuenta_Banco As String
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property Importe_Cambio As Decimal
    Public Property Importe_Origen As Decimal
    Public Property Moneda_Cambio As String
    Public Property Moneda_Origen As String
    Public Property Tipo_Cambio As Decimal
End Class
