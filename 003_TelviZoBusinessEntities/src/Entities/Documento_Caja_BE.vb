''' <summary>
''' Holds one cash-register sale document as plain auto-implemented properties: header fields and
''' totals, a list of line items (DetalleBE) and a list of payment entries (MovimientoBE). The class
''' has no logic, validation or computation. Totals such as Importe_Total are stored exactly as
''' assigned, and nothing ties them to the sum of the lines. Both lists are Nothing until the caller
''' creates them, so adding to them first throws NullReferenceException. A property never set reads
''' as Nothing for strings, 0 for numbers and Date.MinValue for dates.
''' </summary>
Public Class Documento_Caja_BE

    Public Property Codigo_Auxiliar As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Documento_Ref As String
    Public Property Codigo_Estado As String
    ''' <summary>
    ''' Codigo_Gift is a String here but an Integer in Documento_Caja_Historial_BE.
    ''' </summary>
    Public Property Codigo_Gift As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Movimiento_Caja As Integer
    Public Property Codigo_Movimiento_Caja_Ref As Integer
    Public Property Codigo_Movimiento_Sep As Integer
    ''' <summary>
    ''' Typed String here, while the history and central-office document classes declare
    ''' Codigo_Transaccion as Integer, so copying between them needs an explicit conversion.
    ''' </summary>
    Public Property Codigo_Transaccion As String
    Public Property Codigo_Transaccion_Ref As Integer
    Public Property Codigo_Vendedor_Caja As Integer
    Public Property Cuenta_Banco As String
    Public Property Descripcion_Auxiliar As String
    Public Property Detalles As List(Of Documento_Caja_BE.DetalleBE)
    Public Property Documento As String
    Public Property Documento_Ref As String
    Public Property Fecha As Date
    Public Property Fecha_Creacion As Date
    Public Property Flag_Adelanto As String
    Public Property Flag_Delivery As String
    Public Property Flag_DocManual As String
    Public Property Flag_Dscto_Precio As String
    Public Property Flag_Enviado As String
    Public Property Flag_OtroLocal As String
    Public Property Flag_Venta_Credito As String
    Public Property Flag_Venta_Personal As String
    Public Property IdAuditoria As Integer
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
    Public Property Movimientos As List(Of Documento_Caja_BE.MovimientoBE)
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Porcentaje_Descuento As Decimal
    Public Property Porcentaje_Impuesto As Decimal
    Public Property Saldo As Decimal
    Public Property Tipo_Cambio As Decimal
    Public Property Total_Afecto As Decimal
    Public Property Total_InAfecto As Decimal
    Public Property Usuario_Creacion As String

    ''' <summary>
    ''' Line item of the document. Its members match Documento_Separacion_BE.DetalleBE one for one,
    ''' yet the two are distinct types and cannot be assigned to each other without copying field by
    ''' field.
    ''' </summary>
    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Regalo As Decimal
        Public Property Codigo_Detalle As String
        Public Property Codigo_Producto As String
        Public Property Codigo_Vendedor As Integer
        Public Property Glosa_Descuento As String
        Public Property Importe_Impuesto As Decimal
        Public Property Importe_SubTotal As Decimal
        Public Property Importe_Total As Decimal
        Public Property Porc_Descuento_Real As Decimal
        Public Property Porcentaje_Descuento As Decimal
        Public Property Precio_Unitario As Decimal
        Public Property Precio_Unitario_Real As Decimal
    End Class

    ''' <summary>
    ''' Payment entry of the document. Documento_Caja_Historial_BE.MovimientoHistorialBE has these
    ''' same members plus Flag_Actualizado and Flag_Enviado, so a copy into that type leaves those
    ''' two flags Nothing unless they are set.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja_Ref As Integer
        Public Property Codigo_Transaccion_Ref As Integer
        Public Property Fecha As Date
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
