''' <summary>
''' Holds a separation document: header totals including Importe_Separacion, a pickup date in
''' Fecha_Recojo, a list of product lines and a list of payment entries. The properties are
''' auto-implemented with no logic. Both lists are Nothing until created.
''' </summary>
Public Class Documento_Separacion_BE

    Public Property Codigo_Almacen As String
    Public Property Codigo_Auxiliar As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Cajero_Venta As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Moneda As String
    ''' <summary>
    ''' String here while Documento_Caja_BE.Codigo_Movimiento_Sep is an Integer, so linking a cash
    ''' document to a separation requires a conversion.
    ''' </summary>
    Public Property Codigo_Movimiento_Sep As String
    Public Property Cuenta_Banco As String
    Public Property Detalles As List(Of Documento_Separacion_BE.DetalleBE)
    Public Property Documento As String
    Public Property Fecha As Date
    Public Property Fecha_Recojo As Date
    Public Property IdAuditoria As Integer
    Public Property Importe_Descuento As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_Separacion As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Movimientos As List(Of Documento_Separacion_BE.MovimientoBE)
    Public Property Porcentaje_Descuento As Decimal
    Public Property Porcentaje_Impuesto As Decimal
    Public Property Tipo_Cambio As Decimal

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
    ''' Payment entry. Codigo_Movimiento_Caja is a String here, though
    ''' Documento_Caja_BE.Codigo_Movimiento_Caja is an Integer. It has none of the gift-card or
    ''' credit-note fields found in the cash-document payments.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja As String
        Public Property Fecha As Date
        Public Property Importe_Total As Decimal
        Public Property Secuencia_Movimiento As Integer
        Public Property Tipo_Cambio As Decimal
    End Class
End Class
