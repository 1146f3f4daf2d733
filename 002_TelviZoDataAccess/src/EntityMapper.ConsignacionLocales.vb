Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Utilitarios
Imports System.Data.Odbc


Partial Public Class EntityMapper

    ''' <summary>
    ''' Idempotent. Returns True immediately when the table already exists, without checking its
    ''' columns or constraints.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_CATEGORIAS() As Boolean
        ' Any positive count from Existe_Tabla skips creation. Callers get True both when the
        ' table was just built and when it was already there, so the result cannot tell them
        ' apart.
        If Existe_Tabla("ALMACENES_CATEGORIAS") > 0 Then
            Return True
        End If

        ' No transaction wraps the batch. Statements that already ran are not undone here when a
        ' later one fails. The existence check looks only at the table name, so a partly built
        ' table counts as present on the next call.
        Dim strSQL As String
        ' Each fragment starts with a tab or ends with spaces so tokens stay apart once
        ' concatenated. Dropping them merges keywords and breaks the batch.
        strSQL = "CREATE TABLE [dbo].[ALMACENES_CATEGORIAS]( " + vbTab + "[IDALMACEN] [int] NOT NULL, " +
            vbTab + "[IDEMPRESA] [int] NOT NULL, " +
            vbTab + "[CODIGO_CATEGORIA] [char](2) NULL, " +
            vbTab + "[idcategoria] [int] NOT NULL,  CONSTRAINT [PK_ALMACENES_CATEGORIAS_1] PRIMARY KEY CLUSTERED  ( " +
            vbTab + "[IDALMACEN] ASC, " +
            vbTab + "[IDEMPRESA] ASC, " +
            vbTab + "[idcategoria] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY]  " +
            "SET ANSI_PADDING OFF  " +
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS]  WITH CHECK ADD  CONSTRAINT [FK_ALMACENES_CATEGORIAS_FAMILIA_CATEGORIAS] FOREIGN KEY([idcategoria]) REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA])  " +
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS] CHECK CONSTRAINT [FK_ALMACENES_CATEGORIAS_FAMILIA_CATEGORIAS]  " +
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS]  WITH CHECK ADD  CONSTRAINT [R_227123] FOREIGN KEY([CODIGO_CATEGORIA]) REFERENCES [dbo].[M_FAMILIA_CATEGORIAS] ([CODIGO_CATEGORIA])  " +
            "ALTER TABLE [dbo].[ALMACENES_CATEGORIAS] CHECK CONSTRAINT [R_227123]"

        ' Each method builds its own SqlDatabase from General.Conexion and runs one batch. No
        ' connection, transaction or other state is shared between calls, so each method can be
        ' called alone or repeated without affecting the others.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        ' The primary key is the triple (IDALMACEN, IDEMPRESA, idcategoria). Rows (1, 1, 5) and
        ' (1, 1, 6) can both be stored. A second (1, 1, 5) raises a duplicate key error because
        ' IGNORE_DUP_KEY is OFF.
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            ' FAMILIA_CATEGORIAS and M_FAMILIA_CATEGORIAS must already exist for the foreign key
            ' statements to succeed. CODIGO_CATEGORIA is nullable, and a NULL there is not checked
            ' against M_FAMILIA_CATEGORIAS.
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_ALMACENES_MOVIMIENTOS_VALIDOS() As Boolean
        ' Same early return as the other creators. Only the table name is tested, not its key or
        ' foreign key.
        If Existe_Tabla("ALMACENES_MOVIMIENTOS_VALIDOS") > 0 Then
            Return True
        End If

        Dim strSQL As String
        ' The primary key is NONCLUSTERED and no clustered index is declared, so the table is
        ' stored as a heap. Only IDMOVIMIENTO gets a foreign key, to ALMACENES_MOVIMIENTOS, which
        ' must exist first. IDALMACEN and IDEMPRESA are not checked by any constraint here.
        strSQL = "CREATE TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS]( " + vbTab + "[IDALMACEN] [int] NOT NULL, " +
            vbTab + "[IDEMPRESA] [int] NOT NULL, " +
            vbTab + "[IDMOVIMIENTO] [int] NOT NULL,  CONSTRAINT [XPKALMACENES_MOVIMIENTOS_VALIDOS] PRIMARY KEY NONCLUSTERED  ( " +
            vbTab + "[IDALMACEN] ASC, " +
            vbTab + "[IDEMPRESA] ASC, " +
            vbTab + "[IDMOVIMIENTO] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY]  " +
            "ALTER TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS]  WITH CHECK ADD  CONSTRAINT [R_2291234] FOREIGN KEY([IDMOVIMIENTO]) REFERENCES [dbo].[ALMACENES_MOVIMIENTOS] ([IDMOVIMIENTO])   " +
            "ALTER TABLE [dbo].[ALMACENES_MOVIMIENTOS_VALIDOS] CHECK CONSTRAINT [R_2291234] "

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_LIQUIDACION_CONSIGNACION_TORTEVEX() As Boolean
        If Existe_Tabla("LIQUIDACION_CONSIGNACION_TORTEVEX") > 0 Then
            Return True
        End If

        ' The detail key is (IDLIQCONRIPLEY, SECUENCIA), so SECUENCIA numbers the lines within one
        ' liquidation and may repeat across liquidations. VALOR_VENTA is decimal(12,2), which tops
        ' out at 9,999,999,999.99, while the other amounts are decimal(18,2) and reach
        ' 9,999,999,999,999,999.99. IDLOCAL in the detail has no foreign key.
        Dim strSQL As String
        ' The existence check covers only the header table. If the header exists but the detail
        ' table does not, this returns True and never creates the detail. The header is created
        ' first because the detail's foreign key references it in the same batch.
        strSQL = "CREATE TABLE LIQUIDACION_CONSIGNACION_TORTEVEX (" +
            "      IDLIQCONRIPLEY        char(18)  NOT NULL ," +
            "      NUMERO                varchar(20)  NULL ," +
            "      GLOSA                 varchar(100)  NULL ," +
            "      FECHA_INICIO          datetime  NULL ," +
            "      FECHA_FINAL           datetime  NULL," +
            "      IDAUDITORIA           INTEGER NULL )" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX" +
            "      ADD CONSTRAINT  XPKLIQUIDACION_CONSIGNACION_TORTEVEX PRIMARY KEY  CLUSTERED (IDLIQCONRIPLEY  ASC)" +
            "  CREATE TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE (" +
            "      IDLIQCONRIPLEY        char(18)  NOT NULL ," +
            "      FECHA                 datetime  NULL ," +
            "      SUCURSAL_TORTEVEX       varchar(20)  NULL ," +
            "      SKU                   integer  NULL ," +
            "      CANTIDAD              integer  NULL ," +
            "      VENTA_TORTEVEX          decimal(18,2)  NULL ," +
            "      DSCTO_ITEM_TORTEVEX     decimal(18,2)  NULL ," +
            "      DSCTO_TICKET_TORTEVEX   decimal(18,2)  NULL ," +
            "      DSCTO_TOTAL_TORTEVEX    decimal(18,2)  NULL ," +
            "      VALOR_VENTA           decimal(12,2)  NULL ," +
            "      MARKUP                decimal(18,2)  NULL ," +
            "      TIPODOC_TORTEVEX        integer  NULL ," +
            "      IDSUCURSAL            integer  NULL ," +
            "      CODIGO_MARCA          int  NULL ," +
            "      CODIGO_PRODUCTO       varchar(20)  NULL ," +
            "      SECUENCIA             integer  NOT NULL ," +
            "      DESCRIPCION_TORTEVEX    varchar(100)  NULL ," +
            "      CAJA_TORTEVEX           varchar(20)  NULL ," +
            "      TICKET_TORTEVEX         varchar(20)  NULL ," +
            "      VENDEDOR_TORTEVEX       varchar(20)  NULL ," +
            "      IDLOCAL       integer  NULL )" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE" +
            "      ADD CONSTRAINT  XPKLIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE PRIMARY  KEY   CLUSTERED (IDLIQCONRIPLEY  ASC,SECUENCIA  ASC)" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE" +
            "      ADD CONSTRAINT  R_8291234999 FOREIGN KEY (IDLIQCONRIPLEY) REFERENCES  LIQUIDACION_CONSIGNACION_TORTEVEX(IDLIQCONRIPLEY)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE" +
            "      ADD CONSTRAINT  R_8301234999 FOREIGN KEY (IDSUCURSAL) REFERENCES  M_SUCURSALES(IDSUCURSAL)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE" +
            "      ADD CONSTRAINT  R_8311234999 FOREIGN KEY (CODIGO_MARCA) REFERENCES  M_MARCAS(CODIGO_MARCA)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION" +
            "  ALTER TABLE LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE" +
            "      ADD CONSTRAINT  R_8321234999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION "

        ' M_SUCURSALES, M_MARCAS and PRODUCTOS must exist before this runs, because the detail's
        ' foreign keys reference them. The detail columns that point at them are all nullable, so
        ' a line may leave any of them empty.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            ' 100000000 seconds is about 1,157 days, so the upgrade waits on locks or long DDL
            ' almost indefinitely rather than timing out.
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            ' A batch of only DDL statements reports -1 affected rows, so success returns True.
            ' Failures arrive as exceptions, never as False.
            Return re <> 0
        Catch ex As Exception
            ' Only the message is kept. Callers receive a plain Exception, not the SqlException
            ' with its error number.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_M_PERSONAS_LOCALES() As Boolean
        If Existe_Tabla("M_PERSONAS_LOCALES") > 0 Then
            Return True
        End If

        Dim strSQL As String
        ' The key (IDPERSONA, IDLOCAL) lets one person have many locales, each IDLOCAL at most
        ' once per person. HORARIO_ENTREGA uses the user-defined type dbo.TEXTO_50, which must
        ' already exist in the database. It has no NULL clause, so its nullability comes from that
        ' type and the session settings.
        strSQL = "CREATE TABLE M_PERSONAS_LOCALES (" +
            "      IDPERSONA             integer  NOT NULL ," +
            "      IDLOCAL               integer  NOT NULL ," +
            "      DIRECCION             varchar(200)  NULL ," +
            "      HORARIO_ENTREGA       dbo.TEXTO_50  ," +
            "      OBS_ENTREGA           varchar(100)  NULL ," +
            "      CODIGO                varchar(20)  NULL ," +
            "      NOMBRE_LOCAL          varchar(100)  NULL )" +
            "   ALTER TABLE M_PERSONAS_LOCALES" +
            "      ADD CONSTRAINT  XPKM_PERSONAS_LOCALES PRIMARY KEY   CLUSTERED  (IDPERSONA  ASC,IDLOCAL  ASC)" +
            "  ALTER TABLE M_PERSONAS_LOCALES" +
            "      ADD CONSTRAINT  R_833 FOREIGN KEY (IDPERSONA) REFERENCES  M_PERSONAS(IDPERSONA)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION "

        ' M_PERSONAS must exist for the foreign key on IDPERSONA. This table must also be created
        ' before Campo_add_IDALMACEN_M_PERSONAS_LOCAL and
        ' Campo_add_FLAG_CONTROL_STOCK_M_PERSONAS_LOCAL run, since both alter it.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Added columns are nullable with no default, so existing rows get NULL and must be handled as
    ''' such by readers.
    ''' </summary>
    Public Shared Function Campo_add_IDLOCAL_CABECERA_DOCUMENTO() As Boolean
        ' Existe_Campo takes the column name first and the table name second. Only the name is
        ' tested, so an existing IDLOCAL of another type still counts as present and nothing is
        ' altered.
        If Existe_Campo("IDLOCAL", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' Without NULL or NOT NULL, the added column is nullable. With no default, SQL Server can
        ' add it without rewriting existing rows. CABECERA_DOCUMENTO itself is not created in this
        ' class and must already exist.
        strSQL = "alter table CABECERA_DOCUMENTO add IDLOCAL INT"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_IDLOCAL_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDLOCAL", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' INTEGER is a T-SQL synonym for INT, so this column has the same type as IDLOCAL on
        ' CABECERA_DOCUMENTO.
        strSQL = "alter table CABECERA_KARDEX add IDLOCAL INTEGER"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Requires M_PERSONAS_LOCALES to exist, so Tabla_Add_M_PERSONAS_LOCALES must run first.
    ''' Otherwise the ALTER raises an error.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_M_PERSONAS_LOCAL() As Boolean
        If Existe_Campo("IDALMACEN", "M_PERSONAS_LOCALES") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' No foreign key is added, so IDALMACEN values in M_PERSONAS_LOCALES are not checked
        ' against any warehouse table.
        strSQL = "alter table M_PERSONAS_LOCALES add IDALMACEN INT"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_FLAG_CONTROL_STOCK_M_PERSONAS_LOCAL() As Boolean
        If Existe_Campo("FLAG_CONTROL_STOCK", "M_PERSONAS_LOCALES") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' char(1) holds exactly one character. There is no CHECK constraint, so any single
        ' character is accepted, and rows that existed before the ALTER hold NULL.
        strSQL = "alter table M_PERSONAS_LOCALES add FLAG_CONTROL_STOCK char(1)"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_IDLIQCONRIPLEY_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDLIQCONRIPLEY", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' Only the column is added. No foreign key links it to LIQUIDACION_CONSIGNACION_TORTEVEX,
        ' so the database does not enforce that the value names an existing liquidation.
        strSQL = "alter table CABECERA_KARDEX add IDLIQCONRIPLEY INT"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_IDLIQCONRIPLEY_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("IDLIQCONRIPLEY", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' This runs independently of the CABECERA_KARDEX variant. Each checks and alters its own
        ' table, so either may be present without the other.
        strSQL = "alter table CABECERA_DOCUMENTO add IDLIQCONRIPLEY INT"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Requires LIQUIDACION_CONSIGNACION_TORTEVEX to exist, so
    ''' Tabla_Add_LIQUIDACION_CONSIGNACION_TORTEVEX must run first.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_FACTURADO_LIQUIDACION_CONSIGNACION_TORTEVEX() As Boolean
        If Existe_Campo("FLAG_FACTURADO", "LIQUIDACION_CONSIGNACION_TORTEVEX") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' Liquidations stored before this ALTER get NULL in FLAG_FACTURADO rather than any flag
        ' value. A query filtering on one specific flag value will skip them unless it also tests
        ' for NULL.
        strSQL = "alter table LIQUIDACION_CONSIGNACION_TORTEVEX add FLAG_FACTURADO CHAR(1)"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_PRODUCTOS_FICHA_TECNICA() As Boolean
        If Existe_Tabla("PRODUCTOS_FICHA_TECNICA") > 0 Then
            Return True
        End If

        ' ancho, densidad and rendimiento are stored as varchar(30), not numbers. Comparisons and
        ' ordering on them are textual: for example, '10' sorts before '9'.
        Dim strSQL As String
        ' codigo_producto is both the primary key and the foreign key to PRODUCTOS, so a product
        ' has at most one technical sheet.
        strSQL = "CREATE TABLE [dbo].[PRODUCTOS_FICHA_TECNICA]( " + vbTab + "[codigo_producto] [varchar](20) NOT NULL, " +
            vbTab + "[ancho] [varchar](30) NULL, " +
            vbTab + "[densidad] [varchar](30) NULL, " +
            vbTab + "[rendimiento] [varchar](30) NULL, " +
            vbTab + "[tubular_abierta] [char](1) NULL, " +
            vbTab + "[codigo_insumos_linea_proveedor] [int] NULL, " +
            vbTab + "[observacion] [varchar](250) NULL,  CONSTRAINT [PK_productos_ficha_tecnica] PRIMARY KEY CLUSTERED  ( " +
            vbTab + "[codigo_producto] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY]  " +
            "SET ANSI_PADDING OFF  " +
            "ALTER TABLE [dbo].[PRODUCTOS_FICHA_TECNICA]  WITH CHECK ADD  CONSTRAINT [FK_productos_ficha_tecnica_productos_ficha_tecnica] FOREIGN KEY([codigo_producto]) REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO])  " +
            "ALTER TABLE [dbo].[PRODUCTOS_FICHA_TECNICA] CHECK CONSTRAINT [FK_productos_ficha_tecnica_productos_ficha_tecnica] "

        ' PRODUCTOS must exist for the foreign key. codigo_insumos_linea_proveedor is a plain
        ' nullable int with no foreign key, and tubular_abierta is a single nullable character
        ' with no CHECK constraint.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_PRODUCTOS_SKU_CLIENTE() As Boolean
        If Existe_Tabla("PRODUCTOS_SKU_CLIENTE") > 0 Then
            Return True
        End If

        Dim strSQL As String
        ' The key (CODIGO_PRODUCTO, IDEMPRESA, RUC_CLIENTE) allows one client SKU per product,
        ' company and client. SKU_CLIENTE is nullable and not unique, so two products may carry
        ' the same client SKU.
        strSQL = "CREATE TABLE PRODUCTOS_SKU_CLIENTE (" +
            "      CODIGO_PRODUCTO       varchar(20)  NOT NULL ," +
            "      RUC_CLIENTE           varchar(20)  NOT NULL ," +
            "      SKU_CLIENTE           varchar(20)  NULL ," +
            "      IDEMPRESA             integer  NOT NULL )" +
            "  ALTER TABLE PRODUCTOS_SKU_CLIENTE" +
            "      ADD CONSTRAINT  XPKPRODUCTOS_SKU_CLIENTE PRIMARY KEY   CLUSTERED  (CODIGO_PRODUCTO  ASC,IDEMPRESA  ASC,RUC_CLIENTE  ASC)" +
            "  ALTER TABLE PRODUCTOS_SKU_CLIENTE" +
            "      ADD CONSTRAINT  R_835567 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION" +
            "  ALTER TABLE PRODUCTOS_SKU_CLIENTE" +
            "      ADD CONSTRAINT  R_836567 FOREIGN KEY (IDEMPRESA) REFERENCES  EMPRESAS(IDEMPRESA)" +
            "          ON DELETE NO ACTION" +
            "          ON UPDATE NO ACTION "

        ' PRODUCTOS and EMPRESAS must exist for the two foreign keys. RUC_CLIENTE has no foreign
        ' key, so any 20-character client identifier is accepted.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbC As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbC.CommandTimeout = 100000000
            Dim re As Integer = db.ExecuteNonQuery(dbC)
            Return re <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
