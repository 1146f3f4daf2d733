' Brings a SQL Server schema up to date by creating tables, adding columns and changing one
' column's type, with one shared function per change. Most functions first ask Existe_Tabla or
' Existe_Campo whether the object is there, and return True without touching the database when it
' is, so they can be called again on an upgraded database.
' Campo_modify_area_trabajo_compras_orden_cabecera has no such check and issues its ALTER on every
' call. Every function builds its own SqlDatabase from General.Conexion, runs its DDL text with a
' very long timeout, and rethrows any failure as a plain Exception.
' Campo_add_secuencia_compras_orden_detalle is the one multi-step change: it drops and rebuilds
' keys around a new identity column in a fixed order.
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Partial Public Class EntityMapper

    ''' <summary>
    ''' Creates the table that links an account plan, an approval group and an account code. The
    ''' three-column clustered primary key lets a given cuenta appear only once per idplancontable
    ''' and idgrupo_aprobacion pair: (1, 3, '1011') can exist once, and (1, 4, '1011') is a
    ''' separate, allowed row.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_GRUPO_CUENTACONTABLE() As Boolean

        ' Existe_Tabla returns a number, and any value above zero counts as present. The function
        ' then reports success without running the CREATE, so a second call changes nothing.
        If (Existe_Tabla("APROBACION_GRUPO_CUENTACONTABLE")) > 0 Then
            Return True
        End If

        ' The trailing SET ANSI_PADDING OFF executes after the CREATE in the same batch, so it
        ' affects later statements on that session rather than how this table's varchar column was
        ' created.
        Dim sql As String = "CREATE TABLE [dbo].[APROBACION_GRUPO_CUENTACONTABLE]( " & _
        "	[idplancontable] [int] NOT NULL, " & _
        "	[idgrupo_aprobacion] [int] NOT NULL, " & _
        "	[cuenta] [varchar](20) NOT NULL, " & _
        " CONSTRAINT [PK_APROBACION_GRUPO_CUENTACONTABLE] PRIMARY KEY CLUSTERED " & _
        "( " & _
        "	[idplancontable] ASC, " & _
        "	[idgrupo_aprobacion] ASC, " & _
        "	[cuenta] ASC " & _
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
        ") ON [PRIMARY] " & _
        " SET ANSI_PADDING OFF "

        Dim dbCommand As DbCommand
        ' A new SqlDatabase is built from the General.Conexion connection string on each call.
        ' Nothing is cached or shared between these functions.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, and 100000000 seconds is more than three years. In
            ' practice the call waits for the DDL however long locks or a large table make it
            ' take.
            dbCommand.CommandTimeout = 100000000
            ' Comparing the Integer row count with Nothing compares it with 0, so only a reported
            ' count of exactly 0 yields False. SQL Server DDL normally reports -1, which yields
            ' True. IIf returns Object, which is converted back to Boolean on return.
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message. The original
            ' SqlException type and its stack trace are not passed on.
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Adds a six-character column to m_personas. No NOT NULL or default is given, so every
    ''' existing row holds NULL in it afterwards.
    ''' </summary>
    Public Shared Function campo_add_cumpleanio_m_personas() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("cumpleanio", "m_personas")) > 0 Then
            ' This is the same short-circuit as the table check: a result above zero from
            ' Existe_Campo means the column already exists.
            Return True
        End If

        Dim sql As String = "alter table m_personas add cumpleanio varchar(6)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds a one-character flag to almacenes. Existing rows start with NULL because no default is
    ''' declared.
    ''' </summary>
    Public Shared Function Campo_add_flag_transito_almacenes() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_transito", "almacenes")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table almacenes add flag_transito char(1)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds an integer idauditoria to inventarios_maquinarias. No foreign key is declared, so the
    ''' database does not tie its values to any other table.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_inventarios_maquinarias() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idauditoria", "inventarios_maquinarias")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table inventarios_maquinarias  add idauditoria integer"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reworks the primary key of compras_orden_detalle so it can include a new identity column.
    ''' The order matters. The foreign keys that reference the key are dropped first, because SQL
    ''' Server refuses to drop a primary key that is still referenced. Then the key itself is
    ''' dropped, then the column is added, and only after that can the new key name the column.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_compras_orden_detalle() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("secuencia", "compras_orden_detalle")) > 0 Then
            Return True
        End If


        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String
        Dim p, t As String
        ' retorno is overwritten by each ExecuteNonQuery, so the value returned reflects only the
        ' final ADD CONSTRAINT. Earlier steps signal trouble only by throwing.
        Dim retorno As Boolean
        Try

            'traemos el nombre de la llave foranea:
            sql = "select cons=QUOTENAME(object_name(constid)) from sysreferences where fkeyid = " & _
                "object_id('compras_orden_detalle_distribucion') and rkeyid=object_id('compras_orden_detalle')"
            ' QUOTENAME wraps the looked-up constraint name in brackets so it can be appended
            ' directly to the DROP CONSTRAINT text below.
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            ' ExecuteScalar gives the first column of the first row, or Nothing when no matching
            ' foreign key exists; p is then Nothing and the next step tests for that. If more than
            ' one foreign key links the two tables, only the first row's name is taken.
            p = CType(db.ExecuteScalar(dbCommand), String)
            dbCommand.Dispose()

            'borramos primero la llave foranea de la tabla hija:
            sql = "ALTER TABLE COMPRAS_ORDEN_KARDEX DROP CONSTRAINT R_245"
            ' R_245 on COMPRAS_ORDEN_KARDEX is always named in the batch. The distribution table's
            ' constraint is appended, after a semicolon, only when the lookup found one, and both
            ' statements then run as one command.
            If p IsNot Nothing Then sql &= "; ALTER TABLE compras_orden_detalle_distribucion DROP CONSTRAINT " & p
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            retorno = db.ExecuteNonQuery(dbCommand) <> 0
            dbCommand.Dispose()

            'traemos el nombre de la constraint de la primary key:
            sql = "SELECT t2.name " & _
                " FROM sysobjects T1 INNER JOIN sysobjects T2 ON T1.id = T2.parent_obj" & _
                " WHERE T1.name = 'compras_orden_detalle' " & _
                " AND" & _
                " T2.xtype = 'PK'"
            ' Joining sysobjects to itself through parent_obj, with xtype 'PK', gives the current
            ' primary key's constraint name, whatever name it was created under.
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            p = CType(db.ExecuteScalar(dbCommand), String)
            dbCommand.Dispose()

            'borramos la constraint principal:
            sql = "ALTER TABLE compras_orden_detalle DROP CONSTRAINT " & p
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            retorno = db.ExecuteNonQuery(dbCommand) <> 0
            dbCommand.Dispose()

            'agregamos la columna numeradora:
            sql = " Alter TABLE compras_orden_detalle ADD SECUENCIA integer  IDENTITY (1,1);"
            ' Adding IDENTITY(1,1) to a table that already has rows numbers them immediately. With
            ' three existing rows, they receive 1, 2 and 3 in an order the server chooses, and
            ' later inserts continue from 4.
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            retorno = db.ExecuteNonQuery(dbCommand) <> 0
            dbCommand.Dispose()

            'volvemos a agregar la primary key, pero como una constraint:
            sql = "ALTER TABLE compras_orden_detalle ADD CONSTRAINT PKCOMPRAS_ORDEN_DETALLE1234RTY8B461E8 PRIMARY KEY (IDORDEN  ASC,CODIGO_PRODUCTO ASC,SECUENCIA ASC,IDALMACEN ASC)"
            ' The rebuilt key is IDORDEN, CODIGO_PRODUCTO, SECUENCIA, IDALMACEN. Because SECUENCIA
            ' differs on every row, two lines for order 10, product 'A' and warehouse 1 can
            ' coexist, for example with SECUENCIA 5 and 6.
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            retorno = db.ExecuteNonQuery(dbCommand) <> 0

        Catch ex As Exception
            ' Steps that already ran stay applied when a later one throws, because each runs as a
            ' separate command and no transaction spans them.
            Throw New Exception(ex.Message)
        End Try

        Return retorno

    End Function

    ''' <summary>
    ''' decimal(12,8) keeps 8 digits after the point and 4 before it, so the largest storable value
    ''' is 9999.99999999. A tolerance of 0.05 is stored as 0.05000000.
    ''' </summary>
    Public Shared Function Campo_add_tolerancia_ingreso_productos() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("tolerancia_ingreso", "productos")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add tolerancia_ingreso decimal(12,8)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' char(2) pads shorter values with spaces, so 'A' is stored as 'A ' and comes back to .NET
    ''' code with the trailing space.
    ''' </summary>
    Public Shared Function Campo_add_codigo_estado_puntos_cabecera() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("codigo_estado", "puntos_cabecera")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table  puntos_cabecera add codigo_estado char(2)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Adds flag_secuencia to aprobacion_cabecera. Like the other flag columns here, it is a
    ''' char(1) with no default.
    ''' </summary>
    Public Shared Function Campo_add_flag_secuencia_aprobacion_cabecera() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_secuencia", "aprobacion_cabecera")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table  aprobacion_cabecera add flag_secuencia char(1)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' idalmacen and idsucursal are added to tmp_detalle_documento by two separate functions. Each
    ''' has its own existence check, so either one can run without the other.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_tmp_detalle_documento() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idalmacen", "tmp_detalle_documento")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table  tmp_detalle_documento add idalmacen integer"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_idsucursal_tmp_detalle_documento() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idsucursal", "tmp_detalle_documento")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table  tmp_detalle_documento add idsucursal integer"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idempresa to cambio_dinero_caja as a plain integer. Rows already in the table get NULL.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_cambio_dinero_caja() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idempresa", "cambio_dinero_caja")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table  cambio_dinero_caja add idempresa integer"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Changes area_trabajo in compras_orden_cabecera to int on every call. The ALTER throws, and
    ''' is rethrown below, if any current value cannot be converted to an integer, such as 'AB'.
    ''' </summary>
    Public Shared Function Campo_modify_area_trabajo_compras_orden_cabecera() As Boolean

        Dim sql As String = "alter table compras_orden_cabecera alter column area_trabajo int"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' area_trabajo_equivalencia is a char(2) on m_area_trabajo. Nothing in the SQL links it to the
    ''' int area_trabajo column changed just above.
    ''' </summary>
    Public Shared Function Campo_add_area_trabajo_equivalencia_m_area_trabajo() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("area_trabajo_equivalencia", "m_area_trabajo")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_area_trabajo add area_trabajo_equivalencia char(2)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_disponible to m_area_trabajo. It is checked separately from
    ''' area_trabajo_equivalencia, so the two may be added on different runs.
    ''' </summary>
    Public Shared Function Campo_add_flag_disponible_m_area_trabajo() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_disponible", "m_area_trabajo")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_area_trabajo add flag_disponible char(1)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_dscto_primera_compra to TARJETA_TIPO as a char(1) with no default.
    ''' </summary>
    Public Shared Function Campo_add_flag_dscto_primera_compra_TARJETA_TIPO() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_dscto_primera_compra", "TARJETA_TIPO")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table TARJETA_TIPO add flag_dscto_primera_compra char(1)"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates the SMTP settings table keyed by the identity column idsmpt. Rows are numbered 1, 2,
    ''' 3 and so on as they are inserted, and the key never has to be supplied. Every other column,
    ''' including the fecha_ejecucion datetime, allows NULL.
    ''' </summary>
    Public Shared Function Tabla_Add_ALERTAS_SMTP() As Boolean

        If (Existe_Tabla("ALERTAS_SMTP")) > 0 Then
            Return True
        End If

        ' puerto is text of up to five characters, enough for any TCP port up to 65535. email_test
        ' holds at most 30 characters.
        Dim sql As String = "CREATE TABLE [dbo].[ALERTAS_SMTP]( " & _
        "	[idsmpt] [int] IDENTITY(1,1) NOT NULL, " & _
        "	[servidor_saliente] [varchar](80) NULL, " & _
        "	[puerto] [varchar](5) NULL, " & _
        "	[usuario] [varchar](80) NULL, " & _
        "	[clave] [varchar](30) NULL, " & _
        "	[flag_autenticacionSSL] [char](1) NULL, " & _
        "	[email_test] [varchar](30) NULL, " & _
        "	[fecha_ejecucion] [datetime] NULL, " & _
        "	[suceso] [varchar](300) NULL, " & _
        "	[flag_ejecutado] [char](1) NULL, " & _
        " CONSTRAINT [PK_ALERTAS_SMTP] PRIMARY KEY CLUSTERED " & _
        "( " & _
        "	[idsmpt] ASC " & _
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
        ") ON [PRIMARY] "


        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' idcalificacion is added to m_personas as int, with no foreign key declared.
    ''' </summary>
    Public Shared Function Campo_add_idcalificacion_m_personas() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idcalificacion", "m_personas")) > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_personas add idcalificacion int"

        Dim dbCommand As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds a char(1) flag to inventarios_parametros. The three flag columns and
    ''' filtro_partidas_inventarios on this table each have their own function and their own check.
    ''' </summary>
    Public Shared Function Campo_add_flag_filtro_proyecto_entrada_oc_inventarios_parametros() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_filtro_proyecto_entrada_oc", "inventarios_parametros")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table inventarios_parametros add flag_filtro_proyecto_entrada_oc char(1)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' varchar(800) holds at most 800 characters. Under the default ANSI_WARNINGS setting, an
    ''' INSERT or UPDATE with a longer value fails instead of being truncated.
    ''' </summary>
    Public Shared Function Campo_add_filtro_partidas_inventarios_inventarios_parametros() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("filtro_partidas_inventarios", "inventarios_parametros")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table inventarios_parametros add filtro_partidas_inventarios varchar(800)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_doc_referencia_entrada_oc as a char(1) that starts as NULL on existing rows.
    ''' </summary>
    Public Shared Function Campo_add_flag_doc_referencia_entrada_oc_inventarios_parametros() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_doc_referencia_entrada_oc", "inventarios_parametros")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table inventarios_parametros add flag_doc_referencia_entrada_oc char(1)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_items_con_stock as a char(1) that starts as NULL on existing rows.
    ''' </summary>
    Public Shared Function Campo_add_flag_items_con_stock_inventarios_parametros() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_items_con_stock", "inventarios_parametros")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table inventarios_parametros add flag_items_con_stock char(1)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_frecuencia to m_personas. It is the third column this file can add to that table,
    ''' after cumpleanio and idcalificacion.
    ''' </summary>
    Public shared Function Campo_add_flag_frecuencia_m_personas() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("flag_frecuencia", "m_personas")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table m_personas add flag_frecuencia char(1)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' idgestor and ruta_gestor are added to COMPRAS_PARAMETROS by separate functions, so either
    ''' may exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_idgestor_COMPRAS_PARAMETROS() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("idgestor", "COMPRAS_PARAMETROS")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table COMPRAS_PARAMETROS add idgestor integer"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' ruta_gestor allows up to 300 characters and starts as NULL on rows already in
    ''' COMPRAS_PARAMETROS.
    ''' </summary>
    Public Shared Function Campo_add_ruta_gestor_COMPRAS_PARAMETROS() As Boolean

        'Verificamos Si existe el campo que queremos crear:
        If (Existe_Campo("ruta_gestor", "COMPRAS_PARAMETROS")) > 0 Then
            Return True
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Dim sql As String = "alter table COMPRAS_PARAMETROS add ruta_gestor varchar(300)"
        dbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return IIf(db.ExecuteNonQuery(dbCommand) = Nothing, False, True)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
