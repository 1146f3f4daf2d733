' Schema-upgrade helpers that bring an existing SQL Server database up to the shape the rest of
' EntityMapper expects. Each method first asks Existe_Tabla or Existe_Campo whether its table or
' column is already there; a positive answer returns True with no database change, so each method
' is idempotent only as far as that single check reaches. Otherwise it builds a T-SQL DDL batch,
' runs it on a new SqlDatabase opened from General.Conexion(), and turns the ExecuteNonQuery count
' into a Boolean. The methods share no state, but the order of calls matters: foreign keys need
' their referenced tables, and column additions need their target table to exist.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

#Region "Mantenimiento de tablas y campos de acuerdo a la evolucion del sistema"

    ''' <summary>
    ''' Creates ALMACENES_EMPRESAS, which has one row per IDALMACEN/IDEMPRESA pair because those two
    ''' columns form the clustered primary key. NUM_INGRESO and NUM_SALIDA are nullable ints with no
    ''' default. The batch declares foreign keys to ALMACENES and EMPRESAS, so both of those tables
    ''' must already exist or the call throws.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_EMPRESAS() As Boolean
        ' Only the table's existence is checked, not its columns or constraints, so a table
        ' created by other means is accepted as it stands.
        If Existe_Tabla("ALMACENES_EMPRESAS") > 0 Then Return True
        ' The statements run as one batch with no GO separators. WITH CHECK ADD validates existing
        ' rows, which is trivial for a freshly created table. The following CHECK CONSTRAINT keeps
        ' R_662 and R_663 enabled. The constraint names are fixed, so they must not already exist
        ' elsewhere in the schema.
        Dim s As String = "CREATE TABLE [dbo].[ALMACENES_EMPRESAS]( " & _
                            vbTab & "[IDALMACEN] [int] NOT NULL, " & _
                            vbTab & "[IDEMPRESA] [int] NOT NULL, " & _
                            vbTab & "[NUM_INGRESO] [int] NULL, " & _
                            vbTab & "[NUM_SALIDA] [int] NULL, " & _
                            " CONSTRAINT [XPKALMACENES_EMPRESAS] PRIMARY KEY CLUSTERED  " & _
                            "( " & _
                            vbTab & "[IDALMACEN] ASC, " & _
                            vbTab & "[IDEMPRESA] ASC " & _
                            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                            ") ON [PRIMARY] " & _
                            "ALTER TABLE [dbo].[ALMACENES_EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_662] FOREIGN KEY([IDALMACEN]) " & _
                            "REFERENCES [dbo].[ALMACENES] ([IDALMACEN]) " & _
                            "ALTER TABLE [dbo].[ALMACENES_EMPRESAS] CHECK CONSTRAINT [R_662] " & _
                            "ALTER TABLE [dbo].[ALMACENES_EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_663] FOREIGN KEY([IDEMPRESA]) " & _
                            "REFERENCES [dbo].[EMPRESAS] ([IDEMPRESA]) " & _
                            "ALTER TABLE [dbo].[ALMACENES_EMPRESAS] CHECK CONSTRAINT [R_663] " & _
                            ""
        ' A new SqlDatabase and command are built on every call. No connection or transaction is
        ' shared with other methods, so each batch commits independently.
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            ' CommandTimeout is measured in seconds. 100000000 seconds is about 1157 days, so in
            ' practice a slow DDL statement is never cut off by the client.
            cmd.CommandTimeout = 100000000
            ' For DDL statements ExecuteNonQuery returns -1, and the implicit Integer-to-Boolean
            ' conversion maps any nonzero value to True. A successful CREATE or ALTER therefore
            ' yields True, and a result of 0 would yield False.
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            ' The rethrow keeps only the message text. Callers receive a plain Exception rather
            ' than a SqlException and lose the original stack trace and error number.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable int column to compras_orden_cabecera. Rows already in the table get NULL for
    ''' it, because no default is given.
    ''' </summary>
    Public Shared Function Campo_add_tipo_persona_compras_orden_cabecera() As Boolean
        If Existe_Campo("tipo_persona", "compras_orden_cabecera") > 0 Then Return True
        Dim s As String = "alter table compras_orden_cabecera add tipo_persona int "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_referencia_compras_orden_cabecera() As Boolean
        If Existe_Campo("referencia", "compras_orden_cabecera") > 0 Then Return True
        ' varchar(30) limits stored values to 30 characters. Inserting a 31-character referencia
        ' fails with a truncation error instead of being cut short silently.
        Dim s As String = "alter table compras_orden_cabecera add referencia varchar(30) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_importe_descuento_global_compras_orden_cabecera() As Boolean
        If Existe_Campo("importe_descuento_global", "compras_orden_cabecera") > 0 Then Return True
        ' decimal(18,2) allows 16 digits before the point and 2 after. A value of 1234.567 is
        ' stored as 1234.57, and anything of 10^16 or more overflows.
        Dim s As String = "alter table compras_orden_cabecera add importe_descuento_global decimal(18,2) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates COMPRAS_HISTORIAL_PRECIOS with an IDENTITY(1,1) key. SQL Server assigns idHistorial
    ''' itself, as 1, 2, 3 and so on, so inserts must leave that column out. No foreign keys are
    ''' declared, so idOrden and codigo_producto are not checked against other tables.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_HISTORIAL_PRECIOS() As Boolean
        If Existe_Tabla("COMPRAS_HISTORIAL_PRECIOS") > 0 Then Return True
        ' SET ANSI_PADDING OFF comes after the CREATE TABLE in the batch. It therefore does not
        ' affect how these columns were defined, only statements that run later on the same
        ' session.
        Dim s As String = "CREATE TABLE [dbo].[COMPRAS_HISTORIAL_PRECIOS]( " & _
                            vbTab & "[idHistorial] [int] IDENTITY(1,1) NOT NULL, " & _
                            vbTab & "[fecha] [datetime] NULL, " & _
                            vbTab & "[idOrden] [int] NULL, " & _
                            vbTab & "[codigo_producto] [varchar](20) NULL, " & _
                            vbTab & "[importe] [decimal](18, 4) NULL, " & _
                            vbTab & "[porc_descuento] [decimal](18, 4) NULL, " & _
                            " CONSTRAINT [PK_COMPRAS_HISTORIAL_PRECIOS] PRIMARY KEY CLUSTERED  " & _
                            "( " & _
                            vbTab & "[idHistorial] ASC " & _
                            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                            ") ON [PRIMARY] " & _
                            "SET ANSI_PADDING OFF " & _
                            ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates both SEPARACIONES_CABECERA and SEPARACIONES_DETALLE in one batch, but the guard
    ''' below only looks for the header table. If SEPARACIONES_DETALLE already exists on its own,
    ''' its CREATE fails and the call throws.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_CABECERA() As Boolean
        If Existe_Tabla("SEPARACIONES_CABECERA") > 0 Then Return True
        ' The order inside the batch matters. The header primary key must be added before
        ' R_681999999, because a foreign key can only reference a key that already exists. The
        ' foreign keys to ALMACENES, EMPRESAS, M_ESTADOS, AUDITORIA_TABLA and PRODUCTOS also need
        ' those tables present. The detail key (IDSEPARACION, CODIGO_PRODUCTO) allows each product
        ' at most once per separation.
        Dim s As String = "CREATE TABLE SEPARACIONES_CABECERA " & _
                            "( " & _
                            "     IDSEPARACION          integer  NOT NULL , " & _
                            "     FECHA                 datetime  NULL , " & _
                            "     GLOSA                 varchar(200)  NULL , " & _
                            "     IDALMACEN             integer  NULL , " & _
                            "     IDEMPRESA             integer  NULL , " & _
                            "     CODIGO_ESTADO         char(2)  NULL , " & _
                            "     IDAUDITORIA           integer  NULL " & _
                            ") " & _
                            "ALTER TABLE SEPARACIONES_CABECERA " & _
                            "     ADD CONSTRAINT  XPKSEPARACIONES_CABECERA PRIMARY KEY (IDSEPARACION   ASC) " & _
                            "CREATE TABLE SEPARACIONES_DETALLE " & _
                            "( " & _
                            "     IDSEPARACION          integer  NOT NULL , " & _
                            "     CODIGO_PRODUCTO       varchar(20)  NOT NULL , " & _
                            "     CANTIDAD              decimal(18,8)  NULL " & _
                            ") " & _
                            "ALTER TABLE SEPARACIONES_DETALLE " & _
                            "     ADD CONSTRAINT  XPKSEPARACIONES_DETALLE PRIMARY KEY (IDSEPARACION   ASC,CODIGO_PRODUCTO  ASC) " & _
                            "ALTER TABLE SEPARACIONES_CABECERA " & _
                            "     ADD CONSTRAINT  R_683999999 FOREIGN KEY (IDALMACEN) REFERENCES  ALMACENES(IDALMACEN) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION " & _
                            "ALTER TABLE SEPARACIONES_CABECERA " & _
                            "     ADD CONSTRAINT  R_684999999 FOREIGN KEY (IDEMPRESA) REFERENCES  EMPRESAS(IDEMPRESA) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION " & _
                            "ALTER TABLE SEPARACIONES_CABECERA " & _
                            "     ADD CONSTRAINT  R_685999999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES  M_ESTADOS(CODIGO_ESTADO) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION " & _
                            "ALTER TABLE SEPARACIONES_CABECERA " & _
                            "     ADD CONSTRAINT  R_686999999 FOREIGN KEY (IDAUDITORIA) REFERENCES  AUDITORIA_TABLA(IDAUDITORIA) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION " & _
                            "ALTER TABLE SEPARACIONES_DETALLE " & _
                            "     ADD CONSTRAINT  R_681999999 FOREIGN KEY (IDSEPARACION) REFERENCES  SEPARACIONES_CABECERA(IDSEPARACION) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION " & _
                            "ALTER TABLE SEPARACIONES_DETALLE " & _
                            "     ADD CONSTRAINT  R_682999999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO) " & _
                            "         ON DELETE NO ACTION " & _
                            "         ON UPDATE NO ACTION "

        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            ' The same effectively unlimited timeout applies here. This batch runs ten statements,
            ' and an error in any later one still surfaces through the catch below.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable one-character flag column to aprobacion_grupo_cabecera. Existing rows read
    ''' NULL, not a default flag value.
    ''' </summary>
    Public Shared Function Campo_add_flag_ppto_aprobacion_grupo_cabecera() As Boolean
        If Existe_Campo("flag_ppto", "aprobacion_grupo_cabecera") > 0 Then Return True
        Dim s As String = "alter table aprobacion_grupo_cabecera add flag_ppto char(1) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Three changes run in one batch, but only numero_solicitud is checked. Once that column
    ''' exists, the glosa width changes to compras_proforma_comparativo_cabecera and cabecera_kardex
    ''' are never applied again by this method.
    ''' </summary>
    Public Shared Function Campo_add_numero_solicitud_compras_orden_detalle() As Boolean
        If Existe_Campo("numero_solicitud", "compras_orden_detalle") > 0 Then Return True
        ' compras_proforma_comparativo_cabecera and cabecera_kardex must both exist before this
        ' runs, otherwise the call throws. Tabla_Add_COMPRAS_PROFORMA_COMPARATIVO_CABECERA already
        ' creates glosa as varchar(150), so on a fresh table the first ALTER COLUMN leaves the
        ' width unchanged.
        Dim s As String = "alter table compras_orden_detalle add numero_solicitud int; alter table compras_proforma_comparativo_cabecera alter column glosa varchar(150); alter table  cabecera_kardex alter column glosa varchar(250); "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' idmaquinaria is added as a plain nullable int with no foreign key, so no other table is
    ''' checked for the values it holds.
    ''' </summary>
    Public Shared Function Campo_add_idmaquinaria_compras_orden_detalle() As Boolean
        If Existe_Campo("idmaquinaria", "compras_orden_detalle") > 0 Then Return True
        Dim s As String = "alter table compras_orden_detalle add idmaquinaria int "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same check-then-alter pattern for compras_solicitud_detalle_distribucion. The
    ''' table itself is not created by any method here, so it must already be in place.
    ''' </summary>
    Public Shared Function Campo_add_idcentrogestion_compras_solicitud_detalle_distribucion() As Boolean
        If Existe_Campo("idcentrogestion", "compras_solicitud_detalle_distribucion") > 0 Then Return True
        Dim s As String = "alter table compras_solicitud_detalle_distribucion add idcentrogestion int "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_precio_referencial_compras_solicitud_detalle() As Boolean
        If Existe_Campo("precio_referencial", "compras_solicitud_detalle") > 0 Then Return True
        ' decimal(18,4) keeps four decimal places. 12.34567 is stored as 12.3457, and values need
        ' fewer than 15 integer digits.
        Dim s As String = "alter table compras_solicitud_detalle add precio_referencial decimal(18,4) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' idLugarEntrega is a plain NOT NULL int, not IDENTITY, so whoever inserts rows must supply
    ''' unique key values.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_LUGAR_ENTREGA() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_LUGAR_ENTREGA") > 0 Then Return True
        Dim s As String = "CREATE TABLE [dbo].[COMPRAS_PROFORMA_LUGAR_ENTREGA]( " & _
                            vbTab & "[idLugarEntrega] [int] NOT NULL, " & _
                            vbTab & "[ciudad] [varchar](50) NULL, " & _
                            vbTab & "[direccion] [varchar](200) NULL, " & _
                            " CONSTRAINT [PK_COMPRAS_PROFORMA_LUGAR_ENTREGA] PRIMARY KEY CLUSTERED  " & _
                            "( " & _
                            vbTab & "[idLugarEntrega] ASC " & _
                            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                            ") ON [PRIMARY] " & _
                            ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The header of a comparativo keyed by idcomparativo, which is also caller-supplied rather
    ''' than generated. idproforma, idauditoria and codigo_estado carry no foreign keys in this DDL.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_COMPARATIVO_CABECERA() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_COMPARATIVO_CABECERA") > 0 Then Return True
        ' glosa is declared varchar(150) here, the same width the batch in
        ' Campo_add_numero_solicitud_compras_orden_detalle sets with ALTER COLUMN.
        Dim s As String = "CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_CABECERA]( " & _
                            vbTab & "[idcomparativo] [int] NOT NULL, " & _
                            vbTab & "[idproforma] [int] NULL, " & _
                            vbTab & "[glosa] [varchar](150) NULL, " & _
                            vbTab & "[idauditoria] [int] NULL, " & _
                            vbTab & "[codigo_estado] [char](2) NULL, " & _
                            " CONSTRAINT [PK_COMPRAS_PROFORMA_COMPARATIVO_CABECERA] PRIMARY KEY CLUSTERED  " & _
                            "( " & _
                            vbTab & "[idcomparativo] ASC " & _
                            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                            ") ON [PRIMARY] " & _
                            ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Detail rows for a comparativo. The five-column primary key means the same CODIGO_PRODUCTO
    ''' can appear several times under one idcomparativo, as long as IDPERSONA, IDPROFORMA or
    ''' idsolicitud differ.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_COMPARATIVO_DETALLE() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_COMPARATIVO_DETALLE") > 0 Then Return True
        ' FLAG_APROBADO and PORC_DESCUENTO use the user-defined types dbo.FLAG and dbo.PORCENTAJE,
        ' which must exist in the database or the CREATE fails. PORC_IMPUESTO as decimal(6,3)
        ' holds at most 999.999. IMPUESTO as numeric(12,2) holds up to 9999999999.99.
        Dim s As String = "CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_DETALLE]( " & _
                            vbTab & "[idcomparativo] [int] NOT NULL, " & _
                            vbTab & "[IDPERSONA] [int] NOT NULL, " & _
                            vbTab & "[IDPROFORMA] [int] NOT NULL, " & _
                            vbTab & "[CANTIDAD] [decimal](18, 4) NULL, " & _
                            vbTab & "[PRECIO_SIN_IMPUESTO] [decimal](18, 8) NULL, " & _
                            vbTab & "[FLAG_APROBADO] [dbo].[FLAG] NULL, " & _
                            vbTab & "[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
                            vbTab & "[FECHA_ENTREGA] [datetime] NULL, " & _
                            vbTab & "[PORC_IMPUESTO] [decimal](6, 3) NULL, " & _
                            vbTab & "[IMPUESTO] [numeric](12, 2) NULL, " & _
                            vbTab & "[PRECIO_CON_IMPUESTO] [decimal](18, 8) NULL, " & _
                            vbTab & "[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " & _
                            vbTab & "[FLAG_INAFECTO] [char](1) NULL, " & _
                            vbTab & "[CANTIDAD_APROBADA] [decimal](18, 4) NULL, " & _
                            vbTab & "[OBS] [varchar](250) NULL, " & _
                            vbTab & "[idsolicitud] [int] NOT NULL, " & _
                            vbTab & "[partida] [varchar](30) NULL, " & _
                            " CONSTRAINT [PK_COMPRAS_PROFORMA_COMPARATIVO_DETALLE] PRIMARY KEY CLUSTERED  " & _
                            "( " & _
                            vbTab & "[idcomparativo] ASC, " & _
                            vbTab & "[IDPERSONA] ASC, " & _
                            vbTab & "[IDPROFORMA] ASC, " & _
                            vbTab & "[CODIGO_PRODUCTO] ASC, " & _
                            vbTab & "[idsolicitud] ASC " & _
                            ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                            ") ON [PRIMARY] " & _
                            ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_venta to almacenes_movimientos as a nullable char(1). Existing movements get NULL
    ''' rather than any default flag value.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_venta", "almacenes_movimientos") > 0 Then Return True
        Dim s As String = "alter table almacenes_movimientos add flag_venta char(1) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' separaciones_cabecera is created by Tabla_Add_SEPARACIONES_CABECERA. That method must run
    ''' first, or the ALTER here throws because the table is missing.
    ''' </summary>
    Public Shared Function Campo_add_responsable_separaciones_cabecera() As Boolean
        If Existe_Campo("responsable", "separaciones_cabecera") > 0 Then Return True
        Dim s As String = "alter table separaciones_cabecera add responsable varchar(30) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This method and the four below all extend requerimiento_kardex_cabecera. Each checks only
    ''' its own column, so they can run in any order relative to each other, and rerunning any one
    ''' of them is harmless.
    ''' </summary>
    Public Shared Function Campo_add_idproyecto_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("idproyecto", "requerimiento_kardex_cabecera") > 0 Then Return True
        Dim s As String = "alter table requerimiento_kardex_cabecera add idproyecto int "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' flag_recepcionado and the flag_rechazado column below are separate nullable char(1) columns.
    ''' Nothing in the schema stops a row from having both set.
    ''' </summary>
    Public Shared Function Campo_add_flag_recepcionado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("flag_recepcionado", "requerimiento_kardex_cabecera") > 0 Then Return True
        Dim s As String = "alter table requerimiento_kardex_cabecera add flag_recepcionado char(1) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_flag_rechazado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("flag_rechazado", "requerimiento_kardex_cabecera") > 0 Then Return True
        Dim s As String = "alter table requerimiento_kardex_cabecera add flag_rechazado char(1) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same column name and type as the tipo_persona added to compras_orden_cabecera, but
    ''' the two checks are independent, so each table is upgraded separately.
    ''' </summary>
    Public Shared Function Campo_add_tipo_persona_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("tipo_persona", "requerimiento_kardex_cabecera") > 0 Then Return True
        Dim s As String = "alter table requerimiento_kardex_cabecera add tipo_persona int "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_obs_aprobado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("obs_aprobado", "requerimiento_kardex_cabecera") > 0 Then Return True
        ' char(150) is fixed-length, so any shorter text is stored padded with trailing spaces up
        ' to 150 characters. Readers may need to trim obs_aprobado before comparing or displaying
        ' it.
        Dim s As String = "alter table requerimiento_kardex_cabecera add obs_aprobado char(150) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(s)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
