''' <summary>
''' Holds one movement row with a Decimal Importe and Tipo_Cambio and an Integer Indicador.
''' Movimiento_Caja_Venta_BE holds the same fields as Strings, so converting between the two types
''' needs parsing.
''' </summary>
Public Class MovimientoCajaVenta_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Tipo_MovimientoCaja As String
    Public Property Cuenta_Banco As String
    Public Property Fecha As Date
    Public Property Flag_Transferencia_Banco As String
    Public Property Glosa As String
    Public Property Importe As Decimal
    Public Property Indicador As Integer
    Public Property Secuencia_MovimientoCaja As Integer
    Public Property Tipo_Cambio As Decimal
    Public Property Transferencia_Codigo_Banco As String
    Public Property Transferencia_Cuenta_Banco As String
End Class
