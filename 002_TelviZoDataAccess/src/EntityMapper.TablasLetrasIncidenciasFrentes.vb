' Creates database tables on demand for a SQL Server schema, one shared function per table, all
' added to the EntityMapper partial class. Each function first asks Existe_Tabla whether the table
' is already there and returns True at once if it is. Otherwise it builds one T-SQL batch holding
' the CREATE TABLE and any keys, defaults and foreign keys. It runs that batch through an
' Enterprise Library SqlDatabase opened on General.Conexion and returns whether ExecuteNonQuery
' reported a nonzero count. The functions share no state, but the foreign keys make call order
' matter: tables such as M_ESTADOS, PRODUCTOS, ALMACENES or LETRAS_SITUACION must exist before the
' functions whose tables point at them are called.
Imports Utilitarios
Imports SPM
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json
Partial Public Class EntityMapper
	''' <summary>
	''' Creates M_AREA_TRABAJO keyed on AREA_TRABAJO. Its column types NUMERO_ENTERO, USUARIO and
	''' MAQUINA are user-defined types in the dbo schema, so they must already be defined in the
	''' target database or the CREATE fails. The primary key and the foreign key to M_ESTADOS are
	''' unnamed, so SQL Server generates their constraint names. FILLFACTOR = 90 leaves about a
	''' tenth of each leaf page of the clustered index free. SET ANSI_PADDING OFF runs after the
	''' CREATE, so it does not change the padding of the columns already created.
	''' </summary>
	Public Shared Function Tabla_Add_M_AREA_TRABAJO() As Boolean
		' Existe_Tabla is read as a count: any value above zero means the table exists and nothing
		' is run, so calling this again changes nothing and still returns True. Zero or a negative
		' result goes on to create the table.
		If Existe_Tabla("M_AREA_TRABAJO") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[M_AREA_TRABAJO](" & _
				 " 	[AREA_TRABAJO] [dbo].[NUMERO_ENTERO] NOT NULL," & _
				 " 	[DESCRIPCION] [varchar](100) NULL," & _
				 " 	[CODIGO_ESTADO] [char](2) NULL," & _
				 " 	[USUARIO_CREACION] [dbo].[USUARIO] NULL," & _
				 " 	[MAQUINA_CREACION] [dbo].[MAQUINA] NULL," & _
				 " 	[FECHA_CREACION] [datetime] NULL," & _
				 " 	[USUARIO_ACTUALIZA] [dbo].[USUARIO] NULL," & _
				 " 	[MAQUINA_ACTUALIZA] [dbo].[MAQUINA] NULL," & _
				 " 	[FECHA_ACTUALIZA] [datetime] NULL," & _
				 " 	[idauditoria] [int] NULL," & _
				 " 	[area_trabajo_equivalencia] [char](2) NULL," & _
				 " 	[FLAG_DISPONIBLE] [char](1) NULL," & _
				 " 	[ABREVIADO] [varchar](30) NULL," & _
				 " PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[AREA_TRABAJO] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON, FILLFACTOR = 90) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] " & _
				 " SET ANSI_PADDING OFF " & _
				 " ALTER TABLE [dbo].[M_AREA_TRABAJO]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) "

		' The batch runs as one command without an explicit transaction. If a later ALTER fails,
		' for example because a referenced table is missing, the CREATE TABLE already done stays
		' in place. The next call then sees the table through Existe_Tabla and skips the whole
		' batch, so that constraint is not added.
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			' CommandTimeout is in seconds, so 100,000,000 gives the batch over three years (about
			' 1,157 days) before the client gives up.
			cmdsql.CommandTimeout = 100000000
			' ADO.NET's ExecuteNonQuery returns -1 when no statement in the batch affects rows, as
			' with a batch of only CREATE, ALTER and SET statements. Since -1 is not 0, a
			' successful run returns True, and only an exact 0 gives False.
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			' Any failure, whether from opening the connection or from SQL Server rejecting a
			' statement, reaches the caller as a plain Exception carrying only the original
			' message. The original exception type, stack trace and inner exception are not passed
			' on.
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates LETRAS_SITUACION keyed on IDSITUACION, which callers must supply since it is not an
	''' identity column. The four FLAG columns use the dbo FLAG type and are NOT NULL, and the final
	''' ALTERs give each a default of 'N'. An insert that omits them therefore stores 'N' instead of
	''' failing, while an explicit NULL is still rejected. R_5901235 ties CODIGO_ESTADO to
	''' M_ESTADOS, so that table must exist first.
	''' </summary>
	Public Shared Function Tabla_Add_LETRAS_SITUACION() As Boolean
		If Existe_Tabla("LETRAS_SITUACION") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[LETRAS_SITUACION](" & _
				 " 	[IDSITUACION] [int] NOT NULL," & _
				 " 	[SITUACION] [varchar](100) NULL," & _
				 " 	[ABREVIADO] [varchar](40) NULL," & _
				 " 	[CODIGO_ESTADO] [char](2) NULL," & _
				 " 	[FLAG_DETALLE] [dbo].[FLAG] NOT NULL," & _
				 " 	[FLAG_CANCELADO] [dbo].[FLAG] NOT NULL," & _
				 " 	[FLAG_REQUIERE_NUMERO] [dbo].[FLAG] NOT NULL," & _
				 " 	[FLAG_REQUIERE_BANCO] [dbo].[FLAG] NOT NULL," & _
				 "  CONSTRAINT [XPKLETRAS_SITUACION] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[IDSITUACION] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] " & _
				 " SET ANSI_PADDING OFF " & _
				 " ALTER TABLE [dbo].[LETRAS_SITUACION]  WITH CHECK ADD  CONSTRAINT [R_5901235] FOREIGN KEY([CODIGO_ESTADO])" & _
				 " REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO])" & _
				 "  ALTER TABLE [dbo].[LETRAS_SITUACION] CHECK CONSTRAINT [R_5901235]" & _
				 "  ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_DETALLE]" & _
				 "  ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_CANCELADO]" & _
				 "  ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_NUMERO]" & _
				 " ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_BANCO] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates LETRAS_SITUACION_DETALLE with a two-column key, so each IDSITUACION can own several
	''' detail numbers. For example, rows (1,1) and (1,2) are both allowed, but a second (1,1) is
	''' rejected. R_5920987 makes IDSITUACION point at LETRAS_SITUACION, so
	''' Tabla_Add_LETRAS_SITUACION has to have run first for the constraint to be added.
	''' </summary>
	Public Shared Function Tabla_Add_LETRAS_SITUACION_DETALLE() As Boolean
		If Existe_Tabla("LETRAS_SITUACION_DETALLE") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[LETRAS_SITUACION_DETALLE](" & _
				 " 	[IDSITUACION] [int] NOT NULL," & _
				 " 	[IDSITUACION_DETALLE] [int] NOT NULL," & _
				 " 	[SITUACION_DETALLE] [varchar](100) NULL," & _
				 "  CONSTRAINT [XPKLETRAS_SITUACION_DETALLE] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[IDSITUACION] ASC," & _
				 " 	[IDSITUACION_DETALLE] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] " & _
				 " SET ANSI_PADDING OFF " & _
				 "ALTER TABLE [dbo].[LETRAS_SITUACION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_5920987] FOREIGN KEY([IDSITUACION])" & _
				 " REFERENCES [dbo].[LETRAS_SITUACION] ([IDSITUACION])" & _
				 "  ALTER TABLE [dbo].[LETRAS_SITUACION_DETALLE] CHECK CONSTRAINT [R_5920987] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates IMPORTACIONES_COMPRAS with one row per (IDIMPORTACION, IDORDEN) pair; the key is
	''' added by a separate ALTER after the CREATE rather than inline. Both key columns have foreign
	''' keys, to IMPORTACIONES_CABECERA and COMPRAS_ORDEN_CABECERA, with NO ACTION. A referenced
	''' header row therefore cannot be deleted or have its key changed while a row here still points
	''' at it. The three exchange rates are decimal(18,8), leaving ten digits before the decimal
	''' point.
	''' </summary>
	Public Shared Function Tabla_Add_IMPORTACIONES_COMPRAS() As Boolean
		If Existe_Tabla("IMPORTACIONES_COMPRAS") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE IMPORTACIONES_COMPRAS (" & _
				 "      IDIMPORTACION         integer  NOT NULL ," & _
				 "      IDORDEN               integer  NOT NULL ," & _
				 "      FACTURA_COMERCIAL     varchar(50)  NULL ," & _
				 "      FECHA_FACTURA_COMERCIAL  datetime  NULL ," & _
				 "      TIPO_CAMBIO           decimal(18,8)  NULL ," & _
				 "      TIPO_CAMBIO_DOLARES   decimal(18,8)  NULL ," & _
				 "      TIPO_CAMBIO_SISTEMA   decimal(18,8)  NULL " & _
				 ") " & _
				 " ALTER TABLE IMPORTACIONES_COMPRAS" & _
				 "      ADD CONSTRAINT  XPKIMPORTACIONES_COMPRAS PRIMARY KEY  " & _
				 " CLUSTERED " & _
				 " (IDIMPORTACION  ASC,IDORDEN  ASC) " & _
				 " ALTER TABLE IMPORTACIONES_COMPRAS" & _
				 "      ADD CONSTRAINT  R_8683456 FOREIGN KEY (IDIMPORTACION) REFERENCES " & _
				 " IMPORTACIONES_CABECERA(IDIMPORTACION) " & _
				 "         ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
				 " ALTER TABLE IMPORTACIONES_COMPRAS" & _
				 "      ADD CONSTRAINT  R_8693456 FOREIGN KEY (IDORDEN) REFERENCES " & _
				 " COMPRAS_ORDEN_CABECERA(IDORDEN) " & _
				 "         ON DELETE NO ACTION          ON UPDATE NO ACTION "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates SYS_INCIDENCIAS, which holds exception details (message, stack trace, target site,
	''' inner exception, data), an optional image, and the user, machine and IP the incident came
	''' from. IDINCIDENCIA is the key but not an identity, so the writer must supply a unique
	''' number. No foreign keys are declared, so CODIGO_ESTADO and idmodulo are not checked against
	''' other tables. TEXTIMAGE_ON [PRIMARY] keeps the text and image column data in the PRIMARY
	''' filegroup.
	''' </summary>
	Public Shared Function Tabla_Add_SYS_INCIDENCIAS() As Boolean
		If Existe_Tabla("SYS_INCIDENCIAS") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[SYS_INCIDENCIAS](" & _
				"	[IDINCIDENCIA] [int] NOT NULL," & _
				"	[MESSAGE] [varchar](300) NULL," & _
				"	[STACK_TRACE] [text] NULL," & _
				"	[TARGET_SITE] [text] NULL," & _
				"	[INNER_EXCEPTION] [text] NULL," & _
				"	[DATA] [text] NULL," & _
				"	[IMAGEN] [image] NULL," & _
				"	[CODIGO_ESTADO] [char](2) NULL," & _
				"	[COMENTARIO] [varchar](200) NULL," & _
				"	[CODIGO_USUARIO] [varchar](30) NULL," & _
				"	[MAQUINA] [varchar](30) NULL," & _
				"	[IP] [varchar](25) NULL," & _
				"	[FECHA_EMISION] [datetime] NULL," & _
				"	[FECHA_ATENDIDO] [datetime] NULL," & _
				"	[EMAIL_USUARIO] [varchar](50) NULL," & _
				"	[idmodulo] [int] NULL," & _
				" CONSTRAINT [PK_SYS_INCIDENCIAS] PRIMARY KEY CLUSTERED " & _
				"( " & _
				"	[IDINCIDENCIA] ASC" & _
				" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				" ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates DETALLE_KARDEX_FACTURACION, whose key IDKARDEX_MOVIMIENTO is an identity starting at
	''' 1 and stepping by 1, so inserts leave it out and the server numbers rows 1, 2, 3 and so on.
	''' IDKARDEX, IDTRANSACCION and CODIGO_PRODUCTO are nullable, and each has a foreign key, to
	''' CABECERA_KARDEX, CABECERA_DOCUMENTO and PRODUCTOS respectively. A NULL in one of them skips
	''' that check, while a non-null value must match an existing parent row.
	''' </summary>
	Public Shared Function Tabla_Add_DETALLE_KARDEX_FACTURACION() As Boolean
		If Existe_Tabla("DETALLE_KARDEX_FACTURACION") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE DETALLE_KARDEX_FACTURACION (" & _
				 "      IDKARDEX              integer  NULL ," & _
				 "      IDTRANSACCION         integer  NULL ," & _
				 "      IDKARDEX_MOVIMIENTO   integer  IDENTITY (1,1) ," & _
				 "      CODIGO_PRODUCTO       varchar(20)  NULL ," & _
				 "      CANTIDAD              decimal(18,8)  NULL " & _
				 ") " & _
				 " ALTER TABLE DETALLE_KARDEX_FACTURACION" & _
				 "      ADD CONSTRAINT  XPKDETALLE_KARDEX_MOVIMIENTO PRIMARY KEY CLUSTERED " & _
				 " (IDKARDEX_MOVIMIENTO  ASC) " & _
				 " ALTER TABLE DETALLE_KARDEX_FACTURACION" & _
				 "      ADD CONSTRAINT  R_8752345 FOREIGN KEY (IDKARDEX) REFERENCES " & _
				 " CABECERA_KARDEX(IDKARDEX) " & _
				 "         ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
				 " ALTER TABLE DETALLE_KARDEX_FACTURACION" & _
				 "      ADD CONSTRAINT  R_8762345 FOREIGN KEY (IDTRANSACCION) REFERENCES " & _
				 " CABECERA_DOCUMENTO(IDTRANSACCION) " & _
				 "         ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
				 " ALTER TABLE DETALLE_KARDEX_FACTURACION" & _
				 "      ADD CONSTRAINT  R_8772345 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES " & _
				 " PRODUCTOS(CODIGO_PRODUCTO) " & _
				 "         ON DELETE NO ACTION          ON UPDATE NO ACTION "

		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates ALMACENES_PROYECTOS as a link table where each (IDALMACEN, IDPROYECTO) pair can
	''' appear once. This lets one warehouse id pair with many project ids and the reverse. Both
	''' columns are checked against ALMACENES and proyectos, so those tables must exist before this
	''' runs. WITH CHECK followed by CHECK CONSTRAINT leaves both foreign keys enabled and
	''' validated.
	''' </summary>
	Public Shared Function Tabla_Add_ALMACENES_PROYECTOS() As Boolean
		If Existe_Tabla("ALMACENES_PROYECTOS") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[ALMACENES_PROYECTOS](" & _
				 " 	[IDALMACEN] [int] NOT NULL," & _
				 " 	[IDPROYECTO] [int] NOT NULL," & _
				 "  CONSTRAINT [PK_ALMACENES_PROYECTOS] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[IDALMACEN] ASC," & _
				 " 	[IDPROYECTO] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] " & _
				 " ALTER TABLE [dbo].[ALMACENES_PROYECTOS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_PROYECTOS_ALMACENES] FOREIGN KEY([IDALMACEN])" & _
				 " REFERENCES [dbo].[ALMACENES] ([IDALMACEN])" & _
				 "  ALTER TABLE [dbo].[ALMACENES_PROYECTOS] CHECK CONSTRAINT [FK_ALMACENES_PROYECTOS_ALMACENES]" & _
				 "  ALTER TABLE [dbo].[ALMACENES_PROYECTOS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_PROYECTOS_proyectos] FOREIGN KEY([IDPROYECTO])" & _
				 " REFERENCES [dbo].[proyectos] ([idproyecto])" & _
				 "  ALTER TABLE [dbo].[ALMACENES_PROYECTOS] CHECK CONSTRAINT [FK_ALMACENES_PROYECTOS_proyectos] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates PRODUCTOS_RECETA_PRODUCCION, where IDPRODUCTO is a varchar code checked against
	''' PRODUCTOS.CODIGO_PRODUCTO and CODIGO_PRODUCTO is a second code with no foreign key. The key
	''' covers both codes, so a given pair appears only once. For example, with IDPRODUCTO 'A', rows
	''' for CODIGO_PRODUCTO 'B' and 'C' may coexist, but a second 'A'/'B' row is rejected, so its
	''' CANTIDAD must be updated in place.
	''' </summary>
	Public Shared Function Tabla_Add_PRODUCTOS_RECETA_PRODUCCION() As Boolean
		If Existe_Tabla("PRODUCTOS_RECETA_PRODUCCION") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION](" & _
						 " 	[IDPRODUCTO] [varchar](20) NOT NULL," & _
						 " 	[CANTIDAD] [decimal](18, 8) NULL," & _
						 "    [CODIGO_UNIMED][CHAR](2) NULL," & _
						 " 	[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
						 "  CONSTRAINT [PK_PRODUCTOS_RECETA_PRODUCCION] PRIMARY KEY CLUSTERED " & _
						 " ( [IDPRODUCTO] ASC,[CODIGO_PRODUCTO] Asc" & _
						 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
						 " ) ON [PRIMARY] " & _
						 " ALTER TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_RECETA_PRODUCCION_PRODUCTOS] FOREIGN KEY([IDPRODUCTO])" & _
						 " REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO])" & _
						 "  ALTER TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION] CHECK CONSTRAINT [FK_PRODUCTOS_RECETA_PRODUCCION_PRODUCTOS] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates TARJETA_TIPO keyed on IDTIPOTARJETA, which is not an identity, so values come from
	''' the caller. PORC_DESCUENTO uses the dbo PORCENTAJE user-defined type, which must exist
	''' beforehand. IMPORTE keeps two decimal places, so a value such as 10.555 is stored rounded to
	''' 10.56. No foreign keys are declared, so codigo_estado and IDPUNTOS are unchecked.
	''' </summary>
	Public Shared Function Tabla_Add_TARJETA_TIPO() As Boolean
		If Existe_Tabla("TARJETA_TIPO") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[TARJETA_TIPO](" & _
				 " 	[NOMBRE] [varchar](100) NULL," & _
				 " 	[COLOR] [varchar](20) NULL," & _
				 " 	[IMPORTE] [decimal](18, 2) NULL," & _
				 " 	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL," & _
				 " 	[IDPUNTOS] [int] NULL," & _
				 " 	[IDTIPOTARJETA] [int] NOT NULL," & _
				 " 	[codigo_estado] [char](2) NULL," & _
				 " 	[idauditoria] [int] NULL," & _
				 " 	[flag_dscto_primera_compra] [char](1) NULL," & _
				 "  CONSTRAINT [XPKTARJETA_TIPO] PRIMARY KEY CLUSTERED " & _
				 "( " & _
				 "	[IDTIPOTARJETA] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates PRODUCTOS_IMAGENES, where SECUENCIA is one identity counter for the whole table
	''' rather than restarting per product. For example, if product 'A' gets 1 and 2, the next image
	''' for product 'B' gets 3. IMAGEN is NOT NULL, so a row cannot be stored without image data.
	''' The first foreign key ties CODIGO_PRODUCTO to PRODUCTOS. The second points the key columns
	''' back at the table's own key, so every row satisfies it by referring to itself.
	''' </summary>
	Public Shared Function Tabla_Add_PRODUCTOS_IMAGENES() As Boolean
		If Existe_Tabla("PRODUCTOS_IMAGENES") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[PRODUCTOS_IMAGENES](" & _
				 " 	[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
				 " 	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL," & _
				 " 	[IMAGEN] [image] NOT NULL," & _
				 "  CONSTRAINT [PK_PRODUCTOS_IMAGENES] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[CODIGO_PRODUCTO] ASC," & _
				 " 	[SECUENCIA] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
				  "  ALTER TABLE [dbo].[PRODUCTOS_IMAGENES]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS] FOREIGN KEY([CODIGO_PRODUCTO])" & _
				 " REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO])" & _
				 "  ALTER TABLE [dbo].[PRODUCTOS_IMAGENES] CHECK CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS]" & _
				 "  ALTER TABLE [dbo].[PRODUCTOS_IMAGENES]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS_IMAGENES] FOREIGN KEY([CODIGO_PRODUCTO], [SECUENCIA])" & _
				 " REFERENCES [dbo].[PRODUCTOS_IMAGENES] ([CODIGO_PRODUCTO], [SECUENCIA])" & _
				 "  ALTER TABLE [dbo].[PRODUCTOS_IMAGENES] CHECK CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS_IMAGENES] "

		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates DETALLE_KARDEX_MOVIMIENTO with secuencia as an identity inside a three-column key of
	''' idkardex, secuencia and codigo_producto. Because the identity gives each inserted row a new
	''' number, callers do not have to pick a free sequence themselves. Unlike
	''' DETALLE_KARDEX_FACTURACION, none of its columns have foreign keys, including
	''' idkardex_referencia and idtransaccion_referencia. The tables they name therefore need not
	''' exist when this runs.
	''' </summary>
	Public Shared Function Tabla_Add_DETALLE_KARDEX_MOVIMIENTO() As Boolean
		If Existe_Tabla("DETALLE_KARDEX_MOVIMIENTO") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[DETALLE_KARDEX_MOVIMIENTO](" & _
				 " 	[idkardex] [int] NOT NULL," & _
				 " 	[secuencia] [int] IDENTITY(1,1) NOT NULL," & _
				 " 	[codigo_producto] [varchar](20) NOT NULL," & _
				 " 	[cantidad] [decimal](18, 8) NULL," & _
				 " 	[idkardex_referencia] [int] NULL," & _
				 " 	[idtransaccion_referencia] [int] NULL," & _
				 "  CONSTRAINT [PK_detalle_kardex_movimiento] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[idkardex] ASC," & _
				 " 	[secuencia] ASC," & _
				 " 	[codigo_producto] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates PUNTOS_PARAMETROS with one nullable column and no key, so nothing stops it holding
	''' several rows. decimal(12,8) keeps four digits before the point, so values up to
	''' 9999.99999999 fit.
	''' </summary>
	Public Shared Function Tabla_Add_PUNTOS_PARAMETROS() As Boolean
		If Existe_Tabla("PUNTOS_PARAMETROS") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[PUNTOS_PARAMETROS](" & _
				 " 	[PORCENTAJE_PUNTOS] [decimal](12, 8) NULL" & _
				 " ) ON [PRIMARY] "
		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Creates ALMACENES_FRENTES, one row per (IDALMACEN, IDITEM) pair. Only IDALMACEN is checked,
	''' against ALMACENES through FK_Table_875756_ALMACENES, while IDITEM is not tied to any table.
	''' </summary>
	Public Shared Function Tabla_Add_ALMACENES_FRENTES() As Boolean
		If Existe_Tabla("ALMACENES_FRENTES") > 0 Then
			Return True
		End If
		Dim strSQL As String
		'Comenzamos la creacion de la tabla
		strSQL = "CREATE TABLE [dbo].[ALMACENES_FRENTES](" & _
				 " 	[IDALMACEN] [int] NOT NULL," & _
				 " 	[IDITEM] [int] NOT NULL," & _
				 "  CONSTRAINT [PK_ALMACENES_FRENTES] PRIMARY KEY CLUSTERED " & _
				 " ( " & _
				 "	[IDALMACEN] ASC," & _
				 " 	[IDITEM] ASC" & _
				 " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
				 " ) ON [PRIMARY] " & _
				 " ALTER TABLE [dbo].[ALMACENES_FRENTES]  WITH CHECK ADD  CONSTRAINT [FK_Table_875756_ALMACENES] FOREIGN KEY([IDALMACEN])" & _
				 " REFERENCES [dbo].[ALMACENES] ([IDALMACEN])" & _
				 "  ALTER TABLE [dbo].[ALMACENES_FRENTES] CHECK CONSTRAINT [FK_Table_875756_ALMACENES] "

		Dim DBsql As New SqlDatabase(General.Conexion)
		Dim cmdsql As DbCommand
		cmdsql = DBsql.GetSqlStringCommand(strSQL)
		Try
			cmdsql.CommandTimeout = 100000000
			If DBsql.ExecuteNonQuery(cmdsql) <> 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
End Class
