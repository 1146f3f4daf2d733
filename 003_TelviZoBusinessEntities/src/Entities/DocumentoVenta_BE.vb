''' <summary>
''' Holds a document header with four child lists (Detalles, Descuentos, Movimientos and
''' valesconsumidos) and two single references, PromocionCruzadaBE and ValesConsumoBE. All of these
''' are Nothing until assigned. Many members overlap with DocumentoVentaAsincrono_BE under different
''' types, so copying between the two classes needs conversion field by field.
''' </summary>
Public Class DocumentoVenta_BE

    Public Property Abreviado_documento As String
    Public Property Codigo_Auxiliar As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_documento_pos As String
    Public Property Codigo_Documento_Ref As String
    Public Property Codigo_Estado As String
    ''' <summary>
    ''' String here but Integer in DocumentoVentaAsincrono_BE, so a numeric-looking code loses its
    ''' leading zeros when moved there.
    ''' </summary>
    Public Property Codigo_Gift As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Movimiento_Caja As Integer
    ''' <summary>
    ''' Integer here but String in DocumentoVentaAsincrono_BE.MovimientoDocumentoBE.
    ''' </summary>
    Public Property Codigo_Movimiento_Caja_Ref As Integer
    Public Property Codigo_Movimiento_Sep As Integer
    Public Property Codigo_punto_emision As String
    Public Property Codigo_Transaccion_Ref As Integer
    Public Property Codigo_Vendedor_Caja As Integer
    Public Property Cuenta_Banco As String
    Public Property Descripcion_Auxiliar As String
    Public Property Descuentos As List(Of DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento)
    Public Property Detalles As List(Of DocumentoVenta_BE.DetalleBE)
    Public Property Direccion_Entrega As String
    Public Property Documento As String
    Public Property Documento_Ref As String
    Public Property documento_Ref_fecha As Date
    Public Property documento_ref_sucursal As String
    Public Property Fecha As Date
    Public Property Fecha_Cancelacion As Date
    Public Property Fecha_Creacion As Date
    Public Property Flag_Adelanto As String
    Public Property Flag_Delivery As String
    Public Property Flag_DocManual As String
    Public Property Flag_Dscto_Precio As String
    Public Property flag_matricial As String
    Public Property Flag_notacredito As String
    Public Property Flag_pos As String
    Public Property Flag_pos_manual As String
    Public Property flag_precio_imponible As String
    Public Property Flag_Venta_Credito As String
    Public Property Flag_Venta_Personal As String
    Public Property flag_ventaRapida As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property idcanal As Integer
    Public Property Identidad As String
    Public Property Identidad_Auxiliar As String
    ''' <summary>
    ''' idkardex, idvoucher and idvoucher_cobranza are Decimal while the other ids are Integer, and
    ''' DocumentoVentaAsincrono_BE.idvoucher is an Integer.
    ''' </summary>
    Public Property idkardex As Decimal
    Public Property IdMotivo_Manual As Integer
    Public Property Idpersona As Integer
    Public Property IDPROMOCION As Integer
    Public Property Idtransaccion As Integer
    Public Property Idtransaccion_Referencia As Integer
    Public Property Idvendedor As Integer
    Public Property idvoucher As Decimal
    Public Property idvoucher_cobranza As Decimal
    Public Property IGV_Adelantado As Decimal
    Public Property Importe_ACuenta As Decimal
    Public Property Importe_Afecto As Decimal
    Public Property Importe_Descuento As Decimal
    Public Property IMPORTE_ICBPER As Decimal
    Public Property Importe_igv As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_InAfecto As Decimal
    Public Property Importe_SubTotal As Decimal
    ''' <summary>
    ''' Importe_Total and Importe_Total2, Importe_Afecto and Total_Afecto, and Importe_InAfecto and
    ''' Total_InAfecto are separate fields. Setting one member of a pair leaves the other untouched.
    ''' </summary>
    Public Property Importe_Total As Decimal
    Public Property Importe_Total2 As Decimal
    Public Property Motivo_Anulacion As String
    Public Property Motivo_Sunat As String
    Public Property Movimientos As List(Of DocumentoVenta_BE.MovimientoBE)
    Public Property Nombre As String
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Numero_Serie_ref As Integer
    ''' <summary>
    ''' Porc_descuento and Porcentaje_Descuento, and Porc_impuesto and Porcentaje_Impuesto, are
    ''' stored separately. Readers must know which member of each pair the filling code sets.
    ''' </summary>
    Public Property Porc_descuento As Decimal
    Public Property Porc_impuesto As Decimal
    Public Property Porcentaje_Descuento As Decimal
    Public Property Porcentaje_Impuesto As Decimal
    Public Property PromocionCruzadaBE As PromocionesCruzadas_BE
    ''' <summary>
    ''' Puntos_consumidos is a String while Puntos_ganados and PuntosAplicados are Decimal, so
    ''' adding up points needs parsing.
    ''' </summary>
    Public Property Puntos_consumidos As String
    Public Property Puntos_ganados As Decimal
    Public Property PuntosAplicados As Decimal
    Public Property Referencia As String
    Public Property Saldo As Decimal
    Public Property sucursal_origen As String
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Cambio_Venta As Decimal
    Public Property tipo_doc As String
    Public Property Tipo_Identidad_Sunat As String
    Public Property tipo_notacredito As String
    Public Property Total_Afecto As Decimal
    Public Property Total_InAfecto As Decimal
    Public Property Usuario_Creacion As String
    Public Property valesconsumidos As List(Of DocumentoVenta_BE.ValesConsumidosBE)
    Public Property ValesConsumoBE As ValesConsumo_BE

    ''' <summary>
    ''' Unlike the asynchronous version, this row carries its own idtransaccion and a Decimal
    ''' PROCENTAJE1. A value of 7.5 fits here, but CInt turns it into 8 when it is copied to the
    ''' other class.
    ''' </summary>
    Public Class CabeceraDocumentoDetalleDescuento

        Public Property cantidad As Decimal
        Public Property codigo_producto As String
        Public Property idcampania As Integer
        Public Property idmotor As Integer
        Public Property idmotor2 As Integer
        Public Property idtransaccion As Integer
        Public Property importe_descuento As Decimal
        Public Property importe_descuento1 As Decimal
        Public Property importe_descuento2 As Decimal
        Public Property PROCENTAJE1 As Decimal
        Public Property PROCENTAJE2 As Integer
    End Class

    ''' <summary>
    ''' Adds cost fields, Codigo_Detalle, Codigo_Vendedor and flag_consignacion compared with
    ''' DocumentoVentaAsincrono_BE.DetalleDocumentoBE, and lacks that class's
    ''' Flag_Documento_Digitado, Flag_Mano_Obra, Flag_Muestra and Flag_Titulo.
    ''' </summary>
    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Regalo As Decimal
        Public Property Codigo_Detalle As String
        Public Property Codigo_Producto As String
        Public Property codigo_unimed_sunat As String
        Public Property Codigo_Vendedor As Integer
        Public Property codigoGS1 As String
        ''' <summary>
        ''' Costo_Movimiento, Costo_Movimientod, Costo_Unitario and Costo_Unitariod are independent
        ''' Decimals that read 0 until set. Nothing multiplies a unit cost by Cantidad.
        ''' </summary>
        Public Property Costo_Movimiento As Decimal
        Public Property Costo_Movimientod As Decimal
        Public Property Costo_Unitario As Decimal
        Public Property Costo_Unitariod As Decimal
        Public Property flag_consignacion As String
        Public Property flag_dscto_preferencial As String
        Public Property flag_icbper As String
        Public Property flag_inafecto As String
        Public Property Glosa_Descuento As String
        Public Property idliquidacion As Integer
        Public Property IdMotor As Integer
        Public Property IdMotor2 As Integer
        Public Property IMPORTE_ICBPER As Decimal
        Public Property Importe_Impuesto As Decimal
        Public Property Importe_SubTotal As Decimal
        Public Property Importe_Total As Decimal
        Public Property Porc_Descuento_Real As Decimal
        Public Property Porcentaje_Descuento As Decimal
        Public Property Porcentaje_Descuento1 As Decimal
        Public Property Porcentaje_Descuento2 As Decimal
        Public Property Precio_Unitario As Decimal
        Public Property Precio_Unitario_Real As Decimal
        Public Property Producto As String
        Public Property Secuencia As Integer
    End Class

    ''' <summary>
    ''' Holds MovimientoDocumentoBE's columns without the FLAG_ strings. Gift_Card is a String here
    ''' as well.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_AP As String
        Public Property Codigo_banco As String
        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja_Ref As Integer
        Public Property Codigo_Transaccion_Ref As Integer
        Public Property Cuenta_banco As String
        Public Property Fecha As Date
        Public Property Flag_NC_Otro_Pos As String
        Public Property Gift_Card As String
        Public Property Gift_Fecha As Date
        Public Property Gift_Saldo As Decimal
        Public Property idvale As Integer
        Public Property importe_me As Decimal
        Public Property importe_mn As Decimal
        Public Property Importe_Total As Decimal
        Public Property NC_Documento As String
        Public Property NC_Fecha As Date
        Public Property NC_Origen As String
        Public Property NC_Saldo As Decimal
        Public Property Secuencia_Movimiento As Integer
        Public Property Tarjeta_Cuotas As Integer
        Public Property Tipo_Cambio As Decimal
    End Class

    ''' <summary>
    ''' Keeps only idvale and a String valesaplicados, a reduced form of the asynchronous class's
    ''' ValesConsumidosBE.
    ''' </summary>
    Public Class ValesConsumidosBE

        Public Property idvale As Integer
        Public Property valesaplicados As String
    End Class
End Class
