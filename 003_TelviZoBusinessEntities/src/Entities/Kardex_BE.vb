''' <summary>
''' Holds a header record of many scalar fields plus two child collections: Detalles, whose items
''' are DetalleBE lines, and kardexEstados, whose items are DetalleIdKardexEstadosBE entries. Every
''' member is an auto-implemented property, so the class runs no code: it computes no totals, links
''' no ids and checks no flags. Unassigned Integer and Decimal fields read as 0, Date fields as
''' Date.MinValue, and String and List fields as Nothing. As a result, an id of 0 cannot be told
''' apart from one left unset.
''' </summary>
Public Class Kardex_BE

    Public Property Codigo_almacen As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Documento_Factura As String
    Public Property Codigo_empresa As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Estado_Cabecera As String
    Public Property Codigo_forpag As String
    ''' <summary>
    ''' Codigo_guia_alamcen is an Integer, like Codigo_produccion, Codigo_punto_emision and
    ''' Codigo_Transportista, while most Codigo_ fields here are Strings; an unset one reads as 0.
    ''' </summary>
    Public Property Codigo_guia_alamcen As Integer
    Public Property Codigo_Moneda As String
    Public Property Codigo_produccion As Integer
    Public Property Codigo_punto_emision As Integer
    Public Property Codigo_Transportista As Integer
    Public Property CODIGO_UBIGEO_ENTREGA As Integer
    Public Property comprobante As String
    ''' <summary>
    ''' Starts as Nothing, not as an empty list, so code must assign a List before calling Add. Each
    ''' DetalleBE carries its own Idkardex and Secuencia, which this class neither fills from the
    ''' header nor renumbers.
    ''' </summary>
    Public Property Detalles As List(Of Kardex_BE.DetalleBE)
    Public Property Direccion_entrega As String
    Public Property Fecha As Date
    Public Property Fecha_traslado As Date
    ''' <summary>
    ''' The Flag_ and flag_ fields are Strings, not Booleans, so any text is accepted and an unset
    ''' flag reads as Nothing.
    ''' </summary>
    Public Property Flag_consignacion As String
    Public Property Flag_Electronico As String
    Public Property flag_precio_imponible As String
    Public Property Flag_Recepcionado As String
    Public Property Flag_Requiere_Costo As String
    Public Property Flag_separacion As String
    Public Property flag_voucher As String
    Public Property flagNoKardexDesc As String
    Public Property folio As String
    Public Property Glosa As String
    Public Property IdAlmacen As Integer
    Public Property Idalmacen_destino As Integer
    Public Property idalmacen_origen As Integer
    Public Property IdAuditoria As Integer
    Public Property idauditoria_voucher As Integer
    Public Property Idconsignacion As Integer
    Public Property Iddistribucion As Integer
    Public Property idempresa As Integer
    Public Property Idinventario As Integer
    Public Property IdKardex As Integer
    Public Property Idkardex_consignacion As Integer
    Public Property Idkardex_destino As Integer
    Public Property Idkardex_origen As Integer
    Public Property idkardex_origen_transito As Integer
    Public Property idkardex_origen_transito_idkardex_origen As Integer
    Public Property Idliqconripley As Integer
    Public Property idlocal As Integer
    ''' <summary>
    ''' Idmaquinaria is an Integer here but a String in DetalleBE, so copying it between header and
    ''' line needs a conversion.
    ''' </summary>
    Public Property Idmaquinaria As Integer
    Public Property IdMovimiento As Integer
    Public Property Idobra As Integer
    Public Property IDORDER As Integer
    Public Property IDOT As Integer
    Public Property IdPersona As Integer
    Public Property Idpersona_referencia As Integer
    Public Property idpersona_referencia2 As Integer
    Public Property idreposicion As Integer
    Public Property Idsucursal_referencia As Integer
    Public Property Idtransaccion As Integer
    Public Property Idtransformacion As Integer
    Public Property Idvendedor As Integer
    Public Property idvoucher As Integer
    ''' <summary>
    ''' A second child list, also Nothing until assigned; each entry holds its own idkardex, which
    ''' nothing here ties to IdKardex.
    ''' </summary>
    Public Property kardexEstados As List(Of Kardex_BE.DetalleIdKardexEstadosBE)
    Public Property MaquinaCreacion As String
    Public Property Modo_impresion As Integer
    Public Property Nombre As String
    ''' <summary>
    ''' Numero_Documento is an Integer while Numero_Documento_Factura, Numero_Guia and Numero_Serie
    ''' are Strings, so leading zeros survive only in the String fields: "00012" stored here becomes
    ''' 12.
    ''' </summary>
    Public Property Numero_Documento As Integer
    Public Property Numero_Documento_Factura As String
    Public Property Numero_Guia As String
    Public Property Numero_Serie As String
    ''' <summary>
    ''' Decimal keeps decimal fractions exact, so 0.1 plus 0.2 gives exactly 0.3, with no binary
    ''' rounding.
    ''' </summary>
    Public Property PESO_BRUTO As Decimal
    Public Property PREFIJO_SERIE As String
    Public Property Tipo_Cambio_Almacen As Decimal
    Public Property Tipo_movimiento As String
    Public Property Tipo_Persona As Integer
    ''' <summary>
    ''' Usuario_creador, UsuarioCreacion and MaquinaCreacion are separate Strings; setting one
    ''' leaves the others untouched.
    ''' </summary>
    Public Property Usuario_creador As String
    Public Property UsuarioCreacion As String

    ''' <summary>
    ''' One line of Detalles. Importe_subtotal, Importe_impuesto and Importe_total are stored
    ''' independently, and nothing computes the total from them or from Cantidad times
    ''' Precio_Unitario. A line with Cantidad 2 and Precio_Unitario 5 keeps whatever Importe_total
    ''' the caller set.
    ''' </summary>
    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Atendida_Orden_Compra As Decimal
        Public Property Cantidad_Atendida_Requerimiento As Decimal
        Public Property Codigo_Estado_Pedido As String
        Public Property Codigo_Producto As String
        Public Property Codigo_producto_conversion As String
        Public Property Codigo_UniMed As String
        Public Property Costo_Movimiento As Decimal
        Public Property Costo_MovimientoD As Decimal
        Public Property Costo_porcentaje As Decimal
        Public Property flag_consignacion As String
        Public Property Flag_inafecto As String
        Public Property Glosa_detalle As String
        ''' <summary>
        ''' Idguia is a String here, as is Idmaquinaria below, unlike the Integer ids beside them.
        ''' </summary>
        Public Property Idguia As String
        Public Property iditem_frente As Integer
        Public Property Idkardex As Integer
        Public Property Idmaquinaria As String
        Public Property Idmovimiento As Integer
        Public Property IdOrden As Integer
        Public Property idpedido As Integer
        Public Property IdPersona As Integer
        Public Property IdRequerimiento As Integer
        Public Property Idseparacion As Integer
        Public Property Idsolicitud As Integer
        Public Property idtransaccion As Integer
        Public Property Importe_impuesto As Decimal
        Public Property Importe_subtotal As Decimal
        Public Property Importe_total As Decimal
        Public Property numero_lote As String
        Public Property Partida As String
        Public Property Porc_descuento As Decimal
        Public Property Precio_Unitario As Decimal
        Public Property Precio_venta As Decimal
        Public Property Secuencia As Integer
        Public Property Secuencia_Pedido As Integer
        Public Property Valor_manual As String
    End Class

    ''' <summary>
    ''' Entry type for kardexEstados: a codigo_estado with a glosa and the idkardex it belongs to,
    ''' none of them checked.
    ''' </summary>
    Public Class DetalleIdKardexEstadosBE

        Public Property codigo_estado As String
        Public Property glosa As String
        Public Property idkardex As Integer
    End Class
End Class
