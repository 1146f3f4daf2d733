-- TelviZo: every table and column that the program's and the data-access library's statements read and
-- write (sign-in and accesses, companies and branches, parameters, exchange rates, sales documents and the
-- register's documents, inventory, products and prices, promotions, persons, purchases, orders, cash and
-- bank, accounting, reports, production, settings, the local sales documents and the message queue
-- QUEUE_MQ), and the alias types the schema-upgrade routines use. A view the SQL reads is a plain table of
-- the columns read from it. Plain T-SQL; the SQL Server stand-in (stubs/SqlServer) runs it on every new
-- database.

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
    [idauditoria] [int] NULL,
    [usuario_aprobador_ppto] [varchar](50) NULL,
    CONSTRAINT [PK_sys_usuarios] PRIMARY KEY CLUSTERED ([codigo_usuario] ASC)
)
CREATE TABLE [dbo].[erp_grupos] (
    [idgrupo] [int] IDENTITY(1,1) NOT NULL,
    [grupo] [varchar](100) NULL,
    [idestado] [int] NULL,
    [obs] [varchar](150) NULL,
    [IDAUDITORIA] [int] NULL,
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
    [IDAUDITORIA] [int] NULL,
    CONSTRAINT [PK_erp_acceso] PRIMARY KEY CLUSTERED ([idacceso] ASC)
)
CREATE TABLE [dbo].[erp_acceso_det] (
    [idacceso] [int] NOT NULL,
    [codigo] [int] NOT NULL,
    [idmodulo] [int] NULL,
    [tipoacceso] [tinyint] NULL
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
    [CODIGO_POSTAL] [char](6) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_AGENTE_RETENCION] [char](1) NULL,
    [RESPONSABLE_VOUCHER_EGRESOS] [varchar](150) NULL,
    [REVISA_VOUCHER_EGRESOS] [varchar](150) NULL,
    [APRUEBA_VOUCHER_EGRESOS] [varchar](150) NULL,
    [idcolor] [int] NULL,
    [FLAG_GRAN_COMPRADOR] [char](1) NULL,
    [FLAG_AGENTE_PERCEPCION] [char](1) NULL,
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
    [centro_costo] [varchar](20) NULL,
    [fecha_inicio] [datetime] NULL,
    [flag_consignacion] [char](1) NULL,
    [idalmacen_consignacion] [int] NULL,
    [idalmacen_merma] [int] NULL,
    [idauditoria] [int] NULL,
    [latitud_y] [varchar](100) NULL,
    [longitud_x] [varchar](100) NULL,
    [m_sucursales_cuenta_banco] [varchar](100) NULL,
    [m_sucursales_ubicacion] [varchar](100) NULL,
    [m_sucursales_usuario_tienda] [varchar](100) NULL,
    [metros_cuadrados] [decimal](18, 4) NULL,
    [sucursales_marcas] [varchar](100) NULL,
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
    [REDONDEA_IGV] [FLAG] NULL,
    [FLAG_VENTA_SIN_STOCK] [char](1) NULL,
    [FLAG_ASIENTO_AUTO_VENTAS] [FLAG] NULL,
    [FLAG_ASIENTO_AUTO_CXC] [FLAG] NULL,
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
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [USUARIO_ACTUALIZACION] [varchar](15) NULL,
    [MAQUINA_ACTUALIZACION] [varchar](15) NULL,
    [MOV_SAL_TRANS] [int] NULL,
    [MOV_ING_TRANS] [int] NULL,
    [CODIGO_UBIGEO] [int] NULL,
    [doc_ticket] [char](3) NULL,
    [doc_notaventa] [int] NULL,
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
    [IDEMPRESA] [int] NULL,
    [FLAG_REDONDEO] [char](1) NULL,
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
    [IDTARJETA] [int] NULL,
    [DNI] [varchar](20) NULL,
    [NOMBRE] [varchar](150) NULL,
    [FECNAC] [datetime] NULL,
    [TIPO_AUXILIAR] [CODIGO2] NULL,
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,
    [IDAUDITORIA] [int] NULL,
    [IDTIPOTARJETA] [int] NULL,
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
    [moneda_reporte] [varchar](50) NULL,
    [codigo_sunat] [varchar](20) NULL,
    CONSTRAINT [PK_m_moneda] PRIMARY KEY CLUSTERED ([codigo_moneda] ASC)
)
CREATE TABLE [dbo].[tipo_cambio] (
    [codigo_moneda] [char](2) NOT NULL,
    [fecha] [datetime] NOT NULL,
    [codigo_moneda_cambio] [char](2) NULL,
    [tc_compra] [decimal](8, 3) NULL,
    [tc_venta] [decimal](8, 3) NULL,
    [tipo_cambio_comercial] [decimal](8, 3) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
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
    [autogenera] [varchar](100) NULL,
    [codigo_tributario] [varchar](20) NULL,
    [comentario] [varchar](200) NULL,
    [dh] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_almacen] [char](1) NULL,
    [flag_arendir_adelanto] [char](1) NULL,
    [flag_coa] [char](1) NULL,
    [flag_cotizacion] [char](1) NULL,
    [flag_credito] [char](1) NULL,
    [flag_dua] [char](1) NULL,
    [flag_gasto] [char](1) NULL,
    [flag_honorarios] [char](1) NULL,
    [flag_igv] [char](1) NULL,
    [flag_letra_cobrar] [char](1) NULL,
    [flag_letraxcobrar] [char](1) NULL,
    [flag_liquidacion] [char](1) NULL,
    [flag_notadebito] [char](1) NULL,
    [flag_oc] [char](1) NULL,
    [flag_os] [char](1) NULL,
    [flag_pagoadelantado] [char](1) NULL,
    [flag_percepcion] [char](1) NULL,
    [flag_pos] [char](1) NULL,
    [flag_requerimiento] [char](1) NULL,
    [flag_retencion] [char](1) NULL,
    [flag_rph] [char](1) NULL,
    [flag_serie] [char](1) NULL,
    [flag_sistema] [char](1) NULL,
    [flag_solicitud] [char](1) NULL,
    [idauditoria] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [tipo_impresion] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_documentos] PRIMARY KEY CLUSTERED ([codigo_documento] ASC)
)
CREATE TABLE [dbo].[documentos_series] (
    [idempresa] [int] NOT NULL,
    [codigo_documento] [varchar](3) NOT NULL,
    [numero_serie] [int] NOT NULL,
    [numero_actual] [int] NULL,
    [flag_electronico] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [idplantilla] [int] NULL,
    [flag_predeterminado] [char](1) NULL,
    [cuenta_banco] [char](3) NULL,
    [codigo_banco] [char](3) NULL,
    [idsucursal] [int] NULL,
    [flag_impresion_documento] [char](1) NULL,
    [flag_transferencia_tiendas] [char](1) NULL,
    [numero_items] [int] NULL,
    [idauditoria] [int] NULL,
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
    [cheque_dias] [int] NULL,
    [flag_canje] [char](1) NULL,
    [flag_cheque] [char](1) NULL,
    [flag_notacredito] [char](1) NULL,
    [flag_pagocredito] [char](1) NULL,
    [idauditoria] [int] NULL,
    [orden] [int] NULL,
    CONSTRAINT [PK_m_forma_pagoventa] PRIMARY KEY CLUSTERED ([codigo_forma_pagoventa] ASC)
)
CREATE TABLE [dbo].[m_cajabanco] (
    [codigo_banco] [char](3) NOT NULL,
    [caja_banco] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_afp] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [idplantilla] [int] NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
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
    [flag_recibo] [char](1) NULL,
    [flag_chequera] [char](1) NULL,
    [flag_caja_chica] [char](1) NULL,
    [flag_cheque_gerencia] [char](1) NULL,
    [flag_ticket] [char](1) NULL,
    [idauditoria] [int] NULL,
    [flag_pago_masivo] [char](1) NULL,
    [numero_actual_electronico] [int] NULL,
    [serie_documento_electronico] [int] NULL,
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
    [consumo_actual] [varchar](200) NULL,
    [condiciones] [varchar](200) NULL,
    [flag_stock_max] [char](1) NULL,
    [titulo] [varchar](80) NULL,
    [flag_entre_empresas] [char](1) NULL,
    [idmotivo_vale] [int] NULL,
    [nom_promocion] [varchar](200) NULL,
    [cliente_opciones] [varchar](200) NULL,
    [vigencia_inicio] [datetime] NULL,
    [importe_minimo] [decimal](18,4) NULL,
    [importe_vale] [decimal](12,2) NULL,
    [flag_genera_vale] [char](1) NULL,
    [stock_max] [decimal](18,4) NULL,
    [vigencia_fin] [datetime] NULL,
    [porc_vale] [decimal](5,2) NULL,
    [flag_acumulable] [char](1) NULL,
    CONSTRAINT [PK_m_promociones_cruzadas] PRIMARY KEY CLUSTERED ([idpromocion_cruzada] ASC)
)
CREATE TABLE [dbo].[m_promociones_cruzadas_sucursales] (
    [idpromocion_cruzada] [int] NOT NULL,
    [idsucursal] [int] NOT NULL,
    [consumo_actual] [varchar](200) NULL,
    [stock_max] [decimal](18,4) NULL,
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
    [IDAUDITORIA] [int] NULL,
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
    [IDTRANSACCION_APLICACION] [int] NULL,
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
    [IDAUDITORIA] [int] NULL,
    CONSTRAINT [PK_promocion_liquidaciones] PRIMARY KEY CLUSTERED ([idliquidacion] ASC)
)
CREATE TABLE [dbo].[promocion_liquidaciones_detalle] (
    [idliquidacion] [int] NOT NULL,
    [codigo_producto] [varchar](30) NOT NULL,
    [precio] [decimal](12, 2) NULL,
    [porc_descuento] [decimal](12, 2) NULL,
    [SECUENCIA] [int] NULL,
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
    [abreviado] [varchar](20) NULL,
    [bcodigo_botellacodigo_caja] [varchar](100) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_compra] [varchar](20) NULL,
    [codigo_linea] [varchar](20) NULL,
    [codigo_sublinea] [varchar](20) NULL,
    [flag_automatico] [char](1) NULL,
    [flag_dscto] [char](1) NULL,
    [flag_papel] [char](1) NULL,
    [flag_solo_padre] [char](1) NULL,
    [idarea] [int] NULL,
    [idmarca] [int] NULL,
    [idmodulo] [int] NULL,
    [idzona] [int] NULL,
    [precio_vtex] [decimal](18, 4) NULL,
    [stock_vtex] [decimal](18, 4) NULL,
    [CODIGO_EMPRESA_ORIGEN] [char](2) NULL,
    [CODIGO_PRESENTACION] [int] NULL,
    [PARTIDA_ARANCELARIA] [varchar](30) NULL,
    [ESTILO] [varchar](100) NULL,
    [codigo_referencia] [varchar](20) NULL,
    [cuenta_activo] [varchar](10) NULL,
    [cuenta_gasto] [varchar](10) NULL,
    [cuenta_costo] [varchar](10) NULL,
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
    [CORREO_VENTA_ELECTRONICA] [varchar](100) NULL,
    [fecha_actualiza] [datetime] NULL,
    [idpersona_comprador] [int] NULL,
    [idpersona_supervisor] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_id] [varchar](50) NULL,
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
    [FLAG_GENERACION_COLAS] [varchar](2) NULL DEFAULT 'NO',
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
    [autorizacion] [varchar](100) NULL,
    [cant] [varchar](100) NULL,
    [codigo_auxiliar] [varchar](20) NULL,
    [codigo_cars] [varchar](20) NULL,
    [codigo_detraccion] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_empresa_central] [varchar](20) NULL,
    [codigo_forpag] [varchar](20) NULL,
    [codigo_motivo] [varchar](20) NULL,
    [codigo_movimiento_caja] [int] NULL,
    [codigo_punto_emision] [int] NULL,
    [codigo_transaccion] [int] NULL,
    [codigo_transaccion_origen] [int] NULL,
    [comprobante_detraccion] [varchar](100) NULL,
    [correo_electronico] [varchar](200) NULL,
    [detraccion_ref] [varchar](20) NULL,
    [direccion] [varchar](200) NULL,
    [direccion_entrega] [varchar](200) NULL,
    [fecha_contable] [datetime] NULL,
    [fecha_entrega] [datetime] NULL,
    [fecha_vencimiento] [datetime] NULL,
    [flag_afecta_inventario] [char](1) NULL,
    [flag_descuento_editable] [char](1) NULL,
    [flag_generico] [char](1) NULL,
    [flag_igv_diferido] [char](1) NULL,
    [flag_percepcion] [char](1) NULL,
    [flag_precio_editable] [char](1) NULL,
    [flag_transferencia_gratuita] [char](1) NULL,
    [flag_venta_credito] [char](1) NULL,
    [flag_venta_inafecta] [char](1) NULL,
    [hour] [varchar](100) NULL,
    [idalmacen] [int] NULL,
    [idcredito] [int] NULL,
    [iddistribucion] [int] NULL,
    [idkardex] [int] NULL,
    [idliqconripley] [int] NULL,
    [idmovimiento] [int] NULL,
    [idproyecto] [int] NULL,
    [idtransaccion_aplicacion] [int] NULL,
    [idvoucher_cobranza] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [importe_detraccion] [decimal](18, 4) NULL,
    [importe_fondo_garantia] [decimal](18, 4) NULL,
    [importe_neto_cobrar] [decimal](18, 4) NULL,
    [importe_percepcion] [decimal](18, 4) NULL,
    [importe_retencion] [decimal](18, 4) NULL,
    [importe_transporte] [decimal](18, 4) NULL,
    [modo_impresion] [int] NULL,
    [numero_establecimiento] [int] NULL,
    [numero_punto_emision] [int] NULL,
    [porc_percepcion] [decimal](18, 4) NULL,
    [porcentaje_detraccion] [decimal](18, 4) NULL,
    [porcentaje_fondo_garantia] [decimal](18, 4) NULL,
    [telefono] [varchar](100) NULL,
    [tipo_persona] [int] NULL,
    [version_sistema] [varchar](100) NULL,
    [IDLOCAL] [int] NULL,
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
    [anio_afiliado] [int] NULL,
    [area_trabajo] [varchar](100) NULL,
    [area_trabajo_gasto_aprobacion] [int] NULL,
    [cantidad_reporte] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_almacen] [varchar](20) NULL,
    [codigo_concepto] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_transaccion] [int] NULL,
    [codigo_unimed] [varchar](20) NULL,
    [codigo_usuario_gasto_aprobacion] [varchar](20) NULL,
    [codigo_vendedor] [int] NULL,
    [cuenta] [varchar](20) NULL,
    [descuento] [decimal](18, 4) NULL,
    [dh] [varchar](20) NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_promocion] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idalmacen] [int] NULL,
    [idanexo] [int] NULL,
    [idkardex] [int] NULL,
    [idtransaccion_percepcion] [int] NULL,
    [importe_percepcion] [decimal](18, 4) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [mes_afiliado] [int] NULL,
    [partida] [varchar](20) NULL,
    [placa_afiliado] [varchar](100) NULL,
    [porc_impuesto] [decimal](18, 4) NULL,
    [porc_percepcion] [decimal](18, 4) NULL,
    [precio_bruto] [decimal](18, 4) NULL,
    [precio_publico] [decimal](18, 4) NULL,
    [precio_titulo] [decimal](18, 4) NULL,
    [redondeo] [decimal](18, 4) NULL,
    [referencia_detalle] [varchar](100) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [voucher] [int] NULL,
    [mes] [int] NULL,
    [codigo_libro] [char](3) NULL,
    [idauditoria] [int] NULL,
    [codigo_alterno] [varchar](20) NULL,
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
    [banco_cheque] [varchar](100) NULL,
    [cheque] [int] NULL,
    [codigo_cierre_caja] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda_cheque] [varchar](20) NULL,
    [codigo_movimiento_caja] [int] NULL,
    [codigo_transaccion] [int] NULL,
    [codigo_transaccion_ref] [int] NULL,
    [dif_tc] [decimal](18, 4) NULL,
    [documento_referencia] [varchar](100) NULL,
    [fecha_cobranza] [datetime] NULL,
    [fecha_cobranza_cheque] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [fecha_emision_cheque] [datetime] NULL,
    [flag_cheque] [char](1) NULL,
    [flag_contabilizado] [char](1) NULL,
    [flag_enviado] [char](1) NULL,
    [flag_retencion] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idcompensacion] [int] NULL,
    [idcredito] [int] NULL,
    [iddistribucion] [int] NULL,
    [idempresa] [int] NULL,
    [idfinanciamiento] [int] NULL,
    [idliquidacion] [int] NULL,
    [idtransaccion_notacredito] [int] NULL,
    [idvale] [int] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [numero_cheque] [varchar](100) NULL,
    [redondeo] [decimal](18, 4) NULL,
    [secuencia] [int] NULL,
    [tarjeta_cuotas] [int] NULL,
    [usuario_creacion] [varchar](50) NULL,
    [usuario_id] [varchar](50) NULL,
    [MOVIMIENTO_CUENTA_BANCO] [int] NULL,
    [FLAG_VALE] [char](1) NULL,
    [FLAG_VENTA_PERSONAl] [char](1) NULL,
    [c] [varchar](100) NULL,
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
    [cheque] [int] NULL,
    [codigo_banco_ref] [varchar](20) NULL,
    [codigo_transferencia] [int] NULL,
    [cuenta_banco_ref] [varchar](100) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [idliquidacion] [int] NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [secuencia] [int] NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [operacion_banco] [varchar](15) NULL,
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
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [idsucursal] [int] NULL,
    [idauditoria] [int] NULL,
    [centro_costo] [varchar](20) NULL,
    [flag_corporativo] [char](1) NULL,
    [flag_contabilizado] [char](1) NULL,
    [idpersona] [int] NULL,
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
    [codigo_movimiento_caja] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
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
    [idauditoria] [int] NULL,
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
    [codigo_almacen_origen] [varchar](20) NULL,
    [codigo_almacen_transferencia] [varchar](20) NULL,
    [codigo_forpag] [varchar](20) NULL,
    [codigo_guia_almacen_destino] [varchar](20) NULL,
    [codigo_guia_almacen_origen] [varchar](20) NULL,
    [codigo_guia_tipo] [varchar](20) NULL,
    [codigo_inventario] [varchar](20) NULL,
    [codigo_transaccion_destino] [varchar](20) NULL,
    [codigo_transportista] [int] NULL,
    [direccion_transportista] [varchar](200) NULL,
    [fecha_actualiza] [datetime] NULL,
    [flag_impreso] [char](1) NULL,
    [flag_precio_imponible] [char](1) NULL,
    [i] [varchar](100) NULL,
    [idconsignacion] [int] NULL,
    [idinventario] [int] NULL,
    [idkardex_consignacion] [int] NULL,
    [idreposicion_origen] [int] NULL,
    [idvendedor] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [obs_recepcionado] [varchar](200) NULL,
    [sucursal_pos] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_id] [varchar](50) NULL,
    [e] [varchar](100) NULL,
    [IDTXT_DINET] [int] NULL,
    CONSTRAINT [PK_CABECERA_KARDEX] PRIMARY KEY CLUSTERED ([IDKARDEX] ASC)
)
CREATE TABLE [dbo].[DETALLE_KARDEX] (
    [IDKARDEX] [int] NULL,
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
    [STOCK_FECHA] [decimal](18,8) NULL,
    [COSTO_FECHA] [decimal](18,8) NULL,
    [almacen_transferencia] [varchar](100) NULL,
    [alter] [varchar](100) NULL,
    [costo_ajuste] [decimal](18, 4) NULL,
    [fecha_actualiza] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [secuencia_origen] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [COSTO_AJUSTED] [decimal](18,8) NULL,
    [abreviado] [varchar](30) NULL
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
    [idauditoria] [int] NULL,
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

-- Users, POS sales, queue control, inventory, products, price lists,
-- persons, purchase orders: the tables and columns their DAO calls read and write. Types as the
-- schema-upgrade routines create them (Actualizar_BD_DAO / EntityMapper), else as the entities hold them.
CREATE TABLE [dbo].[erp_usuario_proyecto] (
    [codigo_usuario] [varchar](15) NULL,
    [idproyecto] [int] NULL
)
CREATE TABLE [dbo].[AUDITORIA_TABLA] (
    [IDAUDITORIA] [int] NOT NULL,
    [TABLA] [varchar](100) NULL,
    CONSTRAINT [XPKAUDITORIA_TABLA] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC )
)
CREATE TABLE [dbo].[AUDITORIA_MOVIMIENTOS] (
    [IDAUDITORIA] [int] NOT NULL,
    [IDESTADO] [int] NULL,
    [USUARIO] [varchar](80) NULL,
    [MAQUINA] [varchar](80) NULL,
    [FECHA] [datetime] NULL,
    [GLOSA] [varchar](100) NULL,
    [SECUENCIA] [int] NOT NULL,
    [VERSION] [varchar](50) NULL,
    CONSTRAINT [XPKAUDITORIA_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC,[SECUENCIA] ASC )
)
CREATE TABLE [dbo].[m_estados] (
    [codigo_estado] [char](2) NOT NULL,
    [estado] [varchar](50) NULL,
    [abreviado] [varchar](20) NULL,
    [id_color] [int] NULL,
    [idauditoria] [int] NULL,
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
    [codigo_serie] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [renglones] [int] NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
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
    [codigo_gift] [varchar](20) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [motivo_anulacion] [varchar](100) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [usuario_id] [varchar](50) NULL,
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
    [fecha_actualizacion] [datetime] NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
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
    [codigo_devolucion] [varchar](20) NULL,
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
    [tipo_identidad] [char](2) NULL,
    [direccion_entrega] [varchar](200) NULL,
    [codigo_vendedor] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [fecha_actualiza] [datetime] NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [codigo_canal] [char](2) NULL,
    [flag_agente_retencion] [char](1) NULL,
    [flag_buen_contribuyente] [char](1) NULL,
    [porc_impuesto] [decimal](12,2) NULL,
    [porc_descuento] [decimal](12,2) NULL,
    [codigo_ubigeo] [int] NULL,
    [talla_ropa] [varchar](10) NULL,
    [talla_calzado] [varchar](10) NULL,
    [cumpleanio] [varchar](4) NULL,
    [importe_credito] [decimal](18,2) NULL,
    [apellido_paterno] [varchar](50) NULL,
    [apellido_materno] [varchar](50) NULL,
    [nombres] [varchar](100) NULL,
    [flag_pnatural] [char](1) NULL,
    [flag_enviado] [char](1) NULL,
    [flag_personal] [char](1) NULL,
    [flag_web] [char](1) NULL,
    [flag_central] [char](1) NULL,
    [pais] [varchar](20) NULL,
    [flag_extranjero] [char](1) NULL,
    [codigo_pais] [int] NULL,
    [codigo_punto_emision_origen] [varchar](20) NULL,
    [movil] [varchar](20) NULL,
    [obs_auxiliar] [varchar](200) NULL,
    [flag_madre] [char](1) NULL,
    [flag_nomailing] [char](1) NULL,
    [flag_taller] [char](1) NULL,
    [contacto] [varchar](100) NULL,
    [codigo_ubigeo_entrega] [int] NULL,
    [codigo_anterior] [varchar](20) NULL,
    [idpersona] [int] NULL,
    [NEXTEL] [varchar](30) NULL,
    [REPRESENTANTE_LEGAL] [varchar](100) NULL,
    CONSTRAINT [PK_m_auxiliares] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [tipo_auxiliar] ASC, [codigo_auxiliar] ASC)
)
CREATE TABLE [dbo].[m_vendedores] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_vendedor] [int] NOT NULL,
    [vendedor] [varchar](100) NULL,
    [documento_identidad] [varchar](20) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_punto_emision_origen] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    CONSTRAINT [PK_m_vendedores] PRIMARY KEY CLUSTERED ([codigo_empresa] ASC, [codigo_vendedor] ASC)
)
CREATE TABLE [dbo].[m_almacenes] (
    [codigo_empresa] [char](2) NOT NULL,
    [codigo_almacen] [char](2) NOT NULL,
    [almacen] [varchar](100) NULL,
    [num_ingreso] [int] NULL,
    [num_salida] [int] NULL,
    [codigo_estado] [char](2) NULL,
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
CREATE TABLE [dbo].[ALMACENES] (
    [IDALMACEN] [int] NOT NULL,
    [IDEMPRESA] [int] NULL,
    [ALMACEN] [varchar](100) NULL,
    [ABREVIADO] [varchar](50) NULL,
    [NUM_INGRESO] [int] NULL,
    [NUM_SALIDA] [int] NULL,
    [DIRECCION] [varchar](100) NULL,
    [FLAG_POS] [FLAG] NULL,
    [FLAG_BLOQUEO] [FLAG] NULL,
    [FLAG_CERO] [FLAG] NULL,
    [FLAG_REMOTO] [char](1) NULL,
    [FLAG_NOREPORTES] [char](1) NULL,
    [FLAG_AJUSTE] [char](1) NULL,
    [FLAG_NOSTOCK] [char](1) NULL,
    [FLAG_SURTIDO] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_COLAS] [char](1) NULL,
    [flag_transito] [char](1) NULL,
    [FLAG_NO_KARDEX_CONTABLE] [char](1) NULL,
    [IDCARACTERISTICA_FRENTE] [int] NULL,
    [FECHA_BLOQUEO] [datetime] NULL,
    [FLAG_CD] [char](1) NULL,
    [FLAG_ALMACEN_CONSIGNACION] [char](1) NULL,
    CONSTRAINT [XPKALMACENES] PRIMARY KEY NONCLUSTERED ( [IDALMACEN] ASC )
)
CREATE TABLE [dbo].[ALMACENES_EMPRESAS] (
    [IDALMACEN] [int] NOT NULL,
    [IDEMPRESA] [int] NOT NULL,
    [NUM_INGRESO] [int] NULL,
    [NUM_SALIDA] [int] NULL,
    CONSTRAINT [XPKALMACENES_EMPRESAS] PRIMARY KEY CLUSTERED ( [IDALMACEN] ASC, [IDEMPRESA] ASC )
)
CREATE TABLE [dbo].[ALMACENES_MOVIMIENTOS] (
    [IDMOVIMIENTO] [int] NOT NULL,
    [MOVIMIENTO_ALMACEN] [varchar](100) NULL,
    [ABREVIADO] [varchar](50) NULL,
    [ENTRADA_SALIDA] [char](1) NULL,
    [IDMOVIMIENTO_INVERSO] [int] NULL,
    [FLAG_AUXILIAR] [FLAG] NULL,
    [TIPO_PERSONA] [int] NULL,
    [FLAG_VALORIZAR] [FLAG] NULL,
    [FLAG_DOCREF] [FLAG] NULL,
    [FLAG_TRANSFERENCIA] [FLAG] NULL,
    [FLAG_CONVERSION] [FLAG] NULL,
    [FLAG_CERO] [FLAG] NULL,
    [FLAG_SUCURSAL] [char](1) NULL,
    [FLAG_AUTOMATICO] [char](1) NULL,
    [FLAG_INVERSO_SUCURSAL] [char](1) NULL,
    [FLAG_EMPRESA_REFERENCIA] [char](1) NULL,
    [FLAG_AJUSTE] [char](1) NULL,
    [FLAG_TRANSFORMACIONES] [char](1) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_REQUIERE_COSTO] [char](1) NULL,
    [codigo_libro_consumo] [char](3) NULL,
    [flag_asiento_consumo] [char](1) NULL,
    [flag_cambio_codigo] [char](1) NULL,
    [flag_consignacion] [char](1) NULL,
    [flag_establecimiento] [char](1) NULL,
    [flag_itinerante] [char](1) NULL,
    [flag_partida_consumo] [char](1) NULL,
    [flag_permitir_compra] [char](1) NULL,
    [flag_permitir_compra_exterior] [char](1) NULL,
    [flag_requiere_aprobacion] [char](1) NULL,
    [flag_requiere_lote] [char](1) NULL,
    [flag_usuario_referencia] [char](1) NULL,
    [flag_usuario_referencia2] [char](1) NULL,
    [flag_venta] [char](1) NULL,
    [idalmacen_transferencia_transito] [int] NULL,
    [idalmacen_transito] [int] NULL,
    [tipo_transferencia] [int] NULL,
    [flag_proyecto] [char](1) NULL,
    CONSTRAINT [XPKALMACENES_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED ( [IDMOVIMIENTO] Asc )
)
CREATE TABLE [dbo].[ALMACENES_SALDOS] (
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [IDALMACEN] [int] NOT NULL,
    [IDEMPRESA] [int] NOT NULL,
    [STOCK_FECHA] [decimal](18, 4) NULL,
    [FECHA_ULTIMO_MOVIMIENTO] [datetime] NULL,
    [FECHA_ULTIMO_RECALCULO] [datetime] NULL,
    CONSTRAINT [XPKALMACENES_SALDOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_PRODUCTO] ASC,[IDALMACEN] ASC,[IDEMPRESA] ASC )
)
CREATE TABLE [dbo].[DETALLE_KARDEX_MOVIMIENTO] (
    [idkardex] [int] NOT NULL,
    [secuencia] [int] IDENTITY(1,1) NOT NULL,
    [codigo_producto] [varchar](20) NOT NULL,
    [cantidad] [decimal](18, 8) NULL,
    [idkardex_referencia] [int] NULL,
    [idtransaccion_referencia] [int] NULL
)
CREATE TABLE [dbo].[PEDIDO_CABECERA] (
    IDPEDIDO integer IDENTITY (1,1),
    IDEMPRESA integer NULL,
    NUMERO_SERIE integer NULL,
    NUMERO_PEDIDO integer NULL,
    CODIGO_DOCUMENTO dbo.CODIGO3,
    IDPERSONA integer NULL,
    IDALMACEN integer NULL,
    CODIGO_ESTADO char(2) NULL,
    IDAUDITORIA integer NULL,
    IDORDER int NULL,
    [fecha_txt_generado] [datetime] NULL,
    [flag_enviado] [char](1) NULL
)
CREATE TABLE [dbo].[PEDIDO_DETALLE] (
    IDPEDIDO integer NOT NULL,
    SECUENCIA integer NOT NULL,
    CODIGO_PRODUCTO varchar(20) NULL,
    CANTIDAD decimal(18,8) NULL,
    CANTIDAD_ATENDIDA decimal(18,8) NULL,
    CODIGO_ESTADO char(2) NULL
)
CREATE TABLE [dbo].[PLAN_CONTABLE_EMPRESA_ANIO] (
    [IDPLANCONTABLE] [int] NOT NULL,
    [IDEMPRESA] [int] NOT NULL,
    [ANIO] [int] NOT NULL,
    CONSTRAINT [XPKPLAN_CONTABLE_EMPRESA_ANIO] PRIMARY KEY NONCLUSTERED ( [IDPLANCONTABLE] ASC,[IDEMPRESA] ASC,[ANIO] ASC )
)
CREATE TABLE [dbo].[M_TIPO_PRODUCTO_CUENTA_ANIO] (
    [tipo_producto] [int] NOT NULL,
    [idplancontable] [int] NOT NULL,
    [cuenta_consumo] [varchar](20) NULL,
    [cuenta_costo] [varchar](20) NULL,
    [CUENTA_ACTIVO] [varchar](30) NULL,
    [CUENTA_GASTO] [varchar](30) NULL,
    [cuenta_vta] [varchar](100) NULL,
    [cuenta_dvta] [varchar](100) NULL,
    [cuenta_dscto] [varchar](100) NULL,
    [cuenta_compra] [varchar](10) NULL,
    [CUENTA_GAST0] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_unidadmedida] (
    [codigo_unimed] [varchar](3) NOT NULL,
    [unidad_medida] [varchar](50) NULL,
    [abreviado] [varchar](10) NULL,
    [codigo_sunat] [varchar](5) NULL,
    [codigo_estado] [char](2) NULL,
    [item] [int] NULL,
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
    [codigo_estado] [char](2) NULL,
    CONSTRAINT [PK_caracteristicas] PRIMARY KEY CLUSTERED ([idcaracteristica] ASC)
)
CREATE TABLE [dbo].[caracteristicas_items] (
    [iditem] [int] NOT NULL,
    [idcaracteristica] [int] NULL,
    [item] [varchar](100) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [importe_total] [decimal](12,2) NULL,
    [flag_inafecto] [char](1) NULL,
    CONSTRAINT [PK_caracteristicas_items] PRIMARY KEY CLUSTERED ([iditem] ASC)
)
CREATE TABLE [dbo].[productos_caracteristicas] (
    [codigo_producto] [varchar](20) NOT NULL,
    [iditem] [int] NOT NULL,
    [grupo] [varchar](100) NULL,
    [idcategoria] [int] NULL,
    [idgrupo] [int] NULL,
    [idlinea] [int] NULL,
    [idsublinea] [int] NULL,
    [idalmacen] [int] NULL,
    [stock_fecha] [decimal](18,4) NULL,
    [producto] [varchar](200) NULL,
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
    [flag_precio_oferta] [char](1) NULL,
    [idauditoria] [int] NULL,
    [precio_oferta] [decimal](18, 4) NULL,
    CONSTRAINT [PK_lista_precios_detalle_item] PRIMARY KEY CLUSTERED ([idlista] ASC, [idprecio] ASC, [codigo_producto] ASC)
)
CREATE TABLE [dbo].[PRODUCTOS_IMAGENES] (
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL,
    [IMAGEN] [image] NOT NULL,
    [url] [varchar](200) NULL
)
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
    [fecha_actualiza] [datetime] NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [maquina_actualiza] [varchar](50) NULL,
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
    [fecha_actualiza] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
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
    [UBICACION_GEOGRAFICA] [varchar](100) NULL,
    [CAPITAL] [varchar](100) NULL,
    [codigo_ubigeo_dinet] [varchar](20) NULL,
    CONSTRAINT [PK_M_UBICACION_GEOGRAFICA] PRIMARY KEY CLUSTERED ([CODIGO_UBIGEO] ASC)
)
GO

-- Purchase orders (Compra_Orden_DAO.Nuevo / Listar_Todos_Detalles).
CREATE TABLE [dbo].[COMPRAS_ORDEN_CABECERA] (
    [IDORDEN] [int] NOT NULL,
    [IDEMPRESA] [int] NULL,
    [NUMERO_ORDEN] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDPERSONA] [int] NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_ENTREGA] [datetime] NULL,
    [FECHA_VENCIMIENTO] [datetime] NULL,
    [CODIGO_FORPAG] [CODIGO3] NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [CONDICION_PAGO] [varchar](80) NULL,
    [DIRECCION_ENTREGA] [varchar](200) NULL,
    [TIPO_CAMBIO] [decimal](12, 6) NULL,
    [PORC_IMPUESTO] [PORCENTAJE] NULL,
    [IMPORTE_SUBTOTAL] [decimal](18, 2) NULL,
    [IMPORTE_INAFECTO] [decimal](18, 2) NULL,
    [IMPORTE_DESCUENTO] [decimal](18, 2) NULL,
    [IMPORTE_IMPUESTO] [decimal](18, 2) NULL,
    [IMPORTE_TOTAL] [decimal](18, 2) NULL,
    [OBSERVACION] [varchar](200) NULL,
    [IMPORTE_AJUSTE] [decimal](18, 2) NULL,
    [INCLUYE_IMPUESTO] [char](1) NULL,
    [LOCAL_EXTERIOR] [char](1) NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [flag_aprobado] char(1) NULL,
    [titulo_uso] varchar(30) NULL,
    [referencia] varchar(30) NULL,
    [area_trabajo] varchar(2) NULL,
    [importe_descuento_global] decimal(18,2) NULL,
    [flag_comparativo] char(1) NULL,
    [idproyecto] int NULL,
    [mes_gasto] int NULL,
    [flag_ppto] char(1) NULL,
    [codigo_documento] char(3) NULL,
    [importe_percepcion] DECIMAL(18,2) NULL,
    [porc_retencion] decimal(8,2) NULL,
    [importe_retencion] decimal(18,2) NULL,
    [flag_predistribuida] CHAR(1) NULL,
    [IdOrden_Origen] [int] NULL,
    [flag_sin_interface] [char](1) NULL,
    [flag_complementaria] [char](1) NULL,
    [solicitante] [varchar](100) NULL,
    [porcentaje] [decimal](18, 2) NULL,
    [idtipo_costeo_importacion] [int] NULL,
    [idtipo_embarque] [int] NULL,
    [idadjuntar] INT NULL,
    [usuario_aprobacion] varchar(30) NULL,
    [idbandeja] int NULL,
    [flag_enviado_dinet] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idot] [int] NULL,
    [obs_aprobado] [varchar](200) NULL,
    [obs_cerrado] [varchar](200) NULL,
    [obs_rechazado] [varchar](200) NULL,
    [usuario_aprobador_ppto] [varchar](50) NULL,
    [obs_atendido] [varchar](150) NULL,
    [PORCENTAJE_AVANCE] [decimal](12,2) NULL,
    [IMPORTE_AVANCE] [decimal](12,2) NULL,
    [idalmacen] [int] NULL,
    CONSTRAINT [XPKCOMPRAS_ORDEN_CABECERA] PRIMARY KEY CLUSTERED ( [IDORDEN] ASC )
)
CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE] (
    [IDORDEN] [int] NOT NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL,
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [IDALMACEN] [int] NOT NULL,
    [DESCRIPCION_ARTICULO] [varchar](200) NULL,
    [MARCA] [varchar](50) NULL,
    [FLAG_INAFECTO] [char](1) NULL,
    [CANTIDAD] [decimal](18, 4) NULL,
    [PRECIO_UNITARIO] [decimal](18, 8) NULL,
    [PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL,
    [PRECIO_TOTAL] [decimal](18, 2) NULL,
    [CANTIDAD_ATENDIDA] [decimal](18, 4) NULL,
    [IMPORTE_AJUSTE] [decimal](18, 4) NULL,
    [OBS] [text] NULL,
    [CODIGO_UNIMED] [dbo].[CODIGO2] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDPROFORMA] [int] NULL,
    [IDSOLICITUD] [int] NOT NULL,
    [CODIGO_PRESENTACION] [int] NULL,
    [CANTIDAD_ATENDIDA_SOLICITUD] [decimal](18, 4) NULL,
    [CANTIDAD_ATENDIDA_PROFORMA] [decimal](18, 4) NULL,
    [fecha_entrega] [datetime] NULL,
    [centro_costo] [varchar](100) NULL,
    [partida] [varchar](30) NULL,
    [flag_complementarios] [char](1) NULL,
    [cuenta] [varchar](20) NULL,
    [numero_solicitud] int NULL,
    [idmaquinaria] int NULL,
    [flag_acuerdo] char(1) NULL,
    [idproyecto] INT NULL,
    [flag_inventario] CHAR(1) NULL,
    [tipo_compra] [int] NULL,
    CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE] PRIMARY KEY NONCLUSTERED ( [IDORDEN] ASC, [CODIGO_PRODUCTO] ASC, [IDALMACEN] ASC, [IDSOLICITUD] ASC )
)
CREATE TABLE [dbo].[COMPRAS_SOLICITUD_CABECERA] (
    [IDSOLICITUD] [int] NOT NULL,
    [IDEMPRESA] [int] NULL,
    [NUMERO_SOLICITUD] [int] NULL,
    [IDPERSONA] [int] NULL,
    [FECHA_SOLICITUD] [datetime] NULL,
    [FECHA_ENTREGA] [datetime] NULL,
    [OBS] [text] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_APROBADO] [FLAG] NULL,
    [area_trabajo] [varchar](100) NULL,
    [codigo_moneda] [char](2) NULL,
    [flag_recepcionado] [char](1) NULL,
    [flag_rechazado] [char](1) NULL,
    [idmodulo] [int] NULL,
    [idproyecto] [int] NULL,
    [obs_aprobado] [varchar](200) NULL,
    [obs_recepcionado] [varchar](200) NULL,
    [obs_rechazado] [varchar](200) NULL,
    [obs_reenviado] [varchar](200) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL,
    [titulo_uso] [varchar](100) NULL,
    [usuario_aprobacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    CONSTRAINT [XPKCOMPRAS_SOLICITUD_CABECERA] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC )
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_CABECERA] (
    [IDPROFORMA] [int] NOT NULL,
    [NUMERO_PROFORMA] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [FECHA] [datetime] NULL,
    [GLOSA] [text] NULL,
    [deadline] [datetime] NULL,
    [lugar_entrega] [int] NULL,
    [codigo_forpag] [varchar](3) NULL,
    [tiempo_entrega] [varchar](100) NULL,
    CONSTRAINT [XPKCOMPRAS_PROFORMA_CABECERA] PRIMARY KEY CLUSTERED ( [IDPROFORMA] ASC )
)
CREATE TABLE [dbo].[M_PARTIDAS] (
    [PARTIDA] [varchar](30) NOT NULL,
    [PARTIDA_NOMBRE] [varchar](100) NULL,
    [PARTIDA_PADRE] [varchar](30) NULL,
    [NIVEL] [NUMERO_ENTERO] NULL,
    [INGRESO_EGRESO] [FLAG] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [codigo_equivalente] [varchar](20) NULL,
    [flag_detraccion] [char](1) NULL,
    [flag_obra] [char](1) NULL,
    [flag_subcontrato] [char](1) NULL,
    [idauditoria] [int] NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
    PRIMARY KEY NONCLUSTERED([PARTIDA] ASC)
)
CREATE TABLE [dbo].[m_formapago] (
    [codigo_forpag] [char](3) NOT NULL,
    [forma_pago] [varchar](100) NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_credito] [char](1) NULL,
    [flag_efectivo] [char](1) NULL,
    [flag_gift_card] [char](1) NULL,
    [flag_predeterminado] [char](1) NULL,
    [flag_tarjeta_credito] [char](1) NULL,
    [flag_tarjeta_debito] [char](1) NULL,
    [flag_vale] [char](1) NULL,
    [idauditoria] [int] NULL,
    [nro_cuotas] [varchar](100) NULL,
    [flag_cheque] [char](1) NULL,
    [flag_venta_personal] [char](1) NULL,
    [tecla_atajo] [char](10) NULL,
    [flag_notacredito] [char](1) NULL,
    [flag_pagocredito] [char](1) NULL,
    [flag_canje] [char](1) NULL,
    CONSTRAINT [PK_m_formapago] PRIMARY KEY CLUSTERED ([codigo_forpag] ASC)
)
CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DIST_UNIDADES] (
    [IDORDEN] [int] NOT NULL,
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [IDALMACEN] [int] NULL,
    [CANTIDAD] [decimal](18, 4) NULL,
    [codigo_marca] [int] NULL,
    [idcategoria] [int] NULL,
    [idempresa] [int] NULL,
    [idlinea] [int] NULL,
    [porcentaje] [decimal](18, 4) NULL,
    [responsable] [varchar](100) NULL,
    [secuencia] [int] NULL
)
GO

-- Orders, cash and bank, accounting, reports, production, settings,
-- help desk: audit states, and the columns the orders carry beyond those of the tables created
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
    [FLAG_MIGRADO] [char](1) NULL,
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
    [cantidad] [decimal](18, 4) NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado_cola] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha] [datetime] NULL,
    [fecha_traslado] [datetime] NULL,
    [flag_enviado] [char](1) NULL,
    [flag_repo_automatica] [char](1) NULL,
    [iditem] [int] NULL,
    [idkardex] [int] NULL,
    [idlocal_destino] [int] NULL,
    [idorden] [int] NULL,
    [numero_documento] [int] NULL,
    [numero_serie] [int] NULL,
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
    [categoria] [varchar](100) NULL,
    [linea] [varchar](100) NULL,
    [producto] [varchar](100) NULL,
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
    [fecha_actualiza] [datetime] NULL,
    [idestado] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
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
    [flag_mayorista] [char](1) NULL,
    [idarea] [int] NULL,
    [idmodulo] [int] NULL,
    [idzona] [int] NULL,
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
    [FECHA_ACTUALIZA] [datetime] NULL,
    [MAQUINA_ACTUALIZA] [varchar](50) NULL,
    [USUARIO_ACTUALIZA] [varchar](30) NULL,
    CONSTRAINT [PK_CIERRE_CAJA_CABECERA] PRIMARY KEY CLUSTERED ([IDCIERRE] ASC)
)
CREATE TABLE [dbo].[TICKET_RECAUDACION_CABECERA] (
    [IDTICKET] [int] NOT NULL,
    [IDTRANSACCION] [int] NULL,
    [NRO_TRX] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [ean] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [idpersona] [int] NULL,
    [idsucursal] [int] NULL,
    [idvendedor] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [nro_caja] [varchar](100) NULL,
    [tipo] [varchar](100) NULL,
    CONSTRAINT [PK_TICKET_RECAUDACION_CABECERA] PRIMARY KEY CLUSTERED ([IDTICKET] ASC)
)
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [CODIGO_VENDEDOR] [int] NULL
ALTER TABLE [dbo].[CABECERA_DOCUMENTO] ADD [FLAG_ADELANTO] [char](1) NULL
ALTER TABLE [dbo].[MOVIMIENTO_DOCUMENTO] ADD [FLAG_DEVOLUCION_DINERO] [char](1) NULL
ALTER TABLE [dbo].[GIFT_POS] ADD [CODIGO_MOVIMIENTO_CAJA] [int] NULL
GO

-- Data-update campaign, schema upgrade, warehouses and inventory audits, persons
-- and auxiliaries, supplier agreements and purchase analysis, approvals, attachments, audits, file locations, areas
-- (DAO classes A..B: ActualizacionDatos_DAO, Actualizar_BD_DAO, AcuerdoProveedor_DAO, Adjuntar_DAO, Admision_DAO, Agente_*,
-- Almacen*_DAO, AnalisisCompras_DAO, Aprobaciones_DAO, Archivo_Ubicacion*_DAO, Area*_DAO, Auditor*_DAO, Auxiliar_DAO,
-- Buen_Contribuyente_DAO); views read by that SQL (vw_*) are plain tables of the columns read from them.
CREATE TABLE [dbo].[PROMOCION_MOTOR_CABECERA] (
    [IDMOTOR] [int] IDENTITY(1,1) NOT NULL,
    [DESCRIPCION] [varchar](200) NULL,
    [FECHA_INICIO] [datetime] NULL,
    [FECHA_FIN] [datetime] NULL,
    [IDTIPO_PROMOCION] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[PROMOCION_MOTOR_DNI] (
    [IDMOTOR] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [NUMERO_IDENTIDAD] [varchar](20) NULL,
    [IDPERSONA] [int] NULL,
    [DESCUENTO] [decimal](18,4) NULL,
    [FECHA_INICIO] [datetime] NULL,
    [FECHA_FIN] [datetime] NULL
)
CREATE TABLE [dbo].[agentes_percepcion] (
    [ruc] [varchar](20) NULL,
    [razon_social] [varchar](200) NULL
)
CREATE TABLE [dbo].[agentes_retencion] (
    [ruc] [varchar](20) NULL,
    [razon_social] [varchar](200) NULL
)
CREATE TABLE [dbo].[buenos_contribuyentes] (
    [ruc] [varchar](20) NULL,
    [razon_social] [varchar](200) NULL
)
CREATE TABLE [dbo].[ALMACENES_PRIVILEGIOS] (
    [IDEMPRESA] [int] NOT NULL,
    [IDALMACEN] [int] NOT NULL,
    [IDMOVIMIENTO] [int] NOT NULL,
    [CODIGO_USUARIO] [varchar](30) NOT NULL,
    [FLAG_R] [char](1) NULL,
    [FLAG_W] [char](1) NULL,
    [FLAG_D] [char](1) NULL
)
CREATE TABLE [dbo].[ALMACENES_PERMISOS_QUEUE] (
    [idempresa] [int] NULL,
    [idalmacen] [int] NULL,
    [idmovimiento] [int] NULL,
    [idlista] [int] NULL,
    [idqueue] [int] NULL,
    [IDTIPOCOLA] [int] NULL,
    [NOMBRE] [char](100) NULL
)
CREATE TABLE [dbo].[QUEUE_INVENTORY] (
    [IDQUEUE] [int] NOT NULL,
    [QUEUE] [varchar](100) NULL
)
CREATE TABLE [dbo].[VW_ALMACENES_SALDOS] (
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [IDALMACEN] [int] NULL,
    [STOCK_FECHA] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[vw_auditoria_asiento_contable_kardex] (
    [idempresa] [int] NULL,
    [fecha] [datetime] NULL,
    [almacen] [varchar](100) NULL,
    [doc_almacen] [varchar](50) NULL,
    [idkardex] [int] NULL,
    [idvoucher] [int] NULL,
    [importe_kardex] [decimal](18,2) NULL,
    [importe_contabilidad] [decimal](18,2) NULL,
    [movimiento_almacen] [varchar](100) NULL,
    [glosa] [varchar](200) NULL
)
CREATE TABLE [dbo].[archivo_ubicacion] (
    [idubicacion] [int] NOT NULL,
    [ubicacion] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL
)
CREATE TABLE [dbo].[archivo_ubicacion_almacen] (
    [idubicacion_almacen] [int] NOT NULL,
    [ubicacion_almacen] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL
)
CREATE TABLE [dbo].[archivo_ubicacion_area] (
    [idubicacion_area] [int] NOT NULL,
    [ubicacion_area] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL
)
CREATE TABLE [dbo].[archivo_ubicacion_fila] (
    [idubicacion_fila] [int] NOT NULL,
    [ubicacion_fila] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL
)
CREATE TABLE [dbo].[M_PERSONAS_TRABAJADOR_AREA] (
    [IDAREA] [int] IDENTITY(1,1) NOT NULL,
    [AREA] [varchar](100) NULL
)
CREATE TABLE [dbo].[PLANIFICACION_AREA] (
    [IDZONA] [int] NOT NULL,
    [IDAREA] [int] NOT NULL,
    [AREA] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_auditores] (
    [codigo_auditor] [int] NOT NULL,
    [auditor] [varchar](100) NULL,
    [abreviado] [varchar](50) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [codigo_empresa] [char](2) NULL
)
CREATE TABLE [dbo].[m_area_trabajo_jefe] (
    [area_trabajo] [int] NOT NULL,
    [codigo_usuario] [varchar](30) NOT NULL
)
CREATE TABLE [dbo].[log_auditoria_costo] (
    [idlog_auditoria_costo] [int] NOT NULL,
    [nro_proceso] [int] NULL,
    [marca] [varchar](100) NULL,
    [categoria] [varchar](100) NULL,
    [linea] [varchar](100) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idalmacen] [int] NULL,
    [flag_reprocesar] [char](1) NULL,
    [item] [int] NULL,
    [flag_corregido] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [TiempoProceso] [varchar](20) NULL
)
CREATE TABLE [dbo].[productos_costos_detalle] (
    [idalmacen] [int] NOT NULL,
    [codigo_producto] [varchar](20) NOT NULL,
    [idempresa] [int] NOT NULL,
    [COSTO_UNITARIO_MN] [decimal](18,8) NULL
)
CREATE TABLE [dbo].[CENTROCOSTO_EMPRESA_ANIO] (
    [IDCENTROCOSTO] [int] NOT NULL,
    [IDEMPRESA] [int] NOT NULL,
    [ANIO] [int] NOT NULL
)
CREATE TABLE [dbo].[APROBACION_TIPOS] (
    [idtipo_aprobador] [int] NOT NULL,
    [peso] [decimal](12,2) NULL,
    [descripcion] [varchar](100) NULL
)
CREATE TABLE [dbo].[GRUPO_APROBACION_DETALLE] (
    [idgrupo] [int] NOT NULL,
    [idgrupo_aprobador] [int] NOT NULL,
    [grupo_aprobador] [varchar](100) NULL,
    [importe_aprobacion] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[GRUPO_APROBACION_USUARIO] (
    [idgrupo] [int] NOT NULL,
    [idgrupo_aprobador] [int] NOT NULL,
    [codigo_usuario] [varchar](30) NOT NULL
)
CREATE TABLE [dbo].[APROBACION_GRUPO_DETALLE] (
    [idgrupo_aprobacion] [int] NOT NULL,
    [secuencia] [int] IDENTITY(1,1) NOT NULL,
    [codigo_usuario] [varchar](30) NULL,
    [idtipo_aprobador] [int] NULL
)
CREATE TABLE [dbo].[APROBACION_CABECERA] (
    [idaprobacion] [int] NOT NULL,
    [nombre_grupo] [varchar](100) NULL,
    [importe] [decimal](12,2) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [glosa] [varchar](150) NULL,
    [idempresa] [int] NULL,
    [flag_secuencia] [char](1) NULL
)
CREATE TABLE [dbo].[APROBACION_DETALLE] (
    [idaprobacion] [int] NOT NULL,
    [secuencia_aprobacion] [int] IDENTITY(1,1) NOT NULL,
    [codigo_usuario] [varchar](50) NULL,
    [requerido] [char](1) NULL,
    [tipo_aprobador] [int] NULL,
    [idgrupo_aprobacion] [int] NULL,
    [nivel] [int] NULL
)
CREATE TABLE [dbo].[APROBACION_GRUPO_CABECERA] (
    [idgrupo_aprobacion] [int] NOT NULL,
    [nombre] [varchar](80) NULL,
    [flag_ppto] [char](1) NULL,
    [flag_solicitud] [char](1) NULL,
    [idempresa] [int] NULL,
    [idgrupo_aprobador] [int] NULL
)
CREATE TABLE [dbo].[APROBACION_GRUPO_CUENTACONTABLE] (
    [idplancontable] [int] NOT NULL,
    [idgrupo_aprobacion] [int] NOT NULL,
    [cuenta] [varchar](20) NOT NULL
)
CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_CABECERA] (
    [idacuerdo] [int] NOT NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [fecha_inicio] [datetime] NOT NULL,
    [fecha_caducidad] [datetime] NOT NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [observacion] [varchar](250) NULL,
    [idauditoria] [int] NULL,
    [titulo] [varchar](80) NULL,
    [fecha_registro] [datetime] NULL,
    [usuario_aprobacion] [varchar](30) NULL
)
CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_DETALLE] (
    [idacuerdo] [int] NOT NULL,
    [codigo_producto] [varchar](20) NOT NULL,
    [codigo_unimed] [char](2) NULL,
    [importe] [decimal](18,4) NULL,
    [porc_descuento] [decimal](18,4) NULL,
    [let_time] [nvarchar](20) NULL,
    [producto] [varchar](200) NULL
)
CREATE TABLE [dbo].[ADJUNTAR_TABLA] (
    [IDADJUNTAR] [int] NOT NULL,
    [TABLA] [varchar](100) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[ADJUNTAR_ARCHIVO] (
    [IDADJUNTAR] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [ARCHIVO] [varbinary](max) NULL,
    [NOMBRE_ARCHIVO] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_ADMISION] (
    [CODIGO_ADMISION] [NUMERO_ENTERO] NOT NULL,
    [FECHA_ADMISION] [datetime] NULL,
    [APELLIDO_PATERNO] [varchar](100) NULL,
    [APELLIDO_MATERNO] [varchar](100) NULL,
    [NOMBRES] [varchar](100) NULL,
    [EMAIL] [varchar](100) NULL,
    [DOMICILIO] [varchar](200) NULL,
    [CODIGO_UBIGEO] [int] NULL,
    [TELEFONOS] [varchar](100) NULL,
    [MOVIL] [varchar](100) NULL,
    [TIPO_IDENTIDAD] [CODIGO2] NULL,
    [NUMERO_IDENTIDAD] [varchar](50) NULL,
    [FECHA_NACIMIENTO] [datetime] NULL,
    [SEXO] [FLAG] NULL,
    [REFERIDO_POR] [varchar](100) NULL,
    [CENTRO_LABORAL_ESTUDIO] [varchar](200) NULL,
    [TIENE_HIJOS] [FLAG] NULL,
    [ENFERMEDAD_RESPIRATORIA] [FLAG] NULL,
    [ENFERMEDAD_RESPIRATORIA_ESPECIFICA] [varchar](200) NULL,
    [ENFERMEDAD_CARDIACA] [FLAG] NULL,
    [ENFERMEDAD_CARDIACA_ESPECIFICA] [varchar](200) NULL,
    [OPERACIONES_RECIENTES] [FLAG] NULL,
    [OPERACIONES_RECIENTES_ESPECIFICA] [varchar](200) NULL,
    [OTROS] [FLAG] NULL,
    [OTROS_ESPECIFICA] [varchar](200) NULL,
    [FLAG_DOCENTE] [FLAG] NULL,
    [CODIGO_AUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ALUMNO] [varchar](10) NULL
)
CREATE TABLE [dbo].[M_AREA_TRABAJO] (
    [AREA_TRABAJO] [NUMERO_ENTERO] NOT NULL,
    [DESCRIPCION] [varchar](100) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
    [idauditoria] [int] NULL,
    [area_trabajo_equivalencia] [char](2) NULL,
    [FLAG_DISPONIBLE] [char](1) NULL,
    [ABREVIADO] [varchar](30) NULL,
    [FLAG_PARTIDA_OBRA] [char](1) NULL
)
CREATE TABLE [dbo].[m_tipo_identidad] (
    [codigo_empresa] [char](2) NULL,
    [tipo_identidad] [char](2) NULL,
    [identidad] [varchar](50) NULL,
    [codigo_sunat] [varchar](20) NULL
)
CREATE TABLE [dbo].[PLANIFICACION_ZONA] (
    [IDZONA] [int] NOT NULL,
    [ZONA] [varchar](100) NULL
)
CREATE TABLE [dbo].[ALMACENES_SALDO_INICIAL_ANIO] (
    [idempresa] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [anio] [int] NULL,
    [idalmacen] [int] NULL,
    [stock_inicial] [decimal](18,4) NULL,
    [costo_mn] [decimal](18,4) NULL,
    [costo_me] [decimal](18,4) NULL,
    [codigo_estado] [char](2) NULL,
    [costo_inicial_me] [decimal](18, 4) NULL,
    [costo_inicial_mn] [decimal](18, 4) NULL,
    [costo_unit_me] [decimal](18, 4) NULL,
    [costo_unit_mn] [decimal](18, 4) NULL,
    [fecha_inicial] [datetime] NULL
)
GO

-- Tables and columns named by the SQL of the DAO classes C...
-- (CuentaBanco_DAO.Nuevo of the cash-register setup, Caja_Banco*, Cambio_Dinero_Caja, Chequera, Cierre*, Compensacion,
-- Cuenta_*, Centro_Costo, Concepto*, Con_*, Consultas*, Compra_Orden, Compra_Solicitud, Comodato, Consignacion*,
-- Configuracion, Contratos, ...), each given every column that any statement of the library names for it
CREATE TABLE [dbo].[cabecera_cierre_caja] (
    [codigo_cierre_caja] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_punto_emision] [int] NULL,
    [fecha] [datetime] NULL,
    [flag_aprobado] [char](1) NULL,
    [flag_contabilizado] [char](1) NULL
)
CREATE TABLE [dbo].[cabecera_cierre_diario_pos] (
    [codigo_empresa] [varchar](20) NULL,
    [estado] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [secuencia] [int] NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[centrocosto_distribucion_factor] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [factor] [decimal](18, 4) NULL,
    [idauditoria] [int] NULL,
    [idfactor] [int] NULL
)
CREATE TABLE [dbo].[centrocosto_distribucion_peso] (
    [centro_costo] [varchar](20) NULL,
    [idcc] [int] NULL,
    [idfactor] [int] NULL,
    [idsucursal] [int] NULL,
    [peso] [decimal](18, 4) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[cierre_caja_deposito] (
    [idcierre] [int] NOT NULL,
    [idsecuencia] [int] NOT NULL,
    [codigo_banco] [char](3) NULL,
    [cuenta_banco] [varchar](50) NULL,
    [codigo_moneda] [char](2) NULL,
    [importe] [decimal](12, 2) NULL,
    [numero_operacion] [varchar](50) NULL,
    [idgrupodeposito] [int] NULL
)
CREATE TABLE [dbo].[cierre_caja_fechas] (
    [fecha] [datetime] NULL
)
CREATE TABLE [dbo].[cierre_caja_movimientos] (
    [idcierre] [int] NOT NULL,
    [idsecuencia] [int] NOT NULL,
    [codigo_forma_pagoventa] [varchar](20) NULL,
    [importe_soles] [decimal](12, 2) NULL,
    [importe_dolares] [decimal](12, 2) NULL
)
CREATE TABLE [dbo].[compras_orden_distribucion_tienda] (
    [box] [varchar](100) NULL,
    [cantidad] [decimal](18, 4) NULL,
    [documento_referencia] [varchar](100) NULL,
    [idalmacen_destino] [int] NULL,
    [idalmacen_origen] [int] NULL,
    [idlocal_destino] [int] NULL,
    [idorden] [int] NULL,
    [sku] [varchar](100) NULL
)
CREATE TABLE [dbo].[conductores] (
    [apellido_materno] [varchar](100) NULL,
    [apellido_paterno] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [idconductor] [int] NULL,
    [nombres] [varchar](100) NULL,
    [numero_identidad] [varchar](100) NULL,
    [numero_licencia] [varchar](100) NULL
)
CREATE TABLE [dbo].[configuracion] (
    [bestado] [varchar](100) NULL,
    [iditem] [int] NULL,
    [idtabla] [int] NULL,
    [vcabreviatura] [varchar](100) NULL,
    [vcvalor] [varchar](100) NULL
)
CREATE TABLE [dbo].[consignacion_parametro_persona] (
    [codigo_estado] [char](2) NULL,
    [fecha_fin] [datetime] NULL,
    [fecha_inicio] [datetime] NULL,
    [flag_marca] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idconsignacion_parametro] [int] NOT NULL,
    [idpersona] [int] NULL,
    [idtipo_consignacion] [int] NULL,
    [porc_asegurado] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[consignacion_parametro_persona_categoria] (
    [codigo_marca] [int] NULL,
    [idcategoria] [int] NULL,
    [idconsignacion_parametro] [int] NULL,
    [porc_asegurado] [decimal](18, 4) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[consignacion_parametro_persona_marca] (
    [codigo_marca] [int] NULL,
    [flag_marca] [char](1) NULL,
    [idconsignacion_parametro] [int] NULL,
    [porc_asegurado] [decimal](18, 4) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[consignatario_cliente_parametro] (
    [idalmacen] [int] NULL,
    [idcliente] [int] NULL,
    [idsecuencia] [int] NOT NULL,
    [numero_identidad] [varchar](100) NULL
)
CREATE TABLE [dbo].[datamart_logistica_movimientos] (
    [codigo_documento] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha] [datetime] NULL,
    [idalmacen] [int] NULL,
    [ingresos] [decimal](18,4) NULL,
    [costo_movimiento] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[datamart_logistica_productos] (
    [categoria] [varchar](100) NULL,
    [codigo_marca] [int] NULL,
    [codigo_padre] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [color] [int] NULL,
    [descripcion_padre] [varchar](200) NULL,
    [hecho_en] [varchar](100) NULL,
    [idcategoria] [int] NULL,
    [iditem_obsolescencia] [int] NULL,
    [idsublinea] [int] NULL,
    [linea] [varchar](100) NULL,
    [marca] [varchar](100) NULL,
    [material] [varchar](100) NULL,
    [producto] [varchar](100) NULL,
    [proveedor] [varchar](100) NULL,
    [subcategoria] [varchar](100) NULL,
    [sublinea] [varchar](100) NULL,
    [talla] [varchar](100) NULL,
    [temporada] [varchar](100) NULL,
    [tipo_compra] [varchar](100) NULL,
    [tipo_producto] [varchar](100) NULL,
    [coleccion] [varchar](100) NULL,
    [IDITEM] [int] NULL,
    [CANTIDAD] [decimal](12,2) NULL,
    [pvp_publico] [decimal](18,4) NULL,
    [flag_padre] [char](1) NULL
)
CREATE TABLE [dbo].[datamart_ventas] (
    [canal] [varchar](100) NULL,
    [cantidad] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha_documento] [datetime] NULL,
    [idempresa] [int] NULL,
    [importe_subtotal] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[detalle_caja_banco_item] (
    [analitico_contable] [varchar](100) NULL,
    [centro_costo] [varchar](20) NULL,
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_concepto] [int] NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_forma_pagoventa] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [dh] [varchar](20) NULL,
    [documento] [varchar](100) NULL,
    [fecha_emision] [datetime] NULL,
    [fecha_vence] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [idanexo] [int] NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [importe_dolares] [decimal](18, 4) NULL,
    [importe_soles] [decimal](18, 4) NULL,
    [item] [int] NULL,
    [partida] [varchar](20) NULL,
    [tipo_persona] [int] NULL
)
CREATE TABLE [dbo].[detalle_cierre_diario_pos] (
    [codigo_empresa] [varchar](20) NULL,
    [codigo_formapago] [varchar](20) NULL,
    [fecha] [datetime] NULL,
    [forma_pago] [varchar](100) NULL,
    [importe_dolares] [decimal](18, 4) NULL,
    [importe_soles] [decimal](18, 4) NULL,
    [item] [int] NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[detalle_inventario] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_almacen] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_inventario] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [secuencia] [int] NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [usuario_id] [varchar](50) NULL
)
CREATE TABLE [dbo].[inventario_resultados] (
    [cantidad_ajuste_ingreso] [decimal](18, 4) NULL,
    [cantidad_ajuste_salida] [decimal](18, 4) NULL,
    [cantidad_inventario] [decimal](18, 4) NULL,
    [cantidad_sistema] [decimal](18, 4) NULL,
    [codigo] [varchar](20) NULL,
    [descripcion] [varchar](200) NULL,
    [idinventario] [int] NULL
)
CREATE TABLE [dbo].[inventarios_comodato_cabecera] (
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_emision] [datetime] NULL,
    [flag_cerrado] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcomodato] [int] NULL,
    [iddistribucion] [int] NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [idtransaccion] [int] NULL,
    [idvendedor] [int] NULL,
    [numero_documento] [int] NULL,
    [observaciones] [varchar](200) NULL,
    [referencia] [varchar](100) NULL,
    [serie] [varchar](20) NULL
)
CREATE TABLE [dbo].[inventarios_comodato_detalle] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [descripcion] [varchar](200) NULL,
    [idcomodato] [int] NULL,
    [idempresa] [int] NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[liquidacion_consignacion_tortevex_detalle] (
    [caja_tortevex] [varchar](100) NULL,
    [cantidad] [decimal](18, 4) NULL,
    [codigo_marca] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [descripcion_tortevex] [varchar](200) NULL,
    [dscto_item_tortevex] [decimal](18, 4) NULL,
    [dscto_ticket_tortevex] [decimal](18, 4) NULL,
    [dscto_total_tortevex] [decimal](18, 4) NULL,
    [fecha] [datetime] NULL,
    [idliqconripley] [int] NULL,
    [idlocal] [int] NULL,
    [idsucursal] [int] NULL,
    [markup] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [sku] [varchar](100) NULL,
    [sucursal_tortevex] [varchar](100) NULL,
    [ticket_tortevex] [varchar](100) NULL,
    [tipodoc_tortevex] [varchar](100) NULL,
    [valor_venta] [decimal](18, 4) NULL,
    [vendedor_tortevex] [varchar](100) NULL,
    [venta_tortevex] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[lista_precio_cabecera] (
    [idlista] [int] NULL
)
CREATE TABLE [dbo].[m_centros_comerciales] (
    [centro_comercial] [varchar](100) NULL,
    [idcentro_comercial] [int] NULL
)
CREATE TABLE [dbo].[m_colecciones] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [coleccion] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [idcoleccion] [int] NULL
)
CREATE TABLE [dbo].[m_modelos] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_modelo] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_sincroniza] [char](1) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [modelo] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_movimiento_almacenes] (
    [abreviado] [varchar](20) NULL,
    [codigo_almacen_espejo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_movimiento] [varchar](20) NULL,
    [codigo_movimiento_espejo] [varchar](20) NULL,
    [codigo_movimiento_inverso] [varchar](20) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_ajuste] [char](1) NULL,
    [flag_automatico] [char](1) NULL,
    [flag_auxiliar] [char](1) NULL,
    [flag_cero] [char](1) NULL,
    [flag_conversion] [char](1) NULL,
    [flag_docref] [char](1) NULL,
    [flag_empresa_referencia] [char](1) NULL,
    [flag_inverso_sucursal] [char](1) NULL,
    [flag_nokardex_sucursal] [char](1) NULL,
    [flag_sucursal] [char](1) NULL,
    [flag_transferencia] [char](1) NULL,
    [flag_transformaciones] [char](1) NULL,
    [flag_valorizar] [char](1) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [movimiento_almacen] [varchar](100) NULL,
    [tipo_auxiliar] [varchar](100) NULL,
    [tipo_movimiento_almacen] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [MOVIMIENTO] [int] NULL
)
CREATE TABLE [dbo].[m_personas_trabajador_cargo] (
    [cargo] [varchar](100) NULL,
    [idcargo] [int] NULL
)
CREATE TABLE [dbo].[m_sucursales_contador_personas] (
    [fecha] [datetime] NULL,
    [idsucursal] [int] NULL,
    [potenciales] [varchar](100) NULL,
    [visitantes] [varchar](100) NULL
)
CREATE TABLE [dbo].[mantenimiento_incidentes_gastos_conceptos] (
    [concepto] [varchar](100) NULL,
    [idconcepto] [int] NULL
)
CREATE TABLE [dbo].[membresia_asistencia] (
    [clase] [varchar](100) NULL,
    [codigo_admision] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_matricula] [varchar](20) NULL,
    [codigo_membresia] [varchar](20) NULL,
    [fecha_fin] [datetime] NULL,
    [fecha_inicio] [datetime] NULL,
    [fecha_reprogramo_fin] [datetime] NULL,
    [fecha_reprogramo_inicio] [datetime] NULL,
    [flag_asistio] [char](1) NULL,
    [flag_reprogramo] [char](1) NULL,
    [idprofesor] [int] NULL,
    [nivel] [int] NULL
)
CREATE TABLE [dbo].[membresia_cabecera] (
    [clases_mes] [int] NULL,
    [codigo_admision] [varchar](20) NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_horario] [varchar](20) NULL,
    [codigo_matricula] [varchar](20) NULL,
    [codigo_membresia] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [descripcion_auxiliar] [varchar](200) NULL,
    [fecha] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [fecha_inicio] [datetime] NULL,
    [flag_docmanual] [char](1) NULL,
    [flag_dscto_precio] [char](1) NULL,
    [horario_fin] [datetime] NULL,
    [horario_inicio] [datetime] NULL,
    [idauditoria] [int] NULL,
    [identidad_auxiliar] [varchar](100) NULL,
    [importe_acuenta] [decimal](18, 4) NULL,
    [importe_descuento] [decimal](18, 4) NULL,
    [importe_impuesto] [decimal](18, 4) NULL,
    [importe_subtotal] [decimal](18, 4) NULL,
    [importe_total] [decimal](18, 4) NULL,
    [motivo_anulacion] [varchar](100) NULL,
    [numero_documento] [int] NULL,
    [numero_serie] [int] NULL,
    [porcentaje_descuento] [decimal](18, 4) NULL,
    [porcentaje_impuesto] [decimal](18, 4) NULL,
    [tipo_cambio] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[membresia_movimiento] (
    [codigo_admision] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_forma_pagoventa] [varchar](20) NULL,
    [codigo_membresia] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [fecha] [datetime] NULL,
    [importe_total] [decimal](18, 4) NULL,
    [secuencia_membresia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[movimiento_cajaventa] (
    [codigo_banco] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [codigo_movimiento_caja] [int] NULL,
    [codigo_tipo_movimientocaja] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_actualizacion] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_automatico] [char](1) NULL,
    [flag_transferencia_banco] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [importe] [decimal](18, 4) NULL,
    [indicador] [varchar](100) NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [secuencia_movimientocaja] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [transferencia_codigo_banco] [varchar](100) NULL,
    [transferencia_cuenta_banco] [varchar](100) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [imp_d] [varchar](200) NULL,
    [imp_s] [varchar](200) NULL
)
CREATE TABLE [dbo].[produccion_entregas] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_produccion] [int] NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[productos_costos] (
    [codigo_producto] [varchar](20) NULL,
    [costo_unitario_mn] [decimal](18, 4) NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[saldos_almacen] (
    [codigo_almacen] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [costo_me] [decimal](18, 4) NULL,
    [costo_mn] [decimal](18, 4) NULL,
    [stock_fecha] [datetime] NULL
)
CREATE TABLE [dbo].[temporal_rpl_part] (
    [codigo_producto] [varchar](20) NULL,
    [coleccion] [varchar](100) NULL,
    [almacen] [varchar](100) NULL,
    [costo_unitario] [decimal](18, 4) NULL,
    [dato_pivote] [varchar](100) NULL,
    [disponible] [varchar](100) NULL,
    [disponible_cd] [varchar](100) NULL,
    [empresa] [varchar](100) NULL,
    [en_oc_simple] [varchar](100) NULL,
    [est_cd] [varchar](100) NULL,
    [est_tda] [varchar](100) NULL,
    [estado_producto] [varchar](100) NULL,
    [guias_transito] [varchar](100) NULL,
    [idalmacen] [int] NULL,
    [idempresa] [int] NULL,
    [orden_pivote] [varchar](100) NULL,
    [pivote] [varchar](100) NULL,
    [precio_publico] [decimal](18, 4) NULL,
    [precio_vigente] [decimal](18, 4) NULL,
    [predistribuido] [varchar](100) NULL,
    [proceso] [varchar](100) NULL,
    [sem0] [varchar](100) NULL,
    [sem1] [varchar](100) NULL,
    [sem2] [varchar](100) NULL,
    [sem3] [varchar](100) NULL,
    [sem4] [varchar](100) NULL,
    [sem_prom] [varchar](100) NULL,
    [stock] [decimal](18, 4) NULL,
    [stock_cd] [decimal](18, 4) NULL,
    [transito] [varchar](100) NULL,
    [trf_pendientes] [varchar](100) NULL,
    [trf_transito] [varchar](100) NULL,
    [unidades_vendidas] [varchar](100) NULL
)
CREATE TABLE [dbo].[tipo_producto] (
    [idtipoproducto] [int] NULL,
    [tipoproducto] [varchar](100) NULL
)
CREATE TABLE [dbo].[vista_contabilidad_movimientos] (
    [anio] [int] NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_libro] [varchar](20) NULL,
    [comprobante] [varchar](100) NULL,
    [cuenta] [varchar](20) NULL,
    [descripcioncentrocosto] [varchar](100) NULL,
    [descripcioncuenta] [varchar](200) NULL,
    [documento] [varchar](100) NULL,
    [fechaasiento] [datetime] NULL,
    [glosaasiento] [varchar](200) NULL,
    [glosadetalle] [varchar](200) NULL,
    [idempresa] [int] NULL,
    [idproyecto] [int] NULL,
    [idvoucher] [int] NULL,
    [libro] [varchar](100) NULL,
    [mes] [int] NULL,
    [monedaabreviado] [varchar](100) NULL,
    [nombrepartida] [varchar](100) NULL,
    [partida] [varchar](20) NULL,
    [proyecto] [varchar](100) NULL,
    [saldo_dolares] [decimal](18, 4) NULL,
    [saldo_soles] [decimal](18, 4) NULL,
    [td] [varchar](100) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipopersona] [varchar](100) NULL,
    [nombre/razon social] [varchar](200) NULL
)
CREATE TABLE [dbo].[almacenes_cruce_cabecera] (
    [fecha] [datetime] NULL,
    [idcruce] [int] NULL,
    [idtxt_dinet] [int] NULL
)
CREATE TABLE [dbo].[almacenes_cruce_detalle] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idalmacen] [int] NULL,
    [idcruce] [int] NULL,
    [iditem] [int] NULL
)
CREATE TABLE [dbo].[almacenes_inventario_cabecera] (
    [codigo_estado] [char](2) NULL,
    [fecha] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [idalmacen] [int] NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idinventario] [int] NULL
)
CREATE TABLE [dbo].[almacenes_inventario_detalle] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idinventario] [int] NULL,
    [idzona] [int] NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[area_trabajo] (
    [area_trabajo] [varchar](100) NULL,
    [descripcion] [varchar](200) NULL,
    [ACTIVO] [char](1) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [USUARIO_ACTUALIZACION] [varchar](15) NULL,
    [MAQUINA_ACTUALIZACION] [varchar](15) NULL,
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL
)
CREATE TABLE [dbo].[bandeja_aprobacion_cabecera] (
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_registro] [datetime] NULL,
    [idaprobacion] [int] NULL,
    [idbandeja] [int] NULL,
    [iddocumento] [int] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[bandeja_aprobacion_detalle] (
    [codigo_usuario] [varchar](20) NULL,
    [fecha_aprobacion] [datetime] NULL,
    [flag_aprobado] [char](1) NULL,
    [idbandeja] [int] NULL,
    [nivel] [int] NULL,
    [requerido] [varchar](100) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[cabecera_chequera] (
    [anulado] [varchar](100) NULL,
    [cheque_actual] [varchar](100) NULL,
    [cheque_fin] [varchar](100) NULL,
    [cheque_inicio] [varchar](100) NULL,
    [codigo_banco] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [en_uso] [varchar](100) NULL,
    [es_diferido] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_predeterminado] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [secuencia] [int] NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[cabecera_compensaciones] (
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [fecha] [datetime] NULL,
    [flag_contabilizado] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idcompensacion] [int] IDENTITY(1,1) NOT NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [idproyecto] [int] NULL,
    [idvoucher] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [por_cobrar] [varchar](100) NULL,
    [por_pagar] [varchar](100) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL
)
CREATE TABLE [dbo].[cabecera_provision] (
    [a_cobrar] [varchar](100) NULL,
    [a_cuenta_dolares] [decimal](18, 4) NULL,
    [a_cuenta_soles] [decimal](18, 4) NULL,
    [a_cuentaa] [varchar](100) NULL,
    [a_pagar] [varchar](100) NULL,
    [anio_contable] [int] NULL,
    [anulado] [varchar](100) NULL,
    [aplicar_retencion] [varchar](100) NULL,
    [banco_letra] [varchar](100) NULL,
    [calculo_manual] [varchar](100) NULL,
    [cancelado] [varchar](100) NULL,
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_detraccion] [varchar](20) NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_documento_ref] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [codigo_recepcion] [varchar](20) NULL,
    [codigo_unico_banco] [varchar](20) NULL,
    [comprobante_detraccion] [varchar](100) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [descuento_dolares] [decimal](18, 4) NULL,
    [descuento_soles] [decimal](18, 4) NULL,
    [detraccion_dolares] [decimal](18, 4) NULL,
    [detraccion_soles] [decimal](18, 4) NULL,
    [documento] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_actualizacion] [datetime] NULL,
    [fecha_anulacion] [datetime] NULL,
    [fecha_bloqueo_pago] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_autodetraccion] [char](1) NULL,
    [flag_bloqueo_pago] [char](1) NULL,
    [flag_cancelado_detraccion] [char](1) NULL,
    [flag_cheque] [char](1) NULL,
    [flag_enviar_por_aprobar] [char](1) NULL,
    [flag_fondo_garantia] [char](1) NULL,
    [flag_igv_extorno] [char](1) NULL,
    [flag_igv_no_domiciliado] [char](1) NULL,
    [flag_noigv] [char](1) NULL,
    [flag_por_aprobar] [char](1) NULL,
    [flag_prorrata] [char](1) NULL,
    [fondo_garantia_dolares] [decimal](18, 4) NULL,
    [fondo_garantia_soles] [decimal](18, 4) NULL,
    [forma_pago] [varchar](100) NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idcompensacion] [int] NULL,
    [idempresa] [int] NULL,
    [idfinanciamiento] [int] NULL,
    [idliquidacion] [int] NULL,
    [idpersona] [int] NULL,
    [idprovision] [int] NULL,
    [idprovision_arendir] [int] NULL,
    [idprovision_ref] [int] NULL,
    [idproyecto] [int] NULL,
    [idsituacion] [int] NULL,
    [idvoucher] [int] NULL,
    [idvoucher_anulado] [int] NULL,
    [idvoucher_igv_extorno] [int] NULL,
    [igv_dolares] [decimal](18, 4) NULL,
    [igv_soles] [decimal](18, 4) NULL,
    [imp_renta_dolares] [decimal](18, 4) NULL,
    [imp_renta_soles] [decimal](18, 4) NULL,
    [importe_gasto_financiero_dolares] [decimal](18, 4) NULL,
    [importe_gasto_financiero_soles] [decimal](18, 4) NULL,
    [impreso] [varchar](100) NULL,
    [isc_dolares] [decimal](18, 4) NULL,
    [isc_soles] [decimal](18, 4) NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [mes_contable] [int] NULL,
    [moneda] [varchar](100) NULL,
    [neto_pagar_dolares] [decimal](18, 4) NULL,
    [neto_pagar_soles] [decimal](18, 4) NULL,
    [no_afecto_dolares] [decimal](18, 4) NULL,
    [no_afecto_soles] [decimal](18, 4) NULL,
    [numero_documento_ref] [varchar](100) NULL,
    [obs_aprobado] [varchar](200) NULL,
    [observacion] [varchar](200) NULL,
    [percepcion_dolares] [decimal](18, 4) NULL,
    [percepcion_soles] [decimal](18, 4) NULL,
    [porc_renta] [decimal](18, 4) NULL,
    [porcentaje_descuento] [decimal](18, 4) NULL,
    [porcentaje_detraccion] [decimal](18, 4) NULL,
    [porcentaje_fondo_garantia] [decimal](18, 4) NULL,
    [porcentaje_gasto_financiero] [decimal](18, 4) NULL,
    [porcentaje_igv] [decimal](18, 4) NULL,
    [programacion] [varchar](100) NULL,
    [programado] [varchar](100) NULL,
    [recepcion] [datetime] NULL,
    [referencia] [varchar](100) NULL,
    [renovacion_aceptada] [varchar](100) NULL,
    [retencion_igv_dolares] [decimal](18, 4) NULL,
    [retencion_igv_soles] [decimal](18, 4) NULL,
    [secuencia] [int] NULL,
    [sencico_dolares] [decimal](18, 4) NULL,
    [sencico_soles] [decimal](18, 4) NULL,
    [tiene_detraccion] [varchar](100) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_cambio_detraccion] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL,
    [total_a] [decimal](18, 4) NULL,
    [total_dolares] [decimal](18, 4) NULL,
    [total_soles] [decimal](18, 4) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [usuario_por_aprobar] [varchar](50) NULL,
    [valor_venta_dolares] [decimal](18, 4) NULL,
    [valor_venta_soles] [decimal](18, 4) NULL,
    [vencimiento] [datetime] NULL
)
CREATE TABLE [dbo].[cabecera_voucher] (
    [anio] [int] NULL,
    [anulado] [varchar](100) NULL,
    [asiento_automatico] [varchar](100) NULL,
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_cierre_caja] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_libro] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [codigo_transferencia] [int] NULL,
    [cuenta_banco] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_asiento_adelanto] [char](1) NULL,
    [flag_asiento_cierre_pos] [char](1) NULL,
    [flag_asiento_cobranza] [char](1) NULL,
    [flag_asiento_letraxcobrar] [char](1) NULL,
    [flag_asiento_venta] [char](1) NULL,
    [flag_automatico] [char](1) NULL,
    [flag_migrado] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [id_amortizacion] [int] NULL,
    [id_prestamo_proyecto] [int] NULL,
    [idadelanto] [int] NULL,
    [idauditoria] [int] NULL,
    [idcompensacion] [int] NULL,
    [idcredito] [int] NULL,
    [idempresa] [int] NULL,
    [idfinanciamiento] [int] NULL,
    [idliquidacion] [int] NULL,
    [idprovision] [int] NULL,
    [idrendicion] [int] NULL,
    [idtransaccion] [int] NULL,
    [idvoucher] [int] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [mes] [int] NULL,
    [moneda] [varchar](100) NULL,
    [movimiento] [varchar](100) NULL,
    [por_mayorizar] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [voucher] [int] NULL
)
CREATE TABLE [dbo].[cambio_dinero_caja] (
    [codigo_banco] [varchar](20) NULL,
    [codigo_cambio] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_actualizacion] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [idempresa] [int] NULL,
    [importe_cambio] [decimal](18, 4) NULL,
    [importe_origen] [decimal](18, 4) NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [moneda_cambio] [varchar](100) NULL,
    [moneda_origen] [varchar](100) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[centrocosto] (
    [centro_costo] [varchar](20) NULL,
    [centro_costo_padre] [varchar](20) NULL,
    [codigo_alterno] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [descripcion] [varchar](200) NULL,
    [flag_grupo_tienda] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcc] [int] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[centrocosto_cabecera] (
    [codigo_estado] [char](2) NULL,
    [descripcion] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idcc] [int] NULL
)
CREATE TABLE [dbo].[centrocosto_destino_contable] (
    [centro_costo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [debe_auto] [varchar](20) NULL,
    [haber_auto] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [idcc] [int] NULL,
    [idplancontable] [int] NULL
)
CREATE TABLE [dbo].[centrocosto_empresa] (
    [idauditoria] [int] NULL,
    [idcc] [int] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[clientes_canal_venta] (
    [abreviado] [varchar](20) NULL,
    [canal] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_precio] [char](1) NULL,
    [idalmacen] [int] NULL,
    [idauditoria] [int] NULL,
    [idcanal] [int] NULL,
    [porc_descuento] [decimal](18, 4) NULL,
    [tipo_precio] [decimal](18, 4) NULL,
    [FLAG_PRECIO_IMPONIBLE] [FLAG] NULL,
    [FLAG_PREDETERMINADO] [char](1) NULL
)
CREATE TABLE [dbo].[compras_historial_precios] (
    [codigo_producto] [varchar](20) NULL,
    [idhistorial] [int] NULL,
    [idorden] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [porc_descuento] [decimal](18, 4) NULL,
    [fecha] [datetime] NULL
)
CREATE TABLE [dbo].[compras_orden_avance] (
    [fecha] [datetime] NULL,
    [idorden] [int] NULL,
    [importe_total] [decimal](18, 4) NULL,
    [obs] [varchar](200) NULL,
    [porcentaje] [decimal](18, 4) NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL
)
CREATE TABLE [dbo].[compras_orden_criterios_exterior] (
    [flag_impresion] [char](1) NULL,
    [idcriterio] [int] NULL,
    [idorden] [int] NULL,
    [observacion] [varchar](200) NULL
)
CREATE TABLE [dbo].[compras_orden_detalle_centrocosto] (
    [cantidad] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idalmacen] [int] NULL,
    [idempresa] [int] NULL,
    [idorden] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [peso] [decimal](18, 4) NULL,
    [porcentaje] [decimal](18, 4) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[compras_orden_detalle_distribucion] (
    [cantidad_solicitada] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha_entrega] [datetime] NULL,
    [idalmacen] [int] NULL,
    [idcentrogestion] [int] NULL,
    [idempresa] [int] NULL,
    [idorden] [int] NULL,
    [idproyecto] [int] NULL,
    [partida] [varchar](20) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[compras_solicitud_detalle] (
    [cantidad_atendida] [decimal](18, 4) NULL,
    [cantidad_proforma] [decimal](18, 4) NULL,
    [cantidad_solicitada] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [cuenta] [varchar](20) NULL,
    [descripcion_articulo] [varchar](200) NULL,
    [fecha_entrega] [datetime] NULL,
    [flag_inafecto] [char](1) NULL,
    [flag_recepcion] [char](1) NULL,
    [idalmacen] [int] NULL,
    [idsolicitud] [int] NULL,
    [importe_total] [decimal](18, 4) NULL,
    [marca] [varchar](100) NULL,
    [obs_item] [varchar](200) NULL,
    [partida] [varchar](20) NULL,
    [precio_referencial] [decimal](18, 4) NULL,
    [secuencia] [int] NULL,
    [tipo_compra] [varchar](100) NULL,
    [CODIGO_PRESENTACION] [int] NULL,
    [IDPERSONA_PROVEEDOR_REF] [int] NULL,
    [cantidad_atendida_solicitud] [decimal](18,4) NULL,
    [ESTADO] [varchar](20) NULL
)
CREATE TABLE [dbo].[compras_solicitud_detalle_centrocosto] (
    [cantidad] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idalmacen] [int] NULL,
    [idempresa] [int] NULL,
    [idsolicitud] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [peso] [decimal](18, 4) NULL,
    [porcentaje] [decimal](18, 4) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[compras_solicitud_detalle_distribucion] (
    [cantidad_solicitada] [decimal](18, 4) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [fecha_entrega] [datetime] NULL,
    [idalmacen] [int] NULL,
    [idcentrogestion] [int] NULL,
    [idproyecto] [int] NULL,
    [idsolicitud] [int] NULL,
    [partida] [varchar](20) NULL,
    [secuencia] [int] NULL,
    [IDEMPRESA] [int] NULL
)
CREATE TABLE [dbo].[compras_solicitud_detalle_proforma] (
    [idsolicitud] [int] NULL,
    [IDPROFORMA] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [IDPERSONA_PROVEEDOR_SELECCIONADO] [int] NULL,
    [FLAG_APROBADO] [FLAG] NULL,
    [PRECIO_SIN_IMPUESTO_APROBADO] [decimal](18,8) NULL,
    [PORC_IMPUESTO] [decimal](6,3) NULL,
    [IMPUESTO] [numeric](12,2) NULL,
    [PRECIO_CON_IMPUESTO_APROBADO] [decimal](18,8) NULL,
    [PORC_DESCUENTO] [PORCENTAJE] NULL,
    [FLAG_INAFECTO] [char](1) NULL,
    [CANTIDAD_PROFORMA] [decimal](18,4) NULL,
    [CANTIDAD_PROFORMA_SOLICITUD] [decimal](18,4) NULL,
    [partida] [varchar](30) NULL
)
CREATE TABLE [dbo].[concepto_contable_plan_cuenta] (
    [anio] [int] NULL,
    [codigo_concepto] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [cuenta] [varchar](20) NULL
)
CREATE TABLE [dbo].[contratos] (
    [contrato] [varchar](100) NULL,
    [documento] [varchar](100) NULL,
    [idcontrato] [int] NULL
)
CREATE TABLE [dbo].[criterios_exterior] (
    [codigo_estado] [char](2) NULL,
    [criterio] [varchar](100) NULL,
    [flag_impresion] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcriterio] [int] NOT NULL,
    [observacion_default] [varchar](200) NULL
)
CREATE TABLE [dbo].[cuenta_automatica] (
    [cuenta_automatica] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [idcuentaauto] [int] NULL
)
CREATE TABLE [dbo].[detalle_caja_banco] (
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [flag_retencion] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [idproyecto] [int] NULL,
    [idvendedor] [int] NULL,
    [idvoucher] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [importe_retencion] [decimal](18, 4) NULL,
    [movimiento_cuenta] [int] NULL,
    [porc_retencion] [decimal](18, 4) NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL
)
CREATE TABLE [dbo].[detalle_chequera] (
    [aplicar_retencion_igv] [varchar](100) NULL,
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_voucher_egreso] [int] NULL,
    [concepto] [varchar](100) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [detalle_glosa] [varchar](200) NULL,
    [detraccion] [decimal](18, 4) NULL,
    [entregado] [varchar](100) NULL,
    [es_diferido] [char](1) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [fecha_cobro] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [fecha_emision] [datetime] NULL,
    [fecha_entrega] [datetime] NULL,
    [fecha_firma] [datetime] NULL,
    [flag_anulado] [char](1) NULL,
    [flag_autorizado] [char](1) NULL,
    [flag_conciliado] [char](1) NULL,
    [flag_contabilizado] [char](1) NULL,
    [flag_emitido] [char](1) NULL,
    [flag_firmado] [char](1) NULL,
    [flag_liquidacion] [char](1) NULL,
    [forzar_retencion_igv] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idpersona] [int] NULL,
    [idproyecto] [int] NULL,
    [idvoucher] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [importe_retencion] [decimal](18, 4) NULL,
    [imprime_responsable] [varchar](100) NULL,
    [imprimio_cheque] [varchar](100) NULL,
    [imprimio_voucher] [varchar](100) NULL,
    [lote] [int] NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [movimiento] [varchar](100) NULL,
    [pago_diferido] [datetime] NULL,
    [recibo] [varchar](100) NULL,
    [responsable] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[detalle_chequera_item] (
    [adelanto] [varchar](100) NULL,
    [analitico_contable] [varchar](100) NULL,
    [centro_costo] [varchar](20) NULL,
    [cheque] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_banco_ref] [varchar](20) NULL,
    [codigo_concepto] [int] NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [cuenta_banco_ref] [varchar](100) NULL,
    [dh] [varchar](20) NULL,
    [documento] [varchar](100) NULL,
    [dtc] [varchar](100) NULL,
    [es_detraccion] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_fondo_garantia] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idanexo] [int] NULL,
    [idcompensacion] [int] NULL,
    [idempresa] [int] NULL,
    [idliquidacion] [int] NULL,
    [idpersona] [int] NULL,
    [idprovision] [int] NULL,
    [idtransaccion] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [item] [int] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [no_registrado] [varchar](100) NULL,
    [partida] [varchar](20) NULL,
    [redondeo_dolares] [decimal](18, 4) NULL,
    [redondeo_soles] [decimal](18, 4) NULL,
    [retencion] [decimal](18, 4) NULL,
    [retencion_dolares] [decimal](18, 4) NULL,
    [retencion_soles] [decimal](18, 4) NULL,
    [retener_total] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_cambio_original] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL,
    [transferencia] [varchar](100) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[detalle_cierre_caja] (
    [codigo_cierre_caja] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [codigo_tipo_movimientocaja] [varchar](20) NULL,
    [codigo_transaccion] [int] NULL,
    [flag_automatico] [char](1) NULL,
    [flag_transferencia_banco] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [importe] [decimal](18, 4) NULL,
    [indicador] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [transferencia_codigo_banco] [varchar](100) NULL,
    [transferencia_cuenta_banco] [varchar](100) NULL
)
CREATE TABLE [dbo].[detalle_cierre_caja_cambio_moneda] (
    [codigo_cambio_pos] [varchar](20) NULL,
    [codigo_cierre_caja] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [glosa_pos] [varchar](200) NULL,
    [importe_cambio] [decimal](18, 4) NULL,
    [importe_origen] [decimal](18, 4) NULL,
    [moneda_cambio] [varchar](100) NULL,
    [moneda_origen] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[detalle_compensaciones] (
    [adelanto] [varchar](100) NULL,
    [analitico_contable] [varchar](100) NULL,
    [centro_costo] [varchar](20) NULL,
    [cheque] [int] NULL,
    [cheque_item] [int] NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_concepto] [int] NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [dh] [varchar](20) NULL,
    [documento] [varchar](100) NULL,
    [dtc] [varchar](100) NULL,
    [glosa] [varchar](200) NULL,
    [idanexo] [int] NULL,
    [idcompensacion] [int] NULL,
    [idpersona] [int] NULL,
    [idprovision] [int] NULL,
    [idtransaccion] [int] NULL,
    [importe] [decimal](18, 4) NULL,
    [item] [int] NULL,
    [no_registrado] [varchar](100) NULL,
    [partida] [varchar](20) NULL,
    [secuencia] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [tipo_cambio_original] [decimal](18, 4) NULL,
    [tipo_persona] [int] NULL
)
CREATE TABLE [dbo].[familia_categorias] (
    [abreviado] [varchar](20) NULL,
    [categoria] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_categoria_comercial] [char](1) NULL,
    [flag_predeterminado] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcategoria] [int] NULL,
    [idsegmento_sunat] [int] NULL,
    [secuencia_categoria] [int] NULL,
    [usuario_comprador] [varchar](50) NULL,
    [imagen] [varbinary](max) NULL
)
CREATE TABLE [dbo].[familia_lineas] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_vtex_lin] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [idcategoria] [int] NULL,
    [idfamilia_sunat] [int] NULL,
    [idlinea] [int] NULL,
    [linea] [varchar](100) NULL,
    [peso] [decimal](18, 4) NULL,
    [secuencia_linea] [int] NULL,
    [usuario_comprador] [varchar](50) NULL
)
CREATE TABLE [dbo].[familia_sublineas] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [idcategoria] [int] NULL,
    [idclase_sunat] [int] NULL,
    [idlinea] [int] NULL,
    [idsublinea] [int] NULL,
    [secuencia_sublinea] [int] NULL,
    [sublinea] [varchar](100) NULL,
    [usuario_comprador] [varchar](50) NULL
)
CREATE TABLE [dbo].[importaciones_conceptos] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [concepto] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [idimportacion_concepto] [int] NULL
)
CREATE TABLE [dbo].[inventarios_maquinarias] (
    [codigo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [descripcion] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idmaquinaria] [int] NOT NULL,
    [marca] [varchar](100) NULL,
    [modelo] [varchar](100) NULL,
    [serie] [varchar](20) NULL,
    [tipo] [varchar](100) NULL
)
CREATE TABLE [dbo].[kardex_valorizado] (
    [cantidad_compra] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [costo_compra] [decimal](18, 4) NULL,
    [costo_unitario_compra] [decimal](18, 4) NULL,
    [fecha] [datetime] NULL,
    [idkardex] [int] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[liquidacion_consignacion_tortevex] (
    [fecha_final] [datetime] NULL,
    [fecha_inicio] [datetime] NULL,
    [flag_facturado] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idliqconripley] [int] NULL,
    [numero] [int] NULL
)
CREATE TABLE [dbo].[m_cuenta_banco] (
    [caja_pos] [varchar](100) NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [descripcion] [varchar](200) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_caja_chica] [char](1) NULL,
    [flag_cheque_gerencia] [char](1) NULL,
    [flag_chequera] [char](1) NULL,
    [flag_pos] [char](1) NULL,
    [flag_recibo] [char](1) NULL,
    [flag_touch_panel] [char](1) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [nombre_pc_caja] [varchar](100) NULL,
    [numero_actual] [int] NULL,
    [puerto_impresion] [varchar](100) NULL,
    [serie_documento] [varchar](100) NULL,
    [serie_impresora] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [NOMBRE_SECTORISTA] [TEXTO_50] NULL,
    [SALDO_INICIAL] [NUMERO_DECIMAL] NULL,
    [SALDO_ACTUAL] [NUMERO_DECIMAL] NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [TELEFONO_SECTORISTA] [TELEFONO] NULL,
    [EMAIL_SECTORISTA] [TEXTO_50] NULL,
    [CUENTA] [CUENTA_CONTABLE] NULL,
    [CODIGO_ANTERIOR] [varchar](4) NULL,
    [CUENTA_ME] [varchar](15) NULL,
    [SERIE_CAJA] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_cuentabanco_cuenta] (
    [codigo_banco] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [cuenta_me] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idplancontable] [int] NULL
)
CREATE TABLE [dbo].[m_disenos] (
    [codigo_diseno] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [diseno] [varchar](100) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_familia_categorias] (
    [abreviado] [varchar](20) NULL,
    [categoria] [varchar](100) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_ubicacion] [int] NULL,
    [flag_existencia] [char](1) NULL,
    [flag_new] [char](1) NULL,
    [flag_predeterminado] [char](1) NULL,
    [flag_prodterm] [char](1) NULL,
    [flag_surtido] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcategoria] [int] NULL,
    [usuario_comprador] [varchar](30) NULL,
    [imagen] [varbinary](max) NULL
)
CREATE TABLE [dbo].[m_familia_lineas] (
    [abreviado] [varchar](20) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_linea] [varchar](20) NULL,
    [flag_new] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [linea] [varchar](100) NULL,
    [usuario_comprador] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_familia_sublineas] (
    [abreviado] [varchar](20) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_linea] [varchar](20) NULL,
    [codigo_sublinea] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [sublinea] [varchar](100) NULL,
    [usuario_comprador] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_generico_productos] (
    [codigo_auxiliar_proveedor] [varchar](20) NULL,
    [codigo_barras] [varchar](20) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_generico] [varchar](20) NULL,
    [codigo_linea] [varchar](20) NULL,
    [codigo_marca] [int] NULL,
    [codigo_sublinea] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [codigotemporada] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [generico] [varchar](100) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [medida_peso] [decimal](18, 4) NULL,
    [stock_maximo] [decimal](18, 4) NULL,
    [stock_minimo] [decimal](18, 4) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_marcas] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_marca] [int] NULL,
    [codigo_vtex] [varchar](20) NULL,
    [flag_sincroniza] [char](1) NULL,
    [idauditoria] [int] NULL,
    [marca] [varchar](100) NULL,
    [FLAG_MARCA_TIENDA] [char](1) NULL,
    [idcategoria] [int] NULL,
    [flag_categoria_comercial] [char](1) NULL,
    [idlinea] [int] NULL
)
CREATE TABLE [dbo].[m_parametro_puntoventa] (
    [aplica_total_nc] [varchar](100) NULL,
    [codigo_adelanto] [varchar](20) NULL,
    [codigo_adelanto_separacion] [varchar](20) NULL,
    [codigo_almacen] [varchar](20) NULL,
    [codigo_auxiliar] [varchar](20) NULL,
    [codigo_canal] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_lista] [int] NULL,
    [columnas_etiqueta] [int] NULL,
    [dias_antes_onomastico] [int] NULL,
    [dias_despues_onomastico] [int] NULL,
    [direccion1] [varchar](200) NULL,
    [direccion2] [varchar](200) NULL,
    [doc_guia_rem] [varchar](100) NULL,
    [doc_part_ing] [varchar](100) NULL,
    [doc_part_sal] [varchar](100) NULL,
    [flag_actualiza_precio] [char](1) NULL,
    [flag_bloquea_cierre_diario_pos] [char](1) NULL,
    [flag_central] [char](1) NULL,
    [flag_cheque] [char](1) NULL,
    [flag_doc_obligatorio] [char](1) NULL,
    [flag_fast_food] [char](1) NULL,
    [flag_gift_card] [char](1) NULL,
    [flag_gift_card_no_bv_ft] [char](1) NULL,
    [flag_importarlista_omitir_dscto] [char](1) NULL,
    [flag_mostrar_imagen] [char](1) NULL,
    [flag_no_ticket_ft] [char](1) NULL,
    [flag_no_ticket_nc] [char](1) NULL,
    [flag_numerador_caja] [char](1) NULL,
    [flag_permite_salidas_sin_stock] [char](1) NULL,
    [flag_reimprimir] [char](1) NULL,
    [flag_replicar_clientes_sedecentral] [char](1) NULL,
    [flag_requiere_obs_dscto] [char](1) NULL,
    [flag_restaurant] [char](1) NULL,
    [flag_retrail] [char](1) NULL,
    [flag_saludo_onomastico] [char](1) NULL,
    [flag_separaciones] [char](1) NULL,
    [flag_stock_cero_consultas] [char](1) NULL,
    [flag_tarjeta_credito] [char](1) NULL,
    [flag_venta_credito] [char](1) NULL,
    [flag_venta_personal] [char](1) NULL,
    [giro] [varchar](100) NULL,
    [importe_doc_obligatorio] [decimal](18, 4) NULL,
    [impresion_etiquetas] [varchar](100) NULL,
    [mov_ing_despacho] [varchar](100) NULL,
    [mov_ing_dev_canje] [varchar](100) NULL,
    [mov_ing_dev_venta] [varchar](100) NULL,
    [mov_sal_canje] [varchar](100) NULL,
    [mov_sal_venta] [varchar](100) NULL,
    [nombre_tienda] [varchar](100) NULL,
    [porc_venta_personal] [decimal](18, 4) NULL,
    [puerto_codigo_barra] [varchar](100) NULL,
    [puerto_impresion] [varchar](100) NULL,
    [pwd_venta_credito] [varchar](100) NULL,
    [razon_social] [varchar](100) NULL,
    [redondea_igv] [varchar](100) NULL,
    [ruc] [varchar](100) NULL,
    [ruta_imagenes_categorias] [varchar](200) NULL,
    [ruta_imagenes_genericos] [varchar](200) NULL,
    [ruta_imagenes_lineas] [varchar](200) NULL,
    [ruta_imagenes_productos] [varchar](200) NULL,
    [ruta_imagenes_sublineas] [varchar](200) NULL,
    [ruta_imagenes_tarjetas] [varchar](200) NULL,
    [ruta_logo_comercial] [varchar](200) NULL,
    [ruta_reportes] [varchar](200) NULL,
    [telefono] [varchar](100) NULL,
    [tipo_auxiliar] [varchar](100) NULL,
    [top_reporte_negativos] [int] NULL
)
CREATE TABLE [dbo].[m_parametros] (
    [base_percepcion] [decimal](18, 4) NULL,
    [base_retencion] [decimal](18, 4) NULL,
    [codigo_almacen] [varchar](20) NULL,
    [codigo_almacen_consignaciones] [varchar](20) NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_lista] [int] NULL,
    [cuenta_banco] [varchar](100) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_bloqueo_almacen] [datetime] NULL,
    [flag_asientoautocxc] [char](1) NULL,
    [flag_generanumero_impresion] [char](1) NULL,
    [flag_mostrar_cantidad] [char](1) NULL,
    [flag_mostrar_fondo_garantia] [char](1) NULL,
    [flag_noeditar_almacenes] [char](1) NULL,
    [flag_replicar_clientes_sedecentral] [char](1) NULL,
    [flag_requiere_proyecto] [char](1) NULL,
    [flag_salidas_sin_stock] [char](1) NULL,
    [flag_stock_cero_consultas] [char](1) NULL,
    [flag_stockcero] [char](1) NULL,
    [flag_utilizar_concepto] [char](1) NULL,
    [flag_utilizar_cuenta] [char](1) NULL,
    [flag_utilizar_partida] [char](1) NULL,
    [idauditoria] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [movimiento_consignaciones] [varchar](100) NULL,
    [movimiento_devolucion] [varchar](100) NULL,
    [movimiento_devolucion_consignacion] [varchar](100) NULL,
    [movimiento_venta] [varchar](100) NULL,
    [porc_igv] [decimal](18, 4) NULL,
    [porc_percepcion_agente] [decimal](18, 4) NULL,
    [porc_percepcion_normal] [decimal](18, 4) NULL,
    [porc_retencion] [decimal](18, 4) NULL,
    [redondea_igv] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL
)
CREATE TABLE [dbo].[m_personas_clientes_canal_venta] (
    [flag_requiere_ubigeo] [char](1) NULL,
    [idcanal] [int] NULL,
    [idlista] [int] NULL,
    [idpersona] [int] NULL,
    [idprecio] [int] NULL
)
CREATE TABLE [dbo].[m_personas_cuenta_banco] (
    [cci] [varchar](100) NULL,
    [codigo_banco] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_moneda] [char](2) NULL,
    [flag_compras] [char](1) NULL,
    [flag_cts] [char](1) NULL,
    [flag_detraccion] [char](1) NULL,
    [flag_proveedores] [char](1) NULL,
    [idpersona] [int] NULL,
    [numero_cuenta] [varchar](100) NULL,
    [secuencia] [int] NULL,
    [tipo_cuenta] [varchar](100) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[m_precios] (
    [descripcion] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [identificador] [varchar](100) NULL,
    [idprecio] [int] NULL,
    [incluye_impuesto] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_productos] (
    [codigo_auxiliar_proveedor] [varchar](20) NULL,
    [codigo_barras] [varchar](20) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_color] [varchar](20) NULL,
    [codigo_diseno] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_generico] [varchar](20) NULL,
    [codigo_linea] [varchar](20) NULL,
    [codigo_marca] [int] NULL,
    [codigo_modelo] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_sublinea] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [codigotemporada] [int] NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_inafecto] [char](1) NULL,
    [flag_no_kardex] [char](1) NULL,
    [flag_percepcion] [char](1) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [medida_peso] [decimal](18, 4) NULL,
    [producto] [varchar](100) NULL,
    [producto2] [varchar](100) NULL,
    [secuencia_producto] [int] NULL,
    [stock_maximo] [decimal](18, 4) NULL,
    [stock_minimo] [decimal](18, 4) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [IDAUDITORIA] [int] NULL,
    [imagen] [varbinary](max) NULL
)
CREATE TABLE [dbo].[m_programas] (
    [codigo_estado] [char](2) NULL,
    [codigo_programa] [varchar](20) NULL,
    [programa] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_programas_cursos] (
    [abreviado] [varchar](20) NULL,
    [codigo_curso] [int] NULL,
    [codigo_programa] [varchar](20) NULL,
    [curso] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_sede_ubicacion] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_sede] [varchar](20) NULL,
    [codigo_ubicacion] [int] NULL,
    [ubicacion] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_sedes] (
    [codigo_estado] [char](2) NULL,
    [codigo_sede] [varchar](20) NULL,
    [sede] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_sucursales_cuenta_banco] (
    [codigo_banco] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [cuenta_banco] [varchar](100) NULL,
    [descripcion] [varchar](200) NULL,
    [idsucursal] [int] NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[m_temporadas] (
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigotemporada] [int] NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_nuevo] [char](1) NULL,
    [flag_reposicion] [char](1) NULL,
    [flag_sincroniza] [char](1) NULL,
    [m_temporadascodigotemporada] [varchar](100) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [temporada] [varchar](100) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[matricula_curso] (
    [codigo_admision] [varchar](20) NULL,
    [codigo_curso] [int] NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_matricula] [varchar](20) NULL,
    [codigo_programa] [varchar](20) NULL,
    [codigo_sede] [varchar](20) NULL,
    [codigo_ubicacion] [int] NULL,
    [flag_recuperable] [char](1) NULL,
    [idauditoria] [int] NULL,
    [max_alumnos] [int] NULL,
    [min_alumnos] [int] NULL
)
CREATE TABLE [dbo].[movimiento_cajaventa_cuotas] (
    [codigo_banco] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_forma_pagoventa] [varchar](20) NULL,
    [codigo_moneda] [char](2) NULL,
    [codigo_movimiento_caja] [int] NULL,
    [cuenta_banco] [varchar](100) NULL,
    [cuota] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [flag_enviado] [char](1) NULL,
    [glosa] [varchar](200) NULL,
    [importe] [decimal](18, 4) NULL,
    [importe_total] [decimal](18, 4) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [secuencia_movimientocaja] [int] NULL,
    [tipo_cambio] [decimal](18, 4) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [USUARIO_ACTUALIZACION] [varchar](15) NULL,
    [MAQUINA_ACTUALIZACION] [varchar](15) NULL,
    [CODIGO_TRANSACCION] [int] NULL
)
CREATE TABLE [dbo].[plan_contable_cuenta_automatica] (
    [codigo_estado] [char](2) NULL,
    [cuenta] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [idcuentaauto] [int] NULL,
    [idplancontable] [int] NULL
)
CREATE TABLE [dbo].[plantillas] (
    [archivo] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL,
    [flag_predeterminado] [char](1) NULL,
    [idauditoria] [int] NULL,
    [idplantilla] [int] NULL,
    [idtipo] [int] NULL,
    [plantilla] [varchar](100) NULL
)
CREATE TABLE [dbo].[proyectos] (
    [aprueba_programacion_pagos] [varchar](100) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [direccion] [varchar](200) NULL,
    [entrega_programacion_pagos] [varchar](100) NULL,
    [fecha_inicio] [datetime] NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idproyecto] [int] NULL,
    [obs] [varchar](200) NULL,
    [proyecto] [varchar](100) NULL,
    [recibe_programacion_pagos] [varchar](100) NULL,
    [responsable_proyecto] [varchar](100) NULL,
    [codigo_empresa] [varchar](2) NULL,
    [idproyecto_padre] [int] NULL,
    [idproyecto_maestro] [int] NULL,
    [mapa] [text] NULL,
    [vigente] [bit] NULL,
    [borrado] [bit] NULL
)
CREATE TABLE [dbo].[reposiciones_local] (
    [abreviado] [varchar](20) NULL,
    [codigo] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [cubicaje] [int] NULL,
    [curva_maxima] [int] NULL,
    [curva_minima] [int] NULL,
    [flag_cd] [char](1) NULL,
    [flag_corner] [char](1) NULL,
    [flag_outlet] [char](1) NULL,
    [flag_reposicion] [char](1) NULL,
    [forma_venta] [int] NULL,
    [idalmacen] [int] NULL,
    [idcanal] [int] NULL,
    [idempresa] [int] NULL,
    [idlocal] [int] NOT NULL,
    [idpersona] [int] NULL,
    [idpersona_comprador] [int] NULL,
    [idpersona_supervisor] [int] NULL,
    [idsucursal] [int] NULL,
    [lead_time] [int] NULL,
    [local] [varchar](100) NULL,
    [metros_cuadrados] [decimal](18, 4) NULL,
    [order_cycle] [varchar](100) NULL,
    [prioridad] [varchar](100) NULL,
    [rol_despacho] [varchar](100) NULL,
    [rol_pedido] [varchar](100) NULL,
    [ubicacion] [varchar](100) NULL
)
CREATE TABLE [dbo].[reposiciones_local_marca] (
    [codigo_marca] [int] NULL,
    [idlocal] [int] NULL
)
CREATE TABLE [dbo].[requerimiento_kardex_cabecera] (
    [area_trabajo] [varchar](100) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_documento] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_entrega] [datetime] NULL,
    [fecha_requerimiento] [datetime] NULL,
    [flag_aprobado] [char](1) NULL,
    [flag_recepcionado] [char](1) NULL,
    [flag_rechazado] [char](1) NULL,
    [idalmacen] [int] NULL,
    [idalmacen_destino] [int] NULL,
    [idalmacen_origen] [int] NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idinterface] [int] NULL,
    [idlocal_destino] [int] NULL,
    [idlocal_origen] [int] NULL,
    [idpersona] [int] NULL,
    [idpersona_cliente] [int] NULL,
    [idproveedor] [int] NULL,
    [idproyecto] [int] NULL,
    [idrequerimiento] [int] NULL,
    [idtipo_reposicion] [int] NULL,
    [idtipo_transferencia] [int] NULL,
    [nombre_solicitante] [varchar](100) NULL,
    [numero_documento] [int] NULL,
    [numero_serie] [int] NULL,
    [obs] [varchar](200) NULL,
    [obs_aprobado] [varchar](200) NULL,
    [obs_recepcionado] [varchar](200) NULL,
    [obs_rechazado] [varchar](200) NULL,
    [obs_reenviado] [varchar](200) NULL,
    [tipo_persona] [int] NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[requerimiento_kardex_detalle] (
    [cantidad] [decimal](18, 4) NULL,
    [cantidad_atendida] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idmaquinaria] [int] NULL,
    [idrequerimiento] [int] NULL,
    [partida] [varchar](20) NULL
)
CREATE TABLE [dbo].[saldos_iniciales] (
    [anio] [int] NULL,
    [cantidad] [decimal](18, 4) NULL,
    [codigo_almacen] [varchar](20) NULL,
    [codigo_empresa] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_producto] [varchar](20) NULL,
    [costo_me] [decimal](18, 4) NULL,
    [costo_mn] [decimal](18, 4) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [fecha_inicial] [datetime] NULL,
    [flag_automatico] [char](1) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [precio_me] [decimal](18, 4) NULL,
    [precio_mn] [decimal](18, 4) NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL,
    [fecha] [datetime] NULL,
    [codigo_guia_almacen] [int] NULL
)
CREATE TABLE [dbo].[separacion_cabecera] (
    [codigo_estado] [char](2) NULL,
    [fecha_actualiza] [datetime] NULL,
    [fecha_creacion] [datetime] NULL,
    [fecha_emision] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [idauditoria] [int] NULL,
    [idorden] [int] NULL,
    [idpedido] [int] NULL,
    [idseparacion] [int] NOT NULL,
    [idseparacion_tipo] [int] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [numero_orden] [int] NULL,
    [usuario_actualiza] [varchar](50) NULL,
    [usuario_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[separacion_detalle] (
    [idseparacion] [int] NOT NULL,
    [idsecuencia] [int] NOT NULL,
    [codigo_producto] [varchar](20) NULL,
    [producto] [varchar](200) NULL,
    [cantidad] [decimal](12, 2) NULL,
    [idorden] [int] NULL
)
CREATE TABLE [dbo].[separaciones_cabecera] (
    [codigo_estado] [char](2) NULL,
    [fecha] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [idalmacen] [int] NULL,
    [idauditoria] [int] NULL,
    [idempresa] [int] NULL,
    [idseparacion] [int] NULL,
    [responsable] [varchar](100) NULL
)
CREATE TABLE [dbo].[separaciones_despacho] (
    [cantidad_despacho] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idkardex] [int] NULL,
    [idseparacion] [int] NULL
)
CREATE TABLE [dbo].[separaciones_detalle] (
    [cantidad] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idseparacion] [int] NULL
)
CREATE TABLE [dbo].[separaciones_devolucion] (
    [cantidad_devuelta] [decimal](18, 4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idseparacion] [int] NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL
)
CREATE TABLE [dbo].[vtex_almacenes_whitelabels] (
    [almacenes_vtex] [varchar](100) NULL,
    [codigo_marca] [int] NULL,
    [idalmacen] [int] NULL,
    [nombre_wl_vtex] [varchar](100) NULL
)
CREATE TABLE [dbo].[vw_stockalafecha] (
    [codigo_producto] [varchar](20) NULL,
    [idalmacen] [int] NULL,
    [idempresa] [int] NULL,
    [stock_fecha] [datetime] NULL
)
GO

-- Sales documents and POS, async sales queue, schema upgrade (EntityMapper
-- Tabla_Add_*/Campo_Add_*), spreadsheet import (DAO classes D..H: DocumentoVentaDAO, DocumentoVentaAsincronoDAO,
-- Documento_Caja_DAO, EntityMapper, Excel_DAO, Familia*_DAO, Firmas_DAO, Foto_Produccion_DAO, General_DAO, Gift_*, ...)
CREATE TABLE [dbo].[CABECERA_DOCUMENTO_CAJA_HISTORIAL] (
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL,
    [HISTORIAL] [int] NOT NULL,
    [CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL,
    [FECHA] [datetime] NULL,
    [CODIGO_DOCUMENTO] [CODIGO3] NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [TIPO_AUXILIAR] [CODIGO2] NULL,
    [CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,
    [DESCRIPCION_AUXILIAR] [varchar](120) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [PORCENTAJE_IMPUESTO] [decimal](6,2) NULL,
    [IMPORTE_SUBTOTAL] [decimal](12,2) NULL,
    [IMPORTE_IMPUESTO] [decimal](12,2) NULL,
    [IMPORTE_DESCUENTO] [decimal](12,2) NULL,
    [IMPORTE_TOTAL] [decimal](12,2) NULL,
    [IMPORTE_ACUENTA] [decimal](12,2) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [CODIGO_BANCO] [CODIGO3] NULL,
    [CUENTA_BANCO] [CODIGO3] NULL,
    [CODIGO_CAJERO_VENTA] [int] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [TIPO_CAMBIO] [decimal](8,3) NULL,
    [PORCENTAJE_DESCUENTO] [decimal](6,2) NULL,
    [MOTIVO_ANULACION] [varchar](100) NULL,
    [CODIGO_DOCUMENTO_REF] [char](3) NULL,
    [DOCUMENTO_REF] [varchar](30) NULL,
    [FLAG_OTROLOCAL] [char](1) NULL,
    [FLAG_DOCMANUAL] [char](1) NULL,
    [TOTAL_AFECTO] [decimal](18,2) NULL,
    [TOTAL_INAFECTO] [decimal](18,2) NULL,
    [CODIGO_GIFT] [int] NULL,
    [FLAG_ADELANTO] [char](1) NULL,
    [IMPORTE_INAFECTO] [decimal](18,2) NULL,
    [IMPORTE_AFECTO] [decimal](18,2) NULL,
    [CODIGO_VENDEDOR_CAJA] [int] NULL,
    [FLAG_VENTA_PERSONAL] [char](1) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [DOCUMENTO_VENTA_GIFT] [int] NULL,
    [DOCUMENTO_APLICACION_GIFT] [int] NULL,
    [NUMERO_GIFT_REFERENCIA] [varchar](20) NULL,
    [IDENTIDAD_AUXILIAR] [varchar](30) NULL,
    [CODIGO_TRANSACCION] [int] NULL,
    [IGV_ADELANTADO] [decimal](12,2) NULL,
    [FLAG_DELIVERY] [char](1) NULL,
    [CODIGO_TRANSACCION_REF] [int] NULL,
    [FLAG_MODIFICADO] [char](1) NULL,
    [FLAG_REIMPRESO] [char](1) NULL,
    [FLAG_ANULADO] [char](1) NULL,
    [FLAG_ELIMINADO] [char](1) NULL
)
CREATE TABLE [dbo].[ENCUESTA] (
    [idencuesta] [int] NULL,
    [idempresa] [int] NULL,
    [idsucursal] [int] NULL,
    [estado] [varchar](100) NULL
)
CREATE TABLE [dbo].[ENCUESTA_RESPUESTA] (
    [idencuesta] [int] NULL,
    [idpregunta] [int] NULL,
    [idpersona] [int] NULL,
    [respuesta] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [idtransaccion] [int] NULL
)
CREATE TABLE [dbo].[EXPORT_DATA_USUARIOS_VERSIONES] (
    [iptienda] [varchar](100) NULL
)
CREATE TABLE [dbo].[FAMILIA_CATEGORIAS_PLAN_CONTABLE] (
    [IDCATEGORIA] [int] NULL,
    [IDPLANCONTABLE] [int] NULL,
    [CUENTA_VENTA] [varchar](30) NULL,
    [CUENTA_COMPRA] [varchar](30) NULL,
    [CUENTA_ACTIVO] [varchar](30) NULL,
    [cuenta_gasto] [varchar](10) NULL,
    [cuenta_costo] [varchar](10) NULL
)
CREATE TABLE [dbo].[FAMILIA_CATEGORIAS_SUNAT] (
    [secuencia_categoria] [int] NULL,
    [codigo_categoria] [char](2) NULL,
    [categoria] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [categoria_sunat] [varchar](100) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[FAMILIA_LINEAS_PLANCONTABLE] (
    [cuenta_gasto] [varchar](10) NULL,
    [cuenta_venta] [varchar](10) NULL,
    [cuenta_compra] [varchar](10) NULL,
    [cuenta_activo] [varchar](10) NULL,
    [cuenta_costo] [varchar](10) NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [idplancontable] [int] NULL
)
CREATE TABLE [dbo].[FAMILIA_SEGMENTO_SUNAT] (
    [idsegmento_sunat] [int] NULL,
    [segmento_sunat] [varchar](100) NULL,
    [secuencia_segmento] [int] NULL,
    [usuario_comprador] [varchar](30) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [codigo_segmento] [varchar](20) NULL
)
CREATE TABLE [dbo].[FAMILIA_SUBLINEAS_PLANCONTABLE] (
    [cuenta_gasto] [varchar](10) NULL,
    [cuenta_venta] [varchar](10) NULL,
    [cuenta_compra] [varchar](10) NULL,
    [cuenta_activo] [varchar](10) NULL,
    [cuenta_costo] [varchar](10) NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [idsublinea] [int] NULL,
    [idplancontable] [int] NULL
)
CREATE TABLE [dbo].[FASE_RESPONSABLE] (
    [idresponsable] [int] NULL,
    [responsable] [varchar](30) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[FIRMAS_IMAGENES] (
    [idfirma] [int] IDENTITY(1,1) NOT NULL,
    [idempresa] [int] NULL,
    [codigo_usuario] [varchar](30) NULL,
    [imagen] [varbinary](max) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[HDocumento] (
    [iddocumento] [int] NULL,
    [cfechaemision] [varchar](100) NULL,
    [vcfirmadigital] [varchar](100) NULL,
    [vcfr_sig] [varchar](100) NULL,
    [vcrazonsocialemisor] [varchar](100) NULL,
    [vcnombrecomercialemisor] [varchar](100) NULL,
    [crucemisor] [varchar](100) NULL,
    [ctipodocumentoemisor] [varchar](100) NULL,
    [cnumerodocumento] [varchar](100) NULL,
    [ccodigotiponota] [varchar](100) NULL,
    [vcrucadquiriente] [varchar](100) NULL,
    [ctipodocumentoadquiriente] [varchar](100) NULL,
    [vcrazonsocialadquiriente] [varchar](100) NULL,
    [vcmotivosustento] [varchar](100) NULL,
    [ccodigotipomontogravado] [varchar](100) NULL,
    [vcmontogravado] [varchar](100) NULL,
    [ccodigotipomontoinafecto] [varchar](100) NULL,
    [vcmontoinafecto] [varchar](100) NULL,
    [ccodigotipomontoexonerado] [varchar](100) NULL,
    [vcmontoexonerado] [varchar](100) NULL,
    [ccodigotipomontogratuito] [varchar](100) NULL,
    [vcmontogratuito] [varchar](100) NULL,
    [vcimportetotal] [varchar](100) NULL,
    [vcserienumerodocumentomodifica] [varchar](100) NULL,
    [vctipodocumentomodifica] [varchar](100) NULL,
    [ctipomoneda] [varchar](100) NULL,
    [cversionubl] [varchar](100) NULL,
    [cversionestructuradocumento] [varchar](100) NULL,
    [cestado] [varchar](100) NULL,
    [dtfechacreacion] [datetime] NULL,
    [dtfechaproceso] [datetime] NULL,
    [dtfechaenvioemail] [datetime] NULL,
    [vcnomarchivo] [varchar](100) NULL,
    [vcdireccionadquiriente] [varchar](100) NULL,
    [vcotroscargos] [varchar](100) NULL,
    [ccodigotipomontodescuento] [varchar](100) NULL,
    [vcmontodescuento] [varchar](100) NULL,
    [cubigeo] [varchar](100) NULL,
    [cresumen] [varchar](100) NULL,
    [canulado] [varchar](100) NULL,
    [ntipcam] [decimal](18, 4) NULL,
    [impuesto_residuo] [decimal](18, 4) NULL,
    [importe_icbper] [decimal](12,2) NULL,
    [porc_impuesto] [decimal](6,3) NULL,
    [vcordencompra] [varchar](100) NULL,
    [archivozip] [varbinary](max) NULL,
    [archivoxml] [varbinary](max) NULL,
    [archivopdf] [varbinary](max) NULL,
    [ccodigoresultado] [varchar](100) NULL,
    [cticketsunat] [varchar](100) NULL
)
CREATE TABLE [dbo].[IPTIENDAS] (
    [idsucursal] [int] NULL,
    [marca] [varchar](50) NULL,
    [iptienda] [varchar](100) NULL,
    [tienda] [varchar](100) NULL,
    [proceso] [varchar](100) NULL
)
CREATE TABLE [dbo].[LOG_TXT_CABECERA] (
    [tipo] [char](1) NULL,
    [file_name] [varchar](100) NULL,
    [fecha_recepcion_torberio] [datetime] NULL,
    [flag_procesado] [char](1) NULL,
    [idkardex] [int] NULL,
    [fecha_descarga] [datetime] NULL,
    [idtxt] [int] NULL,
    [flag_cola] [char](1) NULL
)
CREATE TABLE [dbo].[MOTIVO_DOCUMENTO_MANUAL] (
    [idmotivo_manual] [int] NULL,
    [motivo_manual] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_DISENO_PROVEEDOR] (
    [idpersona] [int] NULL,
    [idauditoria] [int] NULL,
    [diseno] [TEXTO_50] NULL,
    [codigo] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_empresa] [CODIGO2] NULL
)
CREATE TABLE [dbo].[M_HORARIOS] (
    [codigo_horario] [varchar](20) NULL,
    [lunact] [bit] NULL,
    [luning] [datetime] NULL,
    [lunsal] [datetime] NULL,
    [maract] [bit] NULL,
    [maring] [datetime] NULL,
    [marsal] [datetime] NULL,
    [mieact] [bit] NULL,
    [mieing] [datetime] NULL,
    [miesal] [datetime] NULL,
    [jueact] [bit] NULL,
    [jueing] [datetime] NULL,
    [juesal] [datetime] NULL,
    [vieact] [bit] NULL,
    [vieing] [datetime] NULL,
    [viesal] [datetime] NULL,
    [sabact] [bit] NULL,
    [sabing] [datetime] NULL,
    [sabsal] [datetime] NULL,
    [domact] [bit] NULL,
    [doming] [datetime] NULL,
    [domsal] [datetime] NULL,
    [horario] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [lunract] [bit] NULL,
    [lunring] [datetime] NULL,
    [lunrsal] [datetime] NULL,
    [marract] [bit] NULL,
    [marring] [datetime] NULL,
    [marrsal] [datetime] NULL,
    [mieract] [bit] NULL,
    [miering] [datetime] NULL,
    [miersal] [datetime] NULL,
    [jueract] [bit] NULL,
    [juering] [datetime] NULL,
    [juersal] [datetime] NULL,
    [vieract] [bit] NULL,
    [viering] [datetime] NULL,
    [viersal] [datetime] NULL,
    [sabract] [bit] NULL,
    [sabring] [datetime] NULL,
    [sabrsal] [datetime] NULL,
    [domract] [bit] NULL,
    [domring] [datetime] NULL,
    [domrsal] [datetime] NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_actualiza] [datetime] NULL,
    [usuario_actualiza] [USUARIO] NULL,
    [maquina_actualiza] [MAQUINA] NULL,
    [fechamod] [datetime] NULL,
    [fecha_ini] [datetime] NULL,
    [fecha_fin] [datetime] NULL,
    [dia] [int] NULL
)
CREATE TABLE [dbo].[M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA] (
    [idpersona] [int] NULL,
    [idcaracteristica] [int] NULL,
    [idcaracteristica_item] [int] NULL
)
CREATE TABLE [dbo].[M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA] (
    [idpersona] [int] NULL,
    [codigo_marca] [int] NULL,
    [porc_descuento] [PORCENTAJE] NULL
)
CREATE TABLE [dbo].[M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA] (
    [idpersona] [int] NULL,
    [codigo_marca] [int] NULL,
    [idcategoria] [int] NULL,
    [porc_descuento] [PORCENTAJE] NULL
)
CREATE TABLE [dbo].[M_PERSONAS_TRABAJADOR_DIVISION] (
    [iddivision] [int] NULL,
    [division] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_PERSONAS_TRABAJADOR_GERENCIA] (
    [idgerencia] [int] NULL,
    [gerencia] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_SUCURSALES_TIPO] (
    [idtipo_sucursal] [int] NULL,
    [tipo_sucursal] [varchar](100) NULL,
    [flag_predomina_zona] [char](1) NULL
)
CREATE TABLE [dbo].[PRODUCCION_OD_FASES_MOVIMIENTO] (
    [fecha] [datetime] NULL,
    [idod] [int] NULL,
    [idfase] [int] NULL,
    [idfase_anterior] [int] NULL,
    [obs] [text] NULL,
    [iditem] [int] NULL
)
CREATE TABLE [dbo].[ProduccionFases] (
    [idfase] [int] NULL,
    [fase] [varchar](100) NULL,
    [flag_desarrollo] [char](1) NULL,
    [flag_produccion] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [orden] [int] NULL,
    [reproceso] [varchar](100) NULL
)
CREATE TABLE [dbo].[Produccionfasesresponsables] (
    [idfase] [int] NULL,
    [idresponsable] [int] NULL
)
CREATE TABLE [dbo].[SYS_PARAMETRO_NET] (
    [dato] [varchar](100) NULL,
    [parametro] [varchar](100) NULL
)
CREATE TABLE [dbo].[VW_IPTIENDAS_ESTADOS] (
    [estado] [varchar](100) NULL
)
CREATE TABLE [dbo].[VW_RPT_TIENDAS] (
    [TIENDA] [varchar](100) NULL
)
CREATE TABLE [dbo].[cabecera_despacho] (
    [idempresa] [int] NULL,
    [idauditoria] [int] NULL,
    [codigo_despacho] [int] NULL,
    [fecha] [datetime] NULL,
    [glosa] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_empresa] [CODIGO2] NULL
)
CREATE TABLE [dbo].[cabecera_documento_separacion] (
    [IDAUDITORIA] [int] NULL,
    [codigo_movimiento_sep] [int] NULL,
    [fecha] [datetime] NULL,
    [codigo_documento] [char](3) NULL,
    [fecha_recojo] [datetime] NULL,
    [codigo_estado] [char](2) NULL,
    [importe_total] [decimal](12,2) NULL,
    [importe_separacion] [decimal](18, 4) NULL,
    [fecha_creacion] [datetime] NULL,
    [documento] [varchar](30) NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [tipo_auxiliar] [CODIGO2] NULL,
    [codigo_auxiliar] [NUMERO_ENTERO] NULL,
    [codigo_moneda] [CODIGO2] NULL,
    [descripcion_auxiliar] [varchar](120) NULL,
    [porcentaje_impuesto] [decimal](6,2) NULL,
    [importe_subtotal] [decimal](12,2) NULL,
    [importe_impuesto] [decimal](12,2) NULL,
    [importe_descuento] [decimal](18,2) NULL,
    [codigo_cajero_venta] [int] NULL,
    [codigo_banco] [char](3) NULL,
    [cuenta_banco] [char](3) NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [porcentaje_descuento] [decimal](6,2) NULL,
    [codigo_almacen] [char](2) NULL,
    [motivo_anulacion] [varchar](100) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [usuario_actualizacion] [varchar](15) NULL,
    [maquina_actualizacion] [varchar](15) NULL
)
CREATE TABLE [dbo].[detalle_despacho] (
    [IDEMPRESA] [int] NULL,
    [GLOSA_DETALLE] [varchar](250) NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_despacho] [int] NULL,
    [secuencia] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [cantidad] [decimal](18,4) NULL,
    [tienda] [varchar](100) NULL
)
CREATE TABLE [dbo].[detalle_documento_separacion] (
    [cantidad] [decimal](18,4) NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_movimiento_sep] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [precio_unitario] [decimal](12,4) NULL,
    [cantidad_regalo] [decimal](12,2) NULL,
    [importe_total] [decimal](12,2) NULL,
    [codigo_detalle] [int] NULL,
    [porcentaje_descuento] [decimal](6,2) NULL,
    [importe_subtotal] [decimal](12,2) NULL,
    [importe_impuesto] [decimal](12,2) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [precio_unitario_real] [decimal](12,4) NULL,
    [porc_descuento_real] [decimal](5,2) NULL,
    [glosa_descuento] [varchar](100) NULL,
    [codigo_vendedor] [int] NULL
)
CREATE TABLE [dbo].[detalle_provision] (
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [ICE_SOLES] [decimal](18,4) NULL,
    [ICE_DOLARES] [decimal](18,4) NULL,
    [IDANEXO] [int] NULL,
    [REDONDEO_SOLES] [decimal](12,2) NULL,
    [REDONDEO_DOLARES] [decimal](12,2) NULL,
    [CODIGO_PROYECTO] [int] NULL,
    [PARTIDA] [varchar](30) NULL,
    [CODIGO_CONCEPTO] [int] NULL,
    [CODIGO_DOCUMENTO] [char](3) NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [ADELANTO] [char](1) NULL,
    [TRANSFERENCIA] [char](1) NULL,
    [CODIGO_BANCO_REF] [char](3) NULL,
    [CUENTA_BANCO_REF] [char](3) NULL,
    [idprovision] [int] NULL,
    [secuencia] [int] NULL,
    [dh] [char](1) NULL,
    [glosa] [varchar](100) NULL,
    [porcentaje_descuento] [decimal](6,2) NULL,
    [cantidad] [decimal](18,4) NULL,
    [pu_soles] [decimal](18,4) NULL,
    [pu_dolares] [decimal](18,4) NULL,
    [importe_soles] [decimal](12,3) NULL,
    [importe_dolares] [decimal](12,3) NULL,
    [no_afecto_soles] [decimal](12,2) NULL,
    [no_afecto_dolares] [decimal](12,2) NULL,
    [descuento_soles] [decimal](12,2) NULL,
    [descuento_dolares] [decimal](12,2) NULL,
    [flete_soles] [decimal](14,3) NULL,
    [flete_dolares] [decimal](14,3) NULL,
    [afecto_sencico] [char](1) NULL,
    [inafecto_igv] [char](1) NULL,
    [es_descuento] [char](1) NULL,
    [centro_costo] [varchar](20) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [tipo_calculo] [char](1) NULL,
    [detalle_impuesto] [decimal](18,2) NULL,
    [detalle_total] [decimal](18,2) NULL,
    [cuenta] [varchar](20) NULL,
    [analitico_contable] [varchar](20) NULL,
    [codigo] [int] NULL,
    [tipo] [char](1) NULL
)
CREATE TABLE [dbo].[detalle_voucher] (
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [CODIGO_CONCEPTO] [int] NULL,
    [PARTIDA] [varchar](30) NULL,
    [IDPROYECTO] [int] NULL,
    [IDANEXO] [int] NULL,
    [dh] [char](1) NULL,
    [idvoucher] [int] NULL,
    [cuenta] [varchar](20) NULL,
    [documento] [varchar](30) NULL,
    [glosa] [varchar](100) NULL,
    [importe_soles] [decimal](12,3) NULL,
    [importe_dolares] [decimal](12,3) NULL,
    [centro_costo] [varchar](20) NULL,
    [codigo_documento] [char](3) NULL,
    [analitico] [varchar](30) NULL,
    [secuencia] [int] NULL,
    [secuencia_origen] [int] NULL,
    [fecha] [datetime] NULL,
    [fecha_vencimiento] [datetime] NULL,
    [flag_inafecto] [char](1) NULL,
    [flag_afecto] [char](1) NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [codigo_moneda] [CODIGO2] NULL,
    [moneda] [char](1) NULL,
    [costeado] [varchar](100) NULL,
    [es_pago] [varchar](100) NULL,
    [es_retencion] [varchar](100) NULL,
    [autocompletar] [varchar](100) NULL,
    [flag_documento_anulado] [char](1) NULL,
    [area_trabajo] [int] NULL,
    [area_trabajo_gasto_aprobacion] [int] NULL,
    [codigo_usuario_gasto_aprobacion] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[distribucion_liquidacion] (
    [idvendedor] [int] NULL,
    [idliquidacion] [int] NULL,
    [fecha_inicio] [datetime] NULL,
    [flag_cerrado] [char](1) NULL
)
CREATE TABLE [dbo].[DOCUMENTOS_RECEPCION_CABECERA] (
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [CODIGO_RECEPCION] [int] NOT NULL,
    [TIPO_AUXILIAR] [varchar](20) NULL,
    [CODIGO_AUXILIAR] [varchar](20) NULL,
    [CODIGO_DOCUMENTO] [CODIGO3] NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_VENCIMIENTO] [datetime] NULL,
    [FECHA_RECEPCION] [datetime] NULL,
    [FECHA_CANCELACION] [datetime] NULL,
    [FECHA_PROGRAMACION] [datetime] NULL,
    [GLOSA] [varchar](100) NULL,
    [TIPO_CAMBIO] [decimal](6,4) NULL,
    [CODIGO_DOCUMENTO_REF] [char](3) NULL,
    [NUMERO_DOCUMENTO_REF] [varchar](20) NULL,
    [MOTIVO_ANULACION] [char](2) NULL,
    [FECHA_ANULACION] [datetime] NULL,
    [TIENE_DETRACCION] [char](1) NULL,
    [PORCENTAJE_DETRACCION] [decimal](6,3) NULL,
    [DETRACCION_SOLES] [decimal](12,2) NULL,
    [DETRACCION_DOLARES] [decimal](12,2) NULL,
    [COMPROBANTE_DETRACCION] [varchar](30) NULL,
    [TIPO_CAMBIO_DETRACCION] [decimal](6,3) NULL,
    [VALOR_VENTA_SOLES] [decimal](12,2) NULL,
    [VALOR_VENTA_DOLARES] [decimal](12,2) NULL,
    [IMP_RENTA_SOLES] [decimal](12,2) NULL,
    [IMP_RENTA_DOLARES] [decimal](12,2) NULL,
    [PORCENTAJE_IGV] [decimal](7,4) NULL,
    [PORCENTAJE_DESCUENTO] [decimal](7,4) NULL,
    [PORCENTAJE_GASTO_FINANCIERO] [decimal](7,4) NULL,
    [IGV_SOLES] [decimal](12,2) NULL,
    [IGV_DOLARES] [decimal](12,2) NULL,
    [RETENCION_IGV_SOLES] [decimal](12,2) NULL,
    [RETENCION_IGV_DOLARES] [decimal](12,2) NULL,
    [DESCUENTO_SOLES] [decimal](12,2) NULL,
    [DESCUENTO_DOLARES] [decimal](12,2) NULL,
    [NO_AFECTO_SOLES] [decimal](12,2) NULL,
    [NO_AFECTO_DOLARES] [decimal](12,2) NULL,
    [SENCICO_SOLES] [decimal](12,2) NULL,
    [SENCICO_DOLARES] [decimal](12,2) NULL,
    [PORCENTAJE_FONDO_GARANTIA] [decimal](6,2) NULL,
    [FONDO_GARANTIA_SOLES] [decimal](12,2) NULL,
    [FONDO_GARANTIA_DOLARES] [decimal](12,2) NULL,
    [TOTAL_SOLES] [decimal](12,2) NULL,
    [TOTAL_DOLARES] [decimal](12,2) NULL,
    [IMPORTE_GASTO_FINANCIERO_SOLES] [decimal](12,2) NULL,
    [IMPORTE_GASTO_FINANCIERO_DOLARES] [decimal](12,2) NULL,
    [A_CUENTA_SOLES] [decimal](12,2) NULL,
    [A_CUENTA_DOLARES] [decimal](12,2) NULL,
    [A_CUENTAA] [decimal](12,2) NULL,
    [IMPRESO] [char](1) NULL,
    [APLICAR_RETENCION] [char](1) NULL,
    [CALCULO_MANUAL] [char](1) NULL,
    [OBSERVACION] [varchar](255) NULL,
    [FLAG_CANCELADO] [char](1) NULL,
    [FLAG_PROGRAMADO] [char](1) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IDPROYECTO] [int] NULL,
    [CODIGO_FORPAG] [CODIGO3] NULL,
    [TOTAL_A] [decimal](12,2) NULL,
    [FLAG_ANULADO] [FLAG] NULL,
    [FLAG_PROCESADO] [FLAG] NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [PARTIDA] [varchar](30) NULL,
    [PORC_RENTA] [decimal](6,2) NULL,
    [FLAG_FONDO_GARANTIA] [char](1) NULL,
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDPROVISION] [int] NULL,
    [CODIGO_DETRACCION] [varchar](20) NULL,
    [CENTRO_COSTO] [char](6) NULL,
    [CODIGO_PROGRAMACION] [int] NULL,
    [FLAG_RECHAZADO] [char](1) NULL,
    [OBS_RECHAZADO] [text] NULL,
    [OBS_PROCESADO] [text] NULL,
    [NETO_PAGAR_SOLES] [decimal](12,2) NULL,
    [NETO_PAGAR_DOLARES] [decimal](12,2) NULL,
    [OBS_REENVIADO] [text] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[DOCUMENTOS_RECEPCION_DETALLE] (
    [CODIGO_RECEPCION] [int] NOT NULL,
    [SECUENCIA] [int] NOT NULL,
    [DH] [char](1) NULL,
    [GLOSA] [varchar](255) NULL,
    [CODIGO_CONTRATO] [int] NULL,
    [NUMERO_VALORIZACION] [int] NULL,
    [UNIDAD_MEDIDA] [char](2) NULL,
    [TIPO_COMPRA_CONTABLE] [int] NULL,
    [PORCENTAJE_DESCUENTO] [decimal](6,3) NULL,
    [CANTIDAD] [decimal](12,3) NULL,
    [PU_SOLES] [decimal](18,4) NULL,
    [PU_DOLARES] [decimal](18,4) NULL,
    [IMPORTE_SOLES] [decimal](12,3) NULL,
    [IMPORTE_DOLARES] [decimal](12,3) NULL,
    [NO_AFECTO_SOLES] [decimal](12,2) NULL,
    [NO_AFECTO_DOLARES] [decimal](12,2) NULL,
    [DESCUENTO_SOLES] [decimal](12,2) NULL,
    [DESCUENTO_DOLARES] [decimal](12,2) NULL,
    [FLETE_SOLES] [decimal](14,3) NULL,
    [FLETE_DOLARES] [decimal](14,3) NULL,
    [AFECTO_SENCICO] [char](1) NULL,
    [INAFECTO_IGV] [char](1) NULL,
    [ES_DESCUENTO] [char](1) NULL,
    [CENTRO_COSTO] [char](6) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [TIPO_CALCULO] [char](1) NULL,
    [DETALLE_IMPUESTO] [decimal](18,2) NULL,
    [DETALLE_TOTAL] [decimal](18,2) NULL,
    [CODIGO_CONCEPTO] [int] NULL,
    [PARTIDA] [varchar](30) NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[DOCUMENTOS_RECEPCION_PROGRAMACION] (
    [CODIGO_PROGRAMACION] [int] NOT NULL,
    [FECHA_PAGO] [datetime] NULL,
    [FECHA_ENTREGA] [datetime] NULL,
    [IDPROYECTO] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [FLAG_APROBADO] [FLAG] NULL,
    [USUARIO_APROBADO] [varchar](30) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [IDAUDITORIA] [int] NULL,
    [SECUENCIA_PROYECTO] [int] NULL,
    [NUMERACION_PROYECTO] [varchar](30) NULL,
    [GLOSA] [text] NULL,
    [OBS_APROBADO] [text] NULL
)
CREATE TABLE [dbo].[erp_programas] (
    [idprograma] [int] NOT NULL,
    [codigo] [int] NULL,
    [idmodulo] [tinyint] NULL,
    [programa] [varchar](50) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[familia_clase_sunat] (
    [idfamilia_sunat] [int] NULL,
    [idclase_sunat] [int] NULL,
    [clase_sunat] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [secuencia_clase] [int] NULL,
    [idsegmento_sunat] [int] NULL
)
CREATE TABLE [dbo].[familia_familia_SUNAT] (
    [familia_sunat] [varchar](100) NULL,
    [idfamilia_sunat] [int] NULL,
    [idsegmento_sunat] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [secuencia_familia] [int] NULL
)
CREATE TABLE [dbo].[FAMILIA_GRUPOS] (
    [IDGRUPO] [int] NOT NULL,
    [GRUPO] [varchar](100) NULL,
    [ABREVIADO] [varchar](30) NULL,
    [IDCATEGORIA] [int] NULL,
    [IDLINEA] [int] NULL,
    [IDSUBLINEA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [USUARIO_COMPRADOR] [varchar](30) NULL,
    [SECUENCIA_GRUPO] [int] NULL,
    [iditem] [int] NULL
)
CREATE TABLE [dbo].[familia_segmento] (
    [idsegmento] [int] NULL
)
CREATE TABLE [dbo].[FINANCIAMIENTO_CABECERA] (
    [IDFINANCIAMIENTO] [int] NOT NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [FECHA] [datetime] NULL,
    [IDPERSONA] [int] NULL,
    [GLOSA] [varchar](150) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [TIPO_CAMBIO] [decimal](12,5) NULL,
    [IDVOUCHER] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDPROYECTO] [int] NULL,
    [TOTAL] [decimal](18,2) NULL,
    [RETENCION] [decimal](18,2) NULL,
    [FLAG_RETENCION] [char](1) NULL
)
CREATE TABLE [dbo].[FINANCIAMIENTO_CUOTAS] (
    [IDFINANCIAMIENTO] [int] NOT NULL,
    [CUOTA] [int] NOT NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_VENCE] [datetime] NULL,
    [DOCUMENTO] [varchar](20) NULL,
    [IMPORTE] [decimal](12,2) NULL,
    [IDPROVISION] [int] NULL
)
CREATE TABLE [dbo].[FINANCIAMIENTO_DETALLE] (
    [IDFINANCIAMIENTO] [int] NOT NULL,
    [IDPROVISION] [int] NULL,
    [IDTRANSACCION] [int] NULL,
    [IMPORTE] [decimal](12,2) NULL,
    [TIPO_CAMBIO] [decimal](12,5) NULL,
    [SECUENCIA] [int] NOT NULL,
    [CODIGO_DOCUMENTO] [CODIGO3] NULL,
    [TOTAL_SOLES] [decimal](18,2) NULL,
    [TOTAL_DOLARES] [decimal](18,2) NULL,
    [RETENCION_SOLES] [decimal](18,2) NULL,
    [RETENCION_DOLARES] [decimal](18,2) NULL,
    [DH] [char](1) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [CUENTA] [varchar](20) NULL,
    [CENTRO_COSTO] [varchar](6) NULL,
    [GLOSA] [varchar](150) NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IDPERSONA] [int] NULL,
    [ANALITICO] [varchar](30) NULL,
    [TIPO_PERSONA] [int] NULL,
    [PARTIDA] [varchar](30) NULL,
    [CODIGO_CONCEPTO] [int] NULL,
    [NO_REGISTRADO] [char](1) NULL,
    [DTC] [decimal](18,2) NULL,
    [IDANEXO] [int] NULL
)
CREATE TABLE [dbo].[m_empresas] (
    [IDAUDITORIA] [int] NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [empresa] [varchar](100) NULL,
    [ruc] [varchar](15) NULL,
    [flag_default] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [direccion] [varchar](200) NULL,
    [telefono] [varchar](50) NULL,
    [cabecera_reporte] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_factor_importacion_proveedor] (
    [idpersona] [int] NULL,
    [idtipo_embarque] [int] NULL,
    [idpuerto] [int] NULL,
    [factor] [decimal](18,4) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [chico] [varchar](100) NULL,
    [grande] [varchar](100) NULL,
    [estandar] [varchar](100) NULL,
    [factorchico] [decimal](18, 4) NULL,
    [factorgrande] [decimal](18, 4) NULL,
    [factorestandar] [decimal](18, 4) NULL,
    [mayorigual] [int] NULL,
    [idfactor_importacion_proveedor] [int] NULL
)
CREATE TABLE [dbo].[M_FERIADOS] (
    [MES] [int] NOT NULL,
    [DIA] [int] NOT NULL,
    [FERIADO] [varchar](50) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[m_personas_descuentos_preferenciales] (
    [idpersona] [int] NULL,
    [porc_descuento] [PORCENTAJE] NULL,
    [flag_por_tienda] [char](1) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[m_unidad_medida] (
    [codigo_unimed] [CODIGO2] NULL,
    [abreviado] [varchar](30) NULL
)
CREATE TABLE [dbo].[movimiento_documento_voucher] (
    [fecha] [datetime] NULL,
    [idtransaccion] [int] NULL,
    [movimiento] [int] NULL,
    [idvoucher] [int] NULL
)
CREATE TABLE [dbo].[movimiento_provision] (
    [CODIGO_MONEDA] [char](2) NULL,
    [IDCOMPENSACION] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDLIQUIDACION] [int] NULL,
    [IDFINANCIAMIENTO] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [idprovision] [int] NULL,
    [movimiento] [int] NULL,
    [codigo_banco] [char](3) NULL,
    [cuenta_banco] [char](3) NULL,
    [secuencia] [int] NULL,
    [cheque] [int] NULL,
    [tipo_pago] [varchar](100) NULL,
    [fecha] [datetime] NULL,
    [importe] [decimal](12,2) NULL,
    [importe_soles] [decimal](12,3) NULL,
    [importe_dolares] [decimal](12,3) NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [flag_repuesto] [char](1) NULL,
    [a_cobrar] [varchar](100) NULL,
    [a_pagar] [varchar](100) NULL,
    [dtc] [decimal](12,2) NULL,
    [flag_contabilizado] [char](1) NULL,
    [aplico_retencion] [varchar](100) NULL,
    [moneda] [char](1) NULL,
    [idcredito] [int] NULL,
    [es_detraccion] [varchar](100) NULL,
    [flag_fondo_garantia] [char](1) NULL,
    [idprovision_ref] [int] NULL
)
CREATE TABLE [dbo].[personas_onomastico] (
    [codigo_estado] [char](2) NULL,
    [fecha] [datetime] NULL,
    [idpersona] [int] NULL,
    [codigo_marca] [int] NULL,
    [idtransaccion] [int] NULL
)
CREATE TABLE [dbo].[produccion_fotos] (
    [image] [varbinary](max) NULL,
    [idauditoria] [int] NULL,
    [idfoto] [int] NULL
)
CREATE TABLE [dbo].[produccion_od] (
    [fecha_inicio_fase] [datetime] NULL,
    [idod] [int] NULL,
    [codigo] [int] NULL,
    [descripcion] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [idfase] [int] NULL,
    [idresponsable] [int] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [fecha_creacion] [datetime] NULL,
    [codigo_marca] [int] NULL,
    [codigo_auditor] [int] NULL,
    [idcoleccion] [int] NULL,
    [idpersona] [int] NULL,
    [unidades] [int] NULL,
    [codigo_tela] [varchar](20) NULL,
    [ancho_tela] [decimal](18, 4) NULL,
    [proveedor] [varchar](100) NULL,
    [proceso] [varchar](100) NULL,
    [empaque] [varchar](100) NULL,
    [composicion] [varchar](100) NULL,
    [codigo_patronista] [varchar](20) NULL,
    [idempresa] [int] NULL,
    [idfoto] [int] NULL,
    [dias_fase] [int] NULL
)
CREATE TABLE [dbo].[retencion_documento] (
    [idretencion] [int] NULL,
    [idtransaccion] [int] NULL,
    [idmovimiento] [int] NULL,
    [numero_establecimiento] [int] NULL,
    [punto_emision] [int] NULL,
    [numero_retencion] [int] NULL,
    [autorizacion] [varchar](30) NULL,
    [rubro] [varchar](100) NULL,
    [importe] [decimal](12,2) NULL,
    [porcentaje] [decimal](8,2) NULL
)
CREATE TABLE [dbo].[SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] (
    [CODIGO_DETRACCION] [varchar](20) NOT NULL,
    [DESCRIPCION] [varchar](100) NULL,
    [PORCENTAJE] [decimal](6,2) NULL,
    [FLAG_EDITAR_PORCENTAJE] [FLAG] NULL,
    [FLAG_EDITAR_IMPORTE] [FLAG] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [TOPE_DETRACCION] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[tmp_detalle_documento] (
    [idalmacen] [int] NULL,
    [idsucursal] [int] NULL,
    [glosa_reserva] [varchar](100) NULL,
    [hora_reserva] [datetime] NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [fecha_reserva] [datetime] NULL,
    [codigo_transaccion] [int] NULL,
    [secuencia] [int] NULL,
    [usuario] [varchar](80) NULL,
    [maquina] [varchar](80) NULL,
    [cantidad] [decimal](18,4) NULL,
    [precio_unitario] [decimal](12,4) NULL,
    [glosa_descuento] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_producto] [varchar](20) NULL,
    [porc_descuento] [PORCENTAJE] NULL,
    [importe_subtotal] [decimal](12,2) NULL,
    [importe_impuesto] [decimal](12,2) NULL,
    [importe_total] [decimal](12,2) NULL,
    [cantidad_regalo] [decimal](12,2) NULL,
    [precio_unitario_real] [decimal](12,4) NULL,
    [porc_descuento_real] [decimal](5,2) NULL,
    [sesion] [varchar](100) NULL,
    [costo_unitario] [decimal](18, 4) NULL,
    [costo_unitariod] [decimal](18, 4) NULL,
    [costo_movimiento] [decimal](12,4) NULL,
    [costo_movimientod] [decimal](12,4) NULL,
    [flag_consignacion] [char](1) NULL,
    [flag_dscto_preferencial] [char](1) NULL,
    [idliquidacion] [int] NULL,
    [descuento] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[vw_parametro_surtidos] (
    [categoria] [varchar](100) NULL,
    [idcategoria] [int] NULL,
    [linea] [varchar](100) NULL,
    [idlinea] [int] NULL,
    [marca] [varchar](50) NULL,
    [codigo_marca] [int] NULL,
    [iditem_temporada] [int] NULL,
    [local] [varchar](100) NULL,
    [idlocal] [int] NULL,
    [item] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_PERSONAS_LOCALES] (
    [IDPERSONA] [int] NULL,
    [IDLOCAL] [int] NULL,
    [DIRECCION] [varchar](200) NULL,
    [HORARIO_ENTREGA] [TEXTO_50] NULL,
    [OBS_ENTREGA] [varchar](100) NULL,
    [CODIGO] [varchar](20) NULL,
    [NOMBRE_LOCAL] [varchar](100) NULL,
    [IDALMACEN] [int] NULL,
    [idzona] [int] NULL,
    [ubigeo] [varchar](15) NULL,
    [secuencia] [int] NULL,
    [idagencia] [int] NULL,
    [observacion] [varchar](250) NULL,
    [FLAG_CONTROL_STOCK] [char](1) NULL
)
CREATE TABLE [dbo].[ddocumento] (
    [iddetalle] [int] NULL,
    [ctipodocumentoemisor] [varchar](100) NULL,
    [cnumerodocumento] [varchar](100) NULL,
    [cordenitem] [varchar](100) NULL,
    [vcdescripcionitem] [varchar](100) NULL,
    [cunidadmedida] [varchar](100) NULL,
    [vcvalorunitario] [decimal](18, 4) NULL,
    [vccantidaditem] [decimal](18, 4) NULL,
    [vcvalorventaunitariosigv] [decimal](18, 4) NULL,
    [ctipoprecio] [varchar](100) NULL,
    [vcvalorventaitemcigv] [decimal](18, 4) NULL,
    [vcmontotributolinea] [decimal](18, 4) NULL,
    [vcmontotributolinea2] [decimal](18, 4) NULL,
    [ccodigorazontributo] [varchar](100) NULL,
    [ccodigotributo] [varchar](100) NULL,
    [cnombretributo] [varchar](100) NULL,
    [ccodigotributointernacional] [varchar](100) NULL,
    [bindicadescuentoitem] [decimal](18, 4) NULL,
    [vcmontodescuentoitem] [decimal](18, 4) NULL,
    [ccodigotributo2] [varchar](100) NULL,
    [cnombretributo2] [varchar](100) NULL,
    [ccodigotributo3] [varchar](100) NULL,
    [cnombretributo3] [varchar](100) NULL,
    [ccodigotributointernacional2] [varchar](100) NULL,
    [vcmontotributo2] [decimal](18, 4) NULL,
    [ccodigotributointernacional3] [varchar](100) NULL,
    [vcmontotributo3] [decimal](18, 4) NULL,
    [iddocumento] [int] NULL,
    [importe_icbper] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] (
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL,
    [HISTORIAL] [int] NOT NULL,
    [SECUENCIA_MOVIMIENTO] [int] NOT NULL,
    [FECHA] [datetime] NULL,
    [TIPO_CAMBIO] [decimal](12,5) NULL,
    [CODIGO_FORMA_PAGOVENTA] [char](3) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IMPORTE_TOTAL] [decimal](12,2) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL,
    [FLAG_NC_OTRO_POS] [char](1) NULL,
    [DOCUMENTO_REF_OTRO_POS] [varchar](20) NULL,
    [CODIGO_VALE] [int] NULL,
    [codigo_devolucion] [int] NULL,
    [GIFT_CARD] [varchar](20) NULL,
    [FLAG_ENVIADO] [char](1) NULL,
    [CODIGO_GIFT] [int] NULL,
    [IMPORTE_DESCUENTO_PLANILLA] [decimal](12,2) NULL,
    [DNI] [varchar](15) NULL,
    [CUOTAS] [int] NULL,
    [NOMBRE_TRABAJADOR] [varchar](100) NULL,
    [GIFT_SALDO] [decimal](12,2) NULL,
    [NC_SALDO] [decimal](12,2) NULL,
    [CODIGO_TRANSACCION_REF] [int] NULL,
    [NC_DOCUMENTO] [varchar](20) NULL,
    [NC_FECHA] [datetime] NULL,
    [NC_ORIGEN] [varchar](80) NULL,
    [NC_PUNTO_EMISION] [int] NULL,
    [GIFT_FECHA] [datetime] NULL,
    [FLAG_ACTUALIZADO] [char](1) NULL,
    [TARJETA_CUOTAS] [int] NULL
)
CREATE TABLE [dbo].[m_punto_emision] (
    [idsucursal] [int] NULL,
    [punto_emision] [int] NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_punto_emision] [varchar](20) NULL
)
CREATE TABLE [dbo].[movimiento_documento_separacion] (
    [CODIGO_MOVIMIENTO_CAJA] [int] NULL,
    [CODIGO_DOCUMENTO] [char](3) NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_movimiento_sep] [int] NULL,
    [secuencia_movimiento] [int] NULL,
    [fecha] [datetime] NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [codigo_forma_pagoventa] [char](3) NULL,
    [codigo_moneda] [CODIGO2] NULL,
    [importe_total] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[DETALLE_KARDEX_FACTURACION] (
    [IDKARDEX] [int] NULL,
    [IDTRANSACCION] [int] NULL,
    [IDKARDEX_MOVIMIENTO] [int] IDENTITY(1,1) NOT NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [CANTIDAD] [decimal](18,8) NULL
)
CREATE TABLE [dbo].[LIBRO_CONTABLE_CIERRE_ANIO] (
    [CODIGO_LIBRO] [char](3) NOT NULL,
    [ANIO] [int] NOT NULL,
    [MES] [int] NOT NULL,
    [IDEMPRESA] [int] NOT NULL,
    [CERRADO] [char](1) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[encuesta_preguntas] (
    [idpregunta] [int] NULL,
    [idtipopregunta] [int] NULL,
    [pregunta] [varchar](100) NULL,
    [rango] [int] NULL,
    [valor1] [decimal](18, 4) NULL,
    [valor2] [decimal](18, 4) NULL,
    [listado] [varchar](100) NULL,
    [idencuesta] [int] NULL,
    [estado] [varchar](100) NULL
)
CREATE TABLE [dbo].[encuesta_tipo_pregunta] (
    [tipo] [char](1) NULL,
    [idtipopregunta] [int] NULL,
    [estado] [varchar](100) NULL
)
CREATE TABLE [dbo].[vw_ubigeo_geografico] (
    [departamento] [varchar](100) NULL,
    [provincia] [varchar](100) NULL,
    [distrito] [varchar](100) NULL,
    [codigo_ubigeo] [int] NULL
)
CREATE TABLE [dbo].[erp_programa_acceso] (
    [idprograma] [int] NOT NULL,
    [idacceso] [tinyint] NOT NULL
)
CREATE TABLE [dbo].[m_tipo_embarque] (
    [concepto] [varchar](100) NULL,
    [idtipo_embarque] [int] NULL,
    [abreviado] [varchar](30) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[m_puerto] (
    [concepto] [varchar](100) NULL,
    [idpuerto] [int] NULL,
    [abreviado] [varchar](30) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[M_MESAS] (
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_MESA] [int] NOT NULL,
    [MESA] [varchar](50) NULL,
    [ABREVIADO] [varchar](15) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
    [CODIGO_MOZO] [int] NULL
)
CREATE TABLE [dbo].[M_MOZOS] (
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_MOZO] [int] NOT NULL,
    [MOZO] [varchar](100) NULL,
    [DOCUMENTO_IDENTIDAD] [varchar](15) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL,
    [CODIGO_USUARIO] [varchar](15) NULL,
    [CLAVE] [varchar](15) NULL
)
CREATE TABLE [dbo].[CABECERA_PEDIDO_CAJA] (
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [CODIGO_PEDIDO_CAJA] [int] NULL,
    [FECHA] [datetime] NULL,
    [TIPO_AUXILIAR] [CODIGO2] NULL,
    [CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,
    [DESCRIPCION_AUXILIAR] [varchar](120) NULL,
    [IDENTIDAD_AUXILIAR] [varchar](30) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [PORCENTAJE_IMPUESTO] [decimal](6,2) NULL,
    [PORCENTAJE_DESCUENTO] [decimal](6,2) NULL,
    [IMPORTE_SUBTOTAL] [decimal](12,2) NULL,
    [IMPORTE_IMPUESTO] [decimal](12,2) NULL,
    [IMPORTE_DESCUENTO] [decimal](12,2) NULL,
    [IMPORTE_TOTAL] [decimal](12,2) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [CODIGO_MOZO] [int] NULL,
    [CODIGO_MESA] [int] NULL,
    [TIPO_CAMBIO] [decimal](8,3) NULL,
    [MOTIVO_ANULACION] [varchar](100) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [USUARIO_ACTUALIZACION] [varchar](15) NULL,
    [MAQUINA_ACTUALIZACION] [varchar](15) NULL,
    [CODIGO_MOVIMIENTO_CAJA] [int] NULL
)
CREATE TABLE [dbo].[log_txt_detalle] (
    [idtxt] [int] NULL
)
CREATE TABLE [dbo].[queue_estados] (
    [descripcion] [varchar](100) NULL,
    [estado] [varchar](100) NULL
)
CREATE TABLE [dbo].[M_TIPO_PRODUCTO] (
    [TIPO_PRODUCTO] [int] NOT NULL,
    [DESCRIPCION] [varchar](100) NULL,
    [FLAG_REQUIERE_PROVEEDOR] [char](1) NULL DEFAULT ('N'),
    [CODIGO_ESTADO] [char](2) NULL,
    [FLAG_PREDETERMINADO] [char](1) NULL DEFAULT ('N'),
    [ABREVIADO] [varchar](20) NULL,
    [IDAUDITORIA] [int] NULL,
    [flag_contable] [char](1) NULL,
    [codigo_tributario] [varchar](20) NULL
)
CREATE TABLE [dbo].[PLAN_CONTABLE_CABECERA] (
    [IDPLANCONTABLE] [int] NULL,
    [PLAN_CONTABLE] [varchar](100) NULL,
    [FLAG_DEFAULT] [FLAG] NULL
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_PROVEEDOR] (
    [IDPERSONA] [int] NULL,
    [IDPROFORMA] [int] NULL,
    [PROFORMA_PROVEEDOR] [varchar](20) NULL,
    [FECHA_ENVIO_PROFORMA] [datetime] NULL,
    [FECHA_RECEPCION_PROFORMA] [datetime] NULL,
    [CODIGO_FORPAG] [CODIGO3] NULL,
    [CONDICIONES_PAGO] [varchar](100) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [FLAG_PRECIOS_CON_IMPUESTOS] [FLAG] NULL,
    [PORC_IMPUESTO] [decimal](18,2) NULL,
    [IMPORTE_SUBTOTAL] [decimal](18,2) NULL,
    [IMPORTE_IMPUESTO] [decimal](18,2) NULL,
    [IMPORTE_TOTAL] [decimal](18,2) NULL,
    [IMPORTE_DESCUENTO] [decimal](18,2) NULL,
    [IMPORTE_INAFECTO] [decimal](18,2) NULL,
    [DOCUMENTO_REFERENCIA] [varchar](80) NULL,
    [GLOSA] [varchar](300) NULL
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_PROVEEDOR_DETALLE] (
    [IDPERSONA] [int] NULL,
    [IDPROFORMA] [int] NULL,
    [CANTIDAD] [decimal](18,4) NULL,
    [PRECIO_SIN_IMPUESTO] [decimal](18,8) NULL,
    [FLAG_APROBADO] [FLAG] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [FECHA_ENTREGA] [char](18) NULL,
    [PORC_IMPUESTO] [decimal](6,3) NULL,
    [IMPUESTO] [numeric](12,2) NULL,
    [PRECIO_CON_IMPUESTO] [decimal](18,8) NULL,
    [PORC_DESCUENTO] [PORCENTAJE] NULL,
    [FLAG_INAFECTO] [char](1) NULL,
    [CANTIDAD_APROBADA] [decimal](18,4) NULL,
    [OBS] [varchar](250) NULL,
    [idsolicitud] [int] NULL,
    [partida] [varchar](30) NULL
)
CREATE TABLE [dbo].[LIQUIDACIONES_CABECERA] (
    [IDLIQUIDACION] [int] NULL,
    [FECHA] [datetime] NULL,
    [GLOSA] [varchar](100) NULL,
    [IDEMPRESA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [TIPO_CAMBIO] [decimal](12,5) NULL,
    [IDVOUCHER] [int] NULL,
    [IDPROYECTO] [int] NULL,
    [IMPORTE] [decimal](12,2) NULL,
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL
)
CREATE TABLE [dbo].[LIQUIDACIONES_DETALLE] (
    [IDLIQUIDACION] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [DH] [char](1) NULL,
    [GLOSA] [varchar](120) NULL,
    [TIPO_CAMBIO] [decimal](12,5) NULL,
    [CODIGO_DOCUMENTO] [CODIGO3] NULL,
    [DOCUMENTO] [varchar](30) NULL,
    [NO_REGISTRADO] [char](1) NULL,
    [IMPORTE] [decimal](12,2) NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [LIQUIDACION_ITEM] [int] NULL,
    [CENTRO_COSTO] [varchar](20) NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [CUENTA_BANCO] [CODIGO3] NULL,
    [CHEQUE] [int] NULL,
    [ITEM] [int] NULL,
    [SECUENCIA] [int] NULL,
    [IDPROVISION] [int] NULL,
    [MOVIMIENTO] [int] NULL,
    [CUENTA] [varchar](20) NULL,
    [PARTIDA] [varchar](30) NULL,
    [CODIGO_CONCEPTO] [int] NULL,
    [ANALITICO_CONTABLE] [varchar](20) NULL,
    [DTC] [decimal](12,2) NULL,
    [INGRESO] [char](1) NULL,
    [IDANEXO] [int] NULL
)
CREATE TABLE [dbo].[DETALLE_PEDIDO_CAJA] (
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [CODIGO_PEDIDO_CAJA] [int] NULL,
    [CODIGO_DETALLE] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [CANTIDAD] [decimal](12,2) NULL,
    [PRECIO_UNITARIO] [decimal](12,3) NULL,
    [PORCENTAJE_DESCUENTO] [decimal](6,2) NULL,
    [IMPORTE_SUBTOTAL] [decimal](12,2) NULL,
    [IMPORTE_IMPUESTO] [decimal](12,2) NULL,
    [IMPORTE_TOTAL] [decimal](12,2) NULL,
    [PRECIO_UNITARIO_REAL] [PRECIO] NULL,
    [PORC_DESCUENTO_REAL] [NUMERO_DECIMAL] NULL,
    [GLOSA_DESCUENTO] [varchar](100) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_CREACION] [varchar](15) NULL,
    [MAQUINA_CREACION] [varchar](15) NULL,
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [USUARIO_ACTUALIZACION] [varchar](15) NULL,
    [MAQUINA_ACTUALIZACION] [varchar](15) NULL
)
CREATE TABLE [dbo].[PLAN_CONTABLE_TIPOANEXO] (
    [IDTIPOANEXO] [int] NOT NULL,
    [TIPOANEXO] [varchar](100) NULL,
    [ABREVIADO] [varchar](30) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[SYS_MENUS] (
    [IDMENU] [int] NOT NULL,
    [MENU] [varchar](100) NULL,
    [IDPADRE] [int] NULL,
    [FORMULARIO] [varchar](150) NULL,
    [ORDEN] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDPROGRAMA] [int] NULL,
    [IDPROYECTO] [int] NULL,
    [IDMODULO] [int] NULL,
    [FLAG_MENU] [char](1) NULL,
    [FLAG_OPERATIVO] [char](1) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[CHEQUES_RECIBIDOS] (
    [idcheque] [int] IDENTITY(1,1) NOT NULL,
    [idempresa] [int] NULL,
    [banco] [varchar](150) NULL,
    [importe] [decimal](12,2) NULL,
    [codigo_moneda] [char](2) NULL,
    [fecha_emision] [datetime] NULL,
    [fecha_pago] [datetime] NULL,
    [flag_diferido] [char](1) NULL,
    [idpersona] [int] NULL,
    [iddistribucion] [int] NULL,
    [idtransferencia] [int] NULL,
    [idvoucher] [int] NULL,
    [flag_transferido] [char](1) NULL,
    [codigo_banco] [char](3) NULL,
    [cuenta_banco] [char](3) NULL
)
CREATE TABLE [dbo].[INVENTARIOS_PARAMETROS] (
    [idparametro] [int] NULL,
    [flag_salidasinstock] [char](1) NULL,
    [idempresa] [int] NULL,
    [flag_verdetallepe] [char](1) NULL,
    [flag_verdetalleps] [char](1) NULL,
    [flag_filtro_proyecto_entrada_oc] [char](1) NULL,
    [filtro_partidas_inventarios] [varchar](800) NULL,
    [flag_doc_referencia_entrada_oc] [char](1) NULL,
    [flag_items_con_stock] [char](1) NULL,
    [flag_partidas_inventarios] [char](1) NULL,
    [flag_maquinaria_inventarios] [char](1) NULL,
    [FLAG_REQUIERE_FRENTE] [char](1) NULL,
    [FLAG_EDITAR_FECHA_ENTRADA_OC] [char](1) NULL,
    [FLAG_BLOQUEAR_PERIODO] [char](1) NULL,
    [FECHA_BLOQUEO_PERIODO] [datetime] NULL,
    [URL] [char](100) NULL,
    [USUARIO] [char](20) NULL,
    [PASS] [char](20) NULL
)
CREATE TABLE [dbo].[ALMACENES_TOPES] (
    [IDALMACEN] [int] NULL,
    [TOPE_MINIMO] [decimal](18,8) NULL,
    [TOPE_MAXIMO] [decimal](18,8) NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_LUGAR_ENTREGA] (
    [idLugarEntrega] [int] NOT NULL,
    [ciudad] [varchar](50) NULL,
    [direccion] [varchar](200) NULL
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_CABECERA] (
    [idcomparativo] [int] NULL,
    [idproforma] [int] NULL,
    [glosa] [varchar](150) NULL,
    [idauditoria] [int] NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_DETALLE] (
    [idcomparativo] [int] NULL,
    [IDPERSONA] [int] NULL,
    [IDPROFORMA] [int] NULL,
    [CANTIDAD] [decimal](18,4) NULL,
    [PRECIO_SIN_IMPUESTO] [decimal](18,8) NULL,
    [FLAG_APROBADO] [FLAG] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [FECHA_ENTREGA] [datetime] NULL,
    [PORC_IMPUESTO] [decimal](6,3) NULL,
    [IMPUESTO] [numeric](12,2) NULL,
    [PRECIO_CON_IMPUESTO] [decimal](18,8) NULL,
    [PORC_DESCUENTO] [PORCENTAJE] NULL,
    [FLAG_INAFECTO] [char](1) NULL,
    [CANTIDAD_APROBADA] [decimal](18,4) NULL,
    [OBS] [varchar](250) NULL,
    [idsolicitud] [int] NULL,
    [partida] [varchar](30) NULL,
    [GLOSA_PROFORMA_PROVEEDOR] [varchar](300) NULL
)
CREATE TABLE [dbo].[ALMACENES_USUARIOS] (
    [IDALMACEN] [int] NULL,
    [CODIGO_USUARIO] [varchar](15) NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE] (
    [iddeposito] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [secuencia] [int] IDENTITY(1,1) NOT NULL,
    [cantidad] [decimal](18,4) NULL,
    [codigo_unimed] [char](2) NULL,
    [descripcion] [varchar](250) NULL
)
CREATE TABLE [dbo].[erp_plantilla_consultas] (
    [idplantilla] [int] NOT NULL,
    [idtipo] [smallint] NULL,
    [codigo_usuario] [varchar](20) NULL,
    [plantilla] [varchar](80) NULL,
    [archivo] [text] NULL,
    [borrado] [bit] NULL
)
CREATE TABLE [dbo].[COMPRAS_PARAMETROS] (
    [idparametro] [int] NOT NULL,
    [flag_verDetalleSC] [char](1) NULL,
    [flag_verDetalleOC] [char](1) NULL,
    [idempresa] [int] NULL,
    [flag_cuentacontablesc] [char](1) NULL,
    [flag_cuentacontableoc] [char](1) NULL,
    [flag_proyectosc] [char](1) NULL,
    [flag_proyectooc] [char](1) NULL,
    [idempresa_aprobacion] [int] NULL,
    [idgestor] [int] NULL,
    [ruta_gestor] [varchar](300) NULL,
    [flag_verdetalleap] [char](1) NULL,
    [flag_partidaoc] [char](1) NULL,
    [flag_partidasc] [char](1) NULL,
    [FLAG_ATIENDE_OC_COMPLETO] [char](1) NULL,
    [DIAS_VENCIMIENTO_LOCAL] [int] NULL,
    [DIAS_VENCIMIENTO_EXTERIOR] [int] NULL,
    [flag_requiere_ccproveedor] [char](1) NULL,
    [idtipo_costeo_importacion] [int] NULL
)
CREATE TABLE [dbo].[IMPRESORAS] (
    [IDIMPRESORA] [int] IDENTITY(1,1) NOT NULL,
    [MARCA] [varchar](80) NULL,
    [OBSERVACIONES] [varchar](100) NULL,
    [CODIGO] [text] NULL,
    [IDAUDITORIA] [int] NULL,
    [USO] [int] NULL,
    [RUTA] [varchar](100) NULL,
    [cantidad_columnas] [int] NULL
)
CREATE TABLE [dbo].[TRANSFORMACIONES_KARDEX] (
    [IDTRANSFORMACION] [int] NULL,
    [IDALMACEN] [int] NULL,
    [FECHA] [datetime] NULL,
    [GLOSA] [varchar](100) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [FLAG_APROBACION] [char](1) NULL,
    [FECHA_APROBACION] [datetime] NULL,
    [USUARIO_APROBACION] [varchar](30) NULL,
    [TIPO_CAMBIO] [decimal](12,8) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[ALMACENES_CATEGORIAS] (
    [IDALMACEN] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [CODIGO_CATEGORIA] [char](2) NULL,
    [idcategoria] [int] NULL
)
CREATE TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS] (
    [IDALMACEN] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDMOVIMIENTO] [int] NULL
)
CREATE TABLE [dbo].[PRODUCTOS_FICHA_TECNICA] (
    [codigo_producto] [varchar](20) NOT NULL,
    [ancho] [varchar](30) NULL,
    [densidad] [varchar](30) NULL,
    [rendimiento] [varchar](30) NULL,
    [tubular_abierta] [char](1) NULL,
    [codigo_insumos_linea_proveedor] [int] NULL,
    [observacion] [varchar](250) NULL
)
CREATE TABLE [dbo].[PRODUCTOS_SKU_CLIENTE] (
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [RUC_CLIENTE] [varchar](20) NULL,
    [SKU_CLIENTE] [varchar](20) NULL,
    [IDEMPRESA] [int] NULL
)
CREATE TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] (
    [IDEMPRESA] [int] NULL,
    [AREA_TRABAJO] [int] NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[ALERTAS_SMTP] (
    [idsmpt] [int] IDENTITY(1,1) NOT NULL,
    [servidor_saliente] [varchar](80) NULL,
    [puerto] [varchar](5) NULL,
    [usuario] [varchar](80) NULL,
    [clave] [varchar](30) NULL,
    [flag_autenticacionSSL] [char](1) NULL,
    [email_test] [varchar](30) NULL,
    [fecha_ejecucion] [datetime] NULL,
    [suceso] [varchar](300) NULL,
    [flag_ejecutado] [char](1) NULL
)
CREATE TABLE [dbo].[M_PARTIDAS_CONTABLE] (
    [PARTIDA] [varchar](30) NOT NULL,
    [IDPLANCONTABLE] [int] NOT NULL,
    [CUENTA] [varchar](20) NOT NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[IMPORTACIONES_CABECERA] (
    [IDIMPORTACION] [int] NULL,
    [ANIO] [int] NULL,
    [NUMERO_IMPORTACION] [int] NULL,
    [FECHA_IMPORTACION] [datetime] NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IDPERSONA] [int] NULL,
    [FECHA_NUMERACION_DUA] [datetime] NULL,
    [FECHA_CANCELACION_DUA] [datetime] NULL,
    [FLAG_ADMISION_TEMPORAL] [char](1) NULL,
    [GLOSA] [varchar](200) NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [IDEMPRESA] [int] NULL,
    [NUMERO_DUA] [varchar](60) NULL,
    [FECHA_PUERTO] [datetime] NULL,
    [FECHA_VENCIMIENTO_ALMACENAJE] [datetime] NULL,
    [NUMERO_HBL] [varchar](40) NULL,
    [NUMERO_CONTENEDOR] [varchar](40) NULL
)
CREATE TABLE [dbo].[IMPORTACIONES_DETALLE] (
    [IDIMPORTACION] [int] NULL,
    [IDIMPORTACION_DETALLE] [int] IDENTITY(1,1) NOT NULL,
    [CANTIDAD] [decimal](18,8) NULL,
    [TIPO_CAMBIO] [decimal](18,8) NULL,
    [VALOR_FOB] [decimal](18,8) NULL,
    [PRECIO_FOB_UNITARIO] [decimal](18,8) NULL,
    [VALOR_FOB_TOTAL_MN] [decimal](18,8) NULL,
    [VALOR_FOB_TOTAL_ME] [decimal](18,8) NULL,
    [COSTO_UNITARIO_RESULTADO] [decimal](18,8) NULL,
    [IDORDEN] [int] NULL,
    [FACTOR_CANTIDAD] [decimal](18,8) NULL,
    [FACTOR_VALOR_FOB_MN] [decimal](38,30) NULL,
    [TIPO_CAMBIO_DOLARES] [decimal](18,8) NULL,
    [TIPO_CAMBIO_SISTEMA] [decimal](18,8) NULL,
    [FACTOR_FOB_UNITARIO] [decimal](38,30) NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[IMPORTACIONES_GASTOS] (
    [IDIMPORTACION_GASTO] [int] IDENTITY(1,1) NOT NULL,
    [IDIMPORTACION] [int] NULL,
    [FECHA] [datetime] NULL,
    [GLOSA] [varchar](150) NULL,
    [IDPERSONA] [int] NULL,
    [IDIMPORTACION_CONCEPTO] [int] NULL,
    [CODIGO_MONEDA] [CODIGO2] NULL,
    [IMPORTE_TOTAL] [decimal](18,8) NULL,
    [IMPORTE_TOTAL_MN] [decimal](18,8) NULL,
    [TIPO_CAMBIO] [decimal](18,8) NULL,
    [FLAG_AUTOMATICO] [char](1) NULL,
    [IMPORTE_TOTAL_ME] [decimal](18,8) NULL,
    [IDPROVISION] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL
)
CREATE TABLE [dbo].[LETRAS_SITUACION] (
    [IDSITUACION] [int] NULL,
    [SITUACION] [varchar](100) NULL,
    [ABREVIADO] [varchar](40) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [FLAG_DETALLE] [FLAG] NULL,
    [FLAG_CANCELADO] [FLAG] NULL,
    [FLAG_REQUIERE_NUMERO] [FLAG] NULL,
    [FLAG_REQUIERE_BANCO] [FLAG] NULL
)
CREATE TABLE [dbo].[LETRAS_SITUACION_DETALLE] (
    [IDSITUACION] [int] NULL,
    [IDSITUACION_DETALLE] [int] NULL,
    [SITUACION_DETALLE] [varchar](100) NULL
)
CREATE TABLE [dbo].[IMPORTACIONES_COMPRAS] (
    [IDIMPORTACION] [int] NULL,
    [IDORDEN] [int] NULL,
    [FACTURA_COMERCIAL] [varchar](50) NULL,
    [FECHA_FACTURA_COMERCIAL] [datetime] NULL,
    [TIPO_CAMBIO] [decimal](18,8) NULL,
    [TIPO_CAMBIO_DOLARES] [decimal](18,8) NULL,
    [TIPO_CAMBIO_SISTEMA] [decimal](18,8) NULL
)
CREATE TABLE [dbo].[SYS_INCIDENCIAS] (
    [IDINCIDENCIA] [int] NOT NULL,
    [MESSAGE] [varchar](300) NULL,
    [STACK_TRACE] [text] NULL,
    [TARGET_SITE] [text] NULL,
    [INNER_EXCEPTION] [text] NULL,
    [DATA] [text] NULL,
    [IMAGEN] [varbinary](max) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [COMENTARIO] [varchar](200) NULL,
    [CODIGO_USUARIO] [varchar](30) NULL,
    [MAQUINA] [varchar](30) NULL,
    [IP] [varchar](25) NULL,
    [FECHA_EMISION] [datetime] NULL,
    [FECHA_ATENDIDO] [datetime] NULL,
    [EMAIL_USUARIO] [varchar](50) NULL,
    [idmodulo] [int] NULL
)
CREATE TABLE [dbo].[ALMACENES_PROYECTOS] (
    [IDALMACEN] [int] NULL,
    [IDPROYECTO] [int] NULL
)
CREATE TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION] (
    [IDPRODUCTO] [varchar](20) NOT NULL,
    [CANTIDAD] [decimal](18,8) NULL,
    [CODIGO_PRODUCTO] [varchar](20) NOT NULL,
    [codigo_unimed] [CODIGO2] NULL
)
CREATE TABLE [dbo].[TARJETA_TIPO] (
    [NOMBRE] [varchar](100) NULL,
    [COLOR] [varchar](20) NULL,
    [IMPORTE] [decimal](18,2) NULL,
    [PORC_DESCUENTO] [PORCENTAJE] NULL,
    [IDPUNTOS] [int] NULL,
    [IDTIPOTARJETA] [int] NOT NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [flag_dscto_primera_compra] [char](1) NULL
)
CREATE TABLE [dbo].[ALMACENES_FRENTES] (
    [IDALMACEN] [int] NULL,
    [IDITEM] [int] NULL
)
CREATE TABLE [dbo].[PUNTOS_SALDO_INICIAL] (
    [IDPUNTOS] [int] NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL,
    [FECHA_REGISTRO] [date] NULL,
    [FECHA_VENCIMIENTO] [date] NULL,
    [TOTAL_PUNTOS] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES_MARCA] (
    [IDLIQUIDACION] [int] NULL,
    [SECUENCIA] [int] IDENTITY(1,1) NOT NULL,
    [CODIGO_MARCA] [int] NULL
)
CREATE TABLE [dbo].[PRESUPUESTO_CABECERA] (
    [CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL,
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_PROYECTO] [int] NOT NULL,
    [CODIGO_MONEDA] [char](2) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [ANIO_INICIO] [NUMERO_ENTERO] NULL,
    [MES_INICIO] [NUMERO_ENTERO] NULL,
    [MES_DURACION] [NUMERO_ENTERO] NULL,
    [VERSION] [NUMERO_ENTERO] NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL
)
CREATE TABLE [dbo].[PRESUPUESTO_DETALLE] (
    [CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL,
    [CODIGO_EMPRESA] [CODIGO2] NOT NULL,
    [CODIGO_PROYECTO] [int] NOT NULL,
    [VERSION] [NUMERO_ENTERO] NOT NULL,
    [ANIO] [NUMERO_ENTERO] NOT NULL,
    [MES] [NUMERO_ENTERO] NOT NULL,
    [PARTIDA] [varchar](30) NOT NULL,
    [IMPORTE] [decimal](18,2) NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL
)
CREATE TABLE [dbo].[M_TIPOIDENTIDAD] (
    [TIPO_IDENTIDAD] [CODIGO2] NOT NULL,
    [IDENTIDAD] [TEXTO_50] NULL,
    [ABREVIADO] [ABREVIADO] NULL,
    [FLAG_VALIDACION] [FLAG] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [CODIGO_SUNAT] [varchar](10) NULL,
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[imagenes] (
    [idimagen] [int] IDENTITY(1,1) NOT NULL,
    [imagen] [varbinary](max) NULL,
    [obs] [varchar](150) NULL,
    [idtipo] [tinyint] NULL,
    [idindice] [int] NULL
)
CREATE TABLE [dbo].[VOUCHER_EGRESO_CABECERA] (
    [CODIGO_VOUCHER_EGRESO] [int] NOT NULL,
    [IDPROYECTO] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [CUENTA_BANCO] [char](3) NULL,
    [FECHA_GIRO] [datetime] NULL,
    [IDAUDITORIA] [int] NULL,
    [SECUENCIA_PROYECTO] [int] NULL,
    [NUMERACION_PROYECTO] [varchar](30) NULL,
    [GLOSA] [text] NULL
)
CREATE TABLE [dbo].[M_MARCAS_MODELO] (
    [CODIGO_MARCA] [int] NULL,
    [MODELO] [varchar](20) NULL
)
CREATE TABLE [dbo].[M_COLORES] (
    [CODIGO_COLOR] [varchar](8) NULL,
    [COLOR] [TEXTO_50] NULL,
    [COLOR2] [varchar](50) NULL,
    [FILTRO] [varchar](10) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [USUARIO_CREACION] [USUARIO] NULL,
    [MAQUINA_CREACION] [MAQUINA] NULL,
    [FECHA_CREACION] [datetime] NULL,
    [USUARIO_ACTUALIZA] [USUARIO] NULL,
    [MAQUINA_ACTUALIZA] [MAQUINA] NULL,
    [FECHA_ACTUALIZA] [datetime] NULL
)
CREATE TABLE [dbo].[AFILIADOS] (
    [CODIGO_AFILIADO] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL
)
CREATE TABLE [dbo].[AFILIADOS_CLIENTE] (
    [TIPO_AUXILIAR] [CODIGO2] NULL,
    [CODIGO_EMPRESA] [CODIGO2] NULL,
    [CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,
    [CODIGO_AFILIADO] [int] NULL
)
CREATE TABLE [dbo].[AFILIADOS_VEHICULOS] (
    [CODIGO_AFILIADO] [int] NULL,
    [PLACA] [varchar](50) NULL,
    [CODIGO_VEHICULO] [int] NULL,
    [CODIGO_MARCA] [int] NULL,
    [MODELO] [varchar](20) NULL,
    [CODIGO_COLOR] [varchar](8) NULL,
    [ANIO] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL
)
CREATE TABLE [dbo].[MATRICULA_CURSO_PRECIO] (
    [CODIGO_EMPRESA] [char](2) NOT NULL,
    [CODIGO_MATRICULA] [int] NOT NULL,
    [CLASES_MES] [int] NOT NULL,
    [IMPORTE_TOTAL] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[M_UBICACIONES] (
    [CODIGO_UBICACION] [int] NOT NULL,
    [UBICACION] [varchar](50) NULL,
    [ABREVIADO] [varchar](15) NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [PUERTO_IMPRESION] [varchar](50) NULL
)
CREATE TABLE [dbo].[documentos_motivos] (
    [IDMOVIMIENTO] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_CONTRA_OD] [char](1) NULL,
    [FLAG_CONTRA_PEDIDO] [char](1) NULL,
    [CODIGO_DOCUMENTO_ALMACEN] [varchar](3) NULL
)
CREATE TABLE [dbo].[INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA] (
    [caja] [varchar](50) NULL,
    [total_efectivo] [decimal](12,2) NULL,
    [total_noefectivo] [decimal](12,2) NULL,
    [por_rendir] [decimal](12,2) NULL,
    [idmovimiento] [int] NULL,
    [fecha_liquidacion] [datetime] NULL,
    [codigo_banco] [char](3) NULL,
    [cuenta_banco] [char](3) NULL,
    [idvoucher] [int] NULL,
    [idvoucher_liquidacion] [int] NULL,
    [importe_anticipo] [decimal](12,2) NULL,
    [idmovimiento_cheques] [int] NULL,
    [cuenta_banco_cheques] [char](3) NULL,
    [codigo_banco_cheques] [char](3) NULL,
    [codigo_estado] [char](2) NULL,
    [iddistribucion] [int] NULL,
    [idvendedor] [int] NULL,
    [idauditoria] [int] NULL,
    [fecha_emision] [datetime] NULL,
    [fecha_cierre] [datetime] NULL,
    [idzona] [int] NULL,
    [observaciones] [varchar](100) NULL,
    [idempresa] [int] NULL,
    [flag_logistica] [char](1) NULL,
    [flag_tesoreria] [char](1) NULL,
    [idpersona] [int] NULL
)
CREATE TABLE [dbo].[LIBRO_CONTABLE] (
    [CODIGO_ESTADO] [char](2) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_NOEXTORNO] [char](1) NULL,
    [codigo_libro] [char](3) NULL,
    [descripcion] [varchar](100) NULL,
    [abreviado] [varchar](30) NULL,
    [flag_compras] [char](1) NULL,
    [flag_ventas] [char](1) NULL,
    [aplica_relleno] [varchar](100) NULL,
    [flag_omite_amarre] [char](1) NULL
)
CREATE TABLE [dbo].[m_insumos_linea_proveedor] (
    [idpersona] [int] NULL,
    [descripcion] [varchar](100) NULL,
    [composicion] [varchar](100) NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_insumos_linea_proveedor] [int] NULL
)
CREATE TABLE [dbo].[m_personas_distribucion] (
    [iddepartamento] [int] NULL,
    [latitud] [varchar](50) NULL,
    [longitud] [varchar](50) NULL
)
CREATE TABLE [dbo].[M_SEDE_CENTRAL] (
    [CODIGO_SUCURSAL] [int] NULL,
    [usuario] [varchar](80) NULL,
    [pwd] [varchar](100) NULL,
    [server] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_transportistas] (
    [idempresa] [int] NULL,
    [constancia_inscripcion] [varchar](35) NULL,
    [codigo_transportista] [varchar](20) NULL,
    [tipo_identidad] [CODIGO2] NULL,
    [numero_identidad] [varchar](20) NULL,
    [conductor] [varchar](100) NULL,
    [direccion] [varchar](200) NULL,
    [telefono] [varchar](50) NULL,
    [numero_licencia] [int] NULL,
    [inscripcion] [varchar](100) NULL,
    [placa] [varchar](50) NULL,
    [vehiculo] [varchar](100) NULL,
    [codigo_estado] [char](2) NULL,
    [transportista] [varchar](100) NULL
)
CREATE TABLE [dbo].[produccion_costos] (
    [idkardex] [int] NULL,
    [idorden] [int] NULL,
    [idot] [int] NULL,
    [codigo_empresa] [CODIGO2] NULL,
    [codigo_produccion] [int] NULL,
    [nro_item] [int] NULL,
    [fecha] [datetime] NULL,
    [precio_unitario] [decimal](12,4) NULL,
    [cantidad] [decimal](18,4) NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [codigo_producto] [varchar](20) NULL,
    [precio_unitario_mn] [decimal](18,4) NULL,
    [factor] [decimal](18,4) NULL,
    [codigo_estado] [char](2) NULL,
    [numero_lote] [int] NULL,
    [tipo_auxiliar] [CODIGO2] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[PROFORMA_CABECERA] (
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[PROFORMA_PROVEEDOR] (
    [IDAUDITORIA] [int] NULL
)
CREATE TABLE [dbo].[SYS_CREDENCIAL] (
    [ACTUALIZACION] [int] NULL
)
CREATE TABLE [dbo].[TRANSFERENCIA_BANCO] (
    [IDPERSONA] [int] NULL,
    [TIPO_PERSONA] [int] NULL,
    [IDAUDITORIA] [int] NULL,
    [IDVOUCHER] [int] NULL,
    [codigo_transferencia] [int] NULL,
    [fecha] [datetime] NULL,
    [tipo_cambio] [decimal](8,3) NULL,
    [glosa] [varchar](100) NULL,
    [codigo_banco_origen] [varchar](20) NULL,
    [idempresa] [int] NULL,
    [cuenta_banco_origen] [varchar](100) NULL,
    [codigo_banco_destino] [varchar](20) NULL,
    [cuenta_banco_destino] [varchar](100) NULL,
    [flag_contabilizado] [char](1) NULL,
    [codigo_documento] [char](3) NULL,
    [documento] [varchar](30) NULL,
    [codigo_moneda] [CODIGO2] NULL,
    [codigo_moneda_destino] [varchar](20) NULL,
    [importe] [decimal](12,2) NULL,
    [importe_destino] [decimal](18, 4) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [USUARIO] NULL,
    [maquina_creacion] [MAQUINA] NULL,
    [fecha_actualizacion] [datetime] NULL,
    [usuario_actualizacion] [varchar](15) NULL,
    [maquina_actualizacion] [varchar](15) NULL
)
GO

-- Tables and columns named by the SQL of the DAO classes I..P
-- (Impresoras_DAO, Kardex_DAO, Kardex_POS_DAO, Marca_DAO, Membresia_DAO, MotorPromociones_DAO, Parametro*_DAO,
-- Pedidos_DAO, Persona_DAO, Producto*_DAO, Provision_DAO, Incidentes_DAO and the rest of that range); views read
-- by that SQL (vw_*) are plain tables of the columns read from them.
CREATE TABLE [dbo].[cabecera_provision_sri] (
    [numero] [varchar](20) NULL,
    [codigo_sustento] [varchar](20) NULL,
    [total_iva] [decimal](18,4) NULL,
    [autorizacion] [varchar](30) NULL,
    [punto_emision] [int] NULL,
    [total_iva_cero] [decimal](18,4) NULL,
    [total_no_afecto] [decimal](18,4) NULL,
    [total_afecto] [decimal](12,2) NULL,
    [establecimiento] [int] NULL,
    [total_ice] [decimal](18,4) NULL,
    [porc_iva] [decimal](18,4) NULL,
    [idprovision] [int] NULL
)
CREATE TABLE [dbo].[cabecera_provision_sri_iva] (
    [parametro] [varchar](100) NULL,
    [base_imponible] [varchar](200) NULL,
    [total] [decimal](18,2) NULL,
    [secuencia] [int] NULL,
    [porcentaje] [decimal](8,2) NULL,
    [idprovision] [int] NULL
)
CREATE TABLE [dbo].[cabecera_provision_sri_referencia] (
    [numero] [varchar](20) NULL,
    [autorizacion] [varchar](30) NULL,
    [punto_emision] [int] NULL,
    [idprovision_ref] [int] NULL,
    [codigo_documento] [varchar](3) NULL,
    [establecimiento] [int] NULL,
    [idprovision] [int] NULL
)
CREATE TABLE [dbo].[cabecera_provision_sri_retenciones] (
    [numero] [varchar](20) NULL,
    [punto_emision] [int] NULL,
    [establecimiento] [int] NULL,
    [autorizacion] [varchar](30) NULL,
    [idprovision] [int] NULL,
    [base_imponible] [varchar](200) NULL,
    [total] [decimal](18,2) NULL,
    [codigo_concepto_retencion] [varchar](20) NULL,
    [fecha_emision] [datetime] NULL,
    [porcentaje] [decimal](8,2) NULL,
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[compras_packing_list_bultos] (
    [secuencia] [int] NULL,
    [IdPacking] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [idsolicitante] [int] NULL,
    [codigo_marca] [int] NULL,
    [idorden] [int] NULL,
    [iditem_color] [int] NULL,
    [codigo_unimed] [varchar](20) NULL,
    [bulto] [int] NULL,
    [secuencia_rollo] [int] NULL,
    [cantidad] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[compras_packing_list_cabecera] (
    [codigo_estado] [char](2) NULL,
    [idpacking] [int] NULL,
    [glosa] [varchar](200) NULL,
    [idempresa] [int] NULL,
    [idauditoria] [int] NULL,
    [fecha_emision] [datetime] NULL,
    [idpersona] [int] NULL
)
CREATE TABLE [dbo].[compras_packing_list_detalle] (
    [secuencia] [int] NULL,
    [idpacking] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [idorden] [int] NULL,
    [codigo_unimed] [varchar](20) NULL,
    [cantidad] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[compras_packing_list_orden] (
    [idpacking] [int] NULL,
    [idorden] [int] NULL
)
CREATE TABLE [dbo].[costo_flete_agencia_transporte] (
    [IDAGENCIA] [int] NULL,
    [ubigeo] [varchar](6) NULL,
    [dias_total_entrega] [int] NULL,
    [tarifa_base_kg] [decimal](18,4) NULL,
    [tarifa_adicional_kg] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[datamart_calendario] (
    [fecha] [datetime] NULL
)
CREATE TABLE [dbo].[datamart_logistica_productos_txd] (
    [codigo_producto] [varchar](20) NULL,
    [idpersona] [int] NULL,
    [TEMPORADA_TXD] [varchar](200) NULL,
    [SKU_TXD] [varchar](200) NULL,
    [RUC] [varchar](20) NULL
)
CREATE TABLE [dbo].[descuentos_manuales_historial] (
    [IDPERSONA] [int] NULL,
    [IDVENDEDOR] [int] NULL,
    [IDTRANSACCION] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [COMENTARIO] [varchar](100) NULL
)
CREATE TABLE [dbo].[familia_lineas_pesos] (
    [IDLINEA] [int] NULL,
    [PESO] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[importaciones_detalles] (
    [valor_fob] [decimal](18,8) NULL,
    [idimportacion] [int] NULL,
    [cantidad] [decimal](12,2) NULL,
    [codigo_producto] [varchar](20) NULL,
    [precio_fob_unitario] [decimal](18,8) NULL,
    [tipo_Cambio] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[ingreso_salida_trabajador] (
    [idpersona] [int] NULL,
    [IDSUCURSAL] [int] NULL,
    [ENTRADA_SALIDA] [char](1) NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [CODIGO_TRABAJADOR] [varchar](20) NULL,
    [HORA] [varchar](200) NULL,
    [RELOJ] [varchar](200) NULL,
    [FECHA] [datetime] NULL,
    [IDAUDITORIA] [int] NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [CODIGO] [varchar](100) NULL,
    [ID] [int] NULL
)
CREATE TABLE [dbo].[inventarios_orden_distribucion_detalle] (
    [IDDISTRIBUCION] [int] NULL,
    [IDEMPRESA] [int] NULL,
    [IDKARDEX] [int] NULL
)
CREATE TABLE [dbo].[libros_sunat_detalle] (
    [store_ple] [varchar](200) NULL,
    [descripcion] [varchar](200) NULL
)
CREATE TABLE [dbo].[liquidacion_cabecera] (
    [estado] [char](2) NULL,
    [idliquidacion] [int] NULL,
    [idproveedor] [int] NULL,
    [TIPO] [char](1) NULL,
    [IDEMPRESA] [int] NULL,
    [FECHAINICIO] [datetime] NULL,
    [FECHAFIN] [datetime] NULL
)
CREATE TABLE [dbo].[liquidacion_detalle] (
    [IDLIQUIDACION] [int] NULL,
    [FECHAINICIO] [datetime] NULL,
    [FECHAFIN] [datetime] NULL,
    [FECHA] [datetime] NULL,
    [IDSUCURSAL] [int] NULL,
    [DOCUMENTO] [varchar](50) NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [CANTIDAD] [decimal](11,2) NULL,
    [PVP] [decimal](11,2) NULL,
    [DESCUENTO] [decimal](11,2) NULL,
    [SUB_TOTAL] [decimal](11,2) NULL,
    [IGV] [decimal](11,2) NULL,
    [IMPORTE_TOTAL] [decimal](11,2) NULL,
    [SUB_TOTAL_LIQUI] [decimal](11,2) NULL,
    [IGV_LIQUI] [decimal](11,2) NULL,
    [TOTAL_LIQUI] [decimal](11,2) NULL,
    [%_ACUERDO] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[m_color_productos] (
    [codigo_empresa] [char](2) NULL,
    [color] [int] NULL,
    [codigo_color] [varchar](8) NULL
)
CREATE TABLE [dbo].[m_monedas] (
    [codigo_moneda] [char](2) NULL,
    [abreviado] [varchar](20) NULL,
    [moneda] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_personas_afiliados] (
    [obs] [varchar](200) NULL,
    [contacto] [varchar](100) NULL,
    [idpersona] [int] NULL,
    [fecha_inscripcion] [datetime] NULL
)
CREATE TABLE [dbo].[m_personas_clientes_vendedores] (
    [idpersona] [int] NULL,
    [idvendedor] [int] NULL
)
CREATE TABLE [dbo].[m_personas_horarios] (
    [IDPERSONA] [int] NULL,
    [CODIGO_HORARIO] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [DNI] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_personas_legal] (
    [tipo_identidad] [varchar](100) NULL,
    [telefono] [varchar](50) NULL,
    [representante_legal] [varchar](100) NULL,
    [movil] [varchar](20) NULL,
    [idpersona] [int] NULL,
    [codigo_ubigeo] [int] NULL,
    [numero_identidad] [varchar](20) NULL,
    [nextel] [varchar](20) NULL,
    [direccion] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_personas_proveedores] (
    [idpersona] [int] NULL,
    [direccion_entrega] [varchar](100) NULL,
    [flag_agente_retencion] [char](1) NULL,
    [flag_buen_contribuyente] [char](1) NULL,
    [flag_taller] [char](1) NULL
)
CREATE TABLE [dbo].[m_personas_representantes] (
    [idpersona] [int] NULL,
    [fecha_nacimiento] [datetime] NULL,
    [apellido_materno] [varchar](50) NULL,
    [segundo_nombre] [varchar](200) NULL,
    [apellido_paterno] [varchar](50) NULL,
    [primer_nombre] [varchar](200) NULL,
    [idzona] [int] NULL,
    [idmodulo] [int] NULL,
    [idtipo_cliente] [int] NULL,
    [ubigeo] [varchar](6) NULL,
    [idruta] [int] NULL,
    [idcluster] [int] NULL,
    [idcanal] [int] NULL,
    [idtipo_negocio] [int] NULL,
    [vencimiento_garantia] [datetime] NULL,
    [documento_referencia] [varchar](50) NULL,
    [notario] [varchar](100) NULL,
    [entidad] [varchar](100) NULL,
    [kardex] [varchar](100) NULL,
    [flag_aprobado] [char](1) NULL,
    [linea_credito] [decimal](18,4) NULL,
    [idgarantia] [int] NULL,
    [dias_visita] [varchar](50) NULL,
    [observaciones] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_personas_rs] (
    [FECHA_ACTUALIZACION] [datetime] NULL,
    [idpersona] [int] NULL,
    [IDCAMPANIA] [int] NULL,
    [REFERENCIA] [varchar](200) NULL,
    [FLAG_ALTA] [char](1) NULL,
    [FECHA_CREACION] [datetime] NULL,
    [JSON] [varchar](200) NULL,
    [IDLEAD] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_personas_rs_campania] (
    [IDORDER] [bigint] NULL,
    [idcampania] [int] NULL,
    [campania] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_personas_trabajador] (
    [IDEMPRESA] [int] NULL,
    [IDCARGO] [int] NULL,
    [IDAREA] [int] NULL,
    [gerencia] [varchar](100) NULL,
    [fecha_ingreso] [datetime] NULL,
    [IDPERSONA] [int] NULL,
    [USUARIO_CREACION] [varchar](30) NULL,
    [idmodalidad] [int] NULL,
    [MAQUINA_CREACION] [varchar](50) NULL,
    [IDAUDITORIA] [int] NULL,
    [FLAG_EGRESO] [char](1) NULL,
    [SALUDO_DESPEDIDA] [varchar](200) NULL,
    [FECHA_EGRESO] [datetime] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [GENERO] [varchar](200) NULL,
    [CODIGO_MARCA] [int] NULL,
    [DIVISION] [varchar](100) NULL,
    [SALUDO_BIENVENIDA] [varchar](200) NULL,
    [IDSUCURSAL] [int] NULL,
    [SECUENCIA] [int] NULL,
    [IDSEDE] [int] NULL,
    [FOTO] [varbinary](max) NULL
)
CREATE TABLE [dbo].[m_personas_trabajador_marca] (
    [idmarca] [int] NULL,
    [idpersona] [int] NULL
)
CREATE TABLE [dbo].[m_personas_trabajador_modalidad] (
    [modalidad] [varchar](200) NULL,
    [idmodalidad] [int] IDENTITY(1,1) NOT NULL
)
CREATE TABLE [dbo].[m_personas_vinculadas] (
    [idempresa] [int] NULL,
    [idpersona] [int] NULL
)
CREATE TABLE [dbo].[m_promociones_cruzadas_categorias] (
    [idpromocion_cruzada] [int] NULL,
    [idcategoria] [int] NULL
)
CREATE TABLE [dbo].[m_promociones_cruzadas_clientes] (
    [idpersona] [int] NULL,
    [importe] [decimal](12,2) NULL,
    [idsucursal] [int] NULL,
    [idtransaccion] [int] NULL,
    [fecha_compra] [datetime] NULL,
    [idpromocion_cruzada] [int] NULL
)
CREATE TABLE [dbo].[m_tipo_movimiento_almacenes] (
    [descripcion] [varchar](200) NULL,
    [tipo_movimiento_almacen] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_ubicacion_geografica_dinet] (
    [DEPARTAMENTO] [varchar](200) NULL,
    [PROVINCIA] [varchar](200) NULL,
    [UBIGEO_DINET] [varchar](10) NULL,
    [DISTRITO] [varchar](200) NULL
)
CREATE TABLE [dbo].[mantenimiento_incidentes] (
    [TIPO_INCIDENTE] [varchar](200) NULL,
    [IDINCIDENTE] [int] IDENTITY(1,1) NOT NULL,
    [dias_estimado] [int] NULL
)
CREATE TABLE [dbo].[mantenimiento_incidentes_gastos] (
    [ticket] [int] NULL,
    [idconcepto] [int] NULL,
    [codigo_moneda] [char](2) NULL,
    [DESCRIPCION] [varchar](200) NULL,
    [IMPORTE] [decimal](12,2) NULL,
    [secuencia] [int] NULL,
    [fecha] [datetime] NULL,
    [proveedor] [varchar](200) NULL,
    [tipo_cambio] [decimal](18,4) NULL,
    [importe_mn] [decimal](18,4) NULL,
    [importe_me] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[mantenimiento_localizacion] (
    [LOCALIZACION] [varchar](200) NULL,
    [IDLOCALIZACION_PADRE] [int] NULL,
    [IDTIPO_LOCALIZACION] [int] NULL,
    [IDLOCALIZACION] [int] NULL,
    [IDSUCURSAL] [int] NULL
)
CREATE TABLE [dbo].[marca_empresas] (
    [flag_mayorista] [char](1) NULL,
    [codigo_marca] [int] NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[movimiento_lista_precios] (
    [codigo_lista] [int] NULL,
    [codigo_empresa] [char](2) NULL
)
CREATE TABLE [dbo].[oeschslereportb2b] (
    [PERIODO] [int] NULL
)
CREATE TABLE [dbo].[parametro_suministro_mayorista_cabecera] (
    [codigo_marca] [int] NULL,
    [idempresa] [int] NULL,
    [idparametro] [int] NULL
)
CREATE TABLE [dbo].[parametro_suministro_mayorista_detalle] (
    [valor_parametro] [decimal](18,4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idparametro] [int] NULL
)
CREATE TABLE [dbo].[parametros_operaciones] (
    [cant_max_incidentes_dia] [decimal](18,4) NULL,
    [idparametro] [int] NULL,
    [flag_cant_max_inc_dia] [char](1) NULL
)
CREATE TABLE [dbo].[pedido_agencia_transporte] (
    [agencia] [varchar](200) NULL,
    [glosa] [varchar](200) NULL,
    [identificado] [varchar](200) NULL,
    [numero_identidad] [varchar](20) NULL,
    [direccion] [varchar](200) NULL,
    [idagencia] [int] NULL
)
CREATE TABLE [dbo].[pedido_movimiento] (
    [flag_pos] [char](1) NULL,
    [fecha_cobranza_cheque] [datetime] NULL,
    [tipo_cambio] [decimal](18,4) NULL,
    [movimiento] [int] NULL,
    [codigo_forma_pagoventa] [char](3) NULL,
    [codigo_moneda] [char](2) NULL,
    [fecha_emision_cheque] [datetime] NULL,
    [flag_cheque] [char](1) NULL,
    [importe_me] [decimal](12,2) NULL,
    [idauditoria] [int] NULL,
    [iddistribucion] [int] NULL,
    [banco_cheque] [varchar](80) NULL,
    [codigo_moneda_cheque] [char](2) NULL,
    [fecha] [datetime] NULL,
    [importe] [decimal](12,2) NULL,
    [importe_mn] [decimal](12,2) NULL,
    [numero_cheque] [varchar](20) NULL,
    [flag_retencion] [char](1) NULL,
    [idtransaccion_notacredito] [int] NULL,
    [idcompensacion] [int] NULL,
    [secuencia] [int] NULL,
    [codigo_banco] [char](3) NULL,
    [idliquidacion] [int] NULL,
    [idempresa] [int] NULL,
    [dif_tc] [decimal](18,4) NULL,
    [idfinanciamiento] [int] NULL,
    [cuenta_banco] [varchar](100) NULL,
    [idpedido] [int] NULL,
    [flag_venta_personal] [char](1) NULL,
    [gift_card] [int] NULL,
    [nc_documento] [varchar](20) NULL,
    [codigo_movimiento_caja_ref] [int] NULL,
    [gift_fecha] [datetime] NULL,
    [documento_referencia] [varchar](50) NULL,
    [gift_saldo] [decimal](12,2) NULL,
    [flag_vale] [char](1) NULL,
    [flag_nc_otro_pos] [char](1) NULL,
    [tarjeta_cuotas] [int] NULL,
    [nc_origen] [varchar](20) NULL,
    [nc_saldo] [decimal](12,2) NULL,
    [nc_fecha] [datetime] NULL,
    [fecha_cobranza] [datetime] NULL,
    [flag_cancelacion_auto] [char](1) NULL
)
CREATE TABLE [dbo].[pedido_tipo] (
    [IDPEDIDO_TIPO] [int] NULL,
    [flag_cola] [char](1) NULL,
    [tipo] [char](1) NULL,
    [flag_txd] [char](1) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[permisoscolaboradores] (
    [TIPO] [char](1) NULL,
    [FECHA] [datetime] NULL,
    [NUM_DOC] [varchar](200) NULL
)
CREATE TABLE [dbo].[plan_cabecera] (
    [titulo] [varchar](80) NULL,
    [idplan] [int] IDENTITY(1,1) NOT NULL,
    [codigo_estado] [char](2) NULL,
    [codigo_marca] [int] NULL,
    [fecha_inicio] [datetime] NULL,
    [codigo_solicitante] [varchar](20) NULL,
    [idtemporada] [int] NULL,
    [tipo_plan] [varchar](200) NULL,
    [fecha_fin] [datetime] NULL
)
CREATE TABLE [dbo].[plan_contable_familia_lineas] (
    [cuenta_venta] [varchar](10) NULL,
    [codigo_categoria] [varchar](20) NULL,
    [codigo_linea] [varchar](20) NULL
)
CREATE TABLE [dbo].[plan_detalle] (
    [idplan] [int] NULL,
    [fase] [varchar](100) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [canal] [varchar](100) NULL,
    [usuario_actualizacion] [varchar](50) NULL,
    [idorden] [int] NULL,
    [IDCOLOR] [int] NULL,
    [idplan_ba] [int] IDENTITY(1,1) NOT NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL,
    [idcanal] [int] NULL,
    [codigo_marca] [int] NULL,
    [idsublinea] [int] NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [idsubcategoria] [int] NULL,
    [origen] [varchar](100) NULL,
    [idproveedor] [int] NULL,
    [idmes_activacion] [int] NULL,
    [idtemporada] [int] NULL,
    [idalmacen] [int] NULL,
    [idmaterial] [int] NULL,
    [color] [varchar](100) NULL,
    [idcliente] [int] NULL,
    [idtipotrabajo] [int] NULL,
    [descripcion_ba] [varchar](200) NULL,
    [CODIGO_PADRE] [varchar](20) NULL,
    [unds_totales] [decimal](18,4) NULL,
    [mes_activacion] [varchar](100) NULL,
    [costo_unit_mn_real] [decimal](18,4) NULL,
    [costo_fob_me_real] [decimal](18,4) NULL,
    [nro_pi] [varchar](100) NULL,
    [COSTO] [decimal](18,4) NULL,
    [costo_unit_local_neg] [decimal](18,4) NULL,
    [costo_unit_me_neg] [decimal](18,4) NULL,
    [costo_unit_local_ajus] [decimal](18,4) NULL,
    [costo_unit_me_ajus] [decimal](18,4) NULL,
    [costo_fob_me_ajus] [decimal](18,4) NULL,
    [costo_fob_me_neg] [decimal](18,4) NULL,
    [unid_tradicional] [decimal](18,4) NULL,
    [dist_tradicional] [decimal](18,4) NULL,
    [porcentaje_prom] [decimal](18,4) NULL,
    [curva_txd] [decimal](18,4) NULL,
    [talla4] [decimal](18,4) NULL,
    [boutique_a] [decimal](18,4) NULL,
    [talla3] [decimal](18,4) NULL,
    [curva_cluster_c] [decimal](18,4) NULL,
    [lifecycle] [varchar](100) NULL,
    [boutique_c] [decimal](18,4) NULL,
    [txd_a] [decimal](18,4) NULL,
    [ranking_vta_color] [varchar](100) NULL,
    [costo_fob_me_plan] [decimal](18,4) NULL,
    [costo_unit_me_plan] [decimal](18,4) NULL,
    [dist_txd] [decimal](18,4) NULL,
    [fecha_ampliada] [datetime] NULL,
    [detalle_lote] [varchar](100) NULL,
    [pvp] [decimal](18,4) NULL,
    [fechatienda] [datetime] NULL,
    [vta_retail] [decimal](18,4) NULL,
    [dist_cluster_b] [decimal](18,4) NULL,
    [unid_txd] [decimal](18,4) NULL,
    [unid_cluster_c] [decimal](18,4) NULL,
    [unds2] [decimal](18,4) NULL,
    [costo_unit_local_plan] [decimal](18,4) NULL,
    [fecha_ajustada] [datetime] NULL,
    [curva_cluster_b] [decimal](18,4) NULL,
    [unds3] [decimal](18,4) NULL,
    [tallas] [varchar](100) NULL,
    [curva] [varchar](100) NULL,
    [unds5] [decimal](18,4) NULL,
    [raya_print_solido] [varchar](100) NULL,
    [curva_tradicional] [decimal](18,4) NULL,
    [dist_cluster_a] [decimal](18,4) NULL,
    [talla2] [decimal](18,4) NULL,
    [talla1] [decimal](18,4) NULL,
    [porcentaje_gm_sb] [decimal](18,4) NULL,
    [unds6] [decimal](18,4) NULL,
    [talla7] [decimal](18,4) NULL,
    [contribucion] [decimal](18,4) NULL,
    [porcentaje_imu] [decimal](18,4) NULL,
    [descripcion] [varchar](100) NULL,
    [vta_costo] [decimal](18,4) NULL,
    [txd_b] [decimal](18,4) NULL,
    [unds_x_curva] [decimal](18,4) NULL,
    [mesa] [varchar](100) NULL,
    [vta_neta_sell_out] [decimal](18,4) NULL,
    [nombre_estilo] [varchar](100) NULL,
    [unid_cluster_a] [decimal](18,4) NULL,
    [unid_cluster_b] [decimal](18,4) NULL,
    [unds7] [decimal](18,4) NULL,
    [porcentaje_dscto] [decimal](18,4) NULL,
    [talla5] [decimal](18,4) NULL,
    [curva_cluster_a] [decimal](18,4) NULL,
    [evento] [varchar](100) NULL,
    [unds1] [decimal](18,4) NULL,
    [dist_cluster_c] [decimal](18,4) NULL,
    [talla6] [decimal](18,4) NULL,
    [flag_core] [char](1) NULL,
    [boutique_b] [decimal](18,4) NULL,
    [metros] [decimal](18,4) NULL,
    [unds4] [decimal](18,4) NULL,
    [flag_orden_compra] [char](1) NULL,
    [usuario_creacion] [varchar](30) NULL,
    [fecha_compra_oc] [datetime] NULL,
    [fecha_plan] [datetime] NULL,
    [embarque] [varchar](100) NULL,
    [fecha_creacion] [datetime] NULL,
    [idtalla] [int] NULL,
    [coleccion] [varchar](100) NULL
)
CREATE TABLE [dbo].[planificacion_modulo] (
    [IDMODULO] [int] NULL,
    [IDZONA] [int] NULL,
    [IDAREA] [int] NULL,
    [MODULO] [varchar](200) NULL
)
CREATE TABLE [dbo].[produccion_fases_movimiento] (
    [idot] [int] NULL,
    [idfase] [int] NULL,
    [fecha] [datetime] NULL,
    [Idfase_Anterior] [int] NULL
)
CREATE TABLE [dbo].[produccion_lotes] (
    [codigo_auxiliar] [varchar](20) NULL,
    [codigo_produccion] [int] NULL
)
CREATE TABLE [dbo].[produccion_od_receta] (
    [idod] [int] NULL,
    [costo_unitario] [decimal](18,4) NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [idcategoria] [int] NULL,
    [cantidad] [decimal](12,2) NULL,
    [descripcion] [varchar](200) NULL,
    [idreceta] [int] NULL
)
CREATE TABLE [dbo].[produccion_plantilla_cabecera] (
    [CODIGO_EMPRESA] [char](2) NULL,
    [glosa] [varchar](200) NULL,
    [codigo_marca] [int] NULL,
    [codigo_plantilla] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[produccion_plantilla_detalle] (
    [codigo_producto] [varchar](20) NULL,
    [codigo_plantilla] [int] NULL
)
CREATE TABLE [dbo].[productos_caracteristicas_masivo] (
    [iditem] [int] NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[productos_compras_masivo] (
    [codigo_compra] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[productos_genera_codigos] (
    [producto] [varchar](200) NULL,
    [codigo_producto] [varchar](20) NULL,
    [idsublinea] [int] NULL,
    [codigo_marca] [int] NULL,
    [producto2] [varchar](100) NULL,
    [tipo_producto] [int] NULL,
    [codigo_padre] [varchar](20) NULL,
    [coleccion] [varchar](200) NULL,
    [CODIGO_REFERENCIA] [varchar](20) NULL,
    [idauditoria] [int] NULL,
    [codigo_unimed] [varchar](20) NULL,
    [codigo_barras] [varchar](20) NULL,
    [idcategoria] [int] NULL,
    [idgrupo] [int] NULL,
    [idlinea] [int] NULL,
    [flag_padre] [char](1) NULL
)
CREATE TABLE [dbo].[productos_padre_vtex] (
    [CODIGO_PRODUCTO_VTEX2] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[productos_vtex] (
    [idsublinea] [int] NULL,
    [codigo_marca] [int] NULL,
    [codigo_padre] [varchar](20) NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [PRECIO] [decimal](12,2) NULL,
    [LINEA] [varchar](100) NULL,
    [idauditoria] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [tipo_producto] [int] NULL,
    [CARGA_VTEX] [varchar](200) NULL,
    [MARCA] [varchar](100) NULL,
    [CODIGO_VTEX_LIN] [varchar](20) NULL,
    [codigo_unimed] [varchar](20) NULL,
    [idgrupo] [int] NULL,
    [CODIGO_MARCA_VTEX] [varchar](20) NULL,
    [producto] [varchar](200) NULL
)
CREATE TABLE [dbo].[promocion_motor_combo] (
    [DESCUENTO] [decimal](12,2) NULL,
    [SECUENCIA] [int] NULL,
    [PRECIO_OFERTA] [decimal](18,4) NULL,
    [CODIGO_PRODUCTO2] [varchar](20) NULL,
    [IDMOTOR] [int] NULL,
    [CODIGO_PRODUCTO1] [varchar](20) NULL,
    [CODIGO_PRODUCTO4] [varchar](20) NULL,
    [CODIGO_PRODUCTO3] [varchar](20) NULL
)
CREATE TABLE [dbo].[promocion_motor_forma_pago] (
    [IDMOTOR] [int] NULL,
    [codigo_forma_pagoventa] [char](3) NULL,
    [forma_pagoventa] [varchar](100) NULL
)
CREATE TABLE [dbo].[promocion_motor_grupo] (
    [GRUPO2] [varchar](200) NULL,
    [SECUENCIA] [int] NULL,
    [GRUPO3] [varchar](200) NULL,
    [GRUPO1] [varchar](200) NULL,
    [IDMOTOR] [int] NULL
)
CREATE TABLE [dbo].[promocion_motor_parametros] (
    [FLAG_3GRUPOS] [char](1) NULL,
    [FLAG_REFERENCIAL] [char](1) NULL,
    [IDMOTOR] [int] NULL,
    [FLAG_TEMPORADAS] [char](1) NULL,
    [FLAG_LISTA_NEGRA] [char](1) NULL,
    [FLAG_TIPOCOMPRA] [char](1) NULL,
    [FLAG_LISTA_PRODUCTOS] [char](1) NULL,
    [FLAG_CONVENIOS] [char](1) NULL,
    [FLAG_MARCA] [char](1) NULL,
    [IDMOTOR_PARAMETRO] [int] NULL,
    [FLAG_TIPO_COMPRA] [char](1) NULL,
    [FLAG_DNI] [char](1) NULL,
    [FLAG_ACUMULA_PUNTOS] [char](1) NULL,
    [FLAG_CATEGORIAS] [char](1) NULL,
    [FLAG_COMBO] [char](1) NULL,
    [FLAG_2DO_PRODUCTO] [char](1) NULL,
    [FLAG_LISTA_PRECIO_OFERTA] [char](1) NULL,
    [FLAG_GLOBAL] [char](1) NULL,
    [FLAG_LISTA_PRODUCTOS2] [char](1) NULL,
    [CODIGO_VALE_GENERICO] [varchar](20) NULL,
    [FLAG_MANUAL] [char](1) NULL,
    [FLAG_CATEGORIAS2] [char](1) NULL,
    [FLAG_VALE_AUTO] [char](1) NULL,
    [FLAG_GRATIS] [char](1) NULL,
    [FLAG_VALE_GENERICO] [char](1) NULL
)
CREATE TABLE [dbo].[promocion_motor_tipo_promocion] (
    [GLOSA] [varchar](200) NULL,
    [TIPO_PROMOCION] [varchar](200) NULL,
    [IDTIPO_PROMOCION] [int] NULL,
    [PORC_DESCUENTO_MINIMO] [decimal](18,4) NULL,
    [PRECIO_OFERTA] [decimal](18,4) NULL,
    [CANTIDAD_COMPRA] [int] NULL,
    [CANTIDAD_TICKET_MAXIMO] [int] NULL,
    [CANTIDAD_PAGO] [int] NULL,
    [ONOMASTICO_CANTIDAD_ITEMS_MAXIMO] [int] NULL,
    [CANTIDAD_MINIMA_UNIDADES] [int] NULL
)
CREATE TABLE [dbo].[reloj_marcador] (
    [IDRELOJ] [int] NULL,
    [RELOJ] [varchar](100) NULL
)
CREATE TABLE [dbo].[reposiciones_colas] (
    [FLAG_ENVIADO] [char](1) NULL,
    [IDREPOSICION] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_tienda_linea] (
    [IDLOCAL] [int] NULL,
    [lead_time] [int] NULL,
    [iop_days] [varchar](200) NULL,
    [IDLINEA] [int] NULL,
    [fecha_registro] [datetime] NULL,
    [prioridad] [varchar](100) NULL,
    [flag_linea_habilitado] [char](1) NULL,
    [order_cycle] [varchar](100) NULL,
    [safety_stock] [decimal](18,4) NULL,
    [iditem_temporada] [int] NULL,
    [outl_days] [varchar](200) NULL,
    [CODIGO_MARCA_TIENDA] [varchar](20) NULL,
    [IDCATEGORIA] [int] NULL,
    [venta_ultima_semana_un] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[ripleyreportb2b] (
    [FECHA] [datetime] NULL
)
CREATE TABLE [dbo].[rrhh_colaborador] (
    [idsucursal] [int] NULL,
    [idtorberio] [int] NULL
)
CREATE TABLE [dbo].[rrhh_sucursal] (
    [SUCURSAL] [varchar](100) NULL,
    [idsucursal] [int] NULL
)
CREATE TABLE [dbo].[seguimiento_documento] (
    [SECUENCIA] [int] NULL,
    [IDSITUACION] [int] NULL,
    [NUMERO_UNICO] [int] NULL,
    [IDTRANSACCION] [int] NULL,
    [CODIGO_BANCO] [char](3) NULL,
    [IDSITUACION_DETALLE] [int] NULL
)
CREATE TABLE [dbo].[tipo_cuenta] (
    [tipo_cuenta] [int] NULL,
    [descripcion] [varchar](200) NULL
)
CREATE TABLE [dbo].[vw_motor_ventas_jm] (
    [IDTRANSACCION] [int] NULL
)
CREATE TABLE [dbo].[vw_precios_vtex] (
    [CODIGO_PADRE] [varchar](20) NULL
)
CREATE TABLE [dbo].[vw_transferencias] (
    [IDREPOSICION] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [CANTIDAD] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[vw_vtex] (
    [IDALMACEN] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [CODIGO_PADRE] [varchar](20) NULL
)
CREATE TABLE [dbo].[almacenes_ubigeo] (
    [IDALMACEN] [int] NULL,
    [UBIGEO_DINET] [varchar](10) NULL
)
CREATE TABLE [dbo].[productos_carga_vtex] (
    [CODIGO_PRODUCTO] [varchar](20) NULL
)
CREATE TABLE [dbo].[vw_stockalafecha_costos] (
    [idalmacen] [int] NULL,
    [idempresa] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [stock_fecha] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[m_diseno_productos] (
    [codigo_diseno] [int] NULL,
    [codigo_empresa] [char](2) NULL,
    [diseno] [varchar](100) NULL
)
CREATE TABLE [dbo].[cabecera_inventario] (
    [codigo_inventario] [varchar](20) NULL,
    [codigo_empresa] [char](2) NULL,
    [codigo_almacen] [char](2) NULL,
    [fecha] [datetime] NULL,
    [glosa] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL,
    [fecha_actualiza] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [fecha_creacion] [datetime] NULL,
    [maquina_creacion] [varchar](50) NULL,
    [usuario_creacion] [varchar](30) NULL
)
CREATE TABLE [dbo].[descuentos_manuales_acceso] (
    [NOMBRES] [varchar](100) NULL,
    [NUMERO_DOCUMENTO] [int] NULL,
    [CODIGO_ESTADO] [char](2) NULL,
    [idsucursal] [int] NULL
)
CREATE TABLE [dbo].[m_operadores] (
    [operador] [varchar](200) NULL,
    [idoperador] [int] IDENTITY(1,1) NOT NULL
)
CREATE TABLE [dbo].[m_tipo_movimientocaja] (
    [codigo_tipo_movimientocaja] [varchar](20) NULL,
    [abreviado] [varchar](20) NULL,
    [ingreso_egreso] [char](1) NULL,
    [tipo_movimientocaja] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_actualizacion] [varchar](50) NULL,
    [fecha_actualizacion] [datetime] NULL,
    [usuario_actualizacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[produccion_od_talla_color] (
    [CANTIDAD] [decimal](12,2) NULL,
    [IDOD] [int] NULL,
    [idtalla] [int] NULL,
    [idcolor] [int] NULL
)
CREATE TABLE [dbo].[promocion_motor_categorias_lineas] (
    [SECUENCIA] [int] NULL,
    [IDLINEA] [int] NULL,
    [IDMOTOR] [int] NULL,
    [IDCATEGORIA] [int] NULL,
    [DESCUENTO] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[promocion_motor_categorias_lineas_2] (
    [SECUENCIA] [int] NULL,
    [PRECIO_OFERTA] [decimal](18,4) NULL,
    [IDLINEA] [int] NULL,
    [DESCUENTO] [decimal](18,4) NULL,
    [IDMOTOR] [int] NULL,
    [IDCATEGORIA] [int] NULL
)
CREATE TABLE [dbo].[promocion_motor_convenio] (
    [DESCUENTO] [decimal](18,4) NULL,
    [IDMOTOR] [int] NULL,
    [SECUENCIA] [int] NULL,
    [NOMBRE] [varchar](100) NULL,
    [RUC] [varchar](20) NULL,
    [TOPEMAXIMO] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[promocion_motor_marcas] (
    [IDMOTOR] [int] NULL,
    [CODIGO_MARCA] [int] NULL
)
CREATE TABLE [dbo].[promocion_motor_parametros_caracteristicas] (
    [IDMOTOR_PARAMETRO] [int] NULL,
    [IDMOTOR] [int] NULL,
    [IDITEM] [int] NULL
)
CREATE TABLE [dbo].[promocion_motor_productos] (
    [IDMOTOR] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [DESCUENTO] [decimal](18,4) NULL,
    [FLAG_LISTA_NEGRA] [char](1) NULL,
    [PRECIO_OFERTA] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[promocion_motor_productos_2] (
    [IDMOTOR] [int] NULL,
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [DESCUENTO] [decimal](18,4) NULL,
    [FLAG_LISTA_NEGRA] [char](1) NULL,
    [PRECIO_OFERTA] [decimal](18,4) NULL
)
CREATE TABLE [dbo].[promocion_motor_sucursales] (
    [IDEMPRESA] [int] NULL,
    [IDMOTOR] [int] NULL,
    [IDSUCURSAL] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_interfaces] (
    [interface] [varchar](200) NULL,
    [idinterfaces] [int] IDENTITY(1,1) NOT NULL,
    [abreviado] [varchar](20) NULL
)
CREATE TABLE [dbo].[reposiciones_tienda_sku] (
    [codigo_producto] [varchar](20) NULL,
    [parametro_maximo] [decimal](18,4) NULL,
    [IDLOCAL] [int] NULL,
    [parametro_minimo] [decimal](18,4) NULL,
    [fecha_actualiza] [datetime] NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL
)
CREATE TABLE [dbo].[reposiciones_tipo] (
    [IDTIPO] [int] NULL,
    [TIPO] [char](1) NULL,
    [flag_automatico] [char](1) NULL,
    [codigo_estado] [char](2) NULL,
    [dias_vencimiento] [int] NULL,
    [nro_items] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_local_rutas] (
    [IDLOCAL] [int] NULL,
    [FLAG_MIERCOLES] [char](1) NULL,
    [FLAG_DOMINGO] [char](1) NULL,
    [FLAG_MARTES] [char](1) NULL,
    [FLAG_LUNES] [char](1) NULL,
    [FLAG_VIERNES] [char](1) NULL,
    [FLAG_SABADO] [char](1) NULL,
    [FLAG_JUEVES] [char](1) NULL
)
CREATE TABLE [dbo].[vista_talleres] (
    [persona] [varchar](200) NULL,
    [idpersona] [int] NULL
)
GO

-- Tables and columns that the DAO classes Q..Z name, each with every column the library's SQL
-- names for it (RabbitMQ_DAO, Reposiciones*, Requerimiento_Kardex_DAO, Rpt_*, RPTComercial_DAO, RPT_Produccion_DAO, SRI_*, Saldos*,
-- Sede*, Seguridad_DAO, Separaciones_DAO, SeparacionStock_DAO, Serie*, SkuClientes_DAO, Sucursal*, TRANSFORMACIONES_DAO, TarjetaTipo_DAO,
-- Telas_DAO, Temporada_DAO, TicketRecaudacion_DAO, Tipo*, TomaInventario_DAO, Transferencia_Banco_DAO, Transportista_DAO, Ubicacion_DAO,
-- UsuarioDAO, Usuario_DAO, VTEX_ALMACENES_WHITELABELS_DAO, Vale*, Varios_DAO, Vendedor_DAO, Venta_DAO, Voucher*, Zona*, Zonificacion_DAO).
CREATE TABLE [dbo].[DISTRIBUCION_MODULOS] (
    [idmodulo] [int] NULL,
    [modulo] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[DISTRIBUCION_RUTAS] (
    [idruta] [int] NULL,
    [ruta] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[distribucion_zonas] (
    [idzona] [int] NULL,
    [zona] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[MANTENIMIENTO_TIPO_LOCALIZACION] (
    [idtipo_localizacion] [int] IDENTITY(1,1) NOT NULL,
    [tipo_localizacion] [varchar](200) NULL,
    [nivel] [int] NULL
)
CREATE TABLE [dbo].[M_SUCURSALES_USUARIO_TIENDA] (
    [idsucursal] [int] NULL,
    [codigo_usuario] [varchar](20) NULL,
    [idempresa] [int] NULL
)
CREATE TABLE [dbo].[SUCURSALES_MARCAS] (
    [idsucursal] [int] NULL,
    [codigo_marca] [int] NULL
)
CREATE TABLE [dbo].[REPOSICIONES_ANALISIS_VENTA] (
    [codigo_marca_producto] [varchar](20) NULL,
    [codigo_marca_tienda] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [codigo_tienda] [varchar](20) NULL,
    [coleccion] [varchar](200) NULL,
    [fecha_registro] [datetime] NULL,
    [idcategoria] [int] NULL,
    [iditem_temporada] [int] NULL,
    [idlinea] [int] NULL,
    [idlocal] [int] NULL,
    [parametro_venta] [decimal](18, 4) NULL,
    [venta_s0] [decimal](18, 4) NULL,
    [venta_s1] [decimal](18, 4) NULL,
    [venta_s2] [decimal](18, 4) NULL,
    [venta_s3] [decimal](18, 4) NULL,
    [venta_s4] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[REPOSICIONES_REPO_MARCA_PRODUCTO] (
    [iditem_temporada] [int] NULL,
    [codigo_marca_producto] [varchar](20) NULL
)
CREATE TABLE [dbo].[REPOSICIONES_SOQ] (
    [codigo_marca_producto] [varchar](20) NULL,
    [codigo_producto] [varchar](20) NULL,
    [coleccion] [varchar](200) NULL,
    [disponible_cd] [decimal](18, 4) NULL,
    [disponible_real] [decimal](18, 4) NULL,
    [fecha_registro] [datetime] NULL,
    [idcategoria] [int] NULL,
    [idlinea] [int] NULL,
    [idlocal] [int] NULL,
    [iop_units] [decimal](18, 4) NULL,
    [outl_units] [decimal](18, 4) NULL,
    [outline_maximo_un] [decimal](18, 4) NULL,
    [pedido] [decimal](18, 4) NULL,
    [prioridad] [varchar](200) NULL,
    [soq] [decimal](18, 4) NULL,
    [stock_tienda] [decimal](18, 4) NULL,
    [transito_tienda] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[REPOSICION_PARAMETRO_CATEGORIA] (
    [idcategoria] [int] NULL,
    [codigo_marca] [int] NULL,
    [porc_s0] [decimal](18, 4) NULL,
    [porc_s1] [decimal](18, 4) NULL,
    [porc_s2] [decimal](18, 4) NULL,
    [porc_s3] [decimal](18, 4) NULL,
    [porc_s4] [decimal](18, 4) NULL,
    [categoria] [varchar](200) NULL,
    [flag_categoria_comercial] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [fecha_actualiza] [datetime] NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [maquina_actualiza] [varchar](50) NULL
)
CREATE TABLE [dbo].[REPOSICION_PARAMETRO_ROL_PEDIDO] (
    [idrol_pedido] [int] IDENTITY(1,1) NOT NULL,
    [dia_lunes] [int] NULL,
    [dia_martes] [int] NULL,
    [dia_miercoles] [int] NULL,
    [dia_jueves] [int] NULL,
    [dia_viernes] [int] NULL,
    [dia_sabado] [int] NULL,
    [dia_domingo] [int] NULL,
    [periodo] [int] NULL
)
CREATE TABLE [dbo].[Reposiciones_Canal] (
    [idcanal] [int] IDENTITY(1,1) NOT NULL,
    [canal] [varchar](200) NULL
)
CREATE TABLE [dbo].[TRANSFORMACIONES_PRODUCTOS] (
    [idtransformacion] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [entrada_salida] [char](1) NULL,
    [secuencia] [int] NULL,
    [cantidad] [decimal](18, 8) NULL,
    [costo_unitario] [decimal](18, 8) NULL,
    [fecha_entrada] [datetime] NULL,
    [idorden] [int] NULL,
    [flag_servicio] [char](1) NULL,
    [idkardex_entrada] [int] NULL,
    [idkardex_salida] [int] NULL,
    [FECHA_SALIDA] [datetime] NULL
)
CREATE TABLE [dbo].[VISTA_VENTAS_CLIENTES_RANKING] (
    [idpersona] [int] NULL,
    [persona] [varchar](200) NULL,
    [xidentidad] [varchar](50) NULL,
    [numero_identidad] [varchar](20) NULL,
    [flag_madre] [char](1) NULL,
    [ubicacion_geografica] [varchar](200) NULL,
    [direccion] [varchar](200) NULL,
    [telefono] [varchar](50) NULL,
    [email1] [varchar](100) NULL,
    [importe_total] [decimal](12,2) NULL,
    [imp_xcobrar] [decimal](18, 4) NULL,
    [apellido_paterno] [varchar](50) NULL,
    [apellido_materno] [varchar](50) NULL,
    [nombres] [varchar](100) NULL,
    [movil] [varchar](20) NULL,
    [cumpleanio] [varchar](4) NULL,
    [fecha_admision] [datetime] NULL,
    [unidades] [decimal](18, 4) NULL,
    [idempresa] [int] NULL,
    [codigo_estado] [char](2) NULL,
    [idsucursal] [int] NULL,
    [fecha_documento] [datetime] NULL
)
CREATE TABLE [dbo].[VW_STOCK_MAYORISTA] (
    [codigo_producto] [varchar](20) NULL,
    [cantidad] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[archivo_documento_cabecera] (
    [idarchivo] [int] NULL,
    [idarea] [int] NULL,
    [usuario_registro] [varchar](50) NULL,
    [usuario_responsable] [varchar](50) NULL,
    [fecha_registro] [datetime] NULL,
    [fecha_vencimiento] [date] NULL,
    [idubicacion_almacen] [int] NULL,
    [idubicacion_zona] [int] NULL,
    [idubicacion_area] [int] NULL,
    [idubicacion_fila] [int] NULL,
    [idubicacion] [int] NULL,
    [glosa] [varchar](200) NULL
)
CREATE TABLE [dbo].[archivo_documento_detalle] (
    [idarchivo] [int] NULL,
    [idsecuencia] [int] NULL,
    [idempresa] [int] NULL,
    [ano_documento] [int] NULL,
    [mes_documento] [int] NULL,
    [idsucursal] [int] NULL,
    [idubicacion_tipo] [int] NULL,
    [numero_serie] [int] NULL,
    [correlativo_inicial] [int] NULL,
    [correlativo_final] [int] NULL,
    [glosa] [varchar](200) NULL
)
CREATE TABLE [dbo].[inventarios_zonas] (
    [idzona] [int] IDENTITY(1,1) NOT NULL,
    [zona] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_personas_trabajador_local] (
    [idpersona] [int] NULL,
    [idlocal] [int] NULL
)
CREATE TABLE [dbo].[m_personas_trabajador_sede] (
    [idsede] [int] NULL,
    [sede] [varchar](200) NULL,
    [abreviado] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_rango_horas_venta] (
    [rango] [int] NULL,
    [desde] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_serie_documentos] (
    [codigo_empresa] [char](2) NULL,
    [codigo_documento] [varchar](3) NULL,
    [numero_serie] [int] NULL,
    [numero_items] [int] NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL,
    [numero_inicio] [int] NULL,
    [numero_fin] [int] NULL,
    [numero_actual] [int] NULL,
    [codigo_almacen] [char](2) NULL,
    [flag_packing] [char](1) NULL,
    [codigo_punto_emision] [varchar](20) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [codigo_empresa_central] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_sucursales_empresa] (
    [codigo_empresa] [char](2) NULL,
    [codigo_sucursal] [varchar](20) NULL,
    [sucursal] [varchar](100) NULL,
    [server] [varchar](200) NULL,
    [db] [varchar](200) NULL,
    [pwd] [varchar](200) NULL,
    [usuario] [varchar](50) NULL,
    [codigo_empresa_central] [varchar](20) NULL
)
CREATE TABLE [dbo].[m_sucursales_ubicacion] (
    [idsucursal] [int] NULL,
    [ubigeo] [varchar](6) NULL,
    [idoperador] [int] NULL,
    [flag_centro_comercial] [char](1) NULL,
    [idcentro_comercial] [int] NULL,
    [idpais] [varchar](20) NULL,
    [iddepartamento] [varchar](20) NULL,
    [idprovincias] [varchar](20) NULL,
    [iddistrito] [varchar](20) NULL,
    [codigo] [varchar](20) NULL,
    [idzona] [int] NULL
)
CREATE TABLE [dbo].[reporteconcesionario] (
    [fecha] [datetime] NULL,
    [importe] [decimal](12,2) NULL,
    [nro_caja] [int] NULL,
    [nro_trx] [int] NULL,
    [docanulado] [int] NULL,
    [fechatrunc] [datetime] NULL,
    [monto] [decimal](18, 4) NULL,
    [sucursal] [varchar](100) NULL,
    [numerotrx] [int] NULL,
    [nrocaja] [int] NULL
)
CREATE TABLE [dbo].[reposicion_parametro_lista_blanca] (
    [idlista_blanca] [int] NULL,
    [fecha] [datetime] NULL,
    [periodo] [int] NULL,
    [glosa] [varchar](200) NULL
)
CREATE TABLE [dbo].[reposiciones_cubicaje_local] (
    [idlocal_cubicaje] [int] NULL,
    [idlocal] [int] NULL,
    [idmarca] [int] NULL,
    [idlinea] [int] NULL,
    [cantidad] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[reposiciones_local_categorias] (
    [idlocal] [int] NULL,
    [idcategoria] [int] NULL,
    [iditem] [int] NULL,
    [codigo_marca] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_local_color] (
    [idlocal_color] [int] NULL,
    [idlocal] [int] NULL,
    [idcolor] [int] NULL,
    [cantidad] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[reposiciones_local_cuota] (
    [idcuota] [int] IDENTITY(1,1) NOT NULL,
    [fecha] [datetime] NULL,
    [importe] [decimal](12,2) NULL,
    [idlocal] [int] NULL,
    [codigo_moneda] [char](2) NULL,
    [contribucion] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_local_lineas] (
    [idlocal] [int] NULL,
    [idlinea] [int] NULL,
    [idcategoria] [int] NULL,
    [iditem] [int] NULL,
    [codigo_marca] [int] NULL,
    [safety_stock] [decimal](18, 4) NULL,
    [outline_max_linea] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[reposiciones_local_temporadas] (
    [idlocal] [int] NULL,
    [iditem] [int] NULL,
    [codigo_marca] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_parametros] (
    [idparametro] [int] NULL,
    [idcaracteristica_color] [int] NULL,
    [idcaracteristica_talla] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_parametros_auto] (
    [idparametro_auto] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [idlocal] [int] NULL,
    [metodo] [varchar](200) NULL,
    [curva_min] [decimal](18, 4) NULL,
    [curva_max] [decimal](18, 4) NULL,
    [observaciones] [varchar](200) NULL
)
CREATE TABLE [dbo].[reposiciones_plantilla_curvas] (
    [idcurva] [int] NULL,
    [idmarca] [int] NULL,
    [idlinea] [int] NULL,
    [idtalla] [int] NULL,
    [cantidad] [int] NULL
)
CREATE TABLE [dbo].[reposiciones_repo_temporadas] (
    [secuencia] [int] NULL,
    [iditem_temporada] [int] NULL,
    [idagencia] [int] NULL,
    [ubigeo] [varchar](6) NULL,
    [dias_total_entrega] [int] NULL,
    [tarifa_base_kg] [decimal](18, 4) NULL,
    [tarifa_adicional_kg] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[sri_autorizaciones] (
    [codigo_documento] [varchar](3) NULL,
    [tipo_identidad] [char](2) NULL,
    [numero_identidad] [varchar](20) NULL,
    [autorizacion] [varchar](200) NULL,
    [establecimiento] [int] NULL,
    [punto_emision] [int] NULL,
    [desde] [int] NULL,
    [hasta] [int] NULL,
    [fecha_emision] [datetime] NULL,
    [fecha_caducidad] [datetime] NULL,
    [idauditoria] [int] NULL,
    [numero_actual] [int] NULL,
    [referencia] [varchar](200) NULL,
    [idplantilla] [int] NULL,
    [idsucursal] [int] NULL
)
CREATE TABLE [dbo].[sri_t3_concepto_retencion] (
    [codigo_concepto_retencion] [varchar](20) NULL,
    [concepto_retencion] [varchar](200) NULL,
    [porcentaje] [decimal](18,2) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[sri_t5_sustento_comprobante] (
    [codigo_sustento] [varchar](20) NULL,
    [tipo_sustento] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[ticket_recaudacion_detalle] (
    [idticket] [int] NULL,
    [codigo_producto] [varchar](20) NULL,
    [cantidad] [decimal](12,2) NULL,
    [precio_unitario] [decimal](12,4) NULL,
    [porc_dscto1] [decimal](18, 4) NULL,
    [porc_dscto2] [decimal](18, 4) NULL,
    [importe_total] [decimal](12,2) NULL,
    [glosa_descuento] [varchar](200) NULL,
    [cantidad_regalo] [decimal](12,2) NULL
)
CREATE TABLE [dbo].[vales_motivos] (
    [idmotivo] [int] NULL,
    [motivo] [varchar](200) NULL,
    [codigo_estado] [char](2) NULL,
    [idauditoria] [int] NULL
)
CREATE TABLE [dbo].[vista_colores] (
    [idcolor] [int] NULL,
    [color] [int] NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[vista_tallas] (
    [idtalla] [int] NULL,
    [color] [int] NULL,
    [abreviado] [varchar](20) NULL,
    [codigo_estado] [char](2) NULL
)
CREATE TABLE [dbo].[PRODUCCION_OD_TALLAS] (
    [idod] [int] NULL,
    [idtalla] [int] NULL
)
CREATE TABLE [dbo].[produccion_od_colores] (
    [idod] [int] NULL,
    [idcolor] [int] NULL
)
CREATE TABLE [dbo].[REPOSICION_PARAMETRO_LINEA] (
    [idlinea] [int] NULL,
    [idcategoria] [int] NULL,
    [codigo_marca] [int] NULL,
    [porc_s0] [decimal](18, 4) NULL,
    [porc_s1] [decimal](18, 4) NULL,
    [porc_s2] [decimal](18, 4) NULL,
    [porc_s3] [decimal](18, 4) NULL,
    [porc_s4] [decimal](18, 4) NULL,
    [categoria] [varchar](200) NULL,
    [flag_categoria_comercial] [char](1) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [fecha_actualiza] [datetime] NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [maquina_actualiza] [varchar](50) NULL
)
CREATE TABLE [dbo].[SEPARACION_TIPO] (
    [idseparacion_tipo] [int] NULL,
    [separacion] [varchar](100) NULL
)
CREATE TABLE [dbo].[almacenes_sucursal] (
    [idalmacen] [int] NULL,
    [idsucursal] [int] NULL
)
CREATE TABLE [dbo].[caracteristica] (
    [idcaracteristica] [int] NULL,
    [caracteristica] [varchar](100) NULL
)
CREATE TABLE [dbo].[m_tipo_persona] (
    [tipo_persona] [int] NULL,
    [descripcion] [varchar](200) NULL
)
CREATE TABLE [dbo].[reposiciones_tipo_nodos] (
    [idtipo] [int] NULL,
    [flag_origen_dinamico] [char](1) NULL,
    [flag_destino_dinamico] [char](1) NULL
)
CREATE TABLE [dbo].[vista_costos_sku] (
    [codigo_producto] [varchar](20) NULL,
    [idempresa] [int] NULL,
    [costo_unitario] [decimal](18, 4) NULL
)
CREATE TABLE [dbo].[archivo_ubicacion_zona] (
    [idubicacion_zona] [int] NULL,
    [ubicacion_zona] [varchar](200) NULL
)
CREATE TABLE [dbo].[m_canal_negocio] (
    [codigo_canal] [varchar](10) NULL,
    [canal] [varchar](200) NULL
)
CREATE TABLE [dbo].[comedor] (
    [idcomedor] [int] NULL,
    [comedor] [varchar](200) NULL
)
CREATE TABLE [dbo].[erp_usuario_sucursal] (
    [codigo_usuario] [varchar](20) NULL,
    [idsucursal] [int] NULL
)
CREATE TABLE [dbo].[RabbitMQ_SEND] (
    [secuencia] [int] NULL
)
CREATE TABLE [dbo].[reposicion_parametro_marca] (
    [codigo_marca] [int] NULL,
    [usuario_creacion] [varchar](30) NULL,
    [maquina_creacion] [varchar](50) NULL,
    [fecha_creacion] [datetime] NULL,
    [usuario_actualiza] [varchar](30) NULL,
    [maquina_actualiza] [varchar](50) NULL,
    [fecha_actualiza] [datetime] NULL
)
CREATE TABLE [dbo].[USUARIOS_VERSIONES] (
    [codigo_usuario] [varchar](20) NULL,
    [maquina] [varchar](100) NULL,
    [version] [varchar](50) NULL,
    [fecha] [datetime] NULL,
    [idsucursal] [int] NULL,
    [sistema] [varchar](200) NULL
)
GO

-- The views and staging tables read with SELECT * or loaded by SqlBulkCopy from the caller's table (MotorPromociones_DAO, Producto_DAO)
CREATE TABLE [dbo].[VW_VALES_ARROW_ON] (
    [NUMERO_VALE] [varchar](20) NULL,
    [IDMOTOR] [int] NULL,
    [FLAG_GENERICO] [char](1) NULL,
    [PORC_VALE] [decimal](5,2) NULL
)
CREATE TABLE [dbo].[PRODUCTOS_CODIGOS_MASIVOS] (
    [CODIGO_PRODUCTO] [varchar](20) NULL
)
CREATE TABLE [dbo].[tmp_PRODUCTOS] (
    [CODIGO_PRODUCTO] [varchar](20) NULL
)
CREATE TABLE [dbo].[vw_detalle_productos] (
    [CODIGO_PRODUCTO] [varchar](20) NULL,
    [PRODUCTO] [varchar](150) NULL
)
GO
