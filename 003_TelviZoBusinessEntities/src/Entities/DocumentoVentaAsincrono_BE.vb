''' <summary>
''' Bundles a document header with its related record sets as child lists: line items, discount
''' rows, kardex headers and lines, gift card headers, lines and POS entries, bank movements and
''' their details, MovimientosDocumento rows, persons, contacts, and consumed and used vales. Every
''' list is Nothing until assigned. Several nested rows carry their own idtransaccion or idempresa
''' keys, and no member fills those from the header's Idtransaccion or idEmpresa, so whoever builds
''' the object sets them. Many members mirror DocumentoVenta_BE under different types.
''' </summary>
Public Class DocumentoVentaAsincrono_BE

    ''' <summary>
    ''' List properties have no initializer, so each reads Nothing until a caller assigns a list.
    ''' Iterating over, or adding to, one that was never set throws NullReferenceException.
    ''' </summary>
    Public Property CabeceraDocumentoDetalleDescuento As List(Of DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE)
    Public Property CabeceraGiftCard As List(Of DocumentoVentaAsincrono_BE.CabeceraGiftCardBE)
    Public Property CabeceraKardex As List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_documento_pos As String
    Public Property Codigo_Documento_Ref As String
    Public Property Codigo_Estado As String
    ''' <summary>
    ''' Integer here, while DocumentoVenta_BE.Codigo_Gift and the nested DetalleGiftCardBE and
    ''' GiftPOSBE Codigo_Gift are String. Values moving between them need explicit conversion, and a
    ''' code such as 0042 arrives here as 42.
    ''' </summary>
    Public Property Codigo_Gift As Integer
    Public Property Codigo_Moneda As String
    Public Property Cuenta_Banco As String
    Public Property DetalleGiftCard As List(Of DocumentoVentaAsincrono_BE.DetalleGiftCardBE)
    Public Property DetalleKardex As List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
    Public Property DetallesDocumento As List(Of DocumentoVentaAsincrono_BE.DetalleDocumentoBE)
    Public Property Direccion As String
    Public Property Direccion_Entrega As String
    Public Property Documento As String
    Public Property Documento_Ref As String
    ''' <summary>
    ''' Unset Date properties hold Date.MinValue, so code reading Fecha_Cancelacion or
    ''' Fecha_Actualiza must compare against that value to tell "never set" from a real date.
    ''' </summary>
    Public Property Fecha As Date
    Public Property Fecha_Actualiza As Date
    Public Property Fecha_Cancelacion As Date
    Public Property Fecha_Creacion As Date
    ''' <summary>
    ''' Flags are free Strings rather than Booleans. The class accepts any text and defines no
    ''' allowed values.
    ''' </summary>
    Public Property Flag_AutoDetraccion As String
    Public Property Flag_Calculo_Manual As String
    Public Property Flag_contabilizado As String
    Public Property Flag_Descuento As String
    Public Property Flag_Detraccion As String
    Public Property Flag_Electronico As String
    Public Property Flag_Entregado As String
    Public Property Flag_Enviado As String
    Public Property Flag_Enviado_Sunat As String
    Public Property Flag_Enviado_Sunat_Anulado As String
    Public Property Flag_Enviado_Sunat_Resumen As String
    Public Property Flag_Fondo_Garantia As String
    Public Property Flag_Impreso As String
    Public Property Flag_Imprime_Detallado As String
    Public Property Flag_Imprime_Generico As String
    Public Property Flag_Migrado As String
    Public Property Flag_notacredito As String
    Public Property Flag_pos As String
    Public Property Flag_pos_manual As String
    Public Property flag_precio_imponible As String
    Public Property Flag_Referencia_Provision As String
    ''' <summary>
    ''' Flag_Servicios is the only Integer among the Flag_ properties, so it defaults to 0 while the
    ''' string flags default to Nothing.
    ''' </summary>
    Public Property Flag_Servicios As Integer
    Public Property Flag_Tipo_Fondo_Garantia As String
    Public Property Flag_Venta_Finanzas As String
    Public Property Flag_Venta_Personal As String
    Public Property flag_ventaRapida As String
    Public Property GiftPOS As List(Of DocumentoVentaAsincrono_BE.GiftPOSBE)
    Public Property Glosa As String
    Public Property IdAlmacen As Integer
    Public Property IdAuditoria As Integer
    Public Property idcanal As Integer
    Public Property idEmpresa As Integer
    Public Property Identidad As String
    Public Property IdMotivo_Manual As Integer
    Public Property Idpersona As Integer
    Public Property IDPROMOCION As Integer
    Public Property idSucursal As Integer
    Public Property idTipoVenta As Integer
    Public Property Idtransaccion As Integer
    Public Property Idtransaccion_Origen As Integer
    Public Property Idtransaccion_referencia As Integer
    Public Property Idvendedor As Integer
    Public Property idvoucher As Integer
    ''' <summary>
    ''' Amount fields are assigned independently. No member computes Importe_Total from
    ''' Importe_SubTotal, Importe_igv, Importe_Impuesto, IMPORTE_ICBPER, Importe_InAfecto,
    ''' Importe_Redondeo or Importe_Descuento, so callers keep them consistent.
    ''' </summary>
    Public Property Importe_ACuenta As Decimal
    Public Property Importe_Descuento As Decimal
    Public Property IMPORTE_ICBPER As Decimal
    Public Property Importe_igv As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_InAfecto As Decimal
    Public Property Importe_Redondeo As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Maquina_Actualiza As String
    Public Property Maquina_creacion As String
    Public Property Motivo_Anulacion As String
    Public Property Motivo_Sunat As String
    Public Property MovimientoCuentaBanco As List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE)
    Public Property MovimientoCuentaBancoDetalle As List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE)
    Public Property MovimientosDocumento As List(Of DocumentoVentaAsincrono_BE.MovimientoDocumentoBE)
    Public Property MPersonas As List(Of DocumentoVentaAsincrono_BE.MPersonasBE)
    Public Property MPersonasContacto As List(Of DocumentoVentaAsincrono_BE.MPersonasContactoBE)
    Public Property Nombre As String
    ''' <summary>
    ''' Numero_Documento, Numero_Serie and Numero_Serie_ref are Integers, so a series written 001 is
    ''' held as 1, and any zero padding must be restored when formatting.
    ''' </summary>
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Numero_Serie_ref As Integer
    Public Property Porc_descuento As Decimal
    Public Property Porc_impuesto As Decimal
    ''' <summary>
    ''' Integer here but Decimal in DocumentoVenta_BE, so a value such as 10.5 taken from that class
    ''' becomes 10 through CInt's banker's rounding.
    ''' </summary>
    Public Property Puntos_ganados As Integer
    Public Property PuntosAplicados As Integer
    Public Property Tipo_Auxiliar As String
    Public Property Tipo_Cambio As Decimal
    ''' <summary>
    ''' Integer here but String in DocumentoVenta_BE, so mapping between the classes needs parsing
    ''' in one direction and formatting in the other.
    ''' </summary>
    Public Property tipo_notacredito As Integer
    Public Property Usuario_Actualiza As String
    Public Property Usuario_Creacion As String
    Public Property ValesConsumidos As List(Of DocumentoVentaAsincrono_BE.ValesConsumidosBE)
    Public Property ValesUtilizados As List(Of DocumentoVentaAsincrono_BE.ValesUtilizadosBE)

    ''' <summary>
    ''' One discount row per codigo_producto and idcampania, with importe_descuento kept beside two
    ''' numbered amounts and two numbered percentages. Nothing derives any of these from the others,
    ''' and the row has no idtransaccion.
    ''' </summary>
    Public Class CabeceraDocumentoDetalleDescuentoBE

        Public Property cantidad As Decimal
        Public Property codigo_producto As String
        Public Property idcampania As Integer
        Public Property idmotor As Integer
        Public Property idmotor2 As Integer
        Public Property importe_descuento As Decimal
        Public Property importe_descuento1 As Decimal
        Public Property importe_descuento2 As Decimal
        ''' <summary>
        ''' Only whole percentages fit because both fields are Integer. Converting 12.5 with CInt
        ''' stores 12 under banker's rounding, whereas DocumentoVenta_BE keeps PROCENTAJE1 as a
        ''' Decimal.
        ''' </summary>
        Public Property PROCENTAJE1 As Integer
        Public Property PROCENTAJE2 As Integer
    End Class

    ''' <summary>
    ''' Keyed by an Integer Gift_Card, with Integer Ingresos, Egresos and Movimientos. It has both a
    ''' String codigo_empresa and an Integer IdEmpresa, and nothing keeps the two in step.
    ''' </summary>
    Public Class CabeceraGiftCardBE

        Public Property codigo_empresa As String
        Public Property Codigo_Estado As String
        Public Property Egresos As Integer
        Public Property Fecha_Creacion As Date
        Public Property Gift_Card As Integer
        Public Property IdEmpresa As Integer
        Public Property Ingresos As Integer
        Public Property Movimientos As Integer
    End Class

    ''' <summary>
    ''' Carries its own Idtransaccion, IdAlmacen, Idalmacen_destino and IdMovimiento, none of them
    ''' filled from the outer header. Its Numero_Serie and Numero_Documento are Integers, like the
    ''' outer class's, so they drop leading zeros the same way.
    ''' </summary>
    Public Class CabeceraKardexBE

        Public Property Codigo_Documento As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Moneda As String
        Public Property Fecha As Date
        Public Property Fecha_Creacion As Date
        Public Property Flag_consignacion As String
        Public Property Glosa As String
        Public Property IdAlmacen As Integer
        Public Property Idalmacen_destino As Integer
        Public Property IdAuditoria As Integer
        Public Property idempresa As Integer
        Public Property IdMovimiento As Integer
        Public Property IdPersona As Integer
        Public Property Idtransaccion As Integer
        Public Property MaquinaCreacion As String
        Public Property Nombre As String
        Public Property Numero_Documento As Integer
        Public Property Numero_Serie As Integer
        Public Property Tipo_Cambio_Almacen As Decimal
        Public Property Tipo_Persona As Integer
        Public Property Usuario_creador As String
    End Class

    ''' <summary>
    ''' Rows have no transaction key, so a line belongs to its header only through the
    ''' DetallesDocumento list that holds it. Secuencia is a plain Integer with no uniqueness check.
    ''' </summary>
    Public Class DetalleDocumentoBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Regalo As Decimal
        Public Property Codigo_Producto As String
        Public Property codigo_unimed_sunat As String
        Public Property codigoGS1 As String
        Public Property Flag_Documento_Digitado As String
        Public Property flag_dscto_preferencial As String
        Public Property flag_icbper As String
        Public Property flag_inafecto As String
        Public Property Flag_Mano_Obra As String
        Public Property Flag_Muestra As String
        Public Property Flag_Titulo As String
        Public Property Glosa_Descuento As String
        Public Property idliquidacion As Integer
        Public Property IdMotor As Integer
        Public Property IdMotor2 As Integer
        Public Property IMPORTE_ICBPER As Decimal
        Public Property Importe_Impuesto As Decimal
        Public Property Importe_SubTotal As Decimal
        Public Property Importe_Total As Decimal
        ''' <summary>
        ''' Porc_Descuento_Real, Porcentaje_Descuento, Porcentaje_Descuento1 and
        ''' Porcentaje_Descuento2 are separate Decimals, as are Precio_Unitario and
        ''' Precio_Unitario_Real. No member derives one from another.
        ''' </summary>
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
    ''' Codigo_Gift is a String while Gift_Card is an Integer. The row's own idtransaccion and
    ''' idempresa stay 0 unless the caller copies them in.
    ''' </summary>
    Public Class DetalleGiftCardBE

        Public Property Beneficiario As String
        Public Property codigo_empresa As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Gift As String
        Public Property Codigo_Moneda As String
        Public Property DocRefer As Integer
        Public Property Factor As Decimal
        Public Property Fecha As Date
        Public Property Gift_Card As Integer
        Public Property idempresa As Integer
        Public Property idsucursal As Integer
        Public Property idtransaccion As Integer
        Public Property Importe As Decimal
        Public Property Secuencia As Integer
    End Class

    ''' <summary>
    ''' Costo_Movimiento, Costo_MovimientoD and Tipo_Cambio are stored independently, and nothing
    ''' converts one cost into the other. Valor_manual is a String, not a number.
    ''' </summary>
    Public Class DetalleKardexBE

        Public Property Cantidad As Decimal
        Public Property Codigo_Estado As String
        Public Property Codigo_Producto As String
        Public Property Codigo_UniMed As String
        Public Property Costo_Movimiento As Decimal
        Public Property Costo_MovimientoD As Decimal
        Public Property Costo_porcentaje As Decimal
        Public Property Fecha As Date
        Public Property flag_consignacion As String
        Public Property Idkardex As Integer
        Public Property Idmovimiento As Integer
        Public Property IdPersona As Integer
        Public Property idtransaccion As Integer
        Public Property Precio_Unitario As Decimal
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Persona As Integer
        Public Property Valor_manual As String
    End Class

    ''' <summary>
    ''' Shares Codigo_Gift, Gift_Card, Importe and currency fields with DetalleGiftCardBE, but adds
    ''' idvendedor, Nombre, Flag_Enviado and Tipo_Cambio and has no Secuencia or idtransaccion.
    ''' </summary>
    Public Class GiftPOSBE

        Public Property codigo_empresa As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Gift As String
        Public Property Codigo_Moneda As String
        Public Property Fecha As Date
        Public Property Flag_Enviado As String
        Public Property Gift_Card As Integer
        Public Property idempresa As Integer
        Public Property idsucursal As Integer
        Public Property idvendedor As Integer
        Public Property Importe As Decimal
        Public Property Nombre As String
        Public Property Tipo_Cambio As Decimal
    End Class

    ''' <summary>
    ''' Ingreso_Egreso, Movimiento and Automatico are free Strings. Idtransaccion and IdVoucher are
    ''' this row's own Integer keys and are not copied from the header.
    ''' </summary>
    Public Class MovimientoCuentaBancoBE

        Public Property Automatico As String
        Public Property Codigo_Banco As String
        Public Property Codigo_Concepto_Movimiento As String
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta_Banco As String
        Public Property Descripcion As String
        Public Property Documento As String
        Public Property Fecha As Date
        Public Property fecha_creacion As Date
        Public Property Fecha_Documento_Caja As Date
        Public Property Flag_Conciliado As String
        Public Property Flag_Contabilizado As String
        Public Property Flag_Inicial As String
        Public Property idempresa As Integer
        Public Property IdPersona As Integer
        Public Property Idtransaccion As Integer
        Public Property IdVoucher As Integer
        Public Property Importe As Decimal
        Public Property Ingreso_Egreso As String
        Public Property maquina_creacion As String
        Public Property Movimiento As String
        Public Property Responsable As String
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Persona As Integer
        Public Property usuario_creacion As String
    End Class

    ''' <summary>
    ''' Cuenta is Integer here but String in Detalle_Caja_Banco_BE.DetalleBE, while Codigo_Concepto
    ''' and Tipo_Persona swap types the other way. Mapping between these two detail shapes needs
    ''' per-field conversion.
    ''' </summary>
    Public Class MovimientoCuentaBancoDetalleBE

        Public Property Analitico_Contable As String
        Public Property Codigo_Banco As String
        Public Property Codigo_Concepto As String
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta As Integer
        Public Property Cuenta_Banco As String
        Public Property DH As String
        Public Property Fecha_Emision As Date
        Public Property Fecha_Vence As Date
        Public Property Glosa As String
        Public Property IdEmpresa As Integer
        Public Property IdPersona As Integer
        Public Property Importe As Decimal
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property Movimiento As String
        Public Property Secuencia As Integer
        Public Property Tipo_Persona As Integer
    End Class

    ''' <summary>
    ''' Has the same columns as DocumentoVenta_BE.MovimientoBE plus the FLAG_ and
    ''' Flag_Cancelacion_Auto strings. Codigo_Movimiento_Caja_Ref is a String here but an Integer
    ''' there.
    ''' </summary>
    Public Class MovimientoDocumentoBE

        Public Property Codigo_AP As String
        Public Property Codigo_banco As String
        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja_Ref As String
        Public Property Codigo_Transaccion_Ref As Integer
        Public Property Cuenta_banco As String
        Public Property Fecha As Date
        Public Property FLAG_AUTODETRACCION As String
        Public Property Flag_Cancelacion_Auto As String
        Public Property FLAG_DETRACCION As String
        Public Property FLAG_FONDO_GARANTIA As String
        Public Property FLAG_MIGRADO As String
        Public Property Flag_NC_Otro_Pos As String
        Public Property FLAG_POS As String
        Public Property Gift_Card As String
        Public Property Gift_Fecha As Date
        Public Property Gift_Saldo As Decimal
        Public Property idvale As Integer
        ''' <summary>
        ''' importe_me, importe_mn, Importe_Total and Tipo_Cambio are set independently. Nothing
        ''' here multiplies or divides by Tipo_Cambio to keep them aligned.
        ''' </summary>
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
    ''' fecha_nac is a Date while cumpleanio and flag_fecha_nac are Strings, and Persona sits beside
    ''' Nombres and both apellidos. No member builds one of these values from the others.
    ''' </summary>
    Public Class MPersonasBE

        Public Property Abreviado As String
        Public Property Apellido_Materno As String
        Public Property Apellido_Paterno As String
        Public Property centro_costo As String
        Public Property Codigo_Estado As String
        Public Property codigo_forpag As String
        Public Property Codigo_Pais As String
        Public Property Contacto As String
        Public Property cumpleanio As String
        Public Property Direccion As String
        Public Property direccion_entrega As String
        Public Property EMail1 As String
        Public Property EMail2 As String
        Public Property fecha_nac As Date
        Public Property Flag_Enviado As String
        Public Property Flag_Extranjero As String
        Public Property flag_fecha_nac As String
        Public Property flag_frecuencia As String
        Public Property flag_mailing As String
        Public Property Flag_Multiple As String
        Public Property Flag_PNatural As String
        Public Property IdAuditoria As Integer
        Public Property idcalificacion As Integer
        Public Property IdPersona As Integer
        Public Property idsucursal As Integer
        Public Property idzona As String
        Public Property minicodigo As String
        Public Property Movil As String
        Public Property Nombre_Comercial As String
        Public Property Nombres As String
        Public Property Numero_Identidad As String
        Public Property Pagina_WEB As String
        Public Property Persona As String
        Public Property Referencia As String
        Public Property sexo As String
        Public Property Telefono As String
        Public Property Telefono2 As String
        Public Property Tipo_Identidad As String
        Public Property ubigeo As String
    End Class

    ''' <summary>
    ''' Secuencia is a String here but an Integer in the other nested rows. IdPersona is the only
    ''' Integer member.
    ''' </summary>
    Public Class MPersonasContactoBE

        Public Property Cargo As String
        Public Property Celular As String
        Public Property Ciudad As String
        Public Property Codigo_Estado As String
        Public Property Contacto As String
        Public Property Direccion As String
        Public Property Email1 As String
        Public Property Email2 As String
        Public Property Flag_Compras As String
        Public Property FLAG_ENVIAR_EMAIL_PAGO As String
        Public Property IdPersona As Integer
        Public Property Nextel As String
        Public Property Secuencia As String
        Public Property Telefono As String
        Public Property Telefono2 As String
    End Class

    ''' <summary>
    ''' IDZONA and UBIGEO are Strings, the same types as MPersonasBE.idzona and ubigeo.
    ''' </summary>
    Public Class MPersonasLocalBE

        Public Property IDZONA As String
        Public Property UBIGEO As String
    End Class

    ''' <summary>
    ''' valesaplicados is an Integer here but a String in DocumentoVenta_BE.ValesConsumidosBE.
    ''' importe and porc_vale are both stored, and neither is computed from the other.
    ''' </summary>
    Public Class ValesConsumidosBE

        Public Property acreedor As String
        Public Property codigo_estado As String
        Public Property codigo_moneda As String
        Public Property fecha_caducidad As Date
        Public Property fecha_emision As Date
        Public Property flag_aplicado As String
        Public Property flag_automatico As String
        Public Property idempresa As Integer
        Public Property idmotivo As Integer
        Public Property idpersona As Integer
        Public Property idpromocion_cruzada As Integer
        Public Property idtransaccion As Integer
        Public Property idtransaccion_aplicacion As Integer
        Public Property idvale As Integer
        Public Property importe As Decimal
        Public Property numero_vale As Integer
        Public Property porc_vale As Decimal
        Public Property valesaplicados As Integer
    End Class

    ''' <summary>
    ''' Carries two transaction keys, idtransaccion and idtransaccion_aplicacion, plus the vale's
    ''' idvale, numero_vale and the Decimal importe_aplicado.
    ''' </summary>
    Public Class ValesUtilizadosBE

        Public Property idtransaccion As Integer
        Public Property idtransaccion_aplicacion As Integer
        Public Property idvale As Integer
        Public Property importe_aplicado As Decimal
        Public Property numero_vale As Integer
    End Class
End Class
