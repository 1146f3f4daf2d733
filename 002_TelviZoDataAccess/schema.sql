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
    [smtp_puerto] [int] NULL,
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
    [IDKARDEX] [int] NOT NULL,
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
    [NUMERO_VALE] [int] NULL,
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
    [NUMERO_VALE] [int] NULL,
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
