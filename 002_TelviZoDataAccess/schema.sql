-- TelviZo: tables and columns that the program's jobs read and write (sign-in and accesses,
-- companies and branches, parameters, exchange rates, payment forms, vouchers, promotions,
-- liquidations, documents and price lists, cash registers, loyalty points, the local sales
-- documents and the message queue QUEUE_MQ), and the alias types the schema-upgrade routines
-- use. Plain T-SQL; the SQL Server stand-in (stubs/SqlServer) runs it on every new database.

-- Alias types used by the CREATE TABLE statements of the schema-upgrade routines.
CREATE TYPE [dbo].[FLAG] FROM [char](1) NULL
CREATE TYPE [dbo].[CODIGO2] FROM [char](2) NULL
CREATE TYPE [dbo].[CODIGO3] FROM [char](3) NULL
CREATE TYPE [dbo].[NUMERO_ENTERO] FROM [int] NULL
CREATE TYPE [dbo].[NUMERO_DECIMAL] FROM [decimal](12, 2) NULL
CREATE TYPE [dbo].[MAQUINA] FROM [varchar](50) NULL
CREATE TYPE [dbo].[USUARIO] FROM [varchar](30) NULL
CREATE TYPE [dbo].[TEXTO_50] FROM [varchar](50) NULL
CREATE TYPE [dbo].[PORCENTAJE] FROM [decimal](5, 2) NULL
CREATE TYPE [dbo].[CUENTA_CONTABLE] FROM [varchar](20) NULL
CREATE TYPE [dbo].[ABREVIADO] FROM [varchar](20) NULL
CREATE TYPE [dbo].[TELEFONO] FROM [varchar](20) NULL
CREATE TYPE [dbo].[PRECIO] FROM [decimal](12, 4) NULL
CREATE TYPE [dbo].[PRECIO_VENTA] FROM [decimal](12, 2) NULL
GO

-- Users, groups and accesses (UsuarioDAO.Verificar, EsAccesible, EsAccesibleModulo, empresaPorUsuarios)
CREATE TABLE [dbo].[sys_usuarios] (
    [codigo_usuario] [varchar](20) NOT NULL,
    [nombre] [varchar](100) NULL,
    [cargo] [varchar](50) NULL,
    [codigo_estado] [char](2) NULL,
    [clave] [varchar](100) NULL,
    [email] [varchar](100) NULL,
    [Flag_Elige_Proyecto] [char](1) NULL,
    [FLAG_FRANQUICIADOR] [char](1) NULL,
    CONSTRAINT [PK_sys_usuarios] PRIMARY KEY CLUSTERED ([codigo_usuario] ASC)
)
CREATE TABLE [dbo].[erp_grupos] (
    [idgrupo] [int] IDENTITY(1,1) NOT NULL,
    [grupo] [varchar](100) NULL,
    [idestado] [int] NULL,
    CONSTRAINT [PK_erp_grupos] PRIMARY KEY CLUSTERED ([idgrupo] ASC)
)
CREATE TABLE [dbo].[erp_grupo_usuario] (
    [idgrupo] [int] NOT NULL,
    [codigo_usuario] [varchar](20) NOT NULL,
    CONSTRAINT [PK_erp_grupo_usuario] PRIMARY KEY CLUSTERED ([idgrupo] ASC, [codigo_usuario] ASC)
)
CREATE TABLE [dbo].[erp_acceso] (
    [idacceso] [int] IDENTITY(1,1) NOT NULL,
    [tipo] [char](1) NULL,
    [idgrupo] [int] NULL,
    [codigo_usuario] [varchar](20) NULL,
    CONSTRAINT [PK_erp_acceso] PRIMARY KEY CLUSTERED ([idacceso] ASC)
)
CREATE TABLE [dbo].[erp_acceso_det] (
    [idacceso] [int] NOT NULL,
    [codigo] [int] NOT NULL,
    [idmodulo] [int] NULL
)
CREATE TABLE [dbo].[sys_usuarios_empresas] (
    [codigo_usuario] [varchar](20) NOT NULL,
    [idempresa] [int] NOT NULL,
    CONSTRAINT [PK_sys_usuarios_empresas] PRIMARY KEY CLUSTERED ([codigo_usuario] ASC, [idempresa] ASC)
)
GO

-- Companies, branches and their versions
CREATE TABLE [dbo].[empresas] (
    [idempresa] [int] NOT NULL,
    [empresa] [varchar](200) NULL,
    [abreviado] [varchar](50) NULL,
    [ruc] [varchar](20) NULL,
    [direccion] [varchar](200) NULL,
    [telefono] [varchar](50) NULL,
    [cabecera_reporte] [varchar](200) NULL,
    [flag_default] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [idsucursal_fiscal] [int] NULL,
    [idsucursal_cd] [int] NULL,
    [RISunat] [varchar](200) NULL,
    [certificado_nombre] [varchar](200) NULL,
    [certificado_clave] [varchar](100) NULL,
    [certificado_pfx] [varbinary](max) NULL,
    [direccion_fiscal1] [varchar](200) NULL,
    [direccion_fiscal2] [varchar](200) NULL,
    [logo] [varbinary](max) NULL,
    CONSTRAINT [PK_empresas] PRIMARY KEY CLUSTERED ([idempresa] ASC)
)
CREATE TABLE [dbo].[M_SUCURSALES] (
    [IDSUCURSAL] [int] NOT NULL,
    [IDEMPRESA] [int] NULL,
    [SUCURSAL] [varchar](100) NULL,
    [ABREVIADO] [varchar](20) NULL,
    [CODIGO_ANEXO] [varchar](10) NULL,
    [NOMBRE_TIENDA] [varchar](100) NULL,
    [GIRO_RUBRO] [varchar](100) NULL,
    [DIRECCION1] [varchar](200) NULL,
    [DIRECCION2] [varchar](200) NULL,
    [TELEFONO] [varchar](50) NULL,
    [IDALMACEN] [int] NULL,
    [IDLISTA] [int] NULL,
    [IDPRECIO] [int] NULL,
    [IDCANAL] [int] NULL,
    [PUERTO_TICKETERA] [varchar](50) NULL,
    [TIPO_NEGOCIO] [varchar](10) NULL,
    [CODIGO_MARCA] [int] NULL,
    [FLAG_FILTRO_MARCA] [char](1) NULL,
    [FLAG_FACTURA_ELECTRONICA] [char](1) NULL,
    [FLAG_MATRICIAL] [char](1) NULL,
    [FLAG_DOC_ASINCRONO] [char](1) NULL,
    [IDTIPO_SUCURSAL] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_M_SUCURSALES] PRIMARY KEY CLUSTERED ([IDSUCURSAL] ASC)
)
CREATE TABLE [dbo].[SUCURSALES_VERSIONES] (
    [idsucursal] [int] NOT NULL,
    [version] [varchar](50) NULL,
    [fecha] [datetime] NULL,
    CONSTRAINT [PK_SUCURSALES_VERSIONES] PRIMARY KEY CLUSTERED ([idsucursal] ASC)
)
GO

-- Parameters (Parametro_DAO, ParametroComercialVenta_DAO, ParametrosPuntos_DAO)
CREATE TABLE [dbo].[sys_parametros] (
    [anio] [int] NOT NULL,
    [mes] [int] NOT NULL,
    [tasa_igv] [decimal](5, 2) NULL,
    [UIT] [decimal](12, 2) NULL,
    [TASA_RENTA_4TA] [decimal](5, 2) NULL,
    [TASA_RETENCION_IGV] [decimal](5, 2) NULL,
    [BASE_RETENCION_IGV] [decimal](12, 2) NULL,
    [TASA_ITF] [decimal](8, 4) NULL,
    [BASE_PERCEPCION] [decimal](12, 2) NULL,
    [PORC_PERCEPCION_NORMAL] [decimal](5, 2) NULL,
    [PORC_PERCEPCION_AGENTE] [decimal](5, 2) NULL,
    [IDAUDITORIA] [int] NULL,
    CONSTRAINT [PK_sys_parametros] PRIMARY KEY CLUSTERED ([anio] ASC, [mes] ASC)
)
CREATE TABLE [dbo].[sys_parametros_comercial] (
    [idempresa] [int] NOT NULL,
    [flag_tiene_pos] [char](1) NULL,
    [flag_tiene_ticket] [char](1) NULL,
    [flag_numerador_caja] [char](1) NULL,
    CONSTRAINT [PK_sys_parametros_comercial] PRIMARY KEY CLUSTERED ([idempresa] ASC)
)
CREATE TABLE [dbo].[comercial_parametros] (
    [idempresa] [int] NOT NULL,
    [nombre_tienda] [varchar](100) NULL,
    [razon_social] [varchar](200) NULL,
    [giro] [varchar](100) NULL,
    [ruc] [varchar](20) NULL,
    [direccion1] [varchar](200) NULL,
    [direccion2] [varchar](200) NULL,
    [telefono] [varchar](50) NULL,
    [codigo_almacen] [varchar](10) NULL,
    [codigo_lista] [int] NULL,
    [codigo_canal] [varchar](10) NULL,
    [puerto_impresion] [varchar](50) NULL,
    [flag_numerador_caja] [char](1) NULL,
    [codigo_adelanto] [varchar](30) NULL,
    [flag_venta_personal] [char](1) NULL,
    [porc_venta_personal] [decimal](5, 2) NULL,
    [flag_separaciones] [char](1) NULL,
    [flag_permite_salidas_sin_stock] [char](1) NULL,
    [flag_requiere_obs_dscto] [char](1) NULL,
    [flag_reimprimir] [char](1) NULL,
    [aplica_total_nc] [char](1) NULL,
    [flag_bloquea_cierre_diario_pos] [char](1) NULL,
    [flag_importarlista_omitir_dscto] [char](1) NULL,
    [top_reporte_negativos] [int] NULL,
    [tipo_auxiliar] [char](2) NULL,
    [codigo_auxiliar] [int] NULL,
    [mov_sal_venta] [varchar](10) NULL,
    [mov_ing_dev_venta] [varchar](10) NULL,
    [mov_sal_canje] [varchar](10) NULL,
    [mov_ing_dev_canje] [varchar](10) NULL,
    [doc_part_ing] [varchar](3) NULL,
    [doc_part_sal] [varchar](3) NULL,
    [doc_guia_rem] [varchar](3) NULL,
    [mov_ing_despacho] [varchar](10) NULL,
    [flag_central] [char](1) NULL,
    [ruta_imagenes_productos] [varchar](200) NULL,
    [ruta_imagenes_tarjetas] [varchar](200) NULL,
    [impresion_etiquetas] [varchar](50) NULL,
    [puerto_codigo_barra] [varchar](50) NULL,
    [flag_venta_credito] [char](1) NULL,
    [pwd_venta_credito] [varchar](50) NULL,
    [flag_doc_obligatorio] [char](1) NULL,
    [importe_doc_obligatorio] [decimal](12, 2) NULL,
    [flag_actualiza_precio] [char](1) NULL,
    [ruta_imagenes_categorias] [varchar](200) NULL,
    [flag_gift_card] [char](1) NULL,
    [flag_retrail] [char](1) NULL,
    [flag_fast_food] [char](1) NULL,
    [ruta_imagenes_lineas] [varchar](200) NULL,
    [ruta_imagenes_sublineas] [varchar](200) NULL,
    [ruta_logo_comercial] [varchar](200) NULL,
    [flag_stock_cero_consultas] [char](1) NULL,
    [flag_restaurant] [char](1) NULL,
    [columnas_etiqueta] [int] NULL,
    [flag_cheque] [char](1) NULL,
    [flag_tarjeta_credito] [char](1) NULL,
    [redondea_igv] [char](1) NULL,
    [flag_no_ticket_ft] [char](1) NULL,
    [flag_no_ticket_nc] [char](1) NULL,
    [ruta_reportes] [varchar](200) NULL,
    [ruta_imagenes_genericos] [varchar](200) NULL,
    [flag_gift_card_no_bv_ft] [char](1) NULL,
    [flag_saludo_onomastico] [char](1) NULL,
    [dias_antes_onomastico] [int] NULL,
    [dias_despues_onomastico] [int] NULL,
    [flag_mostrar_imagen] [char](1) NULL,
    [codigo_adelanto_separacion] [varchar](30) NULL,
    [idlista] [int] NULL,
    [idcanal] [int] NULL,
    [idalmacen] [int] NULL,
    [idprecio] [int] NULL,
    [flag_venta_guia] [char](1) NULL,
    [motivo_anulacion] [varchar](200) NULL,
    [doc_ticket_boleta] [varchar](3) NULL,
    [doc_comprobante_factura] [varchar](3) NULL,
    [doc_comprobante_boleta] [varchar](3) NULL,
    [doc_comprobante_notacredito] [varchar](3) NULL,
    [doc_boleta_manual] [varchar](3) NULL,
    [doc_ticket_factura] [varchar](3) NULL,
    [doc_factura_manual] [varchar](3) NULL,
    [doc_ticket_notacredito] [varchar](3) NULL,
    [doc_notacredito_manual] [varchar](3) NULL,
    [flag_pago_puntos] [char](1) NULL,
    [ruta_xls] [varchar](200) NULL,
    [porc_onomastico] [decimal](5, 2) NULL,
    [flag_replicar_clientes_sedecentral] [char](1) NULL,
    CONSTRAINT [PK_comercial_parametros] PRIMARY KEY CLUSTERED ([idempresa] ASC)
)
CREATE TABLE [dbo].[puntos_parametros] (
    [idparametro] [int] IDENTITY(1,1) NOT NULL,
    [porcentaje_puntos] [decimal](12, 2) NULL,
    [flag_mensaje_bienvenida] [char](1) NULL,
    [bienvenida_remitente] [varchar](100) NULL,
    [bienvenida_asunto] [varchar](200) NULL,
    [bienvenida_mensaje] [varchar](max) NULL,
    [smtp_servidor_saliente] [varchar](100) NULL,
    [smtp_puerto] [varchar](10) NULL,
    [smtp_usuario] [varchar](100) NULL,
    [smtp_clave] [varchar](100) NULL,
    [smtp_flag_autenticacion_ssl] [char](1) NULL,
    [smtp_email_prueba] [varchar](100) NULL,
    [tipo_cambio] [decimal](8, 3) NULL,
    [factor_importacion] [decimal](12, 4) NULL,
    [nombre_tarjeta] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    CONSTRAINT [PK_puntos_parametros] PRIMARY KEY CLUSTERED ([idparametro] ASC)
)
CREATE TABLE [dbo].[puntos_sucursales] (
    [idempresa] [int] NOT NULL,
    [idsucursal] [int] NOT NULL,
    CONSTRAINT [PK_puntos_sucursales] PRIMARY KEY CLUSTERED ([idempresa] ASC, [idsucursal] ASC)
)
CREATE TABLE [dbo].[puntos_cabecera] (
    [idpuntos] [int] IDENTITY(1,1) NOT NULL,
    [idpersona] [int] NULL,
    [idempresa] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_puntos_cabecera] PRIMARY KEY CLUSTERED ([idpuntos] ASC)
)
CREATE TABLE [dbo].[puntos_movimiento] (
    [idmovimiento] [int] IDENTITY(1,1) NOT NULL,
    [idpuntos] [int] NULL,
    [fecha] [datetime] NULL,
    [puntos] [decimal](12, 2) NULL,
    [idtransaccion] [int] NULL,
    [idsucursal] [int] NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    CONSTRAINT [PK_puntos_movimiento] PRIMARY KEY CLUSTERED ([idmovimiento] ASC)
)
CREATE TABLE [dbo].[libro_contable_automatico] (
    [concepto] [varchar](100) NOT NULL,
    [codigo_libro] [varchar](10) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    CONSTRAINT [PK_libro_contable_automatico] PRIMARY KEY CLUSTERED ([concepto] ASC)
)
GO

-- Currencies and exchange rates (Tipo_Cambio_DAO)
CREATE TABLE [dbo].[m_moneda] (
    [codigo_moneda] [char](2) NOT NULL,
    [moneda] [varchar](50) NULL,
    [abreviado] [varchar](10) NULL,
    [simbolo] [varchar](5) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_moneda] PRIMARY KEY CLUSTERED ([codigo_moneda] ASC)
)
CREATE TABLE [dbo].[tipo_cambio] (
    [codigo_moneda] [char](2) NOT NULL,
    [fecha] [datetime] NOT NULL,
    [codigo_moneda_cambio] [char](2) NULL,
    [tc_compra] [decimal](8, 3) NULL,
    [tc_venta] [decimal](8, 3) NULL,
    [tipo_cambio_comercial] [decimal](8, 3) NULL,
    CONSTRAINT [PK_tipo_cambio] PRIMARY KEY CLUSTERED ([codigo_moneda] ASC, [fecha] ASC)
)
GO

-- Documents, price lists, payment forms, cash registers
CREATE TABLE [dbo].[documentos] (
    [codigo_documento] [varchar](3) NOT NULL,
    [documento] [varchar](100) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_sunat] [varchar](2) NULL,
    [flag_compra] [char](1) NULL,
    [flag_venta] [char](1) NULL,
    [flag_letra] [char](1) NULL,
    [flag_opago] [char](1) NULL,
    [flag_notaventa] [char](1) NULL,
    [flag_notacredito] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_documentos] PRIMARY KEY CLUSTERED ([codigo_documento] ASC)
)
CREATE TABLE [dbo].[documentos_series] (
    [idempresa] [int] NOT NULL,
    [codigo_documento] [varchar](3) NOT NULL,
    [numero_serie] [int] NOT NULL,
    [numero_actual] [int] NULL,
    [flag_electronico] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_documentos_series] PRIMARY KEY CLUSTERED ([idempresa] ASC, [codigo_documento] ASC, [numero_serie] ASC)
)
CREATE TABLE [dbo].[lista_precios_cabecera] (
    [idlista] [int] NOT NULL,
    [lista] [varchar](100) NULL,
    [codigo_moneda] [char](2) NULL,
    [flag_precio_editable] [char](1) NULL,
    [flag_descuento_editable] [char](1) NULL,
    [flag_maestro] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    CONSTRAINT [PK_lista_precios_cabecera] PRIMARY KEY CLUSTERED ([idlista] ASC)
)
CREATE TABLE [dbo].[m_forma_pagoventa] (
    [codigo_forma_pagoventa] [varchar](3) NOT NULL,
    [forma_pagoventa] [varchar](100) NULL,
    [abreviado] [varchar](20) NULL,
    [imagen] [varbinary](max) NULL,
    [flag_efectivo] [char](1) NULL,
    [flag_credito] [char](1) NULL,
    [flag_tarjeta_credito] [char](1) NULL,
    [flag_tarjeta_debito] [char](1) NULL,
    [flag_solicita_ap] [char](1) NULL,
    [flag_gift_card] [char](1) NULL,
    [flag_vale] [char](1) NULL,
    [flag_venta_personal] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_forma_pagoventa] PRIMARY KEY CLUSTERED ([codigo_forma_pagoventa] ASC)
)
CREATE TABLE [dbo].[m_cajabanco] (
    [codigo_banco] [char](3) NOT NULL,
    [caja_banco] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_cajabanco] PRIMARY KEY CLUSTERED ([codigo_banco] ASC)
)
CREATE TABLE [dbo].[m_cuentabanco] (
    [idempresa] [int] NOT NULL,
    [codigo_banco] [char](3) NOT NULL,
    [cuenta_banco] [varchar](50) NOT NULL,
    [idsucursal] [int] NULL,
    [descripcion] [varchar](100) NULL,
    [codigo_moneda] [char](2) NULL,
    [flag_pos] [char](1) NULL,
    [flag_touch_panel] [char](1) NULL,
    [serie_impresora] [varchar](50) NULL,
    [serie_documento] [varchar](10) NULL,
    [numero_actual] [int] NULL,
    [puerto_impresion] [varchar](50) NULL,
    [nombre_pc_caja] [varchar](50) NULL,
    [observacion_documentos] [varchar](500) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_cuentabanco] PRIMARY KEY CLUSTERED ([idempresa] ASC, [codigo_banco] ASC, [cuenta_banco] ASC)
)
GO

-- Promotions, automatic vouchers and liquidations
CREATE TABLE [dbo].[m_promociones_cruzadas] (
    [idpromocion_cruzada] [int] NOT NULL,
    [descripcion] [varchar](200) NULL,
    [fecha_inicio] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_promociones_cruzadas] PRIMARY KEY CLUSTERED ([idpromocion_cruzada] ASC)
)
CREATE TABLE [dbo].[m_promociones_cruzadas_sucursales] (
    [idpromocion_cruzada] [int] NOT NULL,
    [idsucursal] [int] NOT NULL,
    CONSTRAINT [PK_m_promociones_cruzadas_sucursales] PRIMARY KEY CLUSTERED ([idpromocion_cruzada] ASC, [idsucursal] ASC)
)
CREATE TABLE [dbo].[promocion_campania] (
    [idcampania] [int] NOT NULL,
    [descripcion] [varchar](200) NULL,
    [fecha_inicio] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [porc_descuento] [decimal](12, 2) NULL,
    [tipo_aplicacion] [varchar](10) NULL,
    [flag_puntos] [char](1) NULL,
    [flag_dscto_preferencial] [char](1) NULL,
    [flag_visible] [char](1) NULL,
    [flag_vale] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_promocion_campania] PRIMARY KEY CLUSTERED ([idcampania] ASC)
)
CREATE TABLE [dbo].[promocion_vale_automatico] (
    [idvaleauto] [int] NOT NULL,
    [descripcion] [varchar](200) NULL,
    [abreviado] [varchar](20) NULL,
    [importe_consumo] [decimal](12, 2) NULL,
    [importe_vale] [decimal](12, 2) NULL,
    [fecha_emision_vale] [datetime] NULL,
    [fecha_caducidad_vale] [datetime] NULL,
    [fecha_inicio] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [idmotivo] [int] NULL,
    [restricciones] [varchar](500) NULL,
    [cant_min_siembra] [int] NULL,
    [importe_redencion] [decimal](12, 2) NULL,
    [cant_min_redencion] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    CONSTRAINT [PK_promocion_vale_automatico] PRIMARY KEY CLUSTERED ([idvaleauto] ASC)
)
CREATE TABLE [dbo].[promocion_vale_automatico_marca] (
    [idvaleauto] [int] NOT NULL,
    [codigo_marca] [int] NOT NULL,
    CONSTRAINT [PK_promocion_vale_automatico_marca] PRIMARY KEY CLUSTERED ([idvaleauto] ASC, [codigo_marca] ASC)
)
CREATE TABLE [dbo].[promocion_vale_automatico_categoria] (
    [idvaleauto] [int] NOT NULL,
    [idcategoria] [int] NOT NULL,
    CONSTRAINT [PK_promocion_vale_automatico_categoria] PRIMARY KEY CLUSTERED ([idvaleauto] ASC, [idcategoria] ASC)
)
CREATE TABLE [dbo].[promocion_vale_automatico_temporada] (
    [idvaleauto] [int] NOT NULL,
    [idtemporada] [int] NOT NULL,
    CONSTRAINT [PK_promocion_vale_automatico_temporada] PRIMARY KEY CLUSTERED ([idvaleauto] ASC, [idtemporada] ASC)
)
CREATE TABLE [dbo].[promocion_liquidaciones] (
    [idliquidacion] [int] NOT NULL,
    [descripcion] [varchar](200) NULL,
    [abreviado] [varchar](20) NULL,
    [fecha_inicio] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_promocion_liquidaciones] PRIMARY KEY CLUSTERED ([idliquidacion] ASC)
)
CREATE TABLE [dbo].[promocion_liquidaciones_detalle] (
    [idliquidacion] [int] NOT NULL,
    [codigo_producto] [varchar](30) NOT NULL,
    [precio] [decimal](12, 2) NULL,
    [porc_descuento] [decimal](12, 2) NULL,
    CONSTRAINT [PK_promocion_liquidaciones_detalle] PRIMARY KEY CLUSTERED ([idliquidacion] ASC, [codigo_producto] ASC)
)
CREATE TABLE [dbo].[promocion_liquidaciones_sucursal] (
    [idliquidacion] [int] NOT NULL,
    [idsucursal] [int] NOT NULL,
    CONSTRAINT [PK_promocion_liquidaciones_sucursal] PRIMARY KEY CLUSTERED ([idliquidacion] ASC, [idsucursal] ASC)
)
GO

-- Products and the local sales documents (DocumentoVentaAsincronoDAO)
CREATE TABLE [dbo].[PRODUCTOS] (
    [CODIGO_PRODUCTO] [varchar](30) NOT NULL,
    [PRODUCTO] [varchar](200) NULL,
    [CODIGO_UNIMED] [varchar](10) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_PRODUCTOS] PRIMARY KEY CLUSTERED ([CODIGO_PRODUCTO] ASC)
)
CREATE TABLE [dbo].[M_PERSONAS] (
    [IDPERSONA] [int] NOT NULL,
    [PERSONA] [varchar](200) NULL,
    [ABREVIADO] [varchar](50) NULL,
    [APELLIDO_PATERNO] [varchar](50) NULL,
    [APELLIDO_MATERNO] [varchar](50) NULL,
    [NOMBRES] [varchar](100) NULL,
    [FLAG_PNATURAL] [char](1) NULL,
    [TIPO_IDENTIDAD] [char](2) NULL,
    [NUMERO_IDENTIDAD] [varchar](20) NULL,
    [DIRECCION] [varchar](200) NULL,
    [TELEFONO] [varchar](20) NULL,
    [TELEFONO2] [varchar](20) NULL,
    [MOVIL] [varchar](20) NULL,
    [CONTACTO] [varchar](100) NULL,
    [FLAG_EXTRANJERO] [char](1) NULL,
    [CODIGO_PAIS] [int] NULL,
    [REFERENCIA] [varchar](200) NULL,
    [PAGINA_WEB] [varchar](100) NULL,
    [EMAIL1] [varchar](100) NULL,
    [EMAIL2] [varchar](100) NULL,
    [FLAG_MULTIPLE] [char](1) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [NOMBRE_COMERCIAL] [varchar](200) NULL,
    [CODIGO_FORPAG] [varchar](3) NULL,
    [DIRECCION_ENTREGA] [varchar](200) NULL,
    [IDSUCURSAL] [int] NULL,
    [MINICODIGO] [varchar](20) NULL,
    [UBIGEO] [varchar](6) NULL,
    [CUMPLEANIO] [varchar](4) NULL,
    [IDCALIFICACION] [int] NULL,
    [FLAG_FRECUENCIA] [char](1) NULL,
    [CENTRO_COSTO] [int] NULL,
    [FLAG_MAILING] [char](1) NULL,
    [SEXO] [char](1) NULL,
    [FECHA_NACIMIENTO] [datetime] NULL,
    [FLAG_FECHA_NAC] [char](1) NULL,
    CONSTRAINT [PK_M_PERSONAS] PRIMARY KEY CLUSTERED ([IDPERSONA] ASC)
)
CREATE TABLE [dbo].[M_PERSONAS_CONTACTO] (
    [IDPERSONA] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [CONTACTO] [varchar](100) NULL,
    [CARGO] [varchar](50) NULL,
    [EMAIL1] [varchar](100) NULL,
    [EMAIL2] [varchar](100) NULL,
    [TELEFONO] [varchar](20) NULL,
    [TELEFONO2] [varchar](20) NULL,
    [CELULAR] [varchar](20) NULL,
    [NEXTEL] [varchar](20) NULL,
    [DIRECCION] [varchar](200) NULL,
    [CIUDAD] [varchar](50) NULL,
    [FLAG_ENVIAR_EMAIL_PAGO] [char](1) NULL,
    [FLAG_COMPRAS] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_M_PERSONAS_CONTACTO] PRIMARY KEY CLUSTERED ([IDPERSONA] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[CABECERA_DOCUMENTO] (
    [IDTRANSACCION] [int] IDENTITY(1,1) NOT NULL,
    [IDEMPRESA] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [CODIGO_DOCUMENTO] [varchar](3) NULL,
    [NUMERO_SERIE] [int] NULL,
    [NUMERO_DOCUMENTO] [int] NULL,
    [FECHA_DOCUMENTO] [datetime] NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [TIPO_AUXILIAR] [char](2) NULL,
    [IDPERSONA] [int] NULL,
    [IDENTIDAD] [varchar](20) NULL,
    [NOMBRE] [varchar](200) NULL,
    [IMPORTE_SUBTOTAL] [decimal](12, 2) NULL,
    [IMPORTE_DESCUENTO] [decimal](12, 2) NULL,
    [PORC_DESCUENTO] [decimal](5, 2) NULL,
    [PORC_IMPUESTO] [decimal](5, 2) NULL,
    [IMPORTE_IGV] [decimal](12, 2) NULL,
    [IMPORTE_INAFECTO] [decimal](12, 2) NULL,
    [IMPORTE_TOTAL] [decimal](12, 2) NULL,
    [IMPORTE_ACUENTA] [decimal](12, 2) NULL,
    [IMPORTE_RESIDUO] [decimal](12, 2) NULL,
    [IMPORTE_ICBPER] [decimal](12, 2) NULL,
    [FECHA_CANCELACION] [datetime] NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [DOCUMENTO_REFERENCIA] [varchar](50) NULL,
    [GLOSA] [varchar](500) NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [CUENTA_BANCO] [varchar](50) NULL,
    [CODIGO_DOCUMENTO_POS] [varchar](3) NULL,
    [IDTRANSACCION_ORIGEN] [int] NULL,
    [IDTRANSACCION_REFERENCIA] [int] NULL,
    [IDVOUCHER] [int] NULL,
    [IDVENDEDOR] [int] NULL,
    [IDTIPOVENTA] [int] NULL,
    [IDCANAL] [int] NULL,
    [IDPROMOCION] [int] NULL,
    [IDMOTIVO_MANUAL] [int] NULL,
    [MOTIVO_SUNAT] [varchar](10) NULL,
    [CODIGO_GIFT] [int] NULL,
    [TIPO_NOTACREDITO] [int] NULL,
    [FLAG_SERVICIOS] [int] NULL,
    [FLAG_CONTABILIZADO] [char](1) NULL,
    [FLAG_DESCUENTO] [char](1) NULL,
    [FLAG_PRECIO_IMPONIBLE] [char](1) NULL,
    [FLAG_IMPRIME_DETALLADO] [char](1) NULL,
    [FLAG_POS] [char](1) NULL,
    [FLAG_POS_MANUAL] [char](1) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [FLAG_IMPRESO] [char](1) NULL,
    [FLAG_ENTREGADO] [char](1) NULL,
    [FLAG_VENTA_PERSONAL] [char](1) NULL,
    [FLAG_MIGRADO] [char](1) NULL,
    [FLAG_NOTACREDITO] [char](1) NULL,
    [FLAG_DETRACCION] [char](1) NULL,
    [FLAG_AUTODETRACCION] [char](1) NULL,
    [FLAG_FONDO_GARANTIA] [char](1) NULL,
    [FLAG_CALCULO_MANUAL] [char](1) NULL,
    [FLAG_VENTA_FINANZAS] [char](1) NULL,
    [FLAG_REFERENCIA_PROVISION] [char](1) NULL,
    [FLAG_TIPO_FONDO_GARANTIA] [char](1) NULL,
    [FLAG_ELECTRONICO] [char](1) NULL,
    [FLAG_ENVIADO_SUNAT] [char](1) NULL,
    [FLAG_ENVIADO_SUNAT_ANULADO] [char](1) NULL,
    [FLAG_ENVIADO_SUNAT_RESUMEN] [char](1) NULL,
    [FLAG_GENERACION_COLAS] [varchar](2) NULL,
    [PUNTOS_APLICADOS] [decimal](12, 2) NULL,
    [PUNTOS_GANADOS] [decimal](12, 2) NULL,
    [REFERENCIA] [varchar](100) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [varchar](30) NULL,
    [MAQUINA_ACTUALIZA] [varchar](50) NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
    CONSTRAINT [PK_CABECERA_DOCUMENTO] PRIMARY KEY CLUSTERED ([IDTRANSACCION] ASC)
)
CREATE TABLE [dbo].[DETALLE_DOCUMENTO] (
    [IDTRANSACCION] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [CODIGO_PRODUCTO] [varchar](30) NULL,
    [CANTIDAD] [decimal](12, 2) NULL,
    [CANTIDAD_REGALO] [decimal](12, 2) NULL,
    [PRECIO_UNITARIO] [decimal](12, 4) NULL,
    [PRECIO_UNITARIO_REAL] [decimal](12, 4) NULL,
    [PORC_DESCUENTO] [decimal](5, 2) NULL,
    [PORC_DESCUENTO_REAL] [decimal](5, 2) NULL,
    [PORC_DESCUENTO1] [decimal](5, 2) NULL,
    [PORC_DESCUENTO2] [decimal](5, 2) NULL,
    [IMPORTE_SUBTOTAL] [decimal](12, 2) NULL,
    [IMPORTE_IMPUESTO] [decimal](12, 2) NULL,
    [IMPORTE_TOTAL] [decimal](12, 2) NULL,
    [IMPORTE_ICBPER] [decimal](12, 2) NULL,
    [GLOSA_DESCUENTO] [varchar](200) NULL,
    [IDLIQUIDACION] [int] NULL,
    [IDMOTOR1] [int] NULL,
    [IDMOTOR2] [int] NULL,
    [FLAG_TITULO] [char](1) NULL,
    [FLAG_MUESTRA] [char](1) NULL,
    [FLAG_INAFECTO] [char](1) NULL,
    [FLAG_MANO_OBRA] [char](1) NULL,
    [FLAG_DSCTO_PREFERENCIAL] [char](1) NULL,
    [FLAG_DOCUMENTO_DIGITADO] [char](1) NULL,
    CONSTRAINT [PK_DETALLE_DOCUMENTO] PRIMARY KEY CLUSTERED ([IDTRANSACCION] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[MOVIMIENTO_DOCUMENTO] (
    [IDTRANSACCION] [int] NOT NULL,
    [MOVIMIENTO] [int] NOT NULL,
    [FECHA] [datetime] NULL,
    [CODIGO_FORMA_PAGOVENTA] [varchar](3) NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [IMPORTE_MN] [decimal](12, 2) NULL,
    [IMPORTE_ME] [decimal](12, 2) NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [CUENTA_BANCO] [varchar](50) NULL,
    [CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL,
    [NC_SALDO] [decimal](12, 2) NULL,
    [NC_DOCUMENTO] [varchar](50) NULL,
    [NC_FECHA] [datetime] NULL,
    [NC_ORIGEN] [varchar](20) NULL,
    [GIFT_CARD] [varchar](30) NULL,
    [GIFT_SALDO] [decimal](12, 2) NULL,
    [GIFT_FECHA] [datetime] NULL,
    [CODIGO_AP] [varchar](30) NULL,
    [FLAG_CANCELACION_AUTO] [char](1) NULL,
    [FLAG_POS] [char](1) NULL,
    [FLAG_MIGRADO] [char](1) NULL,
    [FLAG_NC_OTRO_POS] [char](1) NULL,
    [FLAG_DETRACCION] [char](1) NULL,
    [FLAG_FONDO_GARANTIA] [char](1) NULL,
    [FLAG_AUTODETRACCION] [char](1) NULL,
    CONSTRAINT [PK_MOVIMIENTO_DOCUMENTO] PRIMARY KEY CLUSTERED ([IDTRANSACCION] ASC, [MOVIMIENTO] ASC)
)
CREATE TABLE [dbo].[MOVIMIENTO_CUENTA_BANCO] (
    [IDEMPRESA] [int] NOT NULL,
    [CODIGO_BANCO] [char](3) NOT NULL,
    [CUENTA_BANCO] [varchar](50) NOT NULL,
    [MOVIMIENTO] [int] NOT NULL,
    [IDTRANSACCION] [int] NULL,
    [FECHA] [datetime] NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [INGRESO_EGRESO] [char](1) NULL,
    [DESCRIPCION] [varchar](200) NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [CODIGO_CONCEPTO_MOVIMIENTO] [varchar](10) NULL,
    [CODIGO_DOCUMENTO] [varchar](3) NULL,
    [DOCUMENTO] [varchar](50) NULL,
    [FLAG_CONCILIADO] [char](1) NULL,
    [FLAG_CONTABILIZADO] [char](1) NULL,
    [AUTOMATICO] [char](1) NULL,
    [RESPONSABLE] [varchar](100) NULL,
    [FECHA_DOCUMENTO_CAJA] [datetime] NULL,
    [FLAG_INICIAL] [char](1) NULL,
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDVOUCHER] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [IDAUDITORIA] [int] NULL,
    [IDPROYECTO] [int] NULL,
    [ANTICIPO_REGULARIZACION] [char](1) NULL,
    CONSTRAINT [PK_MOVIMIENTO_CUENTA_BANCO] PRIMARY KEY CLUSTERED ([IDEMPRESA] ASC, [CODIGO_BANCO] ASC, [CUENTA_BANCO] ASC, [MOVIMIENTO] ASC)
)
CREATE TABLE [dbo].[MOVIMIENTO_CUENTA_BANCO_DETALLE] (
    [IDEMPRESA] [int] NOT NULL,
    [CODIGO_BANCO] [char](3) NOT NULL,
    [CUENTA_BANCO] [varchar](50) NOT NULL,
    [MOVIMIENTO] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [IDTRANSACCION] [int] NULL,
    [CUENTA] [varchar](20) NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [IMPORTE_SOLES] [decimal](12, 2) NULL,
    [IMPORTE_DOLARES] [decimal](12, 2) NULL,
    [DH] [char](1) NULL,
    [GLOSA] [varchar](200) NULL,
    [ANALITICO_CONTABLE] [varchar](50) NULL,
    [CODIGO_DOCUMENTO] [varchar](3) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_VENCE] [datetime] NULL,
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [CODIGO_CONCEPTO] [varchar](10) NULL,
    [PARTIDA] [varchar](20) NULL,
    [DOCUMENTO] [varchar](50) NULL,
    [CENTRO_COSTO] [varchar](20) NULL,
    [IDANEXO] [int] NULL,
    CONSTRAINT [PK_MOVIMIENTO_CUENTA_BANCO_DETALLE] PRIMARY KEY CLUSTERED ([IDEMPRESA] ASC, [CODIGO_BANCO] ASC, [CUENTA_BANCO] ASC, [MOVIMIENTO] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[CABECERA_DOCUMENTO_DETALLE_DESCUENTO] (
    [IDTRANSACCION] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [CODIGO_PRODUCTO] [varchar](30) NULL,
    [CANTIDAD] [decimal](12, 2) NULL,
    [IMPORTE_DESCUENTO] [decimal](12, 2) NULL,
    [IMPORTE_DESCUENTO1] [decimal](12, 2) NULL,
    [IMPORTE_DESCUENTO2] [decimal](12, 2) NULL,
    [PROCENTAJE1] [decimal](5, 2) NULL,
    [PROCENTAJE2] [decimal](5, 2) NULL,
    [IDMOTOR] [int] NULL,
    [IDMOTOR2] [int] NULL,
    [IDCAMPANIA] [int] NULL,
    CONSTRAINT [PK_CABECERA_DOCUMENTO_DETALLE_DESCUENTO] PRIMARY KEY CLUSTERED ([IDTRANSACCION] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[CABECERA_GIFT_CARD] (
    [IDEMPRESA] [int] NOT NULL,
    [GIFT_CARD] [int] NOT NULL,
    [CODIGO_EMPRESA] [char](2) NULL,
    [IDTRANSACCION] [int] NULL,
    [INGRESOS] [decimal](12, 2) NULL,
    [EGRESOS] [decimal](12, 2) NULL,
    [MOVIMIENTOS] [int] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_CABECERA_GIFT_CARD] PRIMARY KEY CLUSTERED ([IDEMPRESA] ASC, [GIFT_CARD] ASC)
)
CREATE TABLE [dbo].[DETALLE_GIFT_CARD] (
    [IDEMPRESA] [int] NOT NULL,
    [GIFT_CARD] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [CODIGO_EMPRESA] [char](2) NULL,
    [IDTRANSACCION] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [FECHA] [datetime] NULL,
    [CODIGO_GIFT] [int] NULL,
    [DOCREFER] [int] NULL,
    [BENEFICIARIO] [varchar](100) NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [FACTOR] [decimal](8, 3) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_DETALLE_GIFT_CARD] PRIMARY KEY CLUSTERED ([IDEMPRESA] ASC, [GIFT_CARD] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[GIFT_POS] (
    [IDEMPRESA] [int] NOT NULL,
    [CODIGO_GIFT] [int] NOT NULL,
    [CODIGO_EMPRESA] [char](2) NULL,
    [IDTRANSACCION] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [IDVENDEDOR] [int] NULL,
    [GIFT_CARD] [int] NULL,
    [FECHA] [datetime] NULL,
    [NOMBRE] [varchar](100) NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_GIFT_POS] PRIMARY KEY CLUSTERED ([IDEMPRESA] ASC, [CODIGO_GIFT] ASC)
)
CREATE TABLE [dbo].[CABECERA_KARDEX] (
    [IDKARDEX] [int] IDENTITY(1,1) NOT NULL,
    [IDEMPRESA] [int] NULL,
    [IDALMACEN] [int] NULL,
    [IDMOVIMIENTO] [int] NULL,
    [IDTRANSACCION] [int] NULL,
    [CODIGO_DOCUMENTO] [varchar](3) NULL,
    [NUMERO_SERIE] [int] NULL,
    [NUMERO_DOCUMENTO] [int] NULL,
    [FECHA] [datetime] NULL,
    [TIPO_CAMBIO_ALMACEN] [decimal](8, 3) NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDPERSONA] [int] NULL,
    [NOMBRE] [varchar](200) NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [GLOSA] [varchar](200) NULL,
    [FLAG_CONSIGNACION] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [FECHA_CREACION] [datetime] NULL,
    CONSTRAINT [PK_CABECERA_KARDEX] PRIMARY KEY CLUSTERED ([IDKARDEX] ASC)
)
CREATE TABLE [dbo].[DETALLE_KARDEX] (
    [IDKARDEX] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [IDTRANSACCION] [int] NULL,
    [IDMOVIMIENTO] [int] NULL,
    [FECHA] [datetime] NULL,
    [CODIGO_PRODUCTO] [varchar](30) NULL,
    [CODIGO_UNIMED] [varchar](10) NULL,
    [CANTIDAD] [decimal](12, 2) NULL,
    [PRECIO_UNITARIO] [decimal](12, 4) NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [COSTO_MOVIMIENTO] [decimal](12, 4) NULL,
    [COSTO_MOVIMIENTOD] [decimal](12, 4) NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDPERSONA] [int] NULL,
    [FLAG_CONSIGNACION] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_DETALLE_KARDEX] PRIMARY KEY CLUSTERED ([IDKARDEX] ASC, [SECUENCIA] ASC)
)
CREATE TABLE [dbo].[VALES_CONSUMO] (
    [IDVALE] [int] NOT NULL,
    [NUMERO_VALE] [varchar](20) NULL,
    [IDEMPRESA] [int] NULL,
    [IDPERSONA] [int] NULL,
    [ACREEDOR] [varchar](100) NULL,
    [IMPORTE] [decimal](12, 2) NULL,
    [IMPORTE_APLICADO] [decimal](12, 2) NULL,
    [PORC_VALE] [decimal](5, 2) NULL,
    [IDMOTIVO] [int] NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_CADUCIDAD] [datetime] NULL,
    [IDTRANSACCION] [int] NULL,
    [IDTRANSACCION_APLICACION] [int] NULL,
    [IDPROMOCION_CRUZADA] [int] NULL,
    [FLAG_APLICADO] [char](1) NULL,
    [FLAG_AUTOMATICO] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [PK_VALES_CONSUMO] PRIMARY KEY CLUSTERED ([IDVALE] ASC)
)
CREATE TABLE [dbo].[VALES_UTILIZADOS] (
    [IDVALE] [int] NOT NULL,
    [IDTRANSACCION] [int] NOT NULL,
    [NUMERO_VALE] [varchar](20) NULL,
    [IMPORTE_APLICADO] [decimal](12, 2) NULL,
    [IDTRANSACCION_APLICACION] [int] NULL,
    CONSTRAINT [PK_VALES_UTILIZADOS] PRIMARY KEY CLUSTERED ([IDVALE] ASC, [IDTRANSACCION] ASC)
)
GO

-- Message queue (QUEUE_MQ): written by the local sales queue and the senders, read by the
-- pending-sales and pending-guides timers and the validation routines. The same table stands in
-- each database the script runs on (the sales database and torberio_queue).
CREATE TABLE [dbo].[QUEUE_MQ] (
    [secuencial] [bigint] IDENTITY(1,1) NOT NULL,
    [Id] [int] NULL,
    [queue] [varchar](100) NULL,
    [idqueue] [bigint] NULL,
    [idmessage] [varchar](50) NULL,
    [IDORDER] [bigint] NULL,
    [IDECOMMERCE] [bigint] NULL,
    [group] [varchar](50) NULL,
    [tipo] [varchar](50) NULL,
    [fecha] [datetime] NULL,
    [destination] [varchar](100) NULL,
    [txt] [varchar](max) NULL,
    [idpersona] [int] NULL,
    [MAQUINA] [varchar](100) NULL,
    [IDHASH] [varchar](100) NULL,
    [estado] [varchar](20) NULL,
    [validado] [varchar](2) NULL,
    [fechaproceso] [datetime] NULL,
    CONSTRAINT [PK_QUEUE_MQ] PRIMARY KEY CLUSTERED ([secuencial] ASC)
)
GO

-- Library jobs 17 to 24 (users, POS sales, queue control, inventory, products, price lists,
-- persons, purchase orders): the tables and columns their DAO calls read and write. Types as the
-- schema-upgrade routines create them (Actualizar_BD_DAO / EntityMapper), else as the entities hold them.
CREATE TABLE [dbo].[erp_usuario_proyecto] (
    [codigo_usuario] [varchar](15) NULL,
    [idproyecto] [int] NULL
)
CREATE TABLE [AUDITORIA_TABLA]( [IDAUDITORIA] [int] NOT NULL,[TABLA] [varchar](100) NULL,CONSTRAINT [XPKAUDITORIA_TABLA] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC ) )
CREATE TABLE [AUDITORIA_MOVIMIENTOS]( [IDAUDITORIA] [int] NOT NULL,[IDESTADO] [int] NULL,[USUARIO] [varchar](80) NULL,[MAQUINA] [varchar](80) NULL,[FECHA] [datetime] NULL,[GLOSA] [varchar](100) NULL,[SECUENCIA] [int] NOT NULL,[VERSION] [varchar](50) NULL,CONSTRAINT [XPKAUDITORIA_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC,[SECUENCIA] ASC ) )
CREATE TABLE [dbo].[m_estados] (
    [codigo_estado] [char](2) NOT NULL,
    [estado] [varchar](50) NULL,
    CONSTRAINT [PK_m_estados] PRIMARY KEY CLUSTERED ([codigo_estado] ASC)
)
GO

-- Point-of-sale documents of the cash register (DocumentoVentaDAO.Nuevo, ListaCabecera) and the
-- stock exits they post (Kardex_POS_DAO).
CREATE TABLE [dbo].[m_caja_banco_documento] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_banco] [varchar](3) NOT NULL,
    [cuenta_banco] [varchar](10) NOT NULL,
    [codigo_documento] [char](3) NOT NULL,
    [serie] [varchar](4) NOT NULL,
    [numero_actual] [int] NULL,
    [predeterminado] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_m_caja_banco_documento] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_banco] ASC, [cuenta_banco] ASC, [codigo_documento] ASC, [serie] ASC)
)
CREATE TABLE [dbo].[cabecera_documento_caja] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_movimiento_caja] [int] NOT NULL,
    [codigo_transaccion] [int] NULL,
    [fecha] [datetime] NULL,
    [codigo_documento] [char](3) NULL,
    [documento] [varchar](20) NULL,
    [tipo_auxiliar] [char](2) NULL,
    [igv_adelantado] [decimal](12, 2) NULL,
    [codigo_auxiliar] [int] NULL,
    [descripcion_auxiliar] [varchar](200) NULL,
    [identidad_auxiliar] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [porcentaje_impuesto] [decimal](5, 2) NULL,
    [importe_subtotal] [decimal](12, 2) NULL,
    [importe_impuesto] [decimal](12, 2) NULL,
    [importe_descuento] [decimal](12, 2) NULL,
    [importe_total] [decimal](12, 2) NULL,
    [importe_acuenta] [decimal](12, 2) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_banco] [varchar](3) NULL,
    [cuenta_banco] [varchar](10) NULL,
    [tipo_cambio] [decimal](12, 6) NULL,
    [porcentaje_descuento] [decimal](5, 2) NULL,
    [flag_otrolocal] [char](1) NULL,
    [flag_docmanual] [char](1) NULL,
    [total_afecto] [decimal](12, 2) NULL,
    [total_inafecto] [decimal](12, 2) NULL,
    [importe_inafecto] [decimal](12, 2) NULL,
    [importe_afecto] [decimal](12, 2) NULL,
    [flag_adelanto] [char](1) NULL,
    [flag_venta_personal] [char](1) NULL,
    [flag_enviado] [char](1) NULL,
    [codigo_vendedor_caja] [int] NULL,
    [codigo_movimiento_caja_ref] [int] NULL,
    [codigo_transaccion_ref] [int] NULL,
    [codigo_documento_ref] [char](3) NULL,
    [documento_ref] [varchar](20) NULL,
    [flag_delivery] [char](1) NULL,
    [flag_dscto_precio] [char](1) NULL,
    [idauditoria] [int] NULL,
    [flag_venta_credito] [char](1) NULL,
    [codigo_movimiento_sep] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_cabecera_documento_caja] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_movimiento_caja] ASC)
)
CREATE TABLE [dbo].[detalle_documento_caja] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_movimiento_caja] [int] NOT NULL,
    [codigo_detalle] [int] NOT NULL,
    [codigo_producto] [varchar](20) NULL,
    [cantidad] [decimal](12, 2) NULL,
    [precio_unitario] [decimal](12, 4) NULL,
    [porcentaje_descuento] [decimal](5, 2) NULL,
    [importe_subtotal] [decimal](12, 2) NULL,
    [importe_impuesto] [decimal](12, 2) NULL,
    [importe_total] [decimal](12, 2) NULL,
    [cantidad_regalo] [decimal](12, 2) NULL,
    [precio_unitario_real] [decimal](12, 4) NULL,
    [porc_descuento_real] [decimal](5, 2) NULL,
    [glosa_descuento] [varchar](200) NULL,
    [flag_enviado] [char](1) NULL,
    [codigo_vendedor] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_detalle_documento_caja] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_movimiento_caja] ASC, [codigo_detalle] ASC)
)
CREATE TABLE [dbo].[movimiento_documento_caja] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_movimiento_caja] [int] NOT NULL,
    [secuencia_movimiento] [int] NOT NULL,
    [fecha] [datetime] NULL,
    [tipo_cambio] [decimal](12, 6) NULL,
    [codigo_movimiento_caja_ref] [int] NULL,
    [codigo_transaccion_ref] [int] NULL,
    [flag_nc_otro_pos] [char](1) NULL,
    [flag_enviado] [char](1) NULL,
    [gift_card] [varchar](20) NULL,
    [gift_saldo] [decimal](12, 2) NULL,
    [gift_fecha] [datetime] NULL,
    [nc_saldo] [decimal](12, 2) NULL,
    [nc_documento] [varchar](20) NULL,
    [nc_fecha] [datetime] NULL,
    [nc_origen] [varchar](50) NULL,
    [tarjeta_cuotas] [int] NULL,
    [codigo_forma_pagoventa] [char](3) NULL,
    [codigo_moneda] [char](2) NULL,
    [importe_total] [decimal](12, 2) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_movimiento_documento_caja] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_movimiento_caja] ASC, [secuencia_movimiento] ASC)
)
CREATE TABLE [dbo].[m_auxiliares] (
    [codigo_empresa] [char](2) NOT NULL,
    [tipo_auxiliar] [char](2) NOT NULL,
    [codigo_auxiliar] [int] NOT NULL,
    [auxiliar] [varchar](200) NULL,
    [numero_identidad] [varchar](20) NULL,
    [direccion] [varchar](200) NULL,
    [telefono] [varchar](20) NULL,
    [email1] [varchar](100) NULL,
    [flag_multiple] [char](1) NULL,
    CONSTRAINT [PK_m_auxiliares] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [tipo_auxiliar] ASC, [codigo_auxiliar] ASC)
)
CREATE TABLE [dbo].[m_vendedores] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_vendedor] [int] NOT NULL,
    [vendedor] [varchar](100) NULL,
    [documento_identidad] [varchar](20) NULL,
    CONSTRAINT [PK_m_vendedores] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_vendedor] ASC)
)
CREATE TABLE [dbo].[m_almacenes] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_almacen] [char](2) NOT NULL,
    [almacen] [varchar](100) NULL,
    [num_ingreso] [int] NULL,
    [num_salida] [int] NULL,
    CONSTRAINT [PK_m_almacenes] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_almacen] ASC)
)
ALTER TABLE [dbo].[CABECERA_KARDEX] ADD [codigo_empresa] [char](2) NULL, [codigo_almacen] [char](2) NULL, [codigo_guia_almacen] [int] NULL,
    [codigo_movimiento_caja] [int] NULL, [codigo_movimiento] [varchar](3) NULL, [flag_pos] [char](1) NULL, [flag_diferido] [char](1) NULL,
    [flag_rapido] [char](1) NULL, [id_pos] [int] NULL, [alm_pos] [varchar](20) NULL, [documento_pos] [varchar](20) NULL, [fecha_pos] [datetime] NULL,
    [almacen_pos] [varchar](20) NULL, [tipo_auxiliar] [char](2) NULL, [codigo_auxiliar] [int] NULL
ALTER TABLE [dbo].[DETALLE_KARDEX] ADD [codigo_empresa] [char](2) NULL, [codigo_almacen] [char](2) NULL, [codigo_guia_almacen] [int] NULL,
    [codigo_movimiento] [varchar](3) NULL, [valor_manual] [char](1) NULL, [usuario_creacion] [varchar](30) NULL, [maquina_creacion] [varchar](50) NULL,
    [fecha_creacion] [datetime] NULL
GO

-- Queue control of the RabbitMQ runs (RabbitMQ_DAO.EstadoEjecucionColas / CambiarEjecucionColas).
CREATE TABLE [dbo].[QUEUE_ACCESO_BD] (
    [SECUENCIA] [int] NOT NULL,
    [ESTADO] [char](1) NULL,
    [MAQUINA] [varchar](100) NULL,
    [FECHA] [datetime] NULL,
    [HORA_RENOVACION] [int] NULL,
    [NUEVA_SESSION] [datetime] NULL,
    [ACTIVAR_SESSION] [char](1) NULL,
    CONSTRAINT [PK_QUEUE_ACCESO_BD] PRIMARY KEY CLUSTERED ([SECUENCIA] ASC)
)
GO

-- Warehouses and stock movements (Kardex_DAO.Nuevo, Listar_Todos_Detalles, Almacen_DAO).
CREATE TABLE [ALMACENES]( [IDALMACEN] [int] NOT NULL,[IDEMPRESA] [int] NULL,[ALMACEN] [varchar](100) NULL,[ABREVIADO] [varchar](50) NULL,[NUM_INGRESO] [int] NULL,[NUM_SALIDA] [int] NULL,[DIRECCION] [varchar](100) NULL,[FLAG_POS] [FLAG] NULL,[FLAG_BLOQUEO] [FLAG] NULL, [FLAG_CERO] [FLAG] NULL,[FLAG_REMOTO] [char](1) NULL,[FLAG_NOREPORTES] [char](1) NULL,[FLAG_AJUSTE] [char](1) NULL,[FLAG_NOSTOCK] [char](1) NULL,[FLAG_SURTIDO] [char](1) NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[FLAG_COLAS] [char](1) NULL,CONSTRAINT [XPKALMACENES] PRIMARY KEY NONCLUSTERED ( [IDALMACEN] ASC ) )
CREATE TABLE [dbo].[ALMACENES_EMPRESAS]( [IDALMACEN] [int] NOT NULL, [IDEMPRESA] [int] NOT NULL, [NUM_INGRESO] [int] NULL, [NUM_SALIDA] [int] NULL, CONSTRAINT [XPKALMACENES_EMPRESAS] PRIMARY KEY CLUSTERED ( [IDALMACEN] ASC, [IDEMPRESA] ASC ) )
CREATE TABLE [ALMACENES_MOVIMIENTOS]( [IDMOVIMIENTO] [int] NOT NULL,[MOVIMIENTO_ALMACEN] [varchar](100) NULL,[ABREVIADO] [varchar](50) NULL,[ENTRADA_SALIDA] [char](1) NULL,[IDMOVIMIENTO_INVERSO] [int] NULL,[FLAG_AUXILIAR] [FLAG] NULL,[TIPO_PERSONA] [int] NULL,[FLAG_VALORIZAR] [FLAG] NULL,[FLAG_DOCREF] [FLAG] NULL,[FLAG_TRANSFERENCIA] [FLAG] NULL,[FLAG_CONVERSION] [FLAG] NULL,[FLAG_CERO] [FLAG] NULL,[FLAG_SUCURSAL] [char](1) NULL,[FLAG_AUTOMATICO] [char](1) NULL,[FLAG_INVERSO_SUCURSAL] [char](1) NULL,[FLAG_EMPRESA_REFERENCIA] [char](1) NULL,[FLAG_AJUSTE] [char](1) NULL,[FLAG_TRANSFORMACIONES] [char](1) NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[FLAG_REQUIERE_COSTO] [char](1) NULL,CONSTRAINT [XPKALMACENES_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED ( [IDMOVIMIENTO] Asc ) )
CREATE TABLE [ALMACENES_SALDOS]( [CODIGO_PRODUCTO] [varchar](20) NOT NULL,[IDALMACEN] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[STOCK_FECHA] [decimal](18, 4) NULL,[FECHA_ULTIMO_MOVIMIENTO] [datetime] NULL,[FECHA_ULTIMO_RECALCULO] [datetime] NULL,CONSTRAINT [XPKALMACENES_SALDOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_PRODUCTO] ASC,[IDALMACEN] ASC,[IDEMPRESA] ASC ) )
CREATE TABLE [dbo].[DETALLE_KARDEX_MOVIMIENTO]( [idkardex] [int] NOT NULL, [secuencia] [int] IDENTITY(1,1) NOT NULL, [codigo_producto] [varchar](20) NOT NULL, [cantidad] [decimal](18, 8) NULL, [idkardex_referencia] [int] NULL, [idtransaccion_referencia] [int] NULL )
CREATE TABLE PEDIDO_CABECERA ( IDPEDIDO integer IDENTITY (1,1), IDEMPRESA integer NULL, NUMERO_SERIE integer NULL, NUMERO_PEDIDO integer NULL, CODIGO_DOCUMENTO dbo.CODIGO3, IDPERSONA integer NULL, IDALMACEN integer NULL, CODIGO_ESTADO char(2) NULL, IDAUDITORIA integer NULL, IDORDER int NULL )
CREATE TABLE PEDIDO_DETALLE ( IDPEDIDO integer NOT NULL, SECUENCIA integer NOT NULL, CODIGO_PRODUCTO varchar(20) NULL, CANTIDAD decimal(18,8) NULL, CANTIDAD_ATENDIDA decimal(18,8) NULL, CODIGO_ESTADO char(2) NULL )
CREATE TABLE [PLAN_CONTABLE_EMPRESA_ANIO]( [IDPLANCONTABLE] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[ANIO] [int] NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_EMPRESA_ANIO] PRIMARY KEY NONCLUSTERED ( [IDPLANCONTABLE] ASC,[IDEMPRESA] ASC,[ANIO] ASC ) )
CREATE TABLE [dbo].[M_TIPO_PRODUCTO_CUENTA_ANIO] (
    [tipo_producto] [int] NOT NULL,
    [idplancontable] [int] NOT NULL,
    [cuenta_consumo] [varchar](20) NULL,
    [cuenta_costo] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_unidadmedida] (
    [codigo_unimed] [varchar](3) NOT NULL,
    [unidad_medida] [varchar](50) NULL,
    [abreviado] [varchar](10) NULL,
    [codigo_sunat] [varchar](5) NULL,
    CONSTRAINT [PK_m_unidadmedida] PRIMARY KEY CLUSTERED ([codigo_unimed] ASC)
)
ALTER TABLE [dbo].[CABECERA_KARDEX] ADD [flag_recepcionado] char(1) NULL, [codigo_documento_factura] [char](3) NULL, [numero_documento_factura] [varchar](20) NULL,
    [idtransportista] int NULL, [idmaquinaria] int NULL, [iddistribucion] int NULL, [direccion_entrega] [varchar](200) NULL, [idkardex_origen] int NULL,
    [idalmacen_destino] int NULL, [idkardex_destino] int NULL, [idobra] int NULL, [flag_separacion] char(1) NULL, [codigo_produccion] int NULL,
    [fecha_traslado] [datetime] NULL, [idsucursal_referencia] int NULL, [modo_impresion] int NULL, [codigo_punto_emision_referencia] int NULL,
    [idpersona_referencia] int NULL, [idtransformacion] int NULL, [idliqconripley] INT NULL, [idpersona_referencia2] INTEGER NULL, [idlocal] INTEGER NULL,
    [idalmacen_origen] INTEGER NULL, [IDOT] INTEGER NULL, [idvoucher] INT NULL, [IDKARDEX_ORIGEN_TRANSITO] int NULL, [IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN] int NULL,
    [idreposicion] int NULL, [folio] varchar(20) NULL, [FLAG_ELECTRONICO] [char](1) NULL, [PREFIJO_SERIE] [varchar](4) NULL, [CODIGO_UBIGEO_ENTREGA] int NULL,
    [PESO_BRUTO] [decimal](18, 4) NULL
ALTER TABLE [dbo].[DETALLE_KARDEX] ADD [precio_venta] [decimal](12, 4) NULL, [idorden] int NULL, [cantidad_atendida_orden_compra] decimal(12,2) NULL,
    [idrequerimiento] int NULL, [cantidad_atendida_requerimiento] decimal(12,2) NULL, [partida] varchar(30) NULL, [idsolicitud] int NULL, [idmaquinaria] int NULL,
    [codigo_producto_conversion] [varchar](20) NULL, [flag_inafecto] char(1) NULL, [glosa_detalle] varchar(250) NULL, [idpedido] INTEGER NULL,
    [iditem_frente] INT NULL, [numero_lote] [varchar](30) NULL, [idguia] int NULL, [porc_descuento] decimal(12,2) NULL, [importe_subtotal] decimal(12,2) NULL,
    [importe_impuesto] decimal(12,2) NULL, [importe_total] decimal(12,2) NULL
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [FLAG_CONSIGNACION] char(1) NULL
GO

-- Products, characteristics, purchase codes and list prices (Producto_DAO.Nuevo / Obtener).
ALTER TABLE [dbo].[PRODUCTOS] ADD [PRODUCTO2] [varchar](150) NULL, [CODIGO_BARRAS] [varchar](20) NULL, [CODIGO_PADRE] [varchar](20) NULL, [CODIGO_MARCA] [int] NULL,
    [FLAG_INAFECTO] [FLAG] NULL, [FLAG_PERCEPCION] [char](1) NULL, [SECUENCIA_PRODUCTO] [int] NULL, [TIPO_PRODUCTO] [int] NULL, [FLAG_NO_KARDEX] [char](1) NULL,
    [FLAG_CONSIGNACION] [char](1) NULL, [FLAG_PADRE] [char](1) NULL, [IDAUDITORIA] [int] NULL, [idcategoria] int NULL, [idlinea] int NULL, [idsublinea] int NULL,
    [idempresa] int NULL, [codigo_botella] varchar(20) NULL, [codigo_caja] varchar(20) NULL, [flag_retornable] char(1) NULL, [factor] decimal(18,4) NULL,
    [flag_maquinaria] char(1) NULL, [comision] decimal(12,2) NULL, [idpersona] int NULL, [tolerancia_ingreso] decimal(12,8) NULL, [idgrupo] INTEGER NULL,
    [flag_requiere_lote] CHAR(1) NULL, [peso_bruto] DECIMAL(18,8) NULL, [peso_neto] DECIMAL(18,8) NULL, [coleccion] [varchar](50) NULL,
    [nombre_producto] [varchar](150) NULL, [flag_donacion] Char(1) NULL, [FLAG_ICBPER] [char](1) NULL, [codigo_amarre] [varchar](20) NULL,
    [flag_gratuita] [char](1) NULL, [flag_planificacion] char(1) NULL, [idproducto] [int] NULL
CREATE TABLE [dbo].[productos_compras] (
    [codigo_producto] [varchar](20) NOT NULL,
    [codigo_compra] [varchar](30) NULL
)
CREATE TABLE [dbo].[caracteristicas] (
    [idcaracteristica] [int] NOT NULL,
    [caracteristica] [varchar](100) NULL,
    [identificador] [varchar](50) NULL,
    CONSTRAINT [PK_caracteristicas] PRIMARY KEY CLUSTERED ([idcaracteristica] ASC)
)
CREATE TABLE [dbo].[caracteristicas_items] (
    [iditem] [int] NOT NULL,
    [idcaracteristica] [int] NULL,
    [item] [varchar](100) NULL,
    CONSTRAINT [PK_caracteristicas_items] PRIMARY KEY CLUSTERED ([iditem] ASC)
)
CREATE TABLE [dbo].[productos_caracteristicas] (
    [codigo_producto] [varchar](20) NOT NULL,
    [iditem] [int] NOT NULL,
    CONSTRAINT [PK_productos_caracteristicas] PRIMARY KEY CLUSTERED ([codigo_producto] ASC, [iditem] ASC)
)
CREATE TABLE [dbo].[lista_precios_detalle] (
    [idlista] [int] NOT NULL,
    [codigo_producto] [varchar](20) NOT NULL,
    CONSTRAINT [PK_lista_precios_detalle] PRIMARY KEY CLUSTERED ([idlista] ASC, [codigo_producto] ASC)
)
CREATE TABLE [dbo].[lista_precios_detalle_item] (
    [idlista] [int] NOT NULL,
    [idprecio] [int] NOT NULL,
    [codigo_producto] [varchar](20) NOT NULL,
    [precio] [decimal](18, 4) NULL,
    [porc_descuento] [decimal](5, 2) NULL,
    CONSTRAINT [PK_lista_precios_detalle_item] PRIMARY KEY CLUSTERED ([idlista] ASC, [idprecio] ASC, [codigo_producto] ASC)
)
CREATE TABLE [dbo].[PRODUCTOS_IMAGENES]( [CODIGO_PRODUCTO] [varchar](20) NOT NULL, [SECUENCIA] [int] IDENTITY(1,1) NOT NULL, [IMAGEN] [image] NOT NULL )
GO

-- Price lists of the company (Lista_Precio_DAO.Nuevo / Obtener_Cabecera).
CREATE TABLE [dbo].[cabecera_lista_precios] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_lista] [int] NOT NULL,
    [lista] [varchar](100) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_precio_imponible] [char](1) NULL,
    [flag_autorizado] [char](1) NULL,
    [flag_generico] [char](1) NULL,
    [codigo_moneda] [char](2) NULL,
    [flag_vigente] [char](1) NULL,
    [flag_precio_editable] [char](1) NULL,
    [flag_descuento_editable] [char](1) NULL,
    [flag_puntoventa] [char](1) NULL,
    [flag_exportacion] [char](1) NULL,
    [codigo_almacen] [char](2) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_cabecera_lista_precios] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_lista] ASC)
)
CREATE TABLE [dbo].[detalle_lista_precios] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_lista] [int] NOT NULL,
    [secuencia] [int] NOT NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_generico] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_precio_editable] [char](1) NULL,
    [flag_descuento_editable] [char](1) NULL,
    [precio_unitario] [decimal](18, 4) NULL,
    [porc_descuento] [decimal](5, 2) NULL,
    [flag_oferta_distribuidor] [char](1) NULL,
    [precio_oferta_distribuidor] [decimal](18, 4) NULL,
    [precio_unitario_me] [decimal](18, 4) NULL,
    [precio_unitario_mn] [decimal](18, 4) NULL,
    [precio_oferta_distribuidor_me] [decimal](18, 4) NULL,
    [precio_publico] [decimal](18, 4) NULL,
    [porc_descuento_publico] [decimal](5, 2) NULL,
    [flag_precio_oferta] [char](1) NULL,
    [precio_oferta] [decimal](18, 4) NULL,
    [precio_publico_me] [decimal](18, 4) NULL,
    [precio_oferta_me] [decimal](18, 4) NULL,
    [flag_descuento_publico_fijo] [char](1) NULL,
    [flag_descuento_distribuidor_fijo] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_detalle_lista_precios] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_lista] ASC, [secuencia] ASC)
)
CREATE TABLE [dbo].[lista_precios_descuentos_linea] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_lista] [int] NOT NULL,
    [codigo_categoria] [char](2) NOT NULL,
    [codigo_linea] [char](3) NOT NULL,
    [porc_descuento] [decimal](5, 2) NULL,
    [porc_descuento_publico] [decimal](5, 2) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[lista_precios_descuentos_temporada] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_lista] [int] NOT NULL,
    [codigotemporada] [varchar](10) NOT NULL
)
GO

-- Persons: clients and their types (Persona_DAO.Nuevo / Obtener).
ALTER TABLE [dbo].[M_PERSONAS] ADD [observacion] [varchar](200) NULL, [idzona] [int] NULL, [idarea] [int] NULL, [idmodulo] [int] NULL,
    [idsucursal_referencia] [int] NULL, [usuario_creacion] [varchar](30) NULL, [maquina_creacion] [varchar](50) NULL, [fecha_creacion] [datetime] NULL,
    [IDAGENCIA] [int] NULL
CREATE TABLE [dbo].[m_personas_tipo] (
    [idpersona] [int] NOT NULL,
    [tipo_persona] [int] NOT NULL,
    CONSTRAINT [PK_m_personas_tipo] PRIMARY KEY CLUSTERED ([idpersona] ASC, [tipo_persona] ASC)
)
CREATE TABLE [dbo].[m_personas_clientes] (
    [idpersona] [int] NOT NULL,
    CONSTRAINT [PK_m_personas_clientes] PRIMARY KEY CLUSTERED ([idpersona] ASC)
)
CREATE TABLE [dbo].[M_UBICACION_GEOGRAFICA] (
    [CODIGO_UBIGEO] [int] NOT NULL,
    [CODIGO_UBIGEO_REAL] [varchar](6) NULL,
    [UBIGEO] [varchar](100) NULL,
    [TIPO_UBIGEO] [int] NULL,
    [CODIGO_PAIS] [int] NULL,
    CONSTRAINT [PK_M_UBICACION_GEOGRAFICA] PRIMARY KEY CLUSTERED ([CODIGO_UBIGEO] ASC)
)
GO

-- Purchase orders (Compra_Orden_DAO.Nuevo / Listar_Todos_Detalles).
CREATE TABLE [COMPRAS_ORDEN_CABECERA]( [IDORDEN] [int] NOT NULL,[IDEMPRESA] [int] NULL,[NUMERO_ORDEN] [int] NULL,[TIPO_PERSONA] [int] NULL,[IDPERSONA] [int] NULL,[FECHA_EMISION] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[FECHA_VENCIMIENTO] [datetime] NULL,[CODIGO_FORPAG] [CODIGO3] NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[CONDICION_PAGO] [varchar](80) NULL,[DIRECCION_ENTREGA] [varchar](200) NULL,[TIPO_CAMBIO] [decimal](12, 6) NULL,[PORC_IMPUESTO] [PORCENTAJE] NULL,[IMPORTE_SUBTOTAL] [decimal](18, 2) NULL,[IMPORTE_INAFECTO] [decimal](18, 2) NULL,[IMPORTE_DESCUENTO] [decimal](18, 2) NULL,[IMPORTE_IMPUESTO] [decimal](18, 2) NULL,[IMPORTE_TOTAL] [decimal](18, 2) NULL,[OBSERVACION] [varchar](200) NULL,[IMPORTE_AJUSTE] [decimal](18, 2) NULL,[INCLUYE_IMPUESTO] [char](1) NULL,[LOCAL_EXTERIOR] [char](1) NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,
    [flag_aprobado] char(1) NULL, [titulo_uso] varchar(30) NULL, [referencia] varchar(30) NULL, [area_trabajo] varchar(2) NULL, [importe_descuento_global] decimal(18,2) NULL,
    [flag_comparativo] char(1) NULL, [idproyecto] int NULL, [mes_gasto] int NULL, [flag_ppto] char(1) NULL, [codigo_documento] char(3) NULL,
    [importe_percepcion] DECIMAL(18,2) NULL, [porc_retencion] decimal(8,2) NULL, [importe_retencion] decimal(18,2) NULL, [flag_predistribuida] CHAR(1) NULL,
    [IdOrden_Origen] [int] NULL, [flag_sin_interface] [char](1) NULL, [flag_complementaria] [char](1) NULL, [solicitante] [varchar](100) NULL,
    [porcentaje] [decimal](18, 2) NULL, [idtipo_costeo_importacion] [int] NULL, [idtipo_embarque] [int] NULL, [idadjuntar] INT NULL,
    [usuario_aprobacion] varchar(30) NULL, [idbandeja] int NULL, [flag_enviado_dinet] [char](1) NULL,
    CONSTRAINT [XPKCOMPRAS_ORDEN_CABECERA] PRIMARY KEY CLUSTERED ( [IDORDEN] ASC ) )
CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE]( [IDORDEN] [int] NOT NULL, [SECUENCIA] [int] IDENTITY(1,1) NOT NULL, [CODIGO_PRODUCTO] [varchar](20) NOT NULL, [IDALMACEN] [int] NOT NULL, [DESCRIPCION_ARTICULO] [varchar](200) NULL, [MARCA] [varchar](50) NULL, [FLAG_INAFECTO] [char](1) NULL, [CANTIDAD] [decimal](18, 4) NULL, [PRECIO_UNITARIO] [decimal](18, 8) NULL, [PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, [PRECIO_TOTAL] [decimal](18, 2) NULL, [CANTIDAD_ATENDIDA] [decimal](18, 4) NULL, [IMPORTE_AJUSTE] [decimal](18, 4) NULL, [OBS] [text] NULL, [CODIGO_UNIMED] [dbo].[CODIGO2] NULL, [CODIGO_ESTADO] [char](2) NULL, [IDPROFORMA] [int] NULL, [IDSOLICITUD] [int] NOT NULL, [CODIGO_PRESENTACION] [int] NULL, [CANTIDAD_ATENDIDA_SOLICITUD] [decimal](18, 4) NULL, [CANTIDAD_ATENDIDA_PROFORMA] [decimal](18, 4) NULL, [fecha_entrega] [datetime] NULL, [centro_costo] [varchar](100) NULL, [partida] [varchar](30) NULL, [flag_complementarios] [char](1) NULL, [cuenta] [varchar](20) NULL,
    [numero_solicitud] int NULL, [idmaquinaria] int NULL, [flag_acuerdo] char(1) NULL, [idproyecto] INT NULL, [flag_inventario] CHAR(1) NULL,
    CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE] PRIMARY KEY NONCLUSTERED ( [IDORDEN] ASC, [CODIGO_PRODUCTO] ASC, [IDALMACEN] ASC, [IDSOLICITUD] ASC ) )
CREATE TABLE [COMPRAS_SOLICITUD_CABECERA] ([IDSOLICITUD] [int] NOT NULL,[IDEMPRESA] [int] NULL,[NUMERO_SOLICITUD] [int] NULL,[IDPERSONA] [int] NULL,[FECHA_SOLICITUD] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[OBS] [text] NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[FLAG_APROBADO] [FLAG] NULL,CONSTRAINT [XPKCOMPRAS_SOLICITUD_CABECERA] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC ) )
CREATE TABLE [COMPRAS_PROFORMA_CABECERA]( [IDPROFORMA] [int] NOT NULL,[NUMERO_PROFORMA] [int] NULL,[IDEMPRESA] [int] NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKCOMPRAS_PROFORMA_CABECERA] PRIMARY KEY CLUSTERED ( [IDPROFORMA] ASC ) )
CREATE TABLE [M_PARTIDAS]([PARTIDA] [varchar](30) NOT NULL,[PARTIDA_NOMBRE] [varchar](100) NULL,[PARTIDA_PADRE] [varchar](30) NULL,[NIVEL] [NUMERO_ENTERO] NULL,[INGRESO_EGRESO] [FLAG] NULL,[CODIGO_ESTADO] [char](2) NULL, PRIMARY KEY NONCLUSTERED([PARTIDA] ASC))
CREATE TABLE [dbo].[m_formapago] (
    [codigo_forpag] [char](3) NOT NULL,
    [forma_pago] [varchar](100) NULL,
    CONSTRAINT [PK_m_formapago] PRIMARY KEY CLUSTERED ([codigo_forpag] ASC)
)
CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DIST_UNIDADES] (
    [IDORDEN] [int] NOT NULL,
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [IDALMACEN] [int] NULL,
    [CANTIDAD] [decimal](18, 4) NULL
)
GO

-- Library jobs 25 to 32 (orders, cash and bank, accounting, reports, production, settings,
-- help desk). Audit states, and the columns the orders carry beyond those of the tables created
-- above.
CREATE TABLE [dbo].[AUDITORIA_ESTADOS] (
    [IDESTADO] [int] NOT NULL,
    [ESTADO] [varchar](100) NULL,
    CONSTRAINT [XPKAUDITORIA_ESTADOS] PRIMARY KEY NONCLUSTERED ([IDESTADO] ASC)
)
GO

-- Orders (Pedidos_DAO: nuevo, actualizar, traerPedidoPorId, traerDetallePorId, Obtener_Cabecera)
ALTER TABLE [dbo].[PEDIDO_CABECERA] ADD
    [CODIGO_MONEDA] [dbo].[CODIGO2] NULL,
    [CODIGO_FORPAG] [dbo].[CODIGO3] NULL,
    [IDVENDEDOR] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [IDLISTA] [int] NULL,
    [PORCENTAJE_IMPUESTO] [dbo].[PORCENTAJE] NULL,
    [IMPORTE_NETO] [decimal](18, 2) NULL,
    [IMPORTE_DESCUENTO] [decimal](18, 2) NULL,
    [IMPORTE_IMPUESTO] [decimal](18, 2) NULL,
    [IMPORTE_TOTAL] [decimal](18, 8) NULL,
    [CODIGO_DOCUMENTO_GENERAR] [dbo].[CODIGO3] NULL,
    [IMPORTE_INAFECTO] [decimal](18, 2) NULL,
    [COMENTARIO] [varchar](150) NULL,
    [FLAG_APROBADO] [char](1) NULL DEFAULT 'N',
    [ORDEN_CLIENTE] [varchar](20) NULL,
    [FECHA] [datetime] NULL,
    [FECHA_VENCIMIENTO] [date] NULL,
    [IDLOCAL] [int] NULL,
    [DESCUENTO_IMPORTE] [decimal](18, 8) NULL,
    [FLAG_PRECIO_IMPONIBLE] [char](1) NULL,
    [FLAG_RECHAZADO] [char](1) NULL,
    [USUARIO_APROBACION] [varchar](30) NULL,
    [OBS_RECHAZADO] [varchar](150) NULL,
    [IDPERSONA_CAJERO] [int] NULL,
    [TIPO_CAMBIO] [decimal](12, 5) NULL,
    [UBIGEO_DINET] [varchar](10) NULL,
    [IDAGENCIA] [int] NULL,
    [IDPEDIDO_TIPO] [int] NULL,
    [IDINTERFACE_PEDIDO] [int] NULL,
    [IDTIPO_TRANSFERENCIA] [int] NULL,
    [FLAG_CANJE_LETRAS] [char](1) NULL,
    [IDECOMMERCE] [int] NULL,
    [IDPERSONA_LOCAL] [int] NULL,
    [IMPORTE_FLETE] [decimal](18, 2) NULL,
    [FLAG_CLIENTE] [char](1) NULL,
    [FLAG_VENDEDOR] [char](1) NULL,
    [FLAG_COLA] [char](1) NULL,
    [PORC_DESCUENTO] [decimal](12, 2) NULL,
    [METODO_PAGO] [varchar](100) NULL,
    [PAYMENT_GATEWAY] [varchar](100) NULL,
    [VALES] [varchar](500) NULL,
    [CODIGO_COMPRADOR] [varchar](20) NULL,
    [CANTIDADLETRA] [decimal](18, 2) NULL,
    [FRECUENCIA] [decimal](18, 2) NULL,
    [DIAS] [decimal](18, 2) NULL,
    [QUEUE] [varchar](100) NULL,
    [NRO_TELEFONO] [varchar](20) NULL,
    [EMAIL_CONTACTO] [varchar](100) NULL,
    [DNI_CONTACTO] [varchar](20) NULL,
    [NOM_CONTACTO] [varchar](200) NULL,
    [CONTACTO_NOMBRE] [varchar](200) NULL,
    [CONTACTO_EMAIL] [varchar](100) NULL,
    [DIRECCION_ENTREGA] [varchar](500) NULL
ALTER TABLE [dbo].[PEDIDO_DETALLE] ADD
    [PRECIO_UNITARIO] [decimal](18, 8) NULL,
    [PORCENTAJE_DESCUENTO] [dbo].[PORCENTAJE] NULL,
    [IMPORTE] [decimal](18, 8) NULL,
    [PRECIO_BRUTO] [decimal](18, 8) NULL,
    [DESCUENTO] [decimal](18, 8) NULL,
    [FLAG_INAFECTO] [dbo].[FLAG] NULL DEFAULT 'N',
    [PRECIO_UNITARIO_NC] [decimal](18, 8) NULL,
    [SKU_CLIENTE] [varchar](20) NULL,
    [PRECIO_PUBLICO] [decimal](18, 8) NULL,
    [IDEMPRESA] [int] NULL,
    [FLAG_TITULO] [char](1) NULL,
    [PRECIO_TITULO] [decimal](18, 8) NULL,
    [IDOFERTA] [int] NULL,
    [OBS] [varchar](200) NULL,
    [PORCENTAJE_IMPUESTO] [dbo].[PORCENTAJE] NULL,
    [IMPORTE_NETO] [decimal](18, 8) NULL,
    [IMPORTE_IMPUESTO] [decimal](18, 8) NULL,
    [IMPORTE_TOTAL] [decimal](18, 8) NULL
ALTER TABLE [dbo].[DETALLE_DOCUMENTO] ADD [IDPEDIDO] [int] NULL
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [FLAG_SALDO_ANTERIOR] [char](1) NULL
GO

-- Chart of accounts (Plan_Contable_DAO)
CREATE TABLE [dbo].[PLAN_CONTABLE] (
    [IDPLANCONTABLE] [int] NOT NULL,
    [CUENTA] [varchar](20) NOT NULL,
    [DESCRIPCION] [varchar](200) NULL,
    [MONETARIA] [char](1) NULL,
    [CC_OBLIGATORIO] [char](1) NULL,
    [AUXILIAR_OBLIGATORIO] [char](1) NULL,
    [DOCUMENTO_OBLIGATORIO] [char](1) NULL,
    [CODIGO_FUNCION] [char](6) NULL,
    [CODIGO_NATURALEZA] [char](6) NULL,
    [FLAG_ULTIMONIVEL] [char](1) NULL,
    [FECVEN_OBLIGATORIO] [char](1) NULL,
    [MONEDA] [char](1) NULL,
    [CODIGO_MONEDA] [dbo].[CODIGO2] NULL,
    [CUENTA_PDT] [varchar](15) NULL,
    [CUENTA_PADRE] [varchar](15) NULL,
    [FLAG_AUTOMATICO] [char](1) NULL,
    [TIPO_CUENTA] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [DEBE_AUTO] [varchar](20) NULL,
    [HABER_AUTO] [varchar](20) NULL,
    [ANEXO_OBLIGATORIO] [char](1) NULL,
    [IDTIPOANEXO] [int] NULL,
    CONSTRAINT [XPKPLAN_CONTABLE] PRIMARY KEY NONCLUSTERED ([CUENTA] ASC, [IDPLANCONTABLE] ASC)
)
CREATE TABLE [dbo].[CONCEPTO_CONTABLE] (
    [CODIGO_CONCEPTO] [int] NOT NULL,
    [DESCRIPCION] [varchar](100) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    CONSTRAINT [XPKCONCEPTO_CONTABLE] PRIMARY KEY NONCLUSTERED ([CODIGO_CONCEPTO] ASC)
)
CREATE TABLE [dbo].[PLAN_CONTABLE_ANEXO] (
    [IDTIPOANEXO] [int] NOT NULL,
    [ANEXO] [varchar](200) NULL,
    [ABREVIADO] [varchar](40) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [IDANEXO] [int] IDENTITY(1,1) NOT NULL,
    CONSTRAINT [XPKPLAN_CONTABLE_ANEXO] PRIMARY KEY CLUSTERED ([IDANEXO] ASC)
)
GO

-- Replenishment transfers (Reposiciones_DAO), also read by the order lines (Pedidos_DAO.traerDetallePorId)
CREATE TABLE [dbo].[REPOSICIONES_CABECERA] (
    [IDREPOSICION] [int] NOT NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_VENCE] [datetime] NULL,
    [IDALMACEN_ORIGEN] [int] NULL,
    [IDALMACEN_DESTINO] [int] NULL,
    [IDLOCAL] [int] NULL,
    [FLAG_AUTOMATICO] [char](1) NULL,
    [IDTIPO] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDREQUERIMIENTO] [int] NULL,
    [IDINTERFACE] [int] NULL,
    [SECUENCIA] [int] NULL,
    [GLOSA] [varchar](500) NULL,
    [IDREPOSICION_ORIGEN] [int] NULL,
    [UBIGEO_DINET] [varchar](10) NULL,
    [IDPEDIDO] [int] NULL,
    [IDKARDEX_ORIGEN] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [FECHA_CREACION] [datetime] NULL,
    CONSTRAINT [PK_REPOSICIONES_CABECERA] PRIMARY KEY CLUSTERED ([IDREPOSICION] ASC)
)
CREATE TABLE [dbo].[REPOSICIONES_DETALLE] (
    [IDREPOSICION] [int] NOT NULL,
    [IDITEM] [int] NOT NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [CANTIDAD] [decimal](18, 4) NULL,
    [CANTIDAD_ATENDIDA] [decimal](18, 4) NULL,
    [CANTIDAD_ASIGNADA] [decimal](18, 4) NULL,
    [CANTIDAD_ENTREGADA] [decimal](18, 4) NULL,
    [CANTIDAD_DESPACHADA] [decimal](18, 4) NULL,
    CONSTRAINT [PK_REPOSICIONES_DETALLE] PRIMARY KEY CLUSTERED ([IDREPOSICION] ASC, [IDITEM] ASC)
)
GO

-- Production orders (Produccion_DAO: nuevo, traerPorID, traerDetallePorID)
CREATE TABLE [dbo].[CABECERA_PRODUCCION] (
    [IDOT] [int] IDENTITY(1,1) NOT NULL,
    [CODIGO_PRODUCCION] [int] NULL,
    [CODIGO_EMPRESA] [varchar](3) NULL,
    [TIPO_AUXILIAR] [char](2) NULL,
    [CODIGO_AUXILIAR] [varchar](20) NULL,
    [FECHA_INICIO] [datetime] NULL,
    [FECHA_CIERRE] [datetime] NULL,
    [COSTO_DIRECTO] [decimal](18, 2) NULL,
    [COSTO_INDIRECTO] [decimal](18, 2) NULL,
    [PRODUCCION] [varchar](50) NULL,
    [GLOSA] [varchar](200) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDFASE] [int] NULL,
    [FECHA_INICIO_FASE] [datetime] NULL,
    [NUMERO_LOTES] [varchar](20) NULL,
    [TIPO_CAMBIO] [decimal](8, 3) NULL,
    [IMPRESION] [varchar](50) NULL,
    [GASTOS_MENSUALES_MN] [decimal](18, 2) NULL,
    [GASTOS_MENSUALES_ME] [decimal](18, 2) NULL,
    [COSTO_DIRECTO_ME] [decimal](18, 2) NULL,
    [COSTO_INDIRECTO_ME] [decimal](18, 2) NULL,
    [FECHA_TERMINO_PROYECTADO] [datetime] NULL,
    [OBS] [varchar](500) NULL,
    [COSTO_DIRECTO_MN] [decimal](18, 2) NULL,
    [COSTO_INDIRECTO_MN] [decimal](18, 2) NULL,
    [CODIGO_MARCA] [varchar](10) NULL,
    [CODIGO_PLANTA] [varchar](10) NULL,
    [ANIO] [int] NULL,
    [ORDEN] [int] NULL,
    [CODIGO_TIPO_PRODUCCION] [varchar](10) NULL,
    [USUARIO_CIERRE] [varchar](30) NULL,
    [MAQUINA_CIERRE] [varchar](50) NULL,
    [FECHA_CIERRE_USER] [datetime] NULL,
    [USUARIO_EXTORNO] [varchar](30) NULL,
    [MAQUINA_EXTORNO] [varchar](50) NULL,
    [FECHA_EXTORNO] [datetime] NULL,
    [FLAG_GASTOFABRIL] [char](1) NULL,
    [IDPERSONA] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [IDRESPONSABLE] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [FECHA_CREACION] [datetime] NULL,
    CONSTRAINT [PK_CABECERA_PRODUCCION] PRIMARY KEY CLUSTERED ([IDOT] ASC)
)
CREATE TABLE [dbo].[PRODUCCION_PRODUCTOS] (
    [IDOT] [int] NOT NULL,
    [CODIGO_PRODUCCION] [int] NULL,
    [CODIGO_EMPRESA] [varchar](3) NULL,
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [PRODUCCION] [varchar](50) NULL,
    CONSTRAINT [PK_PRODUCCION_PRODUCTOS] PRIMARY KEY CLUSTERED ([IDOT] ASC, [CODIGO_PRODUCTO] ASC)
)
GO

-- Help-desk tickets (IncidenteTicket_DAO)
CREATE TABLE [dbo].[MANTENIMIENTO_TICKETS] (
    [TICKET] [int] IDENTITY(1,1) NOT NULL,
    [IDINCIDENTE] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [IDPERSONA_EMPLEADO] [int] NULL,
    [TECNICO] [varchar](100) NULL,
    [ESTADO] [char](2) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [DESCRIPCION_FECHA_EMISION] [varchar](500) NULL,
    [FECHA_ESTIMADA_FIN] [datetime] NULL,
    [FECHA_FIN_TECNICO] [datetime] NULL,
    [DESCRIPCION_FIN_TECNICO] [varchar](500) NULL,
    [FECHA_ACEPTACION_SOLIC] [datetime] NULL,
    [DESCRIPCION_ACEPTACION_SOLIC] [varchar](500) NULL,
    [IDAUDITORIA] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [CODIGO_USUARIO] [varchar](30) NULL,
    CONSTRAINT [PK_MANTENIMIENTO_TICKETS] PRIMARY KEY CLUSTERED ([TICKET] ASC)
)
GO

-- Point-of-sale window: the sales list, the gift card list and the credit-note document lookup
-- (ConsultasVentasCaja_DAO.ListaVentas, Gift_Pos_DAO.Listar_Todos, DocumentoVentaDAO.ObtenerCabecera_Documento).
CREATE TABLE [dbo].[clientes_vendedores] (
    [idvendedor] [int] NOT NULL,
    [vendedor] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL,
    [documento_identidad] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [idpersona] [int] NULL,
    [telefono] [varchar](50) NULL,
    CONSTRAINT [PK_clientes_vendedores] PRIMARY KEY CLUSTERED ([idvendedor] ASC)
)
CREATE TABLE [dbo].[CIERRE_CAJA_CABECERA] (
    [IDCIERRE] [int] NOT NULL,
    [FECHA_CIERRE] [datetime] NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [CUENTA_BANCO] [varchar](50) NULL,
    [FECHA_DEPOSITO] [datetime] NULL,
    [VENTA_EFECTIVO_SOLES] [decimal](12, 2) NULL,
    [VENTA_EFECTIVO_DOLARES] [decimal](12, 2) NULL,
    [VENTA_NOEFECTIVO_TARJETAS] [decimal](12, 2) NULL,
    [VENTA_NOEFECTIVO_OTROS] [decimal](12, 2) NULL,
    [FONDO_CAJA] [decimal](12, 2) NULL,
    [SALDO_CAJA_CHICA] [decimal](12, 2) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [OBSERVACION] [varchar](500) NULL,
    [TIPO_CAMBIO_COMERCIAL] [decimal](8, 3) NULL,
    [IDEMPRESA] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [FECHA_MODIFICACION] [datetime] NULL,
    [MAQUINA_MODIFICACION] [varchar](50) NULL,
    [USUARIO_MODIFICACION] [varchar](30) NULL,
    CONSTRAINT [PK_CIERRE_CAJA_CABECERA] PRIMARY KEY CLUSTERED ([IDCIERRE] ASC)
)
CREATE TABLE [dbo].[TICKET_RECAUDACION_CABECERA] (
    [IDTRANSACCION] [int] NOT NULL,
    [NRO_TRX] [int] NULL,
    CONSTRAINT [PK_TICKET_RECAUDACION_CABECERA] PRIMARY KEY CLUSTERED ([IDTRANSACCION] ASC)
)
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [CODIGO_VENDEDOR] [int] NULL
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [FLAG_ADELANTO] [char](1) NULL
ALTER TABLE [dbo].[MOVIMIENTO_DOCUMENTO] ADD [FLAG_DEVOLUCION_DINERO] [char](1) NULL
ALTER TABLE [dbo].[GIFT_POS] ADD [CODIGO_MOVIMIENTO_CAJA] [int] NULL
GO
