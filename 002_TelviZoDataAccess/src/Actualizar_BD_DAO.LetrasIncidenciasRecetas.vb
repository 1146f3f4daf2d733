' Creates the SQL Server tables the application needs, one shared function per table. Each
' function asks Existe_Tabla first and returns True without touching the database when the table
' is already there. When the table is missing, the function sends one T-SQL batch over a new
' SqlDatabase built from General.Conexion(). The batch holds the CREATE TABLE followed by any
' primary key, foreign key and default statements, and the ExecuteNonQuery result becomes the
' Boolean. The functions share nothing but the connection string, yet the foreign keys fix a call
' order: referenced tables such as M_ESTADOS, PRODUCTOS or LETRAS_SITUACION must exist before the
' functions that point at them run, or the batch fails and surfaces as a plain Exception carrying
' only the message.
Option Strict On
Imports System.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Builds FAMILIA_SUBLINEAS keyed by IDSUBLINEA, with foreign keys to FAMILIA_CATEGORIAS,
    ''' FAMILIA_LINEAS, M_ESTADOS and AUDITORIA_TABLA, so all four must already exist; because those
    ''' key columns are nullable, a row with a null in one of them is not checked against its
    ''' parent.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_SUBLINEAS() As Boolean
        ' A positive value from Existe_Tabla counts as already created, so calling again after a
        ' success does not rerun the script; an existing table returns True even if its columns
        ' differ from the script below, since nothing compares them.
        If Existe_Tabla("FAMILIA_SUBLINEAS") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The pieces are joined with spaces into one batch with no GO separators, so every
        ' statement runs in order within a single command; each WITH CHECK ADD is followed by
        ' CHECK CONSTRAINT so the foreign key stays enabled for later inserts and updates.
        Dim nuevocadena As String = "CREATE TABLE [dbo].[FAMILIA_SUBLINEAS]( " +
        "	[IDSUBLINEA] [int] NOT NULL, " +
        "	[SUBLINEA] [varchar](100) NULL, " +
        "	[ABREVIADO] [varchar](30) NULL, " +
        "	[IDCATEGORIA] [int] NULL, " +
        "	[IDLINEA] [int] NULL, " +
        "	[CODIGO_ESTADO] [char](2) NULL, " +
        "	[IDAUDITORIA] [int] NULL, " +
        "	[usuario_comprador] [varchar](30) NULL, " +
        "	[secuencia_sublinea] [int] NULL, " +
        " CONSTRAINT [XPKFAMILIA_SUBLINEAS] PRIMARY KEY CLUSTERED  " +
        "(" +
        "	[IDSUBLINEA] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT " +
        "[R_60911223344] FOREIGN KEY([IDCATEGORIA]) " +
        "REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_60911223344] " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT " +
        "[R_6091234] FOREIGN KEY([IDCATEGORIA]) REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_6091234] " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT " +
        "[R_61011223344] FOREIGN KEY([IDLINEA]) REFERENCES [dbo].[FAMILIA_LINEAS] ([IDLINEA]) " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_61011223344] " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT " +
        "[R_62411223344] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_62411223344] " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT " +
        "[R_63111223344] FOREIGN KEY([IDAUDITORIA]) REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " +
        " " +
        "ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_63111223344]"
        ' A fresh SqlDatabase is built on each call from General.Conexion(), so the table is
        ' created in whatever database that connection string names.
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            ' CommandTimeout is in seconds, and this value is large enough that the client in
            ' practice never cancels the batch, so a blocked DDL statement waits rather than
            ' timing out.
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            ' Batches made only of DDL report no affected rows, which ADO.NET returns as -1, so a
            ' batch that finishes without error yields a nonzero result and True; failures never
            ' reach this comparison because they throw.
            Return resultado_ <> 0
        Catch ex As Exception
            ' Rewrapping keeps only the message text, so callers get a plain Exception without the
            ' original SqlException type, error number or stack trace. No transaction wraps the
            ' batch, so a failing ALTER may leave the CREATE in place, after which the next call
            ' returns True at the existence check without adding the remaining constraints.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates M_AREA_TRABAJO keyed by AREA_TRABAJO; its columns use the user-defined types
    ''' NUMERO_ENTERO, USUARIO and MAQUINA, which must already be defined in the target database,
    ''' and M_ESTADOS must exist for the foreign key.
    ''' </summary>
    Public Shared Function Tabla_Add_M_AREA_TRABAJO() As Boolean
        If Existe_Tabla("M_AREA_TRABAJO") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' FILLFACTOR = 90 leaves about a tenth of each index leaf page free when the index is
        ' built. SET ANSI_PADDING OFF comes after the CREATE, so it does not change how these
        ' columns keep trailing spaces. The primary key and foreign key are unnamed, so SQL Server
        ' generates their names and there is no CHECK CONSTRAINT step naming them.
        Dim nuevocadena As String = "CREATE TABLE [dbo].[M_AREA_TRABAJO]( " +
        "	[AREA_TRABAJO] [dbo].[NUMERO_ENTERO] NOT NULL, " +
        "	[DESCRIPCION] [varchar](100) NULL, " +
        "	[CODIGO_ESTADO] [char](2) NULL, " +
        "	[USUARIO_CREACION] [dbo].[USUARIO] NULL, " +
        "	[MAQUINA_CREACION] [dbo].[MAQUINA] NULL, " +
        "	[FECHA_CREACION] [datetime] NULL, " +
        "	[USUARIO_ACTUALIZA] [dbo].[USUARIO] NULL, " +
        "	[MAQUINA_ACTUALIZA] [dbo].[MAQUINA] NULL, " +
        "	[FECHA_ACTUALIZA] [datetime] NULL, " +
        "	[idauditoria] [int] NULL, " +
        "	[area_trabajo_equivalencia] [char](2) NULL, " +
        "	[FLAG_DISPONIBLE] [char](1) NULL, " +
        "	[ABREVIADO] [varchar](30) NULL, " +
        "PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[AREA_TRABAJO] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON, FILLFACTOR = 90) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "SET ANSI_PADDING OFF " +
        " " +
        "ALTER TABLE [dbo].[M_AREA_TRABAJO]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) " +
        "REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates LETRAS_SITUACION keyed by IDSITUACION; it must exist before
    ''' Tabla_Add_LETRAS_SITUACION_DETALLE runs, because that table's foreign key points here.
    ''' </summary>
    Public Shared Function Tabla_Add_LETRAS_SITUACION() As Boolean
        If Existe_Tabla("LETRAS_SITUACION") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The four FLAG columns are NOT NULL but receive a default of 'N' through the closing
        ' ALTER statements, so an INSERT that omits them stores 'N', while an INSERT that passes
        ' NULL explicitly is still rejected; the defaults are unnamed, so SQL Server names them.
        Dim nuevocadena As String = "CREATE TABLE [dbo].[LETRAS_SITUACION]( " +
        "	[IDSITUACION] [int] NOT NULL, " +
        "	[SITUACION] [varchar](100) NULL, " +
        "	[ABREVIADO] [varchar](40) NULL, " +
        "	[CODIGO_ESTADO] [char](2) NULL, " +
        "	[FLAG_DETALLE] [dbo].[FLAG] NOT NULL, " +
        "	[FLAG_CANCELADO] [dbo].[FLAG] NOT NULL, " +
        "	[FLAG_REQUIERE_NUMERO] [dbo].[FLAG] NOT NULL, " +
        "	[FLAG_REQUIERE_BANCO] [dbo].[FLAG] NOT NULL, " +
        " CONSTRAINT [XPKLETRAS_SITUACION] PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[IDSITUACION] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "SET ANSI_PADDING OFF " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION]  WITH CHECK ADD  CONSTRAINT " +
        "[R_5901235] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION] CHECK CONSTRAINT [R_5901235] " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_DETALLE] " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_CANCELADO] " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_NUMERO] " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_BANCO] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the child table of LETRAS_SITUACION. The composite key lets detail numbers repeat
    ''' across situations: (1,1), (1,2) and (2,1) can coexist, while a second (1,1) is rejected.
    ''' Each IDSITUACION must already be present in LETRAS_SITUACION.
    ''' </summary>
    Public Shared Function Tabla_Add_LETRAS_SITUACION_DETALLE() As Boolean
        If Existe_Tabla("LETRAS_SITUACION_DETALLE") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The foreign key is added right after the CREATE, so its WITH CHECK validates an empty
        ' table and only needs LETRAS_SITUACION to exist.
        Dim nuevocadena As String = "CREATE TABLE [dbo].[LETRAS_SITUACION_DETALLE]( " +
        "	[IDSITUACION] [int] NOT NULL, " +
        "	[IDSITUACION_DETALLE] [int] NOT NULL, " +
        "	[SITUACION_DETALLE] [varchar](100) NULL, " +
        " CONSTRAINT [XPKLETRAS_SITUACION_DETALLE] PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[IDSITUACION] ASC, " +
        "	[IDSITUACION_DETALLE] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "SET ANSI_PADDING OFF " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION_DETALLE]  WITH CHECK ADD  CONSTRAINT " +
        "[R_5920987] FOREIGN KEY([IDSITUACION]) REFERENCES [dbo].[LETRAS_SITUACION] ([IDSITUACION]) " +
        " " +
        "ALTER TABLE [dbo].[LETRAS_SITUACION_DETALLE] CHECK CONSTRAINT [R_5920987] "

        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates IMPORTACIONES_COMPRAS, pairing IMPORTACIONES_CABECERA rows with
    ''' COMPRAS_ORDEN_CABECERA rows; both parent tables must exist beforehand.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_COMPRAS() As Boolean
        If Existe_Tabla("IMPORTACIONES_COMPRAS") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' These names carry no [dbo] prefix, so the table goes into the default schema of the
        ' connecting login. The primary key (IDIMPORTACION, IDORDEN) is added after the CREATE and
        ' allows one row per import and order pair. ON DELETE and ON UPDATE NO ACTION make
        ' deleting or rekeying a referenced import or order fail while rows here still point at
        ' it.
        Dim nuevocadena As String = "CREATE TABLE IMPORTACIONES_COMPRAS ( " +
    "     IDIMPORTACION         integer  NOT NULL , " +
    "     IDORDEN               integer  NOT NULL , " +
    "     FACTURA_COMERCIAL     varchar(50)  NULL , " +
    "     FECHA_FACTURA_COMERCIAL  datetime  NULL , " +
    "     TIPO_CAMBIO           decimal(18,8)  NULL , " +
    "     TIPO_CAMBIO_DOLARES   decimal(18,8)  NULL , " +
    "     TIPO_CAMBIO_SISTEMA   decimal(18,8)  NULL " +
    ") " +
    " " +
    "ALTER TABLE IMPORTACIONES_COMPRAS " +
    "     ADD CONSTRAINT  XPKIMPORTACIONES_COMPRAS PRIMARY KEY   CLUSTERED  (IDIMPORTACION  ASC,IDORDEN  ASC) " +
    " " +
    "ALTER TABLE IMPORTACIONES_COMPRAS " +
    "     ADD CONSTRAINT  R_8683456 FOREIGN KEY (IDIMPORTACION) REFERENCES  IMPORTACIONES_CABECERA(IDIMPORTACION) " +
    "         ON DELETE NO ACTION " +
    "         ON UPDATE NO ACTION " +
    " " +
    "ALTER TABLE IMPORTACIONES_COMPRAS " +
    "     ADD CONSTRAINT  R_8693456 FOREIGN KEY (IDORDEN) REFERENCES  COMPRAS_ORDEN_CABECERA(IDORDEN) " +
    "         ON DELETE NO ACTION " +
    "         ON UPDATE NO ACTION "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates SYS_INCIDENCIAS, which has no foreign keys, so it can be created at any point in the
    ''' call order.
    ''' </summary>
    Public Shared Function Tabla_Add_SYS_INCIDENCIAS() As Boolean
        If Existe_Tabla("SYS_INCIDENCIAS") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' IDINCIDENCIA is a plain int key without IDENTITY, so whoever inserts must supply a
        ' unique value; TEXTIMAGE_ON places the text and image columns on the PRIMARY filegroup
        ' alongside the rows.
        Dim _script = "CREATE TABLE [dbo].[SYS_INCIDENCIAS](" +
              "	[IDINCIDENCIA] [int] NOT NULL," +
              "	[MESSAGE] [varchar](300) NULL," +
              "	[STACK_TRACE] [text] NULL," +
              "	[TARGET_SITE] [text] NULL," +
              "	[INNER_EXCEPTION] [text] NULL," +
              "	[DATA] [text] NULL," +
              "	[IMAGEN] [image] NULL," +
              "	[CODIGO_ESTADO] [char](2) NULL," +
              "	[COMENTARIO] [varchar](200) NULL," +
              "	[CODIGO_USUARIO] [varchar](30) NULL," +
              "	[MAQUINA] [varchar](30) NULL," +
              "	[IP] [varchar](25) NULL," +
              "	[FECHA_EMISION] [datetime] NULL," +
              "	[FECHA_ATENDIDO] [datetime] NULL," +
              "	[EMAIL_USUARIO] [varchar](50) NULL," +
              "	[idmodulo] [int] NULL," +
              " CONSTRAINT [PK_SYS_INCIDENCIAS] PRIMARY KEY CLUSTERED " +
              "( " +
              "	[IDINCIDENCIA] ASC " +
              ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
              ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(_script)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates DETALLE_KARDEX_FACTURACION, whose foreign keys need CABECERA_KARDEX,
    ''' CABECERA_DOCUMENTO and PRODUCTOS to exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_DETALLE_KARDEX_FACTURACION() As Boolean
        If Existe_Tabla("DETALLE_KARDEX_FACTURACION") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' IDKARDEX_MOVIMIENTO is an IDENTITY(1,1) primary key, so the server numbers rows 1, 2, 3
        ' and inserts must not set it. The three foreign-key columns are nullable, and SQL Server
        ' skips a foreign key check when the column is null, so a row may carry no kardex,
        ' transaction or product.
        Dim nuevocadena As String = "CREATE TABLE DETALLE_KARDEX_FACTURACION ( " +
    "     IDKARDEX              integer  NULL , " +
    "     IDTRANSACCION         integer  NULL , " +
    "     IDKARDEX_MOVIMIENTO   integer  IDENTITY (1,1) , " +
    "     CODIGO_PRODUCTO       varchar(20)  NULL , " +
    "     CANTIDAD              decimal(18,8)  NULL " +
    ") " +
    " " +
    "ALTER TABLE DETALLE_KARDEX_FACTURACION " +
    "     ADD CONSTRAINT  XPKDETALLE_KARDEX_MOVIMIENTO PRIMARY KEY CLUSTERED  (IDKARDEX_MOVIMIENTO  ASC) " +
    " " +
    "ALTER TABLE DETALLE_KARDEX_FACTURACION " +
    "     ADD CONSTRAINT  R_8752345 FOREIGN KEY (IDKARDEX) REFERENCES  CABECERA_KARDEX(IDKARDEX) " +
    "         ON DELETE NO ACTION " +
    "         ON UPDATE NO ACTION " +
    " " +
    "ALTER TABLE DETALLE_KARDEX_FACTURACION " +
    "     ADD CONSTRAINT  R_8762345 FOREIGN KEY (IDTRANSACCION) REFERENCES  CABECERA_DOCUMENTO(IDTRANSACCION) " +
    "         ON DELETE NO ACTION " +
    "         ON UPDATE NO ACTION " +
    " " +
    "ALTER TABLE DETALLE_KARDEX_FACTURACION " +
    "     ADD CONSTRAINT  R_8772345 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO) " +
    "         ON DELETE NO ACTION " +
    "         ON UPDATE NO ACTION "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the link table between ALMACENES and proyectos. The composite key allows each
    ''' warehouse and project pair once: warehouse 3 with projects 1 and 2 is accepted, but
    ''' warehouse 3 with project 1 twice is rejected.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_PROYECTOS() As Boolean
        If Existe_Tabla("ALMACENES_PROYECTOS") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' Each foreign key is added WITH CHECK and then enabled by CHECK CONSTRAINT, so both
        ' parent tables must exist and every pair inserted later must match existing parent rows.
        Dim nuevocadena = "CREATE TABLE [dbo].[ALMACENES_PROYECTOS]( " +
        "	[IDALMACEN] [int] NOT NULL, " +
        "	[IDPROYECTO] [int] NOT NULL, " +
        " CONSTRAINT [PK_ALMACENES_PROYECTOS] PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[IDALMACEN] ASC, " +
        "	[IDPROYECTO] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "ALTER TABLE [dbo].[ALMACENES_PROYECTOS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_PROYECTOS_ALMACENES] FOREIGN KEY([IDALMACEN]) " +
        "REFERENCES [dbo].[ALMACENES] ([IDALMACEN]) " +
        " " +
        "ALTER TABLE [dbo].[ALMACENES_PROYECTOS] CHECK CONSTRAINT [FK_ALMACENES_PROYECTOS_ALMACENES] " +
        " " +
        "ALTER TABLE [dbo].[ALMACENES_PROYECTOS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_PROYECTOS_proyectos] FOREIGN KEY([IDPROYECTO]) " +
        "REFERENCES [dbo].[proyectos] ([idproyecto]) " +
        " " +
        "ALTER TABLE [dbo].[ALMACENES_PROYECTOS] CHECK CONSTRAINT [FK_ALMACENES_PROYECTOS_proyectos] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates PRODUCTOS_RECETA_PRODUCCION; only IDPRODUCTO is tied to PRODUCTOS(CODIGO_PRODUCTO),
    ''' while the CODIGO_PRODUCTO column gets no foreign key in this script.
    ''' </summary>
    Public Shared Function Tabla_Add_PRODUCTOS_RECETA_PRODUCCION() As Boolean
        If Existe_Tabla("PRODUCTOS_RECETA_PRODUCCION") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The key (IDPRODUCTO, CODIGO_PRODUCTO) lets a product list a given code once: rows
        ' ('A','X') and ('A','Y') are accepted, and a second ('A','X') is rejected. CODIGO_UNIMED
        ' is a bare char(2) with no constraint.
        Dim nuevocadena As String = "CREATE TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION]( " +
        "	[IDPRODUCTO] [varchar](20) NOT NULL, " +
        "	[CANTIDAD] [decimal](18, 8) NULL, " +
        "   [CODIGO_UNIMED][CHAR](2) NULL, " +
        "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " +
        " CONSTRAINT [PK_PRODUCTOS_RECETA_PRODUCCION] PRIMARY KEY CLUSTERED  " +
        "( [IDPRODUCTO] ASC,[CODIGO_PRODUCTO] Asc " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_RECETA_PRODUCCION_PRODUCTOS] FOREIGN KEY([IDPRODUCTO]) " +
        "REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO]) " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_RECETA_PRODUCCION] CHECK CONSTRAINT [FK_PRODUCTOS_RECETA_PRODUCCION_PRODUCTOS] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates TARJETA_TIPO with no foreign keys; PORC_DESCUENTO uses the user-defined type
    ''' PORCENTAJE, which must already exist in the database.
    ''' </summary>
    Public Shared Function Tabla_Add_TARJETA_TIPO() As Boolean
        If Existe_Tabla("TARJETA_TIPO") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The key IDTIPOTARJETA is declared after the descriptive columns and is not IDENTITY, so
        ' callers choose its value.
        Dim _script = "CREATE TABLE [dbo].[TARJETA_TIPO]( " +
    "	[NOMBRE] [varchar](100) NULL, " +
    "	[COLOR] [varchar](20) NULL, " +
    "	[IMPORTE] [decimal](18, 2) NULL, " +
    "	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " +
    "	[IDPUNTOS] [int] NULL, " +
    "	[IDTIPOTARJETA] [int] NOT NULL, " +
    "	[codigo_estado] [char](2) NULL, " +
    "	[idauditoria] [int] NULL, " +
    "	[flag_dscto_primera_compra] [char](1) NULL, " +
    " CONSTRAINT [XPKTARJETA_TIPO] PRIMARY KEY CLUSTERED ( " +
    "	[IDTIPOTARJETA] ASC " +
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
    ") ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(_script)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates PRODUCTOS_IMAGENES, holding any number of images per product; PRODUCTOS must exist
    ''' first for the foreign key on CODIGO_PRODUCTO.
    ''' </summary>
    Public Shared Function Tabla_Add_PRODUCTOS_IMAGENES() As Boolean
        If Existe_Tabla("PRODUCTOS_IMAGENES") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' SECUENCIA is one IDENTITY counter for the whole table, not one per product: inserting
        ' images for product A, then B, then A gives SECUENCIA 1, 2 and 3. IMAGEN is NOT NULL, so
        ' every row must carry image data.
        Dim nuevocadena = "CREATE TABLE [dbo].[PRODUCTOS_IMAGENES]( " +
        "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " +
        "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " +
        "	[IMAGEN] [image] NOT NULL, " +
        " CONSTRAINT [PK_PRODUCTOS_IMAGENES] PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[CODIGO_PRODUCTO] ASC, " +
        "	[SECUENCIA] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]  " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_IMAGENES]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS] FOREIGN KEY([CODIGO_PRODUCTO]) " +
        "REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO]) " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_IMAGENES] CHECK CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS] " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_IMAGENES]  WITH CHECK ADD  CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS_IMAGENES] FOREIGN KEY([CODIGO_PRODUCTO], [SECUENCIA]) " +
        "REFERENCES [dbo].[PRODUCTOS_IMAGENES] ([CODIGO_PRODUCTO], [SECUENCIA]) " +
        " " +
        "ALTER TABLE [dbo].[PRODUCTOS_IMAGENES] CHECK CONSTRAINT [FK_PRODUCTOS_IMAGENES_PRODUCTOS_IMAGENES] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates DETALLE_KARDEX_MOVIMIENTO with no foreign keys, so idkardex, codigo_producto and the
    ''' two reference columns are never checked against other tables.
    ''' </summary>
    Public Shared Function Tabla_Add_DETALLE_KARDEX_MOVIMIENTO() As Boolean
        If Existe_Tabla("DETALLE_KARDEX_MOVIMIENTO") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' secuencia is IDENTITY(1,1) and is part of the three-column key (idkardex, secuencia,
        ' codigo_producto). Because the server assigns secuencia, callers supply only idkardex and
        ' codigo_producto, both NOT NULL.
        Dim nuevocadena = "CREATE TABLE [dbo].[DETALLE_KARDEX_MOVIMIENTO]( " +
        "	[idkardex] [int] NOT NULL, " +
        "	[secuencia] [int] IDENTITY(1,1) NOT NULL, " +
        "	[codigo_producto] [varchar](20) NOT NULL, " +
        "	[cantidad] [decimal](18, 8) NULL, " +
        "	[idkardex_referencia] [int] NULL, " +
        "	[idtransaccion_referencia] [int] NULL, " +
        " CONSTRAINT [PK_detalle_kardex_movimiento] PRIMARY KEY CLUSTERED  " +
        "( " +
        "	[idkardex] ASC, " +
        "	[secuencia] ASC, " +
        "	[codigo_producto] ASC " +
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " +
        ") ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(nuevocadena)
        Try
            cmd.CommandTimeout = 100000000
            Dim resultado_ = db.ExecuteNonQuery(cmd)
            Return resultado_ <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
