' Brings an existing SQL Server database up to a newer schema. It creates order header and detail
' tables, a client SKU table, a points header table and a company work-area link table, and it
' adds single columns to existing tables. Each shared function first asks Existe_Tabla or
' Existe_Campo whether its object is already there; if so, it returns True at once, so calling it
' again does no further work. Otherwise it runs one DDL batch on a new SqlDatabase built from
' General.Conexion and turns the affected-row count into its Boolean result. Functions that add
' columns to PEDIDO_CABECERA need Tabla_Add_PEDIDO_CABECERA to have run first. Foreign keys need
' their referenced tables, and any dbo user-defined types, to exist beforehand.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Creates the table that maps a product, for one company and one client tax number, to the
    ''' client's own SKU code. The key allows one row per product, company and client, and the SKU
    ''' itself may be null.
    ''' </summary>
    Public Shared Function Tabla_Add_PRODUCTOS_SKU_CLIENTE() As Boolean

        ' Existe_Tabla is read as a count. Any positive value means the table is present, so no
        ' DDL is sent; zero or a negative value falls through to the CREATE.
        If Existe_Tabla("PRODUCTOS_SKU_CLIENTE") > 0 Then Return True

        ' The CREATE TABLE and both ALTERs go in one batch with no transaction. If an ALTER fails,
        ' for example because PRODUCTOS or EMPRESAS is missing, the created table stays without
        ' its constraints, and on the next call Existe_Tabla finds it, so the constraints are not
        ' tried again.
        Dim sSQL As String = "CREATE TABLE PRODUCTOS_SKU_CLIENTE (      CODIGO_PRODUCTO       varchar(20)  NOT NULL ,      RUC_CLIENTE           varchar(20)  NOT NULL ,      SKU_CLIENTE           varchar(20)  NULL ,      IDEMPRESA             integer  NOT NULL )  ALTER TABLE PRODUCTOS_SKU_CLIENTE      ADD CONSTRAINT  XPKPRODUCTOS_SKU_CLIENTE PRIMARY KEY   CLUSTERED  (CODIGO_PRODUCTO  ASC,IDEMPRESA  ASC,RUC_CLIENTE  ASC)  ALTER TABLE PRODUCTOS_SKU_CLIENTE      ADD CONSTRAINT  R_835567 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE PRODUCTOS_SKU_CLIENTE      ADD CONSTRAINT  R_836567 FOREIGN KEY (IDEMPRESA) REFERENCES  EMPRESAS(IDEMPRESA)          ON DELETE NO ACTION          ON UPDATE NO ACTION "

        ' A new SqlDatabase is built from the shared connection string on every call; nothing is
        ' kept between the functions.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1,157 days, which lets the DDL
            ' run as long as the server needs.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that is converted implicitly to the Boolean
            ' result: any nonzero count gives True and zero gives False. Both this path and the
            ' early exit can return True, so a caller cannot tell a new object from an existing
            ' one.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message text. The original exception
            ' type, inner details and stack trace do not reach the caller, and the same holds in
            ' every function here.
            Throw New Exception(ex.Message)
        End Try

    End Function

    'tabla
    Public Shared Function Tabla_Add_PEDIDO_CABECERA() As Boolean

        ' Only PEDIDO_CABECERA is checked, yet the batch below also creates PEDIDO_DETALLE. A
        ' database that already has the detail table but not the header will fail on the second
        ' CREATE.
        If Existe_Tabla("PEDIDO_CABECERA") > 0 Then Return True

        ' Creates the order header with an IDENTITY(1,1) key, so the first order gets IDPEDIDO 1,
        ' the next 2, and so on. It then creates the detail table, keyed by IDPEDIDO plus a
        ' SECUENCIA line number that callers must supply. Both tables exist before the detail's
        ' foreign key to the header is added. The dbo.CODIGO2, CODIGO3, PORCENTAJE and FLAG types
        ' and every referenced table must already exist. FLAG_APROBADO and FLAG_INAFECTO become
        ' 'N' when an insert omits them.
        Dim sSQL As String = "CREATE TABLE PEDIDO_CABECERA (         IDPEDIDO              integer  IDENTITY (1,1) ,         IDEMPRESA             integer  NULL ,         NUMERO_SERIE          integer  NULL ,         NUMERO_PEDIDO         integer  NULL ,         CODIGO_DOCUMENTO      dbo.CODIGO3  ,         IDPERSONA             integer  NULL ,         CODIGO_MONEDA         dbo.CODIGO2  ,         CODIGO_FORPAG         dbo.CODIGO3  ,         IDALMACEN             integer  NULL ,         IDVENDEDOR            integer  NULL ,         IDSUCURSAL            integer  NULL ,         IDLISTA               integer  NULL ,         PORCENTAJE_IMPUESTO   dbo.PORCENTAJE  ,         IMPORTE_NETO          decimal(18,2)  NULL ,         IMPORTE_DESCUENTO     decimal(18,2)  NULL ,         IMPORTE_IMPUESTO      decimal(18,2)  NULL ,         IMPORTE_TOTAL         decimal(18,8)  NULL ,         CODIGO_DOCUMENTO_GENERAR  dbo.CODIGO3  ,         IMPORTE_INAFECTO      decimal(18,2)  NULL ,         COMENTARIO            varchar(150)  NULL ,         FLAG_APROBADO         char(1)  NULL          CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_304826710                  DEFAULT  'N' ,         CODIGO_ESTADO         char(2)  NULL ,         IDAUDITORIA           integer  NULL ,         ORDEN_CLIENTE         varchar(20)  NULL  )  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  XPKPEDIDO_CABECERA PRIMARY KEY   CLUSTERED (IDPEDIDO  ASC)  CREATE TABLE PEDIDO_DETALLE (         IDPEDIDO              integer  NOT NULL ,         SECUENCIA             integer  NOT NULL ,         CODIGO_PRODUCTO       varchar(20)  NULL ,         CANTIDAD              decimal(18,8)  NULL ,         PRECIO_UNITARIO       decimal(18,8)  NULL ,         PORCENTAJE_DESCUENTO  dbo.PORCENTAJE  ,         IMPORTE               decimal(18,8)  NULL ,         PRECIO_BRUTO          decimal(18,8)  NULL ,         DESCUENTO             decimal(18,8)  NULL ,         FLAG_INAFECTO         dbo.FLAG  NULL          CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_355930963                  DEFAULT  'N' ,         PRECIO_UNITARIO_NC    decimal(18,8)  NULL ,         CANTIDAD_ATENDIDA     decimal(18,8)  NULL ,         CODIGO_ESTADO         char(2)  NULL ,         SKU_CLIENTE           varchar(20)  NULL ,         PRECIO_PUBLICO        decimal(18,8)  NULL  )  ALTER TABLE PEDIDO_DETALLE         ADD CONSTRAINT  XPKPEDIDO_DETALLE PRIMARY KEY   CLUSTERED (IDPEDIDO  ASC,SECUENCIA  ASC)  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8490987999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES M_ESTADOS(CODIGO_ESTADO)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8500987999 FOREIGN KEY (IDAUDITORIA) REFERENCES AUDITORIA_TABLA(IDAUDITORIA)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8400987999 FOREIGN KEY (IDEMPRESA) REFERENCES EMPRESAS(IDEMPRESA)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8410987999 FOREIGN KEY (CODIGO_DOCUMENTO) REFERENCES DOCUMENTOS(CODIGO_DOCUMENTO)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8420987999 FOREIGN KEY (IDPERSONA) REFERENCES M_PERSONAS(IDPERSONA)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8430987999 FOREIGN KEY (CODIGO_MONEDA) REFERENCES M_MONEDA(CODIGO_MONEDA)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8440987999 FOREIGN KEY (CODIGO_FORPAG) REFERENCES M_FORMAPAGO(CODIGO_FORPAG)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8450987999 FOREIGN KEY (IDALMACEN) REFERENCES ALMACENES(IDALMACEN)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8460987999 FOREIGN KEY (IDVENDEDOR) REFERENCES CLIENTES_VENDEDORES(IDVENDEDOR)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8470987999 FOREIGN KEY (IDSUCURSAL) REFERENCES M_SUCURSALES(IDSUCURSAL)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_CABECERA         ADD CONSTRAINT  R_8480987999 FOREIGN KEY (IDLISTA) REFERENCES LISTA_PRECIOS_CABECERA(IDLISTA)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_DETALLE         ADD CONSTRAINT  R_8370987999 FOREIGN KEY (IDPEDIDO) REFERENCES PEDIDO_CABECERA(IDPEDIDO)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_DETALLE         ADD CONSTRAINT  R_8380987999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES PRODUCTOS(CODIGO_PRODUCTO)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION  ALTER TABLE PEDIDO_DETALLE         ADD CONSTRAINT  R_8390987999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES M_ESTADOS(CODIGO_ESTADO)                 ON DELETE NO ACTION                 ON UPDATE NO ACTION "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_FECHA_PEDIDO_CABECERA() As Boolean

        ' Needs PEDIDO_CABECERA to exist, so Tabla_Add_PEDIDO_CABECERA has to run before this.
        ' Existe_Campo takes the column name first and the table name second.
        If Existe_Campo("FECHA", "PEDIDO_CABECERA") > 0 Then Return True

        ' The column is added as a nullable DATETIME with no default, so existing header rows get
        ' NULL in FECHA.
        Dim sSQL As String = "alter table PEDIDO_CABECERA add FECHA DATETIME"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_idlocal_PEDIDO_CABECERA() As Boolean

        ' Also depends on PEDIDO_CABECERA already existing; a positive count from Existe_Campo
        ' skips the ALTER.
        If Existe_Campo("idlocal", "PEDIDO_CABECERA") > 0 Then Return True

        ' Added as a nullable int with no foreign key, so any value is accepted and existing rows
        ' hold NULL.
        Dim sSQL As String = "alter table PEDIDO_CABECERA add idlocal int"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_fecha_vencimiento_PEDIDO_CABECERA() As Boolean

        ' Same ordering rule as the other PEDIDO_CABECERA columns: the header table must have been
        ' created first.
        If Existe_Campo("fecha_vencimiento", "PEDIDO_CABECERA") > 0 Then Return True

        ' Uses the date type, which keeps no time of day, unlike FECHA above, which is DATETIME.
        Dim sSQL As String = "alter table PEDIDO_CABECERA add fecha_vencimiento date"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_idempresa_aprobacion_cabecera() As Boolean

        ' Checks the column on aprobacion_cabecera, a table this code does not create, so it must
        ' already be in the database.
        If Existe_Campo("idempresa", "aprobacion_cabecera") > 0 Then Return True

        ' Adds a nullable integer with no foreign key to EMPRESAS, unlike the tables created in
        ' this class, so company ids here are not checked by the database.
        Dim sSQL As String = "alter table aprobacion_cabecera add idempresa integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_idempresa_aprobacion_grupo_cabecera() As Boolean

        ' The name checked here must match the column in the ALTER below; otherwise the check
        ' never finds it and the ALTER fails on the second run.
        If Existe_Campo("idempresa", "aprobacion_grupo_cabecera") > 0 Then Return True

        ' Nullable integer with no default, so every existing group row starts with NULL.
        Dim sSQL As String = "alter table aprobacion_grupo_cabecera add idempresa integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_idempresa_aprobacion_compras_parametros() As Boolean

        ' The column is idempresa_aprobacion, not idempresa. The check and the ALTER use the same
        ' name, which keeps repeated runs from adding it twice.
        If Existe_Campo("idempresa_aprobacion", "compras_parametros") > 0 Then Return True

        ' Nullable integer on compras_parametros; existing parameter rows get NULL until they are
        ' updated.
        Dim sSQL As String = "alter table compras_parametros add idempresa_aprobacion integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_impresoras_impresoras() As Boolean

        ' Despite the function name, the column checked and added is cantidad_columnas on the
        ' impresoras table.
        If Existe_Campo("cantidad_columnas", "impresoras") > 0 Then Return True

        ' Nullable integer with no default, so code reading it must handle NULL on printers that
        ' existed before.
        Dim sSQL As String = "alter table impresoras add cantidad_columnas integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_idauditoria_m_formapago() As Boolean

        ' Checks idauditoria on m_formapago before altering it, the same pattern as every column
        ' function here.
        If Existe_Campo("idauditoria", "m_formapago") > 0 Then Return True

        ' Unlike the audit columns of the created tables, this one gets no foreign key to
        ' AUDITORIA_TABLA.
        Dim sSQL As String = "alter table m_formapago add idauditoria integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'tabla
    Public Shared Function Tabla_Add_M_AREA_TRABAJO_EMPRESA() As Boolean

        ' Creates the link between companies and work areas. The composite key on IDEMPRESA and
        ' AREA_TRABAJO allows each area once per company.
        If Existe_Tabla("M_AREA_TRABAJO_EMPRESA") > 0 Then Return True

        ' The segments are joined with &, so each must end or begin with a space to keep keywords
        ' apart. Each foreign key is added WITH CHECK and then enabled with CHECK CONSTRAINT, so
        ' on the new, empty table they are enforced for later inserts. M_AREA_TRABAJO, EMPRESAS
        ' and AUDITORIA_TABLA must already exist.
        Dim sSQL As String = "CREATE TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]( " & _
        "	[IDEMPRESA] [int] NOT NULL, " & _
        "	[AREA_TRABAJO] [int] NOT NULL, " & _
        "	[IDAUDITORIA] [int] NULL, " & _
        " CONSTRAINT [PK_M_AREA_TRABAJO_EMPRESA] PRIMARY KEY CLUSTERED " & _
        "( " & _
        "	[IDEMPRESA] ASC, " & _
        "	[AREA_TRABAJO] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] " & _
        " ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) " & _
        "REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
        " ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_AUDITORIA_TABLA] " & _
        " ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_EMPRESAS] FOREIGN KEY([IDEMPRESA]) " & _
        "REFERENCES [dbo].[EMPRESAS] ([IDEMPRESA]) " & _
        " ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_EMPRESAS] " & _
        " ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_M_AREA_TRABAJO] FOREIGN KEY([AREA_TRABAJO]) " & _
        "REFERENCES [dbo].[M_AREA_TRABAJO] ([AREA_TRABAJO]) " & _
        "ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_M_AREA_TRABAJO] "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'tabla
    Public Shared Function Tabla_Add_PUNTOS_CABECERA() As Boolean

        ' IDPUNTOS is a plain int with no IDENTITY, so callers must supply unique key values
        ' themselves.
        If Existe_Tabla("PUNTOS_CABECERA") > 0 Then Return True

        ' The only foreign key is composite: TIPO_AUXILIAR, CODIGO_EMPRESA and CODIGO_AUXILIAR
        ' together must match a row of M_AUXILIARES, in that column order. IDTARJETA, IDPERSONA
        ' and IDAUDITORIA get no constraint. The dbo.CODIGO2 and dbo.NUMERO_ENTERO types must
        ' exist. SET ANSI_PADDING OFF runs after the CREATE, so it applies only to the later
        ' statements of the batch.
        Dim sSQL As String = "CREATE TABLE [dbo].[PUNTOS_CABECERA]( " & _
        "	[IDPUNTOS] [int] NOT NULL, " & _
        "	[IDTARJETA] [int] NULL, " & _
        "	[DNI] [varchar](20) NULL, " & _
        "	[NOMBRE] [varchar](150) NULL, " & _
        "	[FECNAC] [datetime] NULL, " & _
        "	[TIPO_AUXILIAR] [dbo].[CODIGO2] NULL, " & _
        "	[CODIGO_EMPRESA] [dbo].[CODIGO2] NULL, " & _
        "	[CODIGO_AUXILIAR] [dbo].[NUMERO_ENTERO] NULL, " & _
        "	[IDAUDITORIA] [int] NULL, " & _
        "	[IDTIPOTARJETA] [int] NULL, " & _
        "	[IDPERSONA] [int] NULL, " & _
        " CONSTRAINT [XPKPUNTOS_CABECERA] PRIMARY KEY CLUSTERED " & _
        "( " & _
        "	[IDPUNTOS] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] " & _
        " SET ANSI_PADDING OFF" & _
        " ALTER TABLE [dbo].[PUNTOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_73899999] FOREIGN KEY([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR]) " & _
        "REFERENCES [dbo].[M_AUXILIARES] ([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR]) " & _
        "ALTER TABLE [dbo].[PUNTOS_CABECERA] CHECK CONSTRAINT [R_73899999] "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    'campo
    Public Shared Function Campo_add_imagen_m_forma_pagoventa() As Boolean

        ' Checks for imagen on m_forma_pagoventa, a table this class does not create.
        If Existe_Campo("imagen", "m_forma_pagoventa") > 0 Then Return True

        ' Adds a nullable image column, so payment forms that already exist have no picture until
        ' one is stored.
        Dim sSQL As String = "alter table m_forma_pagoventa add imagen image"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_idempresa_sys_usuarios_empresas() As Boolean

        ' Existe_Campo receives the column first and the table second, as in every other column
        ' function.
        If Existe_Campo("idempresa", "sys_usuarios_empresas") > 0 Then Return True

        ' Nullable integer with no foreign key, so company ids written here are not checked
        ' against EMPRESAS.
        Dim sSQL As String = "alter table sys_usuarios_empresas add idempresa integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_idtransaccion_movimiento_cuenta_banco() As Boolean

        ' A positive count for idtransaccion on movimiento_cuenta_banco ends the function with
        ' True.
        If Existe_Campo("idtransaccion", "movimiento_cuenta_banco") > 0 Then Return True

        ' Nullable integer with no default; existing bank movements hold NULL.
        Dim sSQL As String = "alter table movimiento_cuenta_banco add idtransaccion integer"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_ubigeo_m_personas() As Boolean

        ' Checks ubigeo on m_personas before adding it.
        If Existe_Campo("ubigeo", "m_personas") > 0 Then Return True

        ' Holds at most 15 characters; existing people rows get NULL.
        Dim sSQL As String = "alter table m_personas add ubigeo varchar(15)"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'campo
    Public Shared Function Campo_add_flag_requiere_aprobacion_almacenes_movimientos() As Boolean

        ' Checks flag_requiere_aprobacion on almacenes_movimientos before adding it.
        If Existe_Campo("flag_requiere_aprobacion", "almacenes_movimientos") > 0 Then Return True

        ' Fixed one-character column with no default, so existing movements get NULL, not the 'N'
        ' default used for FLAG_APROBADO on the order header.
        Dim sSQL As String = "alter table almacenes_movimientos add flag_requiere_aprobacion char(1)"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
