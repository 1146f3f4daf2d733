' Brings the SQL Server schema up to the shape the data layer expects. It adds single columns to
' existing tables and creates one distribution table, each only when it is missing. Every method
' takes the same path: ask Existe_Campo or Existe_Tabla about the object and return True at once
' when the answer is above zero. Otherwise it builds a fixed DDL string, wraps it in a text
' command on a fresh SqlDatabase built from General.Conexion() and runs it with ExecuteNonQuery.
' The methods share no state, so they can run in any order and repeat without effect once applied,
' except that the table creation needs proyectos and M_PARTIDAS to exist first.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.VisualBasic
Imports System.Data.Common


Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds cuenta_activo as varchar(10) to productos. The result is True both when the column was
    ''' already there and after a successful ALTER, because SQL Server reports -1 from
    ''' ExecuteNonQuery for DDL and -1 &lt;&gt; 0. A False result would need a count of exactly
    ''' zero.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_productos() As Boolean
        ' Any Existe_Campo result above zero counts as "column present", so a second call never
        ' reaches the ALTER and cannot hit a duplicate column error. If the column appears between
        ' this check and the ALTER, SQL Server rejects the duplicate and the error comes back
        ' through the Catch below.
        If Existe_Campo("cuenta_activo", "productos") > 0 Then
            Return True
        End If
        ' The DDL is a fixed literal with no caller input in it. varchar(10) caps the column at
        ' ten characters, so an eleven-character value is refused with a truncation error on
        ' insert rather than stored.
        Dim strCadena As String = "alter table productos add cuenta_activo varchar(10)"
        ' Each call builds its own SqlDatabase from General.Conexion(). The Enterprise Library
        ' Database opens and releases the connection around ExecuteNonQuery, so no connection is
        ' held between methods.
        Dim dbconection As New SqlDatabase(General.Conexion())
        ' GetSqlStringCommand produces a text command, so the whole string goes to the server as
        ' one batch.
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            ' CommandTimeout is in seconds: 100000000 seconds is about 1157 days. The client
            ' therefore effectively never gives up on an ALTER that is waiting for a schema lock
            ' held by other sessions.
            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            ' Wrapping in a new Exception passes on only the message text. The original
            ' SqlException type, its error number and the stack trace are lost, so callers can
            ' only tell failures apart by their message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, adding cuenta_gasto to productos. The three cuenta_ columns are all
    ''' varchar(10), so a change to the code length must be made in each of the three methods.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_productos() As Boolean
        If Existe_Campo("cuenta_gasto", "productos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add cuenta_gasto varchar(10)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Third account column on productos, cuenta_costo. It is checked and created independently of
    ''' the other two, so any subset of them may already exist when this runs.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_productos() As Boolean
        If Existe_Campo("cuenta_costo", "productos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add cuenta_costo varchar(10)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds tipo_compra as int to compras_solicitud_detalle. The next method adds the same name and
    ''' type to compras_orden_detalle, so values can move between the two detail tables without
    ''' conversion.
    ''' </summary>
    Public Shared Function Campo_add_tipo_compra_compras_solicitud_detalle() As Boolean
        If Existe_Campo("tipo_compra", "compras_solicitud_detalle") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table compras_solicitud_detalle add tipo_compra int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Order-detail counterpart of the method above. Running one does not add the column to the
    ''' other table, so both must be called.
    ''' </summary>
    Public Shared Function Campo_add_tipo_compra_compras_orden_detalle() As Boolean
        If Existe_Campo("tipo_compra", "compras_orden_detalle") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table compras_orden_detalle add tipo_compra int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona as a plain int to m_insumos_linea_proveedor. No foreign key is declared, so
    ''' the database does not check that the number matches an existing row.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_m_insumos_linea_proveedor() As Boolean
        If Existe_Campo("idpersona", "m_insumos_linea_proveedor") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table m_insumos_linea_proveedor add idpersona int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona to M_DISENO_PROVEEDOR. The idauditoria column of that same table comes from a
    ''' separate method further down, so each column is checked and created on its own.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_M_DISENO_PROVEEDOR() As Boolean
        If Existe_Campo("idpersona", "M_DISENO_PROVEEDOR ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table M_DISENO_PROVEEDOR  add idpersona int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds comision as decimal(12,2) to productos.
    ''' </summary>
    Public Shared Function Campo_add_comision_productos() As Boolean
        If Existe_Campo("comision", "productos ") > 0 Then
            Return True
        End If
        ' decimal(12,2) keeps 12 digits, 2 of them after the point, so the largest value is
        ' 9999999999.99. SQL Server rounds extra decimals to the scale, so 12.345 is stored as
        ' 12.35.
        Dim strCadena As String = "alter table productos  add comision decimal(12,2)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds minicodigo as varchar(80) to m_personas. The existence check and the ALTER name the
    ''' same column, so repeated calls stop at the check.
    ''' </summary>
    Public Shared Function Campo_add_minicodigo_m_personas() As Boolean
        If Existe_Campo("minicodigo", "m_personas ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table m_personas  add  minicodigo varchar(80)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona as int to productos. This is independent of the idpersona columns added to
    ''' the two supplier tables above.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_productos() As Boolean
        If Existe_Campo("idpersona", "productos ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add idpersona int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idempresa as int to cabecera_despacho.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_cabecera_despacho() As Boolean
        If Existe_Campo("idempresa", "cabecera_despacho ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table cabecera_despacho add idempresa int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idauditoria as int to cabecera_despacho. It uses the same guard-then-ALTER flow as
    ''' idempresa, and neither depends on the other having run.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_cabecera_despacho() As Boolean
        If Existe_Campo("idauditoria", "cabecera_despacho ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table cabecera_despacho add idauditoria int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates COMPRAS_ORDEN_DETALLE_DISTRIBUCION with its primary key and two foreign keys in a
    ''' single batch. It returns True when the table already exists or after the batch runs.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE_DISTRIBUCION() As Boolean
        ' Existe_Tabla only looks at whether the table exists. A table already present in a
        ' different shape, or without its constraints, still yields True and nothing is altered.
        If Existe_Tabla("COMPRAS_ORDEN_DETALLE_DISTRIBUCION") > 0 Then
            Return True
        End If
        ' The clustered key (IDORDEN, CODIGO_PRODUCTO, SECUENCIA, IDALMACEN) lets one product
        ' appear in an order several times. For example, (10,'P1',1,1) and (10,'P1',1,2) can
        ' coexist, but inserting (10,'P1',1,1) twice fails because IGNORE_DUP_KEY is OFF.
        ' Statements are separated only by spaces, which T-SQL accepts in one batch. R_401 and
        ' R_402 need proyectos.idproyecto and M_PARTIDAS.PARTIDA to exist as keys. The CREATE
        ' TABLE runs and commits before them, so a failed constraint leaves the table behind, and
        ' the next call returns True without retrying. IDPROYECTO and PARTIDA are nullable, and
        ' NULL values skip the foreign key check.
        Dim strCadena As String = "CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]( " & _
                                vbTab & "[IDORDEN] [int] NOT NULL, " & _
                                vbTab & "[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
                                vbTab & "[SECUENCIA] [int] NOT NULL, " & _
                                vbTab & "[IDALMACEN] [int] NOT NULL, " & _
                                vbTab & "[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL, " & _
                                vbTab & "[CENTRO_COSTO] [varchar](20) NULL, " & _
                                vbTab & "[FECHA_ENTREGA] [datetime] NULL, " & _
                                vbTab & "[IDEMPRESA] [int] NULL, " & _
                                vbTab & "[IDPROYECTO] [int] NULL, " & _
                                vbTab & "[PARTIDA] [varchar](30) NULL, " & _
                                vbTab & "[IDCENTROGESTION] [varchar](10) NULL, " & _
                                " CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE_DISTRIBUCION] PRIMARY KEY CLUSTERED " & _
                                " ( " & _
                                vbTab & "[IDORDEN] ASC, " & _
                                vbTab & "[CODIGO_PRODUCTO] ASC, " & _
                                vbTab & "[SECUENCIA] ASC, " & _
                                vbTab & "[IDALMACEN] ASC " & _
                                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                ") ON [PRIMARY] " & _
                                " " & _
                                "SET ANSI_PADDING OFF " & _
                                " " & _
                                "ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_401] FOREIGN KEY([IDPROYECTO]) REFERENCES [dbo].[proyectos] ([idproyecto]) " & _
                                " " & _
                                "ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_401] " & _
                                " " & _
                                "ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_402] FOREIGN KEY([PARTIDA]) REFERENCES [dbo].[M_PARTIDAS] ([PARTIDA]) " & _
                                "ALTER TABLE [dbo].[COMPRAS_ORDEN_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_402]"


        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            ' The batch holds only DDL and SET statements, so ExecuteNonQuery returns -1 here as
            ' well and success yields True.
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idauditoria as int to M_DISENO_PROVEEDOR, next to the idpersona column added earlier.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_M_DISENO_PROVEEDOR() As Boolean
        If Existe_Campo("idauditoria", "M_DISENO_PROVEEDOR  ") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table M_DISENO_PROVEEDOR  add idauditoria int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_cuentacontablesc as char(1) to COMPRAS_PARAMETROS. char(1) always holds exactly
    ''' one character, so an empty string is stored as a single space.
    ''' </summary>
    Public Shared Function Campo_add_flag_cuentacontablesc_COMPRAS_PARAMETROS() As Boolean
        If Existe_Campo("flag_cuentacontablesc", "COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table COMPRAS_PARAMETROS  add flag_cuentacontablesc char(1)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Companion flag flag_cuentacontableoc on the same table. It is created separately, so one
    ''' flag can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_flag_cuentacontableoc_COMPRAS_PARAMETROS() As Boolean
        If Existe_Campo("flag_cuentacontableoc", "COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table COMPRAS_PARAMETROS  add flag_cuentacontableoc char(1)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_proyecto as char(1) to almacenes_movimientos. Table names are matched by the
    ''' database collation, so under a case-insensitive collation this is the same table that
    ''' receives flag_requiere_costo further down.
    ''' </summary>
    Public Shared Function Campo_add_flag_proyecto_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_proyecto", "almacenes_movimientos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table almacenes_movimientos  add flag_proyecto char(1)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idsucursal_referencia as int to cabecera_kardex.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_referencia_cabecera_kardex() As Boolean
        If Existe_Campo("idsucursal_referencia", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table cabecera_kardex  add idsucursal_referencia int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds modo_impresion as int to cabecera_kardex. It is independent of idsucursal_referencia,
    ''' and neither needs the other to run first.
    ''' </summary>
    Public Shared Function Campo_add_modo_impresion_cabecera_kardex() As Boolean
        If Existe_Campo("modo_impresion", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table cabecera_kardex  add modo_impresion int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds codigo_insumos_linea_proveedor as int to productos_ficha_tecnica. It is plain int with
    ''' no foreign key, so any integer is accepted.
    ''' </summary>
    Public Shared Function Campo_add_codigo_insumos_linea_proveedor_productos_ficha_tecnica() As Boolean
        If Existe_Campo("codigo_insumos_linea_proveedor", "productos_ficha_tecnica") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos_ficha_tecnica  add codigo_insumos_linea_proveedor int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds observacion as varchar(250) to productos_ficha_tecnica. Text longer than 250 characters
    ''' is refused on insert rather than cut.
    ''' </summary>
    Public Shared Function Campo_add_observacion_productos_ficha_tecnica() As Boolean
        If Existe_Campo("observacion", "productos_ficha_tecnica") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos_ficha_tecnica add observacion varchar(250)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idsucursal as int to cabecera_documento.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_cabecera_documento() As Boolean
        If Existe_Campo("idsucursal", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table cabecera_documento add idsucursal int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_requiere_costo as char(1) to ALMACENES_MOVIMIENTOS, following the same
    ''' single-character rule as the other flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_requiere_costo_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("flag_requiere_costo", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table ALMACENES_MOVIMIENTOS add flag_requiere_costo char(1)"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idsucursal as int to m_punto_emision. This uses the same column name and type as in
    ''' cabecera_documento, so the two can be compared without conversion.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_m_punto_emision() As Boolean
        If Existe_Campo("idsucursal", "m_punto_emision") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table m_punto_emision add idsucursal int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idcategoria as int to productos. No foreign key is declared, so the database does not
    ''' enforce that the value matches an existing category row.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_productos() As Boolean
        If Existe_Campo("idcategoria", "productos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add idcategoria int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds idlinea as int to productos. Like idcategoria, it carries no constraint linking it to
    ''' another table.
    ''' </summary>
    Public Shared Function Campo_add_idlinea_productos() As Boolean
        If Existe_Campo("idlinea", "productos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add idlinea int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds idsublinea as int to productos. Nothing in the DDL ties it to idlinea, so any pairing
    ''' of the two values is accepted.
    ''' </summary>
    Public Shared Function Campo_add_idsublinea_productos() As Boolean
        If Existe_Campo("idsublinea", "productos") > 0 Then
            Return True
        End If
        Dim strCadena As String = "alter table productos add idsublinea int"
        Dim dbconection As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = dbconection.GetSqlStringCommand(strCadena)
        Try

            dbCommand.CommandTimeout = 100000000
            Dim count As Integer = dbconection.ExecuteNonQuery(dbCommand)
            Return (count <> 0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
