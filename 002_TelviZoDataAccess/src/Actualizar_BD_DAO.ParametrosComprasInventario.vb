' Brings an existing SQL Server database up to the schema the purchasing and inventory code
' expects, with one shared function per table or column. Each function first asks Existe_Tabla or
' Existe_Campo whether the object is already there, and returns True at once when the count is
' above zero, so the function can be called again on every start without re-running its DDL.
' Otherwise it builds a DDL batch, creates a SqlDatabase from the connection string in
' BusinessEntities.General.Conexion and runs the batch with ExecuteNonQuery. Some functions must
' run in order: the COMPRAS_PARAMETROS flag columns need Tabla_Add_COMPRAS_PARAMETROS to have run
' first, and the created tables reference tables that must already exist.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlServerCe

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Creates the inventory header and detail tables, with their keys and foreign keys, in one
    ''' round trip. It returns True both when the header table was already present and when the
    ''' batch ran.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_INVENTARIO_CABECERA() As Boolean
        ' Only the header table is tested. The detail table is created by the same batch, so a
        ' database that already holds ALMACENES_INVENTARIO_DETALLE but not the header fails at the
        ' second CREATE TABLE.
        If Existe_Tabla("ALMACENES_INVENTARIO_CABECERA") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "CREATE TABLE ALMACENES_INVENTARIO_CABECERA ( " & _
 "     IDINVENTARIO          integer  NOT NULL , " & _
 "     IDEMPRESA             integer  NULL , " & _
 "     IDALMACEN             integer  NULL , " & _
 "     FECHA                 datetime  NULL , " & _
 "     GLOSA                 varchar(200)  NULL , " & _
 "     CODIGO_ESTADO         char(2)  NULL , " & _
 "     IDAUDITORIA           integer  NULL ) " & _
" ALTER TABLE ALMACENES_INVENTARIO_CABECERA " & _
"     ADD CONSTRAINT  XPKALMACENES_INVENTARIO_CABECERA PRIMARY KEY " & _
"   CLUSTERED (IDINVENTARIO  ASC) " & _
" CREATE TABLE ALMACENES_INVENTARIO_DETALLE ( " & _
"     IDINVENTARIO          integer  NOT NULL , " & _
"     SECUENCIA             integer  NOT NULL , " & _
"     CODIGO_PRODUCTO       varchar(20)  NULL , " & _
"     CANTIDAD              decimal(18,8)  NULL ) " & _
" ALTER TABLE ALMACENES_INVENTARIO_DETALLE " & _
"     ADD CONSTRAINT  XPKALMACENES_INVENTARIO_DETALLE PRIMARY KEY " & _
"   CLUSTERED (IDINVENTARIO  ASC,SECUENCIA  ASC) " & _
" ALTER TABLE ALMACENES_INVENTARIO_CABECERA " & _
"     ADD CONSTRAINT  R_7001234999 FOREIGN KEY (IDEMPRESA) REFERENCES " & _
" EMPRESAS(IDEMPRESA) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
" ALTER TABLE ALMACENES_INVENTARIO_CABECERA " & _
"     ADD CONSTRAINT  R_7011234999 FOREIGN KEY (IDALMACEN) REFERENCES " & _
" ALMACENES(IDALMACEN) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
" ALTER TABLE ALMACENES_INVENTARIO_CABECERA " & _
"     ADD CONSTRAINT  R_7021234999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES " & _
" M_ESTADOS(CODIGO_ESTADO) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
" ALTER TABLE ALMACENES_INVENTARIO_CABECERA " & _
"     ADD CONSTRAINT  R_7031234999 FOREIGN KEY (IDAUDITORIA) REFERENCES " & _
" AUDITORIA_TABLA(IDAUDITORIA) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
" ALTER TABLE ALMACENES_INVENTARIO_DETALLE " & _
"     ADD CONSTRAINT  R_7041234999 FOREIGN KEY (IDINVENTARIO) REFERENCES " & _
" ALMACENES_INVENTARIO_CABECERA(IDINVENTARIO) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
"ALTER TABLE ALMACENES_INVENTARIO_DETALLE " & _
"     ADD CONSTRAINT  R_7051234999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES " & _
" PRODUCTOS(CODIGO_PRODUCTO) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION "

        ' A new SqlDatabase is built on each call from the shared connection string.
        ' BusinessEntities.General.Conexion must therefore be set before any function in this
        ' class runs.
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            ' CommandTimeout is in seconds. 100000000 / 86400 is about 1157 days, so a slow ALTER
            ' on a large table is not cut off by the client timeout.
            command.CommandTimeout = 100000000
            ' For CREATE or ALTER TABLE, ExecuteNonQuery reports -1 rather than a row count, and
            ' -1 <> 0 gives True. A True result therefore does not tell the caller whether the
            ' schema was changed or was already in place.
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            ' The caller receives a plain Exception that carries only the message text. The
            ' original exception type, such as SqlException, and its error number are not passed
            ' on, so callers can test only Message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds fecha_cobranza to movimiento_documento when Existe_Campo reports it missing. It uses
    ''' the same check, execute and rethrow steps as the functions above.
    ''' </summary>
    Public Shared Function Campo_add_fecha_cobranza_movimiento_documento() As Boolean
        If Existe_Campo("fecha_cobranza", "movimiento_documento") > 0 Then
            Return True
        End If


        ' No NOT NULL or default is given. Rows already in movimiento_documento hold NULL in the
        ' new column, so the ALTER works on a table that already has data.
        Dim sqlQuery As String = "alter table movimiento_documento add fecha_cobranza datetime "

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDINVENTARIO is added as a plain int with no foreign key to ALMACENES_INVENTARIO_CABECERA.
    ''' The database therefore does not require the inventory tables to be created before this
    ''' column.
    ''' </summary>
    Public Shared Function Campo_add_IDINVENTARIO_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDINVENTARIO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If


        Dim sqlQuery As String = "alter table CABECERA_KARDEX add IDINVENTARIO INT "

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' flag_verdetallepe and flag_verdetalleps are added by separate functions, each with its own
    ''' existence check. A database that already has one of the two columns still gets the other.
    ''' </summary>
    Public Shared Function Campo_add_flag_verdetallepe_inventarios_parametros() As Boolean
        If Existe_Campo("flag_verdetallepe", "inventarios_parametros") > 0 Then
            Return True
        End If


        Dim sqlQuery As String = "alter table inventarios_parametros add flag_verdetallepe char(1) "

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the second of the pair: the same char(1) shape and the same steps as
    ''' flag_verdetallepe, but on its own column.
    ''' </summary>
    Public Shared Function Campo_add_flag_verdetalleps_inventarios_parametros() As Boolean
        If Existe_Campo("flag_verdetalleps", "inventarios_parametros") > 0 Then
            Return True
        End If


        Dim sqlQuery As String = "alter table inventarios_parametros add flag_verdetalleps char(1) "

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates COMPRAS_PARAMETROS. The two flag_cuentacontable functions further down alter this
    ''' table, so this function must run before them.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PARAMETROS() As Boolean
        If Existe_Tabla("COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If

        ' The WITH options are the SQL Server index defaults written out, and ON [PRIMARY] places
        ' the table and its clustered key in the primary filegroup. idparametro has no IDENTITY,
        ' so every insert must supply its own unique value.
        Dim sqlQuery As String = "CREATE TABLE [dbo].[COMPRAS_PARAMETROS]( " & _
    "	[idparametro] [int] NOT NULL, " & _
    "	[flag_verDetalleSC] [char](1) NULL, " & _
    "	[flag_verDetalleOC] [char](1) NULL, " & _
    "	[idempresa] [int] NULL, " & _
    " CONSTRAINT [PK_COMPRAS_PARAMETROS] PRIMARY KEY CLUSTERED " & _
    " ( " & _
    "	[idparametro] ASC " & _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
    ") ON [PRIMARY] "

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds cuenta_activo to productos. Stored values must fit in 10 characters; longer values are
    ''' rejected by SQL Server on write.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_productos() As Boolean
        If Existe_Campo("cuenta_activo", "productos") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table productos add cuenta_activo varchar(10)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds cuenta_gasto with the same varchar(10) width as cuenta_activo. It has its own existence
    ''' check, so it is added even if the other account columns are already present.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_productos() As Boolean
        If Existe_Campo("cuenta_gasto", "productos") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table productos add cuenta_gasto varchar(10)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds cuenta_costo, the third varchar(10) account column on productos. It follows the same
    ''' check and execute steps as the two account columns above.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_productos() As Boolean
        If Existe_Campo("cuenta_costo", "productos") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table productos add cuenta_costo varchar(10)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds tipo_compra as an int to compras_solicitud_detalle. A matching column on
    ''' compras_orden_detalle is added by the next function, and each function checks only its own
    ''' table.
    ''' </summary>
    Public Shared Function Campo_add_tipo_compra_compras_solicitud_detalle() As Boolean
        If Existe_Campo("tipo_compra", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table compras_solicitud_detalle add tipo_compra int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the int tipo_compra column to compras_orden_detalle, independently of the solicitud
    ''' table.
    ''' </summary>
    Public Shared Function Campo_add_tipo_compra_compras_orden_detalle() As Boolean
        If Existe_Campo("tipo_compra", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table compras_orden_detalle add tipo_compra int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona as an int to m_insumos_linea_proveedor. It has no foreign key, so the
    ''' database places no rule on which values it accepts.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_m_insumos_linea_proveedor() As Boolean
        If Existe_Campo("idpersona", "m_insumos_linea_proveedor") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table m_insumos_linea_proveedor add idpersona int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona to M_DISENO_PROVEEDOR. Rows already in the table hold NULL in the new column.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_M_DISENO_PROVEEDOR() As Boolean
        If Existe_Campo("idpersona", "M_DISENO_PROVEEDOR ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table M_DISENO_PROVEEDOR  add idpersona int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' decimal(12,2) keeps two places after the point and at most 10 digits before it.
    ''' 9999999999.99 is the largest value it accepts, and a third decimal place is rounded away.
    ''' </summary>
    Public Shared Function Campo_add_comision_productos() As Boolean
        If Existe_Campo("comision", "productos ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table productos  add comision decimal(12,2)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds minicodigo to m_personas as varchar(80). Values of up to 80 characters can be stored.
    ''' </summary>
    Public Shared Function Campo_add_minicodigo_m_personas() As Boolean
        If Existe_Campo("minicodigo", "m_personas ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table m_personas  add  minicodigo varchar(80)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona to productos as an int. It is nullable and has no foreign key, unlike the
    ''' keyed columns in the tables created above.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_productos() As Boolean
        If Existe_Campo("idpersona", "productos ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table productos add idpersona int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idempresa to cabecera_despacho. Its own idauditoria column is added by the next
    ''' function, and each function checks only its own column.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_cabecera_despacho() As Boolean
        If Existe_Campo("idempresa", "cabecera_despacho ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table cabecera_despacho add idempresa int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idauditoria to cabecera_despacho as a nullable int. No foreign key is added, unlike the
    ''' IDAUDITORIA column created for the inventory header.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_cabecera_despacho() As Boolean
        If Existe_Campo("idauditoria", "cabecera_despacho ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table cabecera_despacho add idauditoria int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the order distribution table with its two foreign keys. Only this table's existence
    ''' is tested before the batch runs.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE_DISTRIBUCION() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_DETALLE_DISTRIBUCION") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]( " & _
    "	[IDORDEN] [int] NOT NULL, " & _
    "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
    "	[SECUENCIA] [int] NOT NULL, " & _
    "	[IDALMACEN] [int] NOT NULL, " & _
    "	[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL, " & _
    "	[CENTRO_COSTO] [varchar](20) NULL, " & _
    "	[FECHA_ENTREGA] [datetime] NULL, " & _
    "	[IDEMPRESA] [int] NULL, " & _
    "	[IDPROYECTO] [int] NULL, " & _
    "	[PARTIDA] [varchar](30) NULL, " & _
    "	[IDCENTROGESTION] [varchar](10) NULL, " & _
    " CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE_DISTRIBUCION] PRIMARY KEY CLUSTERED " & _
    " ( " & _
    "	[IDORDEN] ASC, " & _
    "	[CODIGO_PRODUCTO] ASC, " & _
    "	[SECUENCIA] ASC, " & _
    "	[IDALMACEN] ASC " & _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
    ") ON [PRIMARY] " & _
    " SET ANSI_PADDING OFF " & _
    " ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_401] FOREIGN KEY([IDPROYECTO]) " & _
    "REFERENCES [dbo].[proyectos] ([idproyecto]) " & _
    " ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_401] " & _
    " ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_402] FOREIGN KEY([PARTIDA]) " & _
    "REFERENCES [dbo].[M_PARTIDAS] ([PARTIDA]) " & _
    "ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_402]"

        ' The batch runs in one ExecuteNonQuery like the others, so a failure in any statement
        ' surfaces here as a plain Exception.
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idauditoria to M_DISENO_PROVEEDOR. It is checked separately from the idpersona column
    ''' on the same table.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_M_DISENO_PROVEEDOR() As Boolean
        If Existe_Campo("idauditoria", "M_DISENO_PROVEEDOR  ") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table M_DISENO_PROVEEDOR  add idauditoria int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Existe_Campo is asked about COMPRAS_PARAMETROS itself. If Tabla_Add_COMPRAS_PARAMETROS has
    ''' not run yet, the ALTER below fails because the table does not exist.
    ''' </summary>
    Public Shared Function Campo_add_flag_cuentacontablesc_COMPRAS_PARAMETROS() As Boolean
        If Existe_Campo("flag_cuentacontablesc", "COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table COMPRAS_PARAMETROS  add flag_cuentacontablesc char(1)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the order counterpart of flag_cuentacontablesc, with the same precondition that
    ''' COMPRAS_PARAMETROS already exists.
    ''' </summary>
    Public Shared Function Campo_add_flag_cuentacontableoc_COMPRAS_PARAMETROS() As Boolean
        If Existe_Campo("flag_cuentacontableoc", "COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table COMPRAS_PARAMETROS  add flag_cuentacontableoc char(1)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds flag_proyecto to almacenes_movimientos as char(1). Existing movements hold NULL in it
    ''' until they are updated.
    ''' </summary>
    Public Shared Function Campo_add_flag_proyecto_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_proyecto", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table almacenes_movimientos  add flag_proyecto char(1)"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idsucursal_referencia to cabecera_kardex as a nullable int. The same table also gets
    ''' IDINVENTARIO from the function further up, and each function checks only its own column.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_referencia_cabecera_kardex() As Boolean
        If Existe_Campo("idsucursal_referencia", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sqlQuery As String = "alter table cabecera_kardex  add idsucursal_referencia int"

        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
