''' <summary>
''' Holds a cash-register document as kept in a history record: header amounts and a list of payment
''' entries, but no line-item list. Besides the flags it shares with Documento_Caja_BE, it adds
''' Flag_Anulado, Flag_Eliminado, Flag_Modificado and Flag_ReImpreso. All of these are Strings whose
''' accepted values this class does not fix. The properties are auto-implemented with no checks.
''' </summary>
Public Class Documento_Caja_Historial_BE

    Public Property Codigo_Auxiliar As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Estado As String
    ''' <summary>
    ''' Integer here, whereas Documento_Caja_BE keeps Codigo_Gift as a String. Codigo_Transaccion
    ''' below differs the same way, so values must be parsed when moving between the two.
    ''' </summary>
    Public Property Codigo_Gift As Integer
    Public Property Codigo_Moneda As String
    Public Property Codigo_Movimiento_Caja As Integer
    Public Property Codigo_Movimiento_Caja_Ref As Integer
    Public Property Codigo_Transaccion As Integer
    Public Property Codigo_Transaccion_Ref As Integer
    Public Property Codigo_Vendedor_Caja As Integer
    Public Property Cuenta_Banco As String
    Public Property Descripcion_Auxiliar As String
    Public Property Documento As String
    Public Property Fecha As Date
    Public Property Flag_Adelanto As String
    Public Property Flag_Anulado As String
    Public Property Flag_Delivery As String
    Public Property Flag_DocManual As String
    Public Property Flag_Eliminado As String
    Public Property Flag_Enviado As String
    Public Property Flag_Modificado As String
    Public Property Flag_OtroLocal As String
    Public Property Flag_ReImpreso As String
    Public Property Flag_Venta_Personal As String
    Public Property Identidad_Auxiliar As String
    Public Property IGV_Adelantado As Decimal
    Public Property Importe_ACuenta As Decimal
    Public Property Importe_Afecto As Decimal
    Public Property Importe_Descuento As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_InAfecto As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Motivo_Anulacion As String
    ''' <summary>
    ''' Nothing until assigned by the caller; reading Count or adding items before then throws
    ''' NullReferenceException.
    ''' </summary>
    Public Property Movimientos_Historial As List(Of Documento_Caja_Historial_BE.MovimientoHistorialBE)
    Public Property Porcentaje_Descuento As Decimal
    Public Property Porcentaje_Impuesto As Decimal
    Public Property Tipo_Cambio As Decimal
    Public Property Total_Afecto As Decimal
    Public Property Total_InAfecto As Decimal

    ''' <summary>
    ''' Payment entry of a history record. Flag_Actualizado and Flag_Enviado are plain Strings that
    ''' default to Nothing when a record is built from a cash-document payment.
    ''' </summary>
    Public Class MovimientoHistorialBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja_Ref As Integer
        Public Property Codigo_Transaccion_Ref As Integer
        Public Property Fecha As Date
        Public Property Flag_Actualizado As String
        Public Property Flag_Enviado As String
        Public Property Flag_NC_Otro_Pos As String
        Public Property Gift_Card As String
        Public Property Gift_Fecha As Date
        Public Property Gift_Saldo As Decimal
        Public Property Importe_Total As Decimal
        Public Property NC_Documento As String
        Public Property NC_Fecha As Date
        Public Property NC_Origen As String
        Public Property NC_Saldo As Decimal
        Public Property Secuencia_Movimiento As Integer
        Public Property Tarjeta_Cuotas As Integer
        Public Property Tipo_Cambio As Decimal
    End Class
End Class
