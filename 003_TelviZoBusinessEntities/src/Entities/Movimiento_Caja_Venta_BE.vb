''' <summary>
''' Holds one movement row whose Importe, Indicador and Tipo_Cambio are Strings, plus a Lista of
''' further Movimiento_Caja_Venta_BE rows, so instances can nest. Grabar is a Boolean defaulting to
''' False.
''' </summary>
Public Class Movimiento_Caja_Venta_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Movimiento_Caja As String
    Public Property Codigo_Tipo_MovimientoCaja As String
    Public Property Cuenta_Banco As String
    Public Property Fecha As Date
    Public Property Flag_Transferencia_Banco As String
    Public Property Glosa As String
    Public Property Grabar As Boolean
    ''' <summary>
    ''' As a String, Importe must be parsed before arithmetic. Decimal.Parse uses the current
    ''' culture, so "1.50" reads differently where the decimal separator is a comma.
    ''' </summary>
    Public Property Importe As String
    Public Property Indicador As String
    ''' <summary>
    ''' Nothing until assigned; each item can carry its own Lista, so the structure can nest to any
    ''' depth.
    ''' </summary>
    Public Property Lista As List(Of Movimiento_Caja_Venta_BE)
    Public Property Secuencia_MovimientoCaja As Integer
    Public Property Tipo_Cambio As String
    Public Property Transferencia_Codigo_Banco As String
    Public Property Transferencia_Cuenta_Banco As String
End Class
