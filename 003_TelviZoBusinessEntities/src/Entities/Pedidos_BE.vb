''' <summary>
''' Holds an order header with line rows in Detalles and payment rows in MOVIMIENTOS, both typed
''' with nested classes of this type. Both lists are Nothing until a caller assigns a List, so code
''' that adds rows must create them first. Header totals such as IMPORTE_NETO, IMPORTE_IMPUESTO and
''' IMPORTE_TOTAL are stored values, not computed from the detail rows, so callers keep them
''' consistent themselves. Flags are Strings, and Decimal amounts keep exact base-10 values.
''' </summary>
Public Class Pedidos_BE

    Public Property cantidadletra As Decimal
    Public Property CODIGO_COMPRADOR As String
    Public Property CODIGO_DOCUMENTO As String
    Public Property CODIGO_DOCUMENTO_GENERAR As String
    Public Property CODIGO_ESTADO As String
    Public Property CODIGO_FORPAG As String
    Public Property CODIGO_MONEDA As String
    Public Property COMENTARIO As String
    ''' <summary>
    ''' CONTACTO_EMAIL, EMAIL_CONTACTO and email1 are separate properties, as are CONTACTO_NOMBRE
    ''' and NOM_CONTACTO; setting one never copies its value to another.
    ''' </summary>
    Public Property CONTACTO_EMAIL As String
    Public Property CONTACTO_NOMBRE As String
    ''' <summary>
    ''' DESCUENTO_IMPORTE and IMPORTE_DESCUENTO are two independent properties; setting one leaves
    ''' the other at 0.
    ''' </summary>
    Public Property DESCUENTO_IMPORTE As Decimal
    Public Property Detalles As List(Of Pedidos_BE.DetalleBE)
    Public Property dias As Decimal
    Public Property direccion As String
    Public Property DIRECCION_ENTREGA As String
    Public Property DNI_CONTACTO As String
    Public Property email1 As String
    Public Property EMAIL_CONTACTO As String
    Public Property FECHA As Date
    ''' <summary>
    ''' FECHA_VENCIMIENTO is stored, not derived from FECHA plus dias; dias is Decimal, so a caller
    ''' adding it needs a conversion such as FECHA.AddDays(CDbl(dias)).
    ''' </summary>
    Public Property FECHA_VENCIMIENTO As Date
    Public Property FLAG_APROBADO As String
    Public Property FLAG_CANJE_LETRAS As String
    Public Property FLAG_CLIENTE As String
    Public Property FLAG_COLA As String
    Public Property FLAG_PRECIO_IMPONIBLE As String
    Public Property FLAG_VENDEDOR As String
    Public Property frecuencia As Decimal
    Public Property IDAGENCIA As Integer
    Public Property IDALMACEN As Integer
    Public Property IDAUDITORIA As Integer
    Public Property IDECOMMERCE As Integer
    Public Property IDEMPRESA As Integer
    Public Property IDENTIFICADO As String
    Public Property IDINTERFACE_PEDIDO As Integer
    Public Property IDLISTA As Integer
    Public Property IDLOCAL As Integer
    Public Property IDORDER As Integer
    Public Property IDPEDIDO As Integer
    Public Property IDPEDIDO_TIPO As Integer
    Public Property IDPERSONA As Integer
    Public Property IDPERSONA_CAJERO As Integer
    Public Property IDPERSONA_LOCAL As Integer
    Public Property IDSUCURSAL As Integer
    Public Property IDTIPO_TRANSFERENCIA As Integer
    Public Property IDVENDEDOR As Integer
    Public Property IMPORTE_DESCUENTO As Decimal
    Public Property IMPORTE_FLETE As Decimal
    Public Property IMPORTE_IMPUESTO As Decimal
    Public Property IMPORTE_INAFECTO As Decimal
    Public Property IMPORTE_NETO As Decimal
    Public Property IMPORTE_TOTAL As Decimal
    Public Property METODO_PAGO As String
    Public Property MOVIMIENTOS As List(Of Pedidos_BE.MovimientoBE)
    Public Property NOM_CONTACTO As String
    Public Property NRO_TELEFONO As String
    Public Property numero_identidad As String
    ''' <summary>
    ''' NUMERO_SERIE and NUMERO_PEDIDO are Integers, so any leading zeros of a printed number are
    ''' not kept here.
    ''' </summary>
    Public Property NUMERO_PEDIDO As Integer
    Public Property NUMERO_SERIE As Integer
    Public Property OBS_RECHAZADO As String
    Public Property ORDEN_CLIENTE As String
    Public Property PAYMENT_GATEWAY As String
    Public Property persona As String
    Public Property PORC_DESCUENTO As Decimal
    Public Property PORCENTAJE_IMPUESTO As Decimal
    Public Property QUEUE As String
    Public Property TIPO_CAMBIO As Decimal
    Public Property UBIGEO_DINET As String
    Public Property VALES_APLICADOS As String

    ''' <summary>
    ''' One order line; each Decimal amount is stored as given, so IMPORTE_TOTAL is not recomputed
    ''' when CANTIDAD, PRECIO_UNITARIO, DESCUENTO or PORCENTAJE_IMPUESTO change.
    ''' </summary>
    Public Class DetalleBE

        Public Property CANTIDAD As Decimal
        ''' <summary>
        ''' CANTIDAD_ATENDIDA is kept apart from CANTIDAD; nothing here caps it at CANTIDAD or keeps
        ''' it non-negative.
        ''' </summary>
        Public Property CANTIDAD_ATENDIDA As Decimal
        Public Property CODIGO_ESTADO As String
        Public Property CODIGO_PADRE As String
        Public Property CODIGO_PRODUCTO As String
        Public Property DESCUENTO As Decimal
        Public Property flag_gasto_envio As String
        Public Property FLAG_INAFECTO As String
        Public Property flag_titulo As String
        Public Property IDEMPRESA As Integer
        Public Property idoferta As Integer
        Public Property IMPORTE As Decimal
        Public Property IMPORTE_IMPUESTO As Decimal
        Public Property IMPORTE_NETO As Decimal
        Public Property IMPORTE_TOTAL As Decimal
        Public Property obs As String
        Public Property PORCENTAJE_DESCUENTO As Decimal
        Public Property PORCENTAJE_IMPUESTO As Decimal
        Public Property PRECIO_BRUTO As Decimal
        Public Property PRECIO_PUBLICO As Decimal
        Public Property precio_titulo As Decimal
        Public Property PRECIO_UNITARIO As Decimal
        Public Property PRECIO_UNITARIO_NC As Decimal
        Public Property PRODUCTO As String
        Public Property SECUENCIA As Integer
        Public Property SKU_CLIENTE As String
    End Class

    ''' <summary>
    ''' One payment movement carrying importe_mn, importe_me and tipo_cambio, all set independently:
    ''' importe_mn 370 with tipo_cambio 3.70 does not fill importe_me with 100.
    ''' </summary>
    Public Class MovimientoBE

        Public Property banco_cheque As String
        Public Property codigo_banco As String
        Public Property codigo_forma_pagoventa As String
        Public Property codigo_moneda As String
        Public Property codigo_moneda_cheque As String
        Public Property cuenta_banco As String
        Public Property dif_tc As Decimal
        Public Property fecha As Date
        ''' <summary>
        ''' The cheque dates are non-nullable Date values, so an unset one reads Date.MinValue
        ''' rather than Nothing.
        ''' </summary>
        Public Property fecha_cobranza_cheque As Date
        Public Property fecha_emision_cheque As Date
        Public Property flag_cheque As String
        Public Property flag_pos As String
        Public Property flag_retencion As String
        Public Property idauditoria As Integer
        Public Property iddistribucion As Integer
        Public Property idpedido As Integer
        Public Property idtransaccion_notacredito As Integer
        Public Property importe As Decimal
        Public Property importe_me As Decimal
        Public Property importe_mn As Decimal
        Public Property movimiento As String
        Public Property numero_cheque As String
        Public Property secuencia As Integer
        Public Property tipo_cambio As Decimal
    End Class
End Class
