''' <summary>
''' Moves an amount between origin and destination bank accounts, each with its own currency code.
''' Importe, Importe_Destino and Tipo_Cambio are independent Decimals. Nothing here derives the
''' destination amount from the other two, so the filler must keep them consistent. Fecha stays
''' Date.MinValue until set.
''' </summary>
Public Class Transferencia_Banco_BE

    Public Property Codigo_Banco_Destino As String
    Public Property Codigo_Banco_Origen As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Moneda_Destino As String
    Public Property Codigo_Transferencia As Integer
    Public Property Cuenta_Banco_Destino As String
    Public Property Cuenta_Banco_Origen As String
    Public Property Documento As String
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdVoucher As Integer
    Public Property Importe As Decimal
    Public Property Importe_Destino As Decimal
    Public Property Tipo_Cambio As Decimal
End Class
