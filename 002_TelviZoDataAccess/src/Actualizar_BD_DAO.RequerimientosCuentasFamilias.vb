' Schema upgrade steps for a SQL Server database. Each shared function first asks Existe_Tabla or
' Existe_Campo whether its table or column is already there; if that count is above zero, it
' returns True without touching the schema. Otherwise it builds a fresh Enterprise Library
' SqlDatabase from General.Conexion(), sends one fixed DDL text and reports True when the
' statement completes. The functions hold no shared state, and because of that guard each can be
' called again without repeating its change. Order matters for the family account functions: the
' Campo_add_cuenta_* methods alter FAMILIA_CATEGORIAS_PLAN_CONTABLE and
' FAMILIA_LINEAS_PLANCONTABLE, which Tabla_Add_FAMILIA_CATEGORIAS_PLAN_CONTABLE creates, so that
' step has to run before them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO
    ''' <summary>
    ''' Creates the proforma comparison detail table. The primary key spans five columns
    ''' (idcomparativo, IDPERSONA, IDPROFORMA, CODIGO_PRODUCTO, idsolicitud), so one comparison can
    ''' hold the same product for several persons and solicitations but never the same combination
    ''' twice. The columns use the user-defined types dbo.FLAG and dbo.PORCENTAJE, which must
    ''' already exist in the database or CREATE TABLE fails.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_COMPARATIVO_DETALLE() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_COMPARATIVO_DETALLE") > 0 Then
            Return True
        End If
        ' Precision differs by column: prices keep 8 decimals (decimal(18,8)), quantities 4, the
        ' tax amount only 2 (numeric(12,2)), and PORC_IMPUESTO as decimal(6,3) holds values up to
        ' 999.999.
        Dim strcrear As String = _
         "CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_DETALLE]( " & _
         "	[idcomparativo] [int] NOT NULL, " & _
         "	[IDPERSONA] [int] NOT NULL, " & _
         "	[IDPROFORMA] [int] NOT NULL, " & _
         "	[CANTIDAD] [decimal](18, 4) NULL, " & _
         "	[PRECIO_SIN_IMPUESTO] [decimal](18, 8) NULL, " & _
         "	[FLAG_APROBADO] [dbo].[FLAG] NULL, " & _
         "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
         "	[FECHA_ENTREGA] [datetime] NULL, " & _
         "	[PORC_IMPUESTO] [decimal](6, 3) NULL, " & _
         "	[IMPUESTO] [numeric](12, 2) NULL, " & _
         "	[PRECIO_CON_IMPUESTO] [decimal](18, 8) NULL, " & _
         "	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " & _
         "	[FLAG_INAFECTO] [char](1) NULL, " & _
         "	[CANTIDAD_APROBADA] [decimal](18, 4) NULL, " & _
         "	[OBS] [varchar](250) NULL, " & _
         "	[idsolicitud] [int] NOT NULL, " & _
         "	[partida] [varchar](30) NULL, " & _
         " CONSTRAINT [PK_COMPRAS_PROFORMA_COMPARATIVO_DETALLE] PRIMARY KEY CLUSTERED  " & _
         "( " & _
         "	[idcomparativo] ASC, " & _
         "	[IDPERSONA] ASC, " & _
         "	[IDPROFORMA] ASC, " & _
         "	[CODIGO_PRODUCTO] ASC, " & _
         "	[idsolicitud] ASC " & _
         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
         ") ON [PRIMARY] "

        ' Each call creates its own Database object from the connection string, and the SQL text
        ' is sent exactly as written with no parameters.
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strcrear)
        Try
            ' CommandTimeout is in seconds; 100,000,000 seconds is more than three years, so in
            ' practice the client waits until the server finishes the DDL.
            dbCmd.CommandTimeout = 100000000
            ' DDL statements report no affected rows, so ExecuteNonQuery returns -1 and the
            ' comparison with zero yields True; a failing statement arrives as an exception rather
            ' than as False.
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            ' Callers receive a plain Exception holding only the message text; the original
            ' SqlException type, its error number and the stack trace are not carried along.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable one-character flag to almacenes_movimientos. With no default and no NOT
    ''' NULL, existing rows get NULL for flag_venta.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_venta", "almacenes_movimientos") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table almacenes_movimientos add flag_venta char(1) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same check-then-alter pattern; responsable holds at most 30 variable-length
    ''' characters, so longer values do not fit.
    ''' </summary>
    Public Shared Function Campo_add_responsable_separaciones_cabecera() As Boolean
        If Existe_Campo("responsable", "separaciones_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table separaciones_cabecera add responsable varchar(30) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This is the first of six functions that each add one column to
    ''' requerimiento_kardex_cabecera. Each has its own guard, so they can run in any order, and a
    ''' partly upgraded table only receives the columns it still lacks.
    ''' </summary>
    Public Shared Function Campo_add_idproyecto_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("idproyecto", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add idproyecto int "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' flag_recepcionado and the flag_rechazado column added next are both nullable char(1), so
    ''' existing rows start with neither flag set until a value is written.
    ''' </summary>
    Public Shared Function Campo_add_flag_recepcionado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("flag_recepcionado", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add flag_recepcionado char(1) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_flag_rechazado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("flag_rechazado", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add flag_rechazado char(1) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' tipo_persona is a plain nullable int with no constraint declared here, so the database
    ''' accepts any integer value.
    ''' </summary>
    Public Shared Function Campo_add_tipo_persona_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("tipo_persona", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add tipo_persona int "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' obs_aprobado is char(150), which is fixed length: SQL Server pads shorter text with trailing
    ''' spaces up to 150 characters, so code reading the column may need to trim it.
    ''' </summary>
    Public Shared Function Campo_add_obs_aprobado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("obs_aprobado", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add obs_aprobado char(150) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same fixed-length char(150) as obs_aprobado and gets the same trailing-space
    ''' padding.
    ''' </summary>
    Public Shared Function Campo_add_obs_recepcionado_requerimiento_kardex_cabecera() As Boolean
        If Existe_Campo("obs_recepcionado", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table requerimiento_kardex_cabecera add obs_recepcionado char(150) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds idvendedor to cabecera_kardex as a nullable int; no foreign key is declared, so the
    ''' value is not checked against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idvendedor_cabecera_kardex() As Boolean
        If Existe_Campo("idvendedor", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table cabecera_kardex add idvendedor int "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' peso is decimal(12,8): 8 of the 12 digits are decimals, leaving 4 for the integer part. The
    ''' largest value is therefore 9999.99999999, and 10000 overflows.
    ''' </summary>
    Public Shared Function Campo_add_peso_compras_orden_detalle_centrocosto() As Boolean
        If Existe_Campo("peso", "compras_orden_detalle_centrocosto") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table compras_orden_detalle_centrocosto add peso decimal(12,8) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates three family account tables in one batch, but the guard only checks
    ''' FAMILIA_CATEGORIAS_PLAN_CONTABLE. If one of the other two already exists while this one does
    ''' not, its CREATE TABLE fails and the error is rethrown.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Tabla("FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        ' The statements are separated only by spaces and run as one batch. Each foreign key ALTER
        ' comes after both of its tables and their primary keys exist. FAMILIA_CATEGORIAS,
        ' FAMILIA_LINEAS and PLAN_CONTABLE_CABECERA must already exist because the keys reference
        ' them. With ON DELETE NO ACTION, deleting a referenced category, line or plan fails while
        ' rows here still point to it. CUENTA_VENTA, CUENTA_COMPRA and CUENTA_ACTIVO are created
        ' here as varchar(30); when Existe_Campo reports them present, the later
        ' Campo_add_cuenta_* functions return without changing them, so they keep width 30 rather
        ' than the 10 used there.
        Dim strsql As String = _
            "CREATE TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE ( " & _
            "     IDCATEGORIA           integer  NOT NULL , " & _
            "     IDPLANCONTABLE        integer  NOT NULL , " & _
            "     CUENTA_VENTA          varchar(30)  NULL, " & _
            "     CUENTA_COMPRA         varchar(30)  NULL, " & _
            "     CUENTA_ACTIVO         varchar(30)  NULL ) " & _
            "ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
            "     ADD CONSTRAINT  XPKFAMILIA_CATEGORIAS_PLAN_CONTABLE PRIMARY KEY    " & _
            "CLUSTERED (IDCATEGORIA  ASC,IDPLANCONTABLE  ASC) " & _
            "CREATE TABLE FAMILIA_LINEAS_PLANCONTABLE ( " & _
            "     IDLINEA               integer  NOT NULL , " & _
            "     IDPLANCONTABLE        integer  NOT NULL , " & _
            "     IDCATEGORIA           integer  NULL, " & _
            "     CUENTA_VENTA          varchar(30)  NULL, " & _
            "     CUENTA_COMPRA         varchar(30)  NULL, " & _
            "     CUENTA_ACTIVO         varchar(30)  NULL ) " & _
            "ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
            "     ADD CONSTRAINT  XPKFAMILIA_LINEAS_PLANCONTABLE PRIMARY KEY    " & _
            "CLUSTERED (IDLINEA  ASC,IDPLANCONTABLE  ASC) " & _
            "ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
            "     ADD CONSTRAINT  R_710999 FOREIGN KEY (IDCATEGORIA) REFERENCES  " & _
            "		 FAMILIA_CATEGORIAS(IDCATEGORIA) " & _
            "         ON DELETE NO ACTION " & _
            "         ON UPDATE NO ACTION " & _
            "ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
            "     ADD CONSTRAINT  R_712999 FOREIGN KEY (IDPLANCONTABLE) REFERENCES  " & _
            "		PLAN_CONTABLE_CABECERA(IDPLANCONTABLE) " & _
            "         ON DELETE NO ACTION " & _
            "         ON UPDATE NO ACTION " & _
            "ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
            "     ADD CONSTRAINT  R_711999 FOREIGN KEY (IDLINEA) REFERENCES " & _
            "		FAMILIA_LINEAS(IDLINEA) " & _
            "         ON DELETE NO ACTION " & _
            "         ON UPDATE NO ACTION " & _
            "ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
            "     ADD CONSTRAINT  R_713999 FOREIGN KEY (IDPLANCONTABLE) REFERENCES  " & _
            "		PLAN_CONTABLE_CABECERA(IDPLANCONTABLE) " & _
            "         ON DELETE NO ACTION " & _
            "         ON UPDATE NO ACTION " & _
            "CREATE TABLE FAMILIA_SUBLINEAS_PLANCONTABLE ( " & _
            "     IDSUBLINEA            integer  NOT NULL , " & _
            "     IDPLANCONTABLE        integer  NOT NULL , " & _
            "     IDLINEA               integer  NULL, " & _
            "     IDCATEGORIA               integer  NULL, " & _
            "     CUENTA_VENTA          varchar(30)  NULL, " & _
            "     CUENTA_COMPRA         varchar(30)  NULL, " & _
            "     CUENTA_ACTIVO         varchar(30)  NULL ) "
        ' The whole multi-statement text goes through one command, so every statement shares the
        ' single timeout and the single catch below.
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbCmd.CommandTimeout = 100000000
            ' As elsewhere, the batch returns -1 because it affects no rows, and that yields True.
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Has the same decimal(12,8) range as the order-level peso above, with a maximum of
    ''' 9999.99999999, here on the solicitation cost center rows.
    ''' </summary>
    Public Shared Function Campo_add_peso_compras_solicitud_detalle_centrocosto() As Boolean
        If Existe_Campo("peso", "compras_solicitud_detalle_centrocosto") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table compras_solicitud_detalle_centrocosto add peso decimal(12,8) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_gasto is not among the columns the CREATE TABLE above defines, so on a table made
    ''' there this function does add a varchar(10) column.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_gasto", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_gasto varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_compra is already created as varchar(30) by the table step, so this ALTER only runs
    ''' on a table that lacks it.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_compra varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Like cuenta_compra, cuenta_activo already exists on a table created by the table step above.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_activo varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_costo is not defined by the CREATE TABLE above, so it is added here as varchar(10).
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_costo varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_venta is also among the columns created above as varchar(30).
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_venta varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The method name spells the table FAMILIA_LINEAS_PLAN_CONTABLE, but both the guard and the
    ''' ALTER use FAMILIA_LINEAS_PLANCONTABLE, the name created above. Those two strings must keep
    ''' matching, or the check and the change would target different tables.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_gasto", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_gasto varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_venta is already created on FAMILIA_LINEAS_PLANCONTABLE as varchar(30), so this only
    ''' changes a table that lacks it.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_venta varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_compra exists on a line table created above, so on such a table this returns at the
    ''' guard.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_compra varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_activo is the third of the line columns already defined in the CREATE TABLE above.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_activo varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cuenta_costo, together with cuenta_gasto, is one of the two line account columns absent from
    ''' the CREATE TABLE above, so both are added here as varchar(10).
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If
        Dim strsql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_costo varchar(10) "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(strsql)

        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
