' Schema upgrade steps for a SQL Server database reached through General.Conexion: each public
' function brings one table or column into an expected shape and reports the outcome as a Boolean.
' Most functions first ask Existe_Campo or Existe_Tabla and return True at once when the object is
' already there, so they can be called repeatedly without error; otherwise they send DDL through
' an Enterprise Library SqlDatabase built for that call. The functions share no state and do not
' call one another, so their relative order matters only through what the database already
' contains. Campo_modify_area_trabajo_compras_orden_cabecera runs its statement on every call, and
' Campo_add_secuencia_compras_orden_detalle chains several dependent statements to rebuild a
' primary key.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data


Imports TelviZo.Contabilidad
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Adds an integer column for the transit-transfer warehouse to almacenes_movimientos. True
    ''' means the column was already present or the ALTER succeeded.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_transferencia_transito_almacenes_movimientos() As Boolean
        Dim flag As Boolean

        ' Any positive result from Existe_Campo counts as present. The early return keeps the
        ' ALTER from running a second time, which SQL Server would reject because the column name
        ' already exists.
        If Existe_Campo("idalmacen_transferencia_transito", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table almacenes_movimientos add idalmacen_transferencia_transito integer"

        ' A fresh SqlDatabase is built on every call from General.Conexion. It sits outside the
        ' Try, so any error raised while building it or the command propagates as is, without the
        ' rewrap below.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            ' CommandTimeout is in seconds; this value is so large that the client does not cut
            ' off a slow ALTER on a big table in practice.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that Visual Basic narrows to Boolean: zero
            ' becomes False and anything else True. For DDL, ADO.NET reports -1, so a successful
            ' ALTER yields True.
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            ' Rethrowing as a plain Exception keeps only the message text, so callers cannot catch
            ' a SqlException here and the original stack trace is not carried along.
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_enviado column to movimiento_documento, with the same
    ''' check-then-alter sequence and Boolean result as the function above.
    ''' </summary>
    Public Shared Function Campo_add_flag_enviado_movimiento_documento() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_enviado", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table movimiento_documento add flag_enviado char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function


    ''' <summary>
    ''' Creates APROBACION_GRUPO_CUENTACONTABLE when Existe_Tabla finds nothing. The check is by
    ''' name only, so an existing table with that name but a different layout is left untouched and
    ''' True is returned.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_GRUPO_CUENTACONTABLE() As Boolean
        If Existe_Tabla("APROBACION_GRUPO_CUENTACONTABLE") > 0 Then
            Return True
        Else
            Dim flag As Boolean
            Dim strSQLCmd As String
            ' All three columns form the clustered primary key, so the table holds at most one row
            ' per (idplancontable, idgrupo_aprobacion, cuenta) triple, and IGNORE_DUP_KEY = OFF
            ' makes a duplicate insert fail rather than be skipped. The trailing SET ANSI_PADDING
            ' OFF runs after the CREATE in the same batch, so it changes the session setting for
            ' later statements, not how this table's varchar column was defined.
            strSQLCmd = _
            "CREATE TABLE [dbo].[APROBACION_GRUPO_CUENTACONTABLE](" & _
            " 	[idplancontable] [int] NOT NULL," & _
            " 	[idgrupo_aprobacion] [int] NOT NULL," & _
            " 	[cuenta] [varchar](20) NOT NULL, " & _
            " CONSTRAINT [PK_APROBACION_GRUPO_CUENTACONTABLE] PRIMARY KEY CLUSTERED " & _
            " (" & _
            " 	[idplancontable] ASC," & _
            " 	[idgrupo_aprobacion] ASC," & _
            " 	[cuenta] ASC" & _
            " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
            " ) ON [PRIMARY] " & _
            " SET ANSI_PADDING OFF "

            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand
            dbCommand = db.GetSqlStringCommand(strSQLCmd)

            Try
                dbCommand.CommandTimeout = 100000000
                flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            Return flag
        End If
    End Function


    ''' <summary>
    ''' Adds cumpleanio to m_personas as varchar(6); only six characters fit, so writing a longer
    ''' value is rejected by SQL Server.
    ''' </summary>
    Public Shared Function Campo_add_cumpleanio_m_personas() As Boolean
        Dim flag As Boolean

        If Existe_Campo("cumpleanio", "m_personas") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table m_personas add cumpleanio varchar(6)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function


    ''' <summary>
    ''' Adds a one-character flag_transito column to almacenes; skipped with True when already
    ''' present.
    ''' </summary>
    Public Shared Function Campo_add_flag_transito_almacenes() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_transito", "almacenes") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table almacenes add flag_transito char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds an integer idauditoria column to inventarios_maquinarias; skipped with True when
    ''' already present.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_inventarios_maquinarias() As Boolean
        Dim flag As Boolean

        If Existe_Campo("idauditoria", "inventarios_maquinarias") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table inventarios_maquinarias  add idauditoria integer"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function


    ''' <summary>
    ''' Rebuilds the primary key of compras_orden_detalle around a new SECUENCIA identity column, so
    ''' the key includes a number that differs on every row. The statements run one by one without a
    ''' transaction, so a failure partway leaves the earlier drops in place and the rethrown
    ''' exception reports only the failing step.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_compras_orden_detalle() As Boolean

        If Existe_Campo("secuencia", "compras_orden_detalle") > 0 Then
            Return True
        End If
        ' One SqlDatabase serves every statement below, each sent as its own command.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Try
            Dim strSQLCmd1 As String

            ' Looks up the foreign key from compras_orden_detalle_distribucion to
            ' compras_orden_detalle in sysreferences. QUOTENAME brackets the name so it can be
            ' pasted into DROP CONSTRAINT below even if it holds spaces or unusual characters.
            strSQLCmd1 = _
            "select cons=QUOTENAME(object_name(constid)) from sysreferences where fkeyid = object_id('compras_orden_detalle_distribucion') and rkeyid=object_id('compras_orden_detalle')"
            Dim dbcommand1 As System.Data.Common.DbCommand
            Dim r As String
            Dim flag As Boolean

            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            ' ExecuteScalar returns the first column of the first row; when no such foreign key
            ' exists it returns Nothing and r stays Nothing. If several matched, only the first
            ' name would be used.
            r = CType(db.ExecuteScalar(dbcommand1), String)
            dbcommand1.Dispose()

            ' Foreign keys that reference the current primary key must be removed before that key
            ' can be dropped, since SQL Server refuses to drop a key that is still referenced.
            ' R_245 on COMPRAS_ORDEN_KARDEX is dropped by fixed name on every run, so this batch
            ' fails when that constraint does not exist.
            strSQLCmd1 = _
               "ALTER TABLE COMPRAS_ORDEN_KARDEX DROP CONSTRAINT R_245"
            ' The distribution table's foreign key is appended only when one was found; the
            ' semicolon lets both drops travel in one batch.
            If r IsNot Nothing Then
                strSQLCmd1 &= "; ALTER TABLE compras_orden_detalle_distribucion DROP CONSTRAINT " & r
            End If
            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbcommand1) '  devuelve el nro de filas afectadas
            dbcommand1.Dispose()

            ' Reads the current primary-key name of compras_orden_detalle from sysobjects, where
            ' xtype 'PK' marks primary-key constraints and parent_obj links them to their table.
            ' Looking it up lets the drop work whatever the key is called.
            strSQLCmd1 = _
               "SELECT t2.name  FROM sysobjects T1 INNER JOIN sysobjects T2 ON T1.id = T2.parent_obj WHERE T1.name = 'compras_orden_detalle'  AND T2.xtype = 'PK'"
            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            r = CType(db.ExecuteScalar(dbcommand1), String)
            dbcommand1.Dispose()

            ' This name comes back from sysobjects without QUOTENAME, unlike the foreign-key name
            ' above, and is concatenated exactly as returned.
            strSQLCmd1 = _
               "ALTER TABLE compras_orden_detalle DROP CONSTRAINT " + r

            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbcommand1) '  devuelve el nro de filas afectadas
            dbcommand1.Dispose()


            ' Adding an IDENTITY(1,1) column fills existing rows with 1, 2, 3 and so on, so each
            ' row has a distinct SECUENCIA before it joins the key; for example three existing
            ' rows get 1, 2 and 3 in an order SQL Server chooses. Later inserts continue from the
            ' last value.
            strSQLCmd1 = _
               " Alter TABLE compras_orden_detalle ADD SECUENCIA integer  IDENTITY (1,1);"
            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbcommand1) '  devuelve el nro de filas afectadas
            dbcommand1.Dispose()

            ' The new key can only be added once SECUENCIA exists. SQL Server requires IDORDEN,
            ' CODIGO_PRODUCTO and IDALMACEN to be non-nullable for a primary key, and the
            ' four-column combination must be unique, which the distinct SECUENCIA values ensure.
            strSQLCmd1 = _
                "ALTER TABLE compras_orden_detalle ADD CONSTRAINT PKCOMPRAS_ORDEN_DETALLE1234RTY8B461E8 PRIMARY KEY (IDORDEN  ASC,CODIGO_PRODUCTO ASC,SECUENCIA ASC,IDALMACEN ASC)"

            dbcommand1 = db.GetSqlStringCommand(strSQLCmd1)
            dbcommand1.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbcommand1) '  devuelve el nro de filas afectadas
            ' Only the last statement's result reaches the caller; the earlier flag values are
            ' overwritten.
            Return flag
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' decimal(12,8) keeps eight digits after the point and four before it, so a tolerance must be
    ''' below 10000 in magnitude; for example 0.05 is stored as 0.05000000.
    ''' </summary>
    Public Shared Function Campo_add_tolerancia_ingreso_productos() As Boolean
        Dim flag As Boolean

        If Existe_Campo("tolerancia_ingreso", "productos") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String
        strSQLCmd = _
        "alter table productos add tolerancia_ingreso decimal(12,8)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return flag
    End Function


    ''' <summary>
    ''' Adds codigo_estado to puntos_cabecera as char(2); fixed-length char pads shorter codes with
    ''' a space, so 'A' is stored as 'A '.
    ''' </summary>
    Public Shared Function Campo_add_codigo_estado_puntos_cabecera() As Boolean
        Dim flag As Boolean

        If Existe_Campo("codigo_estado", "puntos_cabecera") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table  puntos_cabecera add codigo_estado char(2)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_secuencia column to aprobacion_cabecera; skipped with True when
    ''' already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_secuencia_aprobacion_cabecera() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_secuencia", "aprobacion_cabecera") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table  aprobacion_cabecera add flag_secuencia char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds an integer idalmacen column to tmp_detalle_documento. It and the next function each
    ''' check and add only their own column, so either can run without the other.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_tmp_detalle_documento() As Boolean
        Dim flag As Boolean

        If Existe_Campo("idalmacen", "tmp_detalle_documento") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table  tmp_detalle_documento add idalmacen integer"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds an integer idsucursal column to tmp_detalle_documento; skipped with True when already
    ''' present.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_tmp_detalle_documento() As Boolean
        Dim flag As Boolean

        If Existe_Campo("idsucursal", "tmp_detalle_documento") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table  tmp_detalle_documento add idsucursal integer"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds an integer idempresa column to cambio_dinero_caja; skipped with True when already
    ''' present.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_cambio_dinero_caja() As Boolean
        Dim flag As Boolean

        If Existe_Campo("idempresa", "cambio_dinero_caja") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table  cambio_dinero_caja add idempresa integer"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Changes area_trabajo on compras_orden_cabecera to int with no existence or type check, so
    ''' the ALTER runs on every call. Every existing value must convert to int; otherwise SQL Server
    ''' rejects the statement and the error reaches the caller as a plain Exception.
    ''' </summary>
    Public Shared Function Campo_modify_area_trabajo_compras_orden_cabecera() As Boolean
        Dim flag As Boolean

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table compras_orden_cabecera alter column area_trabajo int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds area_trabajo_equivalencia to m_area_trabajo as char(2), so one-character values are
    ''' stored with a trailing space.
    ''' </summary>
    Public Shared Function Campo_add_area_trabajo_equivalencia_m_area_trabajo() As Boolean
        Dim flag As Boolean

        If Existe_Campo("area_trabajo_equivalencia", "m_area_trabajo") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table m_area_trabajo add area_trabajo_equivalencia char(2)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_disponible column to m_area_trabajo; skipped with True when
    ''' already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_disponible_m_area_trabajo() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_disponible", "m_area_trabajo") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table m_area_trabajo add flag_disponible char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_dscto_primera_compra column to TARJETA_TIPO; the table name is
    ''' passed to Existe_Campo exactly as written in the ALTER.
    ''' </summary>
    Public Shared Function Campo_add_flag_dscto_primera_compra_TARJETA_TIPO() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_dscto_primera_compra", "TARJETA_TIPO") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table TARJETA_TIPO add flag_dscto_primera_compra char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Creates ALERTAS_SMTP when Existe_Tabla finds nothing. idsmpt is an identity key starting at
    ''' 1, and every other column allows NULL, so a row can be inserted with any subset of the
    ''' settings filled in.
    ''' </summary>
    Public Shared Function Tabla_Add_ALERTAS_SMTP() As Boolean
        If Existe_Tabla("ALERTAS_SMTP") > 0 Then
            Return True
        Else
            Dim flag As Boolean
            Dim strSQLCmd As String
            ' puerto is varchar(5), which holds any TCP port number up to 65535 as text; suceso
            ' allows up to 300 characters, and longer values are rejected on write.
            strSQLCmd = _
            "CREATE TABLE [dbo].[ALERTAS_SMTP](" & _
            " 	[idsmpt] [int] IDENTITY(1,1) NOT NULL," & _
            " 	[servidor_saliente] [varchar](80) NULL," & _
            " 	[puerto] [varchar](5) NULL," & _
            " 	[usuario] [varchar](80) NULL," & _
            " 	[clave] [varchar](30) NULL," & _
            " 	[flag_autenticacionSSL] [char](1) NULL," & _
            " 	[email_test] [varchar](30) NULL," & _
            " 	[fecha_ejecucion] [datetime] NULL," & _
            " 	[suceso] [varchar](300) NULL," & _
            " 	[flag_ejecutado] [char](1) NULL, " & _
            " CONSTRAINT [PK_ALERTAS_SMTP] PRIMARY KEY CLUSTERED " & _
            " (" & _
            " 	[idsmpt] ASC" & _
            " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON)" & _
            " ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand
            dbCommand = db.GetSqlStringCommand(strSQLCmd)

            Try
                dbCommand.CommandTimeout = 100000000
                flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            Return flag
        End If
    End Function


    ''' <summary>
    ''' Adds an integer idcalificacion column to m_personas; skipped with True when already present.
    ''' </summary>
    Public Shared Function Campo_add_idcalificacion_m_personas() As Boolean
        Dim flag As Boolean

        If Existe_Campo("idcalificacion", "m_personas") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table m_personas add idcalificacion int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_filtro_proyecto_entrada_oc column to inventarios_parametros;
    ''' skipped with True when already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_filtro_proyecto_entrada_oc_inventarios_parametros() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_filtro_proyecto_entrada_oc", "inventarios_parametros") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table inventarios_parametros add flag_filtro_proyecto_entrada_oc char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds filtro_partidas_inventarios to inventarios_parametros as varchar(800); a longer filter
    ''' string is rejected by SQL Server on write.
    ''' </summary>
    Public Shared Function Campo_add_filtro_partidas_inventarios_inventarios_parametros() As Boolean
        Dim flag As Boolean

        If Existe_Campo("filtro_partidas_inventarios", "inventarios_parametros") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table inventarios_parametros add filtro_partidas_inventarios varchar(800)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_doc_referencia_entrada_oc column to inventarios_parametros;
    ''' skipped with True when already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_doc_referencia_entrada_oc_inventarios_parametros() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_doc_referencia_entrada_oc", "inventarios_parametros") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table inventarios_parametros add flag_doc_referencia_entrada_oc char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_items_con_stock column to inventarios_parametros; skipped with
    ''' True when already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_items_con_stock_inventarios_parametros() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_items_con_stock", "inventarios_parametros") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table inventarios_parametros add flag_items_con_stock char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Adds a one-character flag_frecuencia column to m_personas; skipped with True when already
    ''' present.
    ''' </summary>
    Public Shared Function Campo_add_flag_frecuencia_m_personas() As Boolean
        Dim flag As Boolean

        If Existe_Campo("flag_frecuencia", "m_personas") > 0 Then
            Return True
        End If

        Dim strSQLCmd As String

        strSQLCmd = _
        "alter table m_personas add flag_frecuencia char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(strSQLCmd)

        Try
            dbCommand.CommandTimeout = 100000000
            flag = db.ExecuteNonQuery(dbCommand) '  devuelve el nro de filas afectadas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function


End Class
