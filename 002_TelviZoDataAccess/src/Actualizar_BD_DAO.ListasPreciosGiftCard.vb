' Brings a SQL Server database up to a newer schema by creating tables and adding columns. Each
' shared function first asks Existe_Tabla or Existe_Campo about its target and returns True
' without running anything when the answer is positive, so a step can be called again after it has
' succeeded. Otherwise it runs one literal DDL batch through an Enterprise Library SqlDatabase on
' General.Conexion and returns whether ExecuteNonQuery gave a nonzero result. The price list
' tables are linked by foreign keys, so M_PRECIOS and LISTA_PRECIOS_CABECERA must exist before
' LISTA_PRECIOS_DETALLE, and that table must exist before LISTA_PRECIOS_DETALLE_ITEM. The
' referenced tables AUDITORIA_TABLA, M_ESTADOS, M_MONEDA and PRODUCTOS, and user types such as
' CODIGO2, FLAG and PORCENTAJE, must already exist.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlServerCe
Partial Public Class Actualizar_BD_DAO

#Region "Actualizaciones Marzo 2017"

    ''' <summary>
    ''' Creates the settings table and inserts its first row in the same step, using the idempresa
    ''' app setting. Only IDEMPRESA is NOT NULL, so every other column of that row starts as NULL.
    ''' The early return when the table exists means the seed insert runs only together with the
    ''' creation, never on its own.
    ''' </summary>
    Public Shared Function Tabla_Add_COMERCIAL_PARAMETROS() As Boolean
        If Existe_Tabla("COMERCIAL_PARAMETROS") > 0 Then Return True
        ' IDEMPRESA is the clustered primary key, so the table holds at most one row per company
        ' id, and a second insert with the same id fails.
        Dim strCreateTable As String = "SET XACT_ABORT ON;
BEGIN TRANSACTION;
CREATE TABLE [dbo].[COMERCIAL_PARAMETROS](
	[CODIGO_EMPRESA] [dbo].[CODIGO2] NULL,
	[CODIGO_ALMACEN] [dbo].[CODIGO2] NULL,
	[TIPO_AUXILIAR] [dbo].[CODIGO2] NULL,
	[CODIGO_AUXILIAR] [dbo].[NUMERO_ENTERO] NULL,
	[CODIGO_LISTA] [dbo].[NUMERO_ENTERO] NULL,
	[FECHA_CREACION] [datetime] NULL,
	[USUARIO_CREACION] [varchar](15) NULL,
	[MAQUINA_CREACION] [varchar](15) NULL,
	[FECHA_ACTUALIZACION] [datetime] NULL,
	[USUARIO_ACTUALIZACION] [varchar](15) NULL,
	[MAQUINA_ACTUALIZACION] [varchar](15) NULL,
	[APLICA_TOTAL_NC] [char](1) NULL,
	[TOP_REPORTE_NEGATIVOS] [smallint] NULL,
	[MOV_SAL_CANJE] int,
	[MOV_ING_DEV_CANJE] int,
	[MOV_SAL_VENTA] int,
	[MOV_ING_DEV_VENTA] int,
	[MOV_SAL_TRANS] int,
	[MOV_ING_TRANS] int,
	[DOC_PART_ING] char(3),
	[DOC_PART_SAL] char(3),
	[DOC_GUIA_REM] char(3),
	[FLAG_NUMERADOR_CAJA] [char](1) NULL,
	[CODIGO_CANAL] [char](2) NULL,
	[CODIGO_ADELANTO] [varchar](20) NULL,
	[PUERTO_IMPRESION] [varchar](50) NULL,
	[NOMBRE_TIENDA] [varchar](50) NULL,
	[MOV_ING_DESPACHO] [char](2) NULL,
	[FLAG_CENTRAL] [char](1) NULL,
	[FLAG_SEPARACIONES] [char](1) NULL,
	[FLAG_VENTA_PERSONAL] [char](1) NULL,
	[PORC_VENTA_PERSONAL] [decimal](10, 2) NULL,
	[FLAG_REQUIERE_OBS_DSCTO] [char](1) NULL,
	[FLAG_IMPORTARLISTA_OMITIR_DSCTO] [char](1) NULL,
	[CODIGO_UBIGEO] [int] NULL,
	[RAZON_SOCIAL] [varchar](100) NULL,
	[DIRECCION1] [varchar](80) NULL,
	[DIRECCION2] [varchar](80) NULL,
	[RUC] [varchar](15) NULL,
	[TELEFONO] [varchar](80) NULL,
	[FLAG_BLOQUEA_CIERRE_DIARIO_POS] [char](1) NULL,
	[FLAG_PERMITE_SALIDAS_SIN_STOCK] [char](1) NULL,
	[GIRO] [varchar](100) NULL,
	[FLAG_REIMPRIMIR] [char](1) NULL,
	[RUTA_IMAGENES_PRODUCTOS] [varchar](100) NULL,
	[RUTA_IMAGENES_TARJETAS] [varchar](100) NULL,
	[FLAG_DOC_OBLIGATORIO] [char](1) NULL,
	[IMPORTE_DOC_OBLIGATORIO] [decimal](12, 2) NULL,
	[IMPRESION_ETIQUETAS] [text] NULL,
	[PUERTO_CODIGO_BARRA] [varchar](50) NULL,
	[FLAG_VENTA_CREDITO] [char](1) NULL,
	[PWD_VENTA_CREDITO] [varchar](30) NULL,
	[FLAG_ACTUALIZA_PRECIO] [char](1) NULL,
	[RUTA_IMAGENES_CATEGORIAS] [varchar](100) NULL,
	[FLAG_GIFT_CARD] [char](1) NULL,
	[FLAG_RETRAIL] [char](1) NULL,
	[FLAG_FAST_FOOD] [char](1) NULL,
	[RUTA_IMAGENES_LINEAS] [varchar](100) NULL,
	[RUTA_IMAGENES_SUBLINEAS] [varchar](100) NULL,
	[RUTA_LOGO_COMERCIAL] [varchar](100) NULL,
	[FLAG_STOCK_CERO_CONSULTAS] [char](1) NULL,
	[FLAG_RESTAURANT] [char](1) NULL,
	[COLUMNAS_ETIQUETA] [int] NULL,
	[FLAG_CHEQUE] [char](1) NULL,
	[FLAG_TARJETA_CREDITO] [char](1) NULL,
	[REDONDEA_IGV] [char](1) NULL,
	[FLAG_NO_TICKET_FT] [char](1) NULL,
	[FLAG_NO_TICKET_NC] [char](1) NULL,
	[RUTA_REPORTES] [varchar](100) NULL,
	[RUTA_IMAGENES_GENERICOS] [varchar](100) NULL,
	[FLAG_GIFT_CARD_NO_BV_FT] [char](1) NULL,
	[FLAG_SALUDO_ONOMASTICO] [char](1) NULL,
	[DIAS_ANTES_ONOMASTICO] [int] NULL,
	[DIAS_DESPUES_ONOMASTICO] [int] NULL,
	[FLAG_MOSTRAR_IMAGEN] [char](1) NULL,
	[CODIGO_ADELANTO_SEPARACION] [varchar](20) NULL,
    [flag_replicar_clientes_sedecentral] [varchar](1) NULL,
    [idalmacen] int,
[idlista] int,
[idprecio] int,
[idcanal] int,
[IDEMPRESA] [int] NOT NULL,
 CONSTRAINT [PK_comercial_parametros] PRIMARY KEY CLUSTERED 
(
	[IDEMPRESA] Asc
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY];
insert into comercial_parametros(idempresa)
values(@idempresa);
COMMIT TRANSACTION;"
        ' A new SqlDatabase is built on each call from the General.Conexion connection string, so
        ' every step in this class uses whatever database that string points at when it runs.
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        ' The value is sent as a string into the int IDEMPRESA column and SQL Server converts it
        ' on insert. A non-numeric value makes the insert fail. The batch runs in one transaction
        ' with XACT_ABORT on, so the CREATE TABLE is rolled back too and the next call retries both.
        instance.AddInParameter(command, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Try
            ' CommandTimeout is in seconds, and 100000000 seconds is about 1157 days. In practice
            ' the call waits until the server finishes the batch.
            command.CommandTimeout = 100000000
            ' The INSERT reports 1 affected row, so a successful batch returns True. The CREATE
            ' TABLE adds nothing to that count.
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            ' Any failure reaches the caller as a plain Exception that carries only the original
            ' message. The SqlException type and its error number are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the catalogue of price types keyed by IDPRECIO and inserts no rows.
    ''' LISTA_PRECIOS_DETALLE_ITEM references this key, so this step must run before that one.
    ''' </summary>
    Public Shared Function Tabla_Add_M_PRECIOS() As Boolean
        If Existe_Tabla("M_PRECIOS") > 0 Then Return True
        ' This batch is not wrapped in a transaction. If the ALTER fails, for example because
        ' AUDITORIA_TABLA is missing, the table stays created, and the next call returns at the
        ' existence check without adding the key again. INCLUYE_IMPUESTO is NOT NULL with no
        ' default, so every insert must supply it.
        Dim strCreateTable As String = " CREATE TABLE [dbo].[M_PRECIOS](
	[IDPRECIO] [int] NOT NULL,
	[DESCRIPCION] [varchar](20) NULL,
	[INCLUYE_IMPUESTO] [dbo].[FLAG] NOT NULL,
	[IDENTIFICADOR] [varchar](20) NULL,
	[IDAUDITORIA] [int] NULL, 
 CONSTRAINT [XPKM_PRECIOS] PRIMARY KEY CLUSTERED 
(
	[IDPRECIO] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY] 
 SET ANSI_PADDING OFF
 ALTER TABLE [dbo].[M_PRECIOS]  WITH CHECK ADD  CONSTRAINT [R_552] FOREIGN KEY([IDAUDITORIA])
REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA])
 ALTER TABLE [dbo].[M_PRECIOS] CHECK CONSTRAINT [R_552]
"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        Try
            command.CommandTimeout = 100000000
            ' The batch has no INSERT, UPDATE or DELETE, so SqlClient reports -1. That is nonzero,
            ' so a successful creation still returns True.
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the price list header keyed by IDLISTA. Its state comes from M_ESTADOS and its
    ''' currency from M_MONEDA, and both tables must already exist for the keys to be added.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_CABECERA() As Boolean
        If Existe_Tabla("LISTA_PRECIOS_CABECERA") > 0 Then Return True
        ' WITH CHECK would validate existing rows, but the table was just created and is empty, so
        ' each key is simply added. The CHECK CONSTRAINT line after each one leaves the key
        ' enforced for later inserts and updates.
        Dim strCreateTable As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_CABECERA](
	[IDLISTA] [int] NOT NULL,
	[LISTA] [varchar](20) NULL,
	[CODIGO_ESTADO] [char](2) NULL,
	[IDAUDITORIA] [int] NULL,
	[CODIGO_MONEDA] [dbo].[CODIGO2] NULL,
 CONSTRAINT [XPKLISTA_PRECIOS_CABECERA] PRIMARY KEY CLUSTERED 
(
	[IDLISTA] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
 SET ANSI_PADDING OFF
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_546] FOREIGN KEY([CODIGO_ESTADO])
REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO])
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_546]
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_547] FOREIGN KEY([IDAUDITORIA])
REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA])
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_547]
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_550] FOREIGN KEY([CODIGO_MONEDA])
REFERENCES [dbo].[M_MONEDA] ([codigo_moneda])
 ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_550]
"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the list that ties products to price lists. The composite key (IDLISTA,
    ''' CODIGO_PRODUCTO) lets a product appear at most once in each list.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_DETALLE() As Boolean
        If Existe_Tabla("LISTA_PRECIOS_DETALLE") > 0 Then Return True
        ' WITH NOCHECK skips checking existing rows when a key is added, which changes nothing on
        ' a new, empty table. The CHECK CONSTRAINT that follows turns the key on, so later rows
        ' must match LISTA_PRECIOS_CABECERA and PRODUCTOS.
        Dim strCreateTable As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_DETALLE](
	[IDLISTA] [int] NOT NULL,
	[CODIGO_PRODUCTO] [varchar](20) NOT NULL,
 CONSTRAINT [XPKLISTA_PRECIOS_DETALLE] PRIMARY KEY CLUSTERED 
(
	[IDLISTA] ASC,
	[CODIGO_PRODUCTO] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
 SET ANSI_PADDING OFF
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE]  WITH NOCHECK ADD  CONSTRAINT [R_544] FOREIGN KEY([IDLISTA])
REFERENCES [dbo].[LISTA_PRECIOS_CABECERA] ([IDLISTA])
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE] CHECK CONSTRAINT [R_544]
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE]  WITH NOCHECK ADD  CONSTRAINT [R_545] FOREIGN KEY([CODIGO_PRODUCTO])
REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO])
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE] CHECK CONSTRAINT [R_545]
"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the table that holds one price row per list, product and price type. For example, a
    ''' price for list 1, product A and price type 2 needs row (1, A) in LISTA_PRECIOS_DETALLE and
    ''' row 2 in M_PRECIOS first.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_DETALLE_ITEM() As Boolean
        If Existe_Tabla("LISTA_PRECIOS_DETALLE_ITEM") > 0 Then Return True
        ' R_548 is a two-column key into LISTA_PRECIOS_DETALLE, so a product must be on the list
        ' before any of its prices can be stored. PRECIO is decimal(12,4), which allows up to 8
        ' digits before the decimal point, such as 12345678.1234.
        Dim strCreateTable As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM](
	[IDLISTA] [int] NOT NULL,
	[CODIGO_PRODUCTO] [varchar](20) NOT NULL,
	[IDPRECIO] [int] NOT NULL,
	[IDAUDITORIA] [int] NULL,
	[PRECIO] [decimal](12, 4) NULL,
	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL,
	[PRECIO_OFERTA] [dbo].[PRECIO_VENTA] NULL,
	[FLAG_PRECIO_OFERTA] [dbo].[FLAG] NULL, 
 CONSTRAINT [XPKLISTA_PRECIOS_DETALLE_ITEM] PRIMARY KEY CLUSTERED 
(
	[IDLISTA] ASC,
	[CODIGO_PRODUCTO] ASC,
	[IDPRECIO] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
 SET ANSI_PADDING OFF
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT [R_548] FOREIGN KEY([IDLISTA], [CODIGO_PRODUCTO])
REFERENCES [dbo].[LISTA_PRECIOS_DETALLE] ([IDLISTA], [CODIGO_PRODUCTO])
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_548]
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT  [R_549] FOREIGN KEY([IDPRECIO])
REFERENCES [dbo].[M_PRECIOS] ([IDPRECIO])
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_549]
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT [R_551] FOREIGN KEY([IDAUDITORIA])
REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA])
 ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_551]
"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the sales channel table keyed by IDCANAL. Its primary key is NONCLUSTERED, unlike
    ''' the clustered keys of the other tables created here.
    ''' </summary>
    Public Shared Function Tabla_Add_CLIENTES_CANAL_VENTA() As Boolean
        If Existe_Tabla("CLIENTES_CANAL_VENTA") > 0 Then Return True
        ' FLAG_PRECIO is NOT NULL with no default, so every insert must supply it. The two foreign
        ' keys require AUDITORIA_TABLA and M_ESTADOS to exist when this step runs.
        Dim strCreateTable As String = " CREATE TABLE [dbo].[CLIENTES_CANAL_VENTA](
	[IDCANAL] [int] NOT NULL,
	[CANAL] [varchar](100) NULL,
	[ABREVIADO] [varchar](40) NULL,
	[FLAG_PRECIO] [dbo].[FLAG] NOT NULL,
	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL,
	[TIPO_PRECIO] [int] NULL,
	[FLAG_PRECIO_IMPONIBLE] [dbo].[FLAG] NULL,
	[FLAG_PREDETERMINADO] [char](1) NULL,
	[IDAUDITORIA] [int] NULL,
	[CODIGO_ESTADO] [char](2) NULL, 
 CONSTRAINT [XPKCLIENTES_CANAL_VENTA] PRIMARY KEY NONCLUSTERED 
(
	[IDCANAL] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
 SET ANSI_PADDING OFF
 ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA]  WITH CHECK ADD  CONSTRAINT [R_288ss] FOREIGN KEY([IDAUDITORIA])
REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA])
 ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA] CHECK CONSTRAINT [R_288ss]
 ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA]  WITH CHECK ADD  CONSTRAINT [R_289ss] FOREIGN KEY([CODIGO_ESTADO])
REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO])
 ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA] CHECK CONSTRAINT [R_289ss]
"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strCreateTable)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable char(1) column with no default, so existing price list headers read NULL in
    ''' it until they are updated. The table must already exist, so run this after
    ''' Tabla_Add_LISTA_PRECIOS_CABECERA.
    ''' </summary>
    Public Shared Function Campo_add_flag_precio_editable_lista_precios_cabecera() As Boolean
        ' Existe_Campo takes the column name first and the table name second, the same order used
        ' in every column step below.
        If Existe_Campo("flag_precio_editable", "lista_precios_cabecera") > 0 Then Return True
        Dim strSqlAddField As String = "alter table lista_precios_cabecera add flag_precio_editable char(1)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            ' ALTER TABLE affects no rows, so a success reports -1 and returns True. A missing
            ' table raises an error instead, and the caller gets it as a plain Exception.
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a second nullable flag to lista_precios_cabecera in the same way, so it has the same
    ''' dependency on that table.
    ''' </summary>
    Public Shared Function Campo_add_flag_descuento_editable_lista_precios_cabecera() As Boolean
        If Existe_Campo("flag_descuento_editable", "lista_precios_cabecera") > 0 Then Return True
        Dim strSqlAddField As String = "alter table lista_precios_cabecera add flag_descuento_editable char(1)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable char(1) column to movimiento_documento. Existing rows get NULL, and this
    ''' step does not fill them.
    ''' </summary>
    Public Shared Function Campo_add_flag_nc_otro_pos_movimiento_documento() As Boolean
        If Existe_Campo("flag_nc_otro_pos", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add flag_nc_otro_pos char(1)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a varchar(20) column for a gift card value. Longer values are rejected on insert or
    ''' update.
    ''' </summary>
    Public Shared Function Campo_add_gift_card_movimiento_documento() As Boolean
        If Existe_Campo("gift_card", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add gift_card varchar(20)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' decimal(12,2) keeps 2 digits after the point and 10 before, so the largest value it can hold
    ''' is 9999999999.99.
    ''' </summary>
    Public Shared Function Campo_add_gift_saldo_movimiento_documento() As Boolean
        If Existe_Campo("gift_saldo", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add gift_saldo decimal(12,2)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable datetime column. It is the last of the three gift_ columns added to
    ''' movimiento_documento here.
    ''' </summary>
    Public Shared Function Campo_add_gift_fecha_movimiento_documento() As Boolean
        If Existe_Campo("gift_fecha", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add gift_fecha datetime "
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a balance column with the same decimal(12,2) range as gift_saldo.
    ''' </summary>
    Public Shared Function Campo_add_nc_saldo_movimiento_documento() As Boolean
        If Existe_Campo("nc_saldo", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add nc_saldo decimal(12,2)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a varchar(20) column, the same width as gift_card.
    ''' </summary>
    Public Shared Function Campo_add_nc_documento_movimiento_documento() As Boolean
        If Existe_Campo("nc_documento", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add nc_documento varchar(20)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable datetime column. Existing rows read NULL in it.
    ''' </summary>
    Public Shared Function Campo_add_nc_fecha_movimiento_documento() As Boolean
        If Existe_Campo("nc_fecha", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add nc_fecha datetime "
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a varchar(80) column, the widest of the columns this class adds to
    ''' movimiento_documento.
    ''' </summary>
    Public Shared Function Campo_add_nc_origen_movimiento_documento() As Boolean
        If Existe_Campo("nc_origen", "movimiento_documento") > 0 Then Return True
        Dim strSqlAddField As String = "alter table movimiento_documento add nc_origen varchar(80)"
        Dim instance As Database = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = instance.GetSqlStringCommand(strSqlAddField)
        Try
            command.CommandTimeout = 100000000
            Return instance.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region


End Class
