' Brings the database schema up to the shape the application expects by creating tables and adding
' nullable columns for product transformations, warehouse categories and movements, consignment
' settlements, customer locations and product technical sheets. Every method follows one pattern:
' ask Existe_Tabla or Existe_Campo whether the object is there, return True at once if so, and
' otherwise send one DDL batch through an Enterprise Library SqlDatabase built from
' General.Conexion(). The methods share no state, but several depend on one another. Columns added
' to TRANSFORMACIONES_KARDEX, M_PERSONAS_LOCALES or LIQUIDACION_CONSIGNACION_TORTEVEX need the
' matching Tabla_Add method to have run first. The new tables also reference tables, user types,
' defaults and rules that must already exist in the database.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Creates the transformation header and its product lines together in one batch.
    ''' TRANSFORMACIONES_PRODUCTOS is keyed by IDTRANSFORMACION plus SECUENCIA, so one
    ''' transformation holds many numbered lines, each pointing at a product and optionally a
    ''' purchase order. The existence check looks only at the header table, so a database that
    ''' already has TRANSFORMACIONES_PRODUCTOS but not TRANSFORMACIONES_KARDEX makes the batch fail
    ''' on the second CREATE TABLE.
    ''' </summary>
    Public Shared Function Tabla_Add_TRANSFORMACIONES_KARDEX() As Boolean
        If Existe_Tabla("TRANSFORMACIONES_KARDEX") > 0 Then Return True
        ' The batch uses the user-defined type dbo.FLAG and binds the defaults ENTRADA and
        ' DEFAULT_BOOLEAN and the rules VALID_ENTRADA_SALIDA and VALID_BOOLEAN by name. All of
        ' these must exist before this runs, as must PRODUCTOS and COMPRAS_ORDEN_CABECERA for the
        ' foreign keys. No explicit transaction wraps the statements: if one fails after the
        ' CREATE TABLE has completed, the header table remains, and the next call returns True at
        ' the existence check without retrying the rest.
        Dim mSql As String = "CREATE TABLE TRANSFORMACIONES_KARDEX(     IDTRANSFORMACION      integer  NOT NULL ,     IDALMACEN             integer    NULL ,     FECHA                 datetime  NULL ,     GLOSA                 varchar(100)  NULL,     CODIGO_ESTADO         CHAR(2)  NULL,     FLAG_APROBACION       CHAR(1)  NULL,     FECHA_APROBACION      DATETIME  NULL,     USUARIO_APROBACION    VARCHAR(30)  NULL)  ALTER TABLE TRANSFORMACIONES_KARDEX    ADD CONSTRAINT XPKTRANSFORMACIONES_KARDEX PRIMARY KEY   CLUSTERED (IDTRANSFORMACION  ASC) CREATE TABLE TRANSFORMACIONES_PRODUCTOS (     IDTRANSFORMACION      integer  NOT NULL ,     CODIGO_PRODUCTO       varchar(20)  NULL ,     ENTRADA_SALIDA        dbo.FLAG  ,     SECUENCIA             integer  NOT NULL ,     CANTIDAD              decimal(18,8)  NULL ,     COSTO_UNITARIO        decimal(18,8)  NULL ,     FECHA_ENTRADA         datetime  NULL ,     FECHA_SALIDA          datetime  NULL ,     IDKARDEX_ENTRADA      integer  NULL ,     IDKARDEX_SALIDA       integer  NULL ,     IDORDEN               integer  NULL ,     FLAG_SERVICIO         dbo.FLAG )  ALTER TABLE TRANSFORMACIONES_PRODUCTOS    ADD CONSTRAINT XPKTRANSFORMACIONES_PRODUCTOS PRIMARY KEY   CLUSTERED (IDTRANSFORMACION  ASC,SECUENCIA  ASC) exec sp_bindefault ENTRADA, 'TRANSFORMACIONES_PRODUCTOS.ENTRADA_SALIDA' exec sp_bindefault DEFAULT_BOOLEAN,'TRANSFORMACIONES_PRODUCTOS.FLAG_SERVICIO' exec sp_bindrule VALID_ENTRADA_SALIDA, 'TRANSFORMACIONES_PRODUCTOS.ENTRADA_SALIDA' exec sp_bindrule VALID_BOOLEAN, 'TRANSFORMACIONES_PRODUCTOS.FLAG_SERVICIO' ALTER TABLE TRANSFORMACIONES_PRODUCTOS      ADD CONSTRAINT  R_8199876 FOREIGN KEY (IDTRANSFORMACION) REFERENCES TRANSFORMACIONES_KARDEX(IDTRANSFORMACION)         ON DELETE NO ACTION         ON UPDATE NO ACTION  ALTER TABLE TRANSFORMACIONES_PRODUCTOS      ADD CONSTRAINT  R_82098765 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES PRODUCTOS(CODIGO_PRODUCTO)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE TRANSFORMACIONES_PRODUCTOS      ADD CONSTRAINT  R_82198765 FOREIGN KEY (IDORDEN) REFERENCES COMPRAS_ORDEN_CABECERA(IDORDEN)         ON DELETE NO ACTION         ON UPDATE NO ACTION "

        ' A new SqlDatabase and command are built on each call from the connection string returned
        ' by General.Conexion(); nothing is kept between methods.
        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            ' The timeout is in seconds, so 100000000 is roughly 1,157 days, letting long schema
            ' changes on large tables run without the default command timeout cutting them off.
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            ' For a batch made only of DDL and stored-procedure calls, SQL Server reports no
            ' affected rows and ADO.NET returns -1. That value is nonzero, so a completed batch
            ' yields True; False would need a count of exactly zero.
            Return (iRes <> 0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message text; the original
            ' SqlException type, error number and stack are not passed along.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_idtransformacion_cabecera_kardex() As Boolean
        ' Adds a nullable int to cabecera_kardex, so existing kardex rows get NULL. No foreign key
        ' ties the value to TRANSFORMACIONES_KARDEX, so the database does not check that it
        ' matches an IDTRANSFORMACION.
        If Existe_Campo("idtransformacion", "cabecera_kardex") > 0 Then Return True
        Dim mSql As String = "alter table cabecera_kardex add idtransformacion int"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_tipo_transferencia_ALMACENES_MOVIMIENTOS() As Boolean
        ' Nullable int with no default; rows already in ALMACENES_MOVIMIENTOS read NULL, so code
        ' reading tipo_transferencia must handle DBNull.
        If Existe_Campo("tipo_transferencia", "ALMACENES_MOVIMIENTOS") > 0 Then Return True
        Dim mSql As String = "alter table ALMACENES_MOVIMIENTOS add tipo_transferencia int"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_idalmacen_transito_ALMACENES_MOVIMIENTOS() As Boolean
        ' Same shape as the tipo_transferencia step: a nullable int with no foreign key, so
        ' nothing in the schema checks that the value names an existing warehouse.
        If Existe_Campo("idalmacen_transito", "ALMACENES_MOVIMIENTOS") > 0 Then Return True
        Dim mSql As String = "alter table ALMACENES_MOVIMIENTOS add idalmacen_transito int"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_tipo_cambio_TRANSFORMACIONES_KARDEX() As Boolean
        ' Requires TRANSFORMACIONES_KARDEX to exist, so this must run after
        ' Tabla_Add_TRANSFORMACIONES_KARDEX; otherwise the ALTER fails and its message is
        ' rethrown.
        If Existe_Campo("TIPO_CAMBIO", "TRANSFORMACIONES_KARDEX") > 0 Then Return True
        ' decimal(12,8) leaves 4 digits before the point. A rate of 3.75 is stored as 3.75000000,
        ' while any value from 10000 upward overflows and the insert or update fails.
        Dim mSql As String = "alter table TRANSFORMACIONES_KARDEX add TIPO_CAMBIO decimal(12,8)"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a link table between warehouse, company and category. The primary key is IDALMACEN,
    ''' IDEMPRESA and idcategoria, so a category can be listed once per warehouse and company pair.
    ''' CODIGO_CATEGORIA is optional and, when set, must exist in M_FAMILIA_CATEGORIAS.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_CATEGORIAS() As Boolean
        If Existe_Tabla("ALMACENES_CATEGORIAS") > 0 Then Return True
        ' Each foreign key is added WITH CHECK and then enabled again with CHECK CONSTRAINT, so
        ' both are enforced; because the table is new and empty, the check finds no rows to
        ' reject. FAMILIA_CATEGORIAS and M_FAMILIA_CATEGORIAS must exist before this runs.
        Dim mSql As String = "CREATE TABLE [dbo].[ALMACENES_CATEGORIAS]( " &
            "	[IDALMACEN] [int] NOT NULL, " &
            "	[IDEMPRESA] [int] NOT NULL, " &
            "	[CODIGO_CATEGORIA] [char](2) NULL, " &
            "	[idcategoria] [int] NOT NULL, " &
            " CONSTRAINT [PK_ALMACENES_CATEGORIAS_1] PRIMARY KEY CLUSTERED  " &
            "( " &
            "	[IDALMACEN] ASC, " &
            "	[IDEMPRESA] ASC, " &
            "	[idcategoria] ASC " &
            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
            ") ON [PRIMARY] " &
            " " &
            "SET ANSI_PADDING OFF " &
            " " &
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_CATEGORIAS_FAMILIA_CATEGORIAS] FOREIGN KEY([idcategoria]) " &
            "REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " &
            " " &
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS] CHECK CONSTRAINT [FK_ALMACENES_CATEGORIAS_FAMILIA_CATEGORIAS] " &
            " " &
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS]  WITH CHECK ADD  CONSTRAINT [R_227123] FOREIGN KEY([CODIGO_CATEGORIA]) " &
            "REFERENCES [dbo].[M_FAMILIA_CATEGORIAS] ([CODIGO_CATEGORIA]) " &
            " " &
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS] CHECK CONSTRAINT [R_227123]"


        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists which movement types are allowed per warehouse and company. The key is all three
    ''' columns, so each warehouse and company pair can allow each IDMOVIMIENTO once.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_MOVIMIENTOS_VALIDOS() As Boolean
        If Existe_Tabla("ALMACENES_MOVIMIENTOS_VALIDOS") > 0 Then Return True
        ' The primary key is NONCLUSTERED and no clustered index is created, so the table is
        ' stored as a heap. Only IDMOVIMIENTO has a foreign key, to ALMACENES_MOVIMIENTOS;
        ' IDALMACEN and IDEMPRESA are not checked against any table.
        Dim mSql As String = "CREATE TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS]( " &
    "	[IDALMACEN] [int] NOT NULL, " &
    "	[IDEMPRESA] [int] NOT NULL, " &
    "	[IDMOVIMIENTO] [int] NOT NULL, " &
    " CONSTRAINT [XPKALMACENES_MOVIMIENTOS_VALIDOS] PRIMARY KEY NONCLUSTERED  " &
    "( " &
    "	[IDALMACEN] ASC, " &
    "	[IDEMPRESA] ASC, " &
    "	[IDMOVIMIENTO] ASC " &
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
    ") ON [PRIMARY] " &
    " " &
    "ALTER TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS]  WITH CHECK ADD  CONSTRAINT [R_2291234] FOREIGN KEY([IDMOVIMIENTO]) " &
    "REFERENCES [dbo].[ALMACENES_MOVIMIENTOS] ([IDMOVIMIENTO])  " &
    " " &
    "ALTER TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS] CHECK CONSTRAINT [R_2291234] "

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the consignment settlement header and its detail lines in one batch. Detail rows are
    ''' keyed by IDLIQCONRIPLEY plus SECUENCIA, and each may reference a branch, a brand and a
    ''' product.
    ''' </summary>
    Public Shared Function Tabla_Add_LIQUIDACION_CONSIGNACION_TORTEVEX() As Boolean
        If Existe_Tabla("LIQUIDACION_CONSIGNACION_TORTEVEX") > 0 Then Return True
        ' IDLIQCONRIPLEY is fixed-length char(18), so shorter keys are stored padded with trailing
        ' spaces. The foreign keys need M_SUCURSALES, M_MARCAS and PRODUCTOS to exist. VALOR_VENTA
        ' is decimal(12,2), holding at most 9,999,999,999.99, while the other amount columns are
        ' decimal(18,2). IDLOCAL in the detail has no foreign key.
        Dim mSql As String = "CREATE TABLE LIQUIDACION_CONSIGNACION_TORTEVEX (      IDLIQCONRIPLEY        char(18)  NOT NULL ,      NUMERO                varchar(20)  NULL ,      GLOSA                 varchar(100)  NULL ,      FECHA_INICIO          datetime  NULL ,      FECHA_FINAL           datetime  NULL,      IDAUDITORIA           INTEGER NULL )  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX      ADD CONSTRAINT  XPKLIQUIDACION_CONSIGNACION_TORTEVEX PRIMARY KEY  CLUSTERED (IDLIQCONRIPLEY  ASC)  CREATE TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE (      IDLIQCONRIPLEY        char(18)  NOT NULL ,      FECHA                 datetime  NULL ,      SUCURSAL_TORTEVEX       varchar(20)  NULL ,      SKU                   integer  NULL ,      CANTIDAD              integer  NULL ,      VENTA_TORTEVEX          decimal(18,2)  NULL ,      DSCTO_ITEM_TORTEVEX     decimal(18,2)  NULL ,      DSCTO_TICKET_TORTEVEX   decimal(18,2)  NULL ,      DSCTO_TOTAL_TORTEVEX    decimal(18,2)  NULL ,      VALOR_VENTA           decimal(12,2)  NULL ,      MARKUP                decimal(18,2)  NULL ,      TIPODOC_TORTEVEX        integer  NULL ,      IDSUCURSAL            integer  NULL ,      CODIGO_MARCA          int  NULL ,      CODIGO_PRODUCTO       varchar(20)  NULL ,      SECUENCIA             integer  NOT NULL ,      DESCRIPCION_TORTEVEX    varchar(100)  NULL ,      CAJA_TORTEVEX           varchar(20)  NULL ,      TICKET_TORTEVEX         varchar(20)  NULL ,      VENDEDOR_TORTEVEX       varchar(20)  NULL ,      IDLOCAL       integer  NULL )  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE      ADD CONSTRAINT  XPKLIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE PRIMARY  KEY   CLUSTERED (IDLIQCONRIPLEY  ASC,SECUENCIA  ASC)  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE      ADD CONSTRAINT  R_8291234999 FOREIGN KEY (IDLIQCONRIPLEY) REFERENCES  LIQUIDACION_CONSIGNACION_TORTEVEX(IDLIQCONRIPLEY)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE      ADD CONSTRAINT  R_8301234999 FOREIGN KEY (IDSUCURSAL) REFERENCES  M_SUCURSALES(IDSUCURSAL)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE      ADD CONSTRAINT  R_8311234999 FOREIGN KEY (CODIGO_MARCA) REFERENCES  M_MARCAS(CODIGO_MARCA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE      ADD CONSTRAINT  R_8321234999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO)          ON DELETE NO ACTION          ON UPDATE NO ACTION "

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Stores delivery locations per person. The key IDPERSONA plus IDLOCAL lets one person have
    ''' many numbered locations, and IDPERSONA must exist in M_PERSONAS.
    ''' </summary>
    Public Shared Function Tabla_Add_M_PERSONAS_LOCALES() As Boolean
        If Existe_Tabla("M_PERSONAS_LOCALES") > 0 Then Return True
        ' HORARIO_ENTREGA uses the user-defined type dbo.TEXTO_50, which must already exist in the
        ' database or the CREATE TABLE fails.
        Dim mSql As String = "CREATE TABLE M_PERSONAS_LOCALES (      IDPERSONA             integer  NOT NULL ,      IDLOCAL               integer  NOT NULL ,      DIRECCION             varchar(200)  NULL ,      HORARIO_ENTREGA       dbo.TEXTO_50  ,      OBS_ENTREGA           varchar(100)  NULL ,      CODIGO                varchar(20)  NULL ,      NOMBRE_LOCAL          varchar(100)  NULL )   ALTER TABLE M_PERSONAS_LOCALES      ADD CONSTRAINT  XPKM_PERSONAS_LOCALES PRIMARY KEY   CLUSTERED  (IDPERSONA  ASC,IDLOCAL  ASC)  ALTER TABLE M_PERSONAS_LOCALES      ADD CONSTRAINT  R_833 FOREIGN KEY (IDPERSONA) REFERENCES  M_PERSONAS(IDPERSONA)          ON DELETE NO ACTION          ON UPDATE NO ACTION "


        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable location id to document headers without a foreign key. M_PERSONAS_LOCALES is
    ''' keyed by two columns, so IDLOCAL alone does not identify one of its rows.
    ''' </summary>
    Public Shared Function Campo_add_IDLOCAL_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("IDLOCAL", "CABECERA_DOCUMENTO") > 0 Then Return True
        Dim mSql As String = "alter table CABECERA_DOCUMENTO add IDLOCAL INT"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' INTEGER and INT are the same type in SQL Server, so this column matches the IDLOCAL added to
    ''' CABECERA_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_add_IDLOCAL_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDLOCAL", "CABECERA_KARDEX") > 0 Then Return True
        Dim mSql As String = "alter table CABECERA_KARDEX add IDLOCAL INTEGER"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Depends on Tabla_Add_M_PERSONAS_LOCALES having run first; the new IDALMACEN is a nullable
    ''' int without a foreign key.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_M_PERSONAS_LOCAL() As Boolean
        If Existe_Campo("IDALMACEN", "M_PERSONAS_LOCALES") > 0 Then Return True
        Dim mSql As String = "alter table M_PERSONAS_LOCALES add IDALMACEN INT"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' FLAG_CONTROL_STOCK is char(1) with no default or rule bound, unlike the dbo.FLAG columns in
    ''' TRANSFORMACIONES_PRODUCTOS, so any single character or NULL is accepted.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CONTROL_STOCK_M_PERSONAS_LOCAL() As Boolean
        If Existe_Campo("FLAG_CONTROL_STOCK", "M_PERSONAS_LOCALES") > 0 Then Return True
        Dim mSql As String = "alter table M_PERSONAS_LOCALES add FLAG_CONTROL_STOCK char(1)"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDLIQCONRIPLEY as INT, while the key of LIQUIDACION_CONSIGNACION_TORTEVEX is char(18).
    ''' No foreign key joins them, and comparing the two needs a conversion in the query.
    ''' </summary>
    Public Shared Function Campo_add_IDLIQCONRIPLEY_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDLIQCONRIPLEY", "CABECERA_KARDEX") > 0 Then Return True
        Dim mSql As String = "alter table CABECERA_KARDEX add IDLIQCONRIPLEY INT"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same INT column as in CABECERA_KARDEX, so kardex and document headers can carry the same
    ''' settlement value.
    ''' </summary>
    Public Shared Function Campo_add_IDLIQCONRIPLEY_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("IDLIQCONRIPLEY", "CABECERA_DOCUMENTO") > 0 Then Return True
        Dim mSql As String = "alter table CABECERA_DOCUMENTO add IDLIQCONRIPLEY INT"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This step depends on Tabla_Add_LIQUIDACION_CONSIGNACION_TORTEVEX having run first. Existing
    ''' settlements read NULL in FLAG_FACTURADO until set.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_FACTURADO_LIQUIDACION_CONSIGNACION_TORTEVEX() As Boolean
        ' The new char(1) has no default or rule bound, so the database accepts any single
        ' character here.
        If Existe_Campo("FLAG_FACTURADO", "LIQUIDACION_CONSIGNACION_TORTEVEX") > 0 Then Return True
        Dim mSql As String = "alter table LIQUIDACION_CONSIGNACION_TORTEVEX add FLAG_FACTURADO CHAR(1)"

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Holds at most one technical sheet per product. codigo_producto is both the primary key and a
    ''' foreign key to PRODUCTOS, so a sheet cannot exist for an unknown product.
    ''' </summary>
    Public Shared Function Tabla_Add_PRODUCTOS_FICHA_TECNICA() As Boolean
        If Existe_Tabla("PRODUCTOS_FICHA_TECNICA") > 0 Then Return True
        ' ancho, densidad and rendimiento are varchar(30), so they are stored as free text and are
        ' neither validated nor sorted as numbers. codigo_insumos_linea_proveedor has no foreign
        ' key.
        Dim mSql As String = "CREATE TABLE [dbo].[PRODUCTOS_FICHA_TECNICA]( " &
"	[codigo_producto] [varchar](20) NOT NULL, " &
"	[ancho] [varchar](30) NULL, " &
"	[densidad] [varchar](30) NULL, " &
"	[rendimiento] [varchar](30) NULL, " &
"	[tubular_abierta] [char](1) NULL, " &
"	[codigo_insumos_linea_proveedor] [int] NULL, " &
"	[observacion] [varchar](250) NULL, " &
" CONSTRAINT [PK_productos_ficha_tecnica] PRIMARY KEY CLUSTERED  " &
"( " &
"	[codigo_producto] ASC " &
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
") ON [PRIMARY] " &
" " &
"SET ANSI_PADDING OFF " &
" " &
"ALTER TABLE [dbo].[PRODUCTOS_FICHA_TECNICA]  WITH CHECK ADD  CONSTRAINT [FK_productos_ficha_tecnica_productos_ficha_tecnica] FOREIGN KEY([codigo_producto]) " &
"REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO]) " &
 " " &
"ALTER TABLE [dbo].[PRODUCTOS_FICHA_TECNICA] CHECK CONSTRAINT [FK_productos_ficha_tecnica_productos_ficha_tecnica] "

        Dim dba As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim com As DbCommand = dba.GetSqlStringCommand(mSql)

        Dim iRes As Integer
        Try
            com.CommandTimeout = 100000000
            iRes = dba.ExecuteNonQuery(com)
            Return (iRes <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
