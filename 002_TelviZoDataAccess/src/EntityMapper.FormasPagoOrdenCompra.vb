' Brings an existing SQL Server database up to the column and table layout that code using tables
' such as compras_orden_cabecera, m_formapago and detalle_kardex relies on, one addition per
' function. Every function has the same shape: it probes with Existe_Campo or Existe_Tabla and
' returns True early on a positive result, and otherwise builds a DDL string, runs it through a
' new Enterprise Library SqlDatabase made from General.Conexion, and returns ExecuteNonQuery's
' result as a Boolean. The functions share no state beyond that connection string, and no
' transaction spans them. Each addition therefore commits on its own, and a failure partway
' through a run leaves the earlier additions in place. Once a probe reports the column or table,
' later calls issue no DDL, so the whole set can be run again on every start.
Partial Public Class EntityMapper

#Region "Schema Upgrade"

    ''' <summary>
    ''' Adds a varchar(20) cuenta column to compras_orden_detalle. The CREATE TABLE in
    ''' Tabla_Add_COMPRAS_ORDEN_DETALLE already declares the same column at the same width, so a
    ''' table created there passes the probe below. If the table itself is missing, SQL Server
    ''' rejects the ALTER and the error comes back through the Catch.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compras_orden_detalle() As Boolean

        ' A value above zero from Existe_Campo for this column and table pair ends the call with
        ' True before any connection is opened. This guard keeps a second run from trying to add
        ' the column twice.
        If Existe_Campo("cuenta", "compras_orden_detalle") > 0 Then
            Return True
        End If

        ' There is no DEFAULT clause, so rows already in the table end up with NULL in the new
        ' column.
        Dim sqlText As String = "alter table compras_orden_detalle add cuenta varchar(20) "

        ' A fresh SqlDatabase is built from the connection string on every call, and nothing is
        ' cached between these functions.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            ' CommandTimeout is counted in seconds, so 100000000 allows about 1157 days (100000000
            ' / 86400) before the client gives up waiting on the statement.
            Command.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer, which VB converts to Boolean: any nonzero value,
            ' including the -1 that SQL Server reports for DDL statements, becomes True, and only
            ' 0 would become False.
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text. The
            ' SqlException type, its error number and the original stack trace are not passed on.
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds the one-character flag_efectivo column to m_formapago. It is the first of six char(1)
    ''' flag columns that this function and the ones below add to that table, each with its own
    ''' probe and its own statement.
    ''' </summary>
    Public Shared Function Campo_add_flag_efectivo_m_formapago() As Boolean

        If Existe_Campo("flag_efectivo", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_efectivo char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the tecla_atajo column to m_formapago; the probe and the ALTER both use that column
    ''' name.
    ''' </summary>
    Public Shared Function Campo_add_tecla_tajo_m_formapago() As Boolean

        If Existe_Campo("tecla_atajo", "m_formapago") > 0 Then
            Return True
        End If

        ' char(10) pads shorter values with trailing spaces. For example, storing "F5" keeps "F5"
        ' followed by eight spaces, and a value read back into .NET carries those spaces unless it
        ' is trimmed.
        Dim sqlText As String = "alter table m_formapago add tecla_atajo char(10) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_notacredito column to m_formapago under the same probe-then-alter
    ''' pattern.
    ''' </summary>
    Public Shared Function Campo_add_flag_notacredito_m_formapago() As Boolean

        If Existe_Campo("flag_notacredito", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_notacredito char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_pagocredito column to m_formapago. It is independent of the other flag
    ''' additions, so the order of the calls does not matter.
    ''' </summary>
    Public Shared Function Campo_add_flag_pagocredito_m_formapago() As Boolean

        If Existe_Campo("flag_pagocredito", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_pagocredito char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_canje column to m_formapago.
    ''' </summary>
    Public Shared Function Campo_add_flag_canje_m_formapago() As Boolean

        If Existe_Campo("flag_canje", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_canje char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_tarjeta_debito column to m_formapago. Its credit-card counterpart
    ''' comes next and is probed separately, so one of the pair can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_flag_tarjeta_debito_m_formapago() As Boolean

        If Existe_Campo("flag_tarjeta_debito", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_tarjeta_debito char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_tarjeta_credito column to m_formapago, the last of the six flag
    ''' columns on that table.
    ''' </summary>
    Public Shared Function Campo_add_flag_tarjeta_credito_m_formapago() As Boolean

        If Existe_Campo("flag_tarjeta_credito", "m_formapago") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_formapago add flag_tarjeta_credito char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds idguia to detalle_kardex as an int, which holds whole numbers from -2147483648 to
    ''' 2147483647.
    ''' </summary>
    Public Shared Function Campo_add_idguia_detalle_kardex() As Boolean

        If Existe_Campo("idguia", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table detalle_kardex add idguia int "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_ppto column to compras_orden_cabecera. This function, the next one and
    ''' four later ones (titulo_uso, flag_aprobado, usuario_aprobacion, area_trabajo) each add one
    ''' column to that header table in their own statement.
    ''' </summary>
    Public Shared Function Campo_add_flag_ppto_compras_orden_cabecera() As Boolean

        If Existe_Campo("flag_ppto", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_orden_cabecera add flag_ppto char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds usuario_aprobador_ppto as varchar(30) to compras_orden_cabecera; the function name
    ''' omits the compras_ prefix, but the probe and the ALTER both target compras_orden_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_usuario_aprobador_ppto_orden_cabecera() As Boolean

        If Existe_Campo("usuario_aprobador_ppto", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_orden_cabecera add usuario_aprobador_ppto varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds the char(1) flag_venta_guia column to comercial_parametros.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_guia_comercial_parametros() As Boolean

        If Existe_Campo("flag_venta_guia", "comercial_parametros") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table comercial_parametros add flag_venta_guia char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Here cuenta is varchar(30), wider than the varchar(20) cuenta on compras_orden_detalle. A
    ''' 25-character value fits in this column but would not fit in that one.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compras_solicitud_detalle() As Boolean

        If Existe_Campo("cuenta", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_solicitud_detalle add cuenta varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds constancia_inscripcion to m_transportistas as varchar(35). varchar stores only the
    ''' characters given, so 35 is an upper limit and not a fixed size.
    ''' </summary>
    Public Shared Function Campo_add_constancia_inscripcion_m_transportistas() As Boolean

        If Existe_Campo("constancia_inscripcion", "m_transportistas") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table m_transportistas add constancia_inscripcion varchar(35) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds glosa_detalle to detalle_kardex as varchar(250), the widest column added by the ALTER
    ''' statements in this region.
    ''' </summary>
    Public Shared Function Campo_add_glosa_detalle_detalle_kardex() As Boolean

        If Existe_Campo("glosa_detalle", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table detalle_kardex add glosa_detalle varchar(250) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the varchar(30) usuario_comprador column to familia_categorias. The two functions that
    ''' follow add the same column to familia_lineas and familia_sublineas. Each has its own probe,
    ''' so the three tables can differ after a partial run.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_categorias() As Boolean

        If Existe_Campo("usuario_comprador", "familia_categorias") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table familia_categorias add usuario_comprador varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the same usuario_comprador varchar(30) column to familia_lineas.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_lineas() As Boolean

        If Existe_Campo("usuario_comprador", "familia_lineas") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table familia_lineas add usuario_comprador varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the same usuario_comprador varchar(30) column to familia_sublineas.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_sublineas() As Boolean

        If Existe_Campo("usuario_comprador", "familia_sublineas") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table familia_sublineas add usuario_comprador varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds codigo_forpag to compras_proforma_cabecera as varchar(3), so it holds at most three
    ''' characters, for example "001".
    ''' </summary>
    Public Shared Function Campo_add_codigo_forpag_compras_proforma_cabecera() As Boolean

        If Existe_Campo("codigo_forpag", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_proforma_cabecera add codigo_forpag varchar(3) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds tiempo_entrega to compras_proforma_cabecera as varchar(100), a free-text field rather
    ''' than a date or number.
    ''' </summary>
    Public Shared Function Campo_add_tiempo_entrega_compras_proforma_cabecera() As Boolean

        If Existe_Campo("tiempo_entrega", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_proforma_cabecera add tiempo_entrega varchar(100) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the whole COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO table with its primary key in a
    ''' single statement. The guard here probes the table name through Existe_Tabla rather than a
    ''' column.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO() As Boolean

        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO") > 0 Then
            Return True
        End If

        ' The vbTab separators are whitespace to SQL Server, so the pieces parse as one CREATE
        ' TABLE. secuencia is IDENTITY(1,1): it starts at 1 and rises by 1 for each row in the
        ' whole table, not per solicitud, so the first three inserts get 1, 2 and 3 whatever their
        ' idsolicitud. porcentaje decimal(8,2) tops out at 999999.99. cantidad and importe keep
        ' four decimals, so 12.34567 is stored as 12.3457. The clustered key orders rows by
        ' idsolicitud, idalmacen, secuencia and codigo_producto. With IGNORE_DUP_KEY OFF, an
        ' insert that repeats a key raises an error.
        Dim sqlText As String = "CREATE TABLE [dbo].[COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO]( " & vbTab &
            "[idsolicitud] [int] NOT NULL," & vbTab &
            "[idalmacen] [int] NOT NULL," & vbTab &
            "[secuencia] [int] IDENTITY(1,1) NOT NULL," & vbTab &
            "[codigo_producto] [varchar](20) NOT NULL," & vbTab &
            "[centro_costo] [varchar](10) NULL," & vbTab &
            "[porcentaje] [decimal](8, 2) NULL," & vbTab &
            "[cantidad] [decimal](18, 4) NULL," & vbTab &
            "[importe] [decimal](18, 4) NULL," & vbTab &
            "[idempresa] [int] NULL, CONSTRAINT [PK_COMPRAS_SOLICITUD_DETALLE_CENTOCOSTO] PRIMARY KEY CLUSTERED ( " & vbTab &
            "[idsolicitud] ASC," & vbTab &
            "[idalmacen] ASC," & vbTab &
            "[secuencia] ASC," & vbTab &
            "[codigo_producto] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds titulo_uso to compras_orden_cabecera as varchar(30).
    ''' </summary>
    Public Shared Function Campo_add_titulo_uso_compras_orden_cabecera() As Boolean

        If Existe_Campo("titulo_uso", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_orden_cabecera add titulo_uso varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the char(1) flag_aprobado column to compras_orden_cabecera. This is separate from
    ''' usuario_aprobacion below, so either can be present without the other.
    ''' </summary>
    Public Shared Function Campo_add_flag_aprobado_compras_orden_cabecera() As Boolean

        If Existe_Campo("flag_aprobado", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_orden_cabecera add flag_aprobado char(1) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_ORDEN_DETALLE in full when the table probe finds nothing. The definition
    ''' already includes the varchar(20) cuenta column that Campo_add_cuenta_compras_orden_detalle
    ''' adds to older copies of the table.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE() As Boolean

        If Existe_Tabla("COMPRAS_ORDEN_DETALLE") > 0 Then
            Return True
        End If

        ' PORC_DESCUENTO and CODIGO_UNIMED use the alias types dbo.PORCENTAJE and dbo.CODIGO2, so
        ' the statement fails unless those types already exist in the database. The primary key is
        ' nonclustered over IDORDEN, CODIGO_PRODUCTO, IDALMACEN and IDSOLICITUD, and IDSOLICITUD
        ' is NOT NULL, so every row needs a solicitud id. PRECIO_UNITARIO keeps eight decimals but
        ' PRECIO_TOTAL keeps two, so a total of 3.70370367 is stored as 3.70. TEXTIMAGE_ON places
        ' the OBS text data on the PRIMARY filegroup.
        Dim sqlText As String = "CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE]( " & vbTab &
            "[IDORDEN] [int] NOT NULL, " & vbTab &
            "[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & vbTab &
            "[IDALMACEN] [int] NOT NULL, " & vbTab &
            "[DESCRIPCION_ARTICULO] [varchar](200) NULL, " & vbTab &
            "[MARCA] [varchar](50) NULL, " & vbTab &
            "[FLAG_INAFECTO] [char](1) NULL, " & vbTab &
            "[CANTIDAD] [decimal](18, 4) NULL, " & vbTab &
            "[PRECIO_UNITARIO] [decimal](18, 8) NULL, " & vbTab &
            "[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " & vbTab &
            "[PRECIO_TOTAL] [decimal](18, 2) NULL, " & vbTab &
            "[CANTIDAD_ATENDIDA] [decimal](18, 4) NULL, " & vbTab &
            "[IMPORTE_AJUSTE] [decimal](18, 4) NULL, " & vbTab &
            "[OBS] [text] NULL, " & vbTab &
            "[CODIGO_UNIMED] [dbo].[CODIGO2] NULL, " & vbTab &
            "[CODIGO_ESTADO] [char](2) NULL, " & vbTab &
            "[IDPROFORMA] [int] NULL, " & vbTab &
            "[IDSOLICITUD] [int] NOT NULL, " & vbTab &
            "[CODIGO_PRESENTACION] [int] NULL, " & vbTab &
            "[CANTIDAD_ATENDIDA_SOLICITUD] [decimal](18, 4) NULL, " & vbTab &
            "[CANTIDAD_ATENDIDA_PROFORMA] [decimal](18, 4) NULL, " & vbTab &
            "[fecha_entrega] [datetime] NULL, " & vbTab &
            "[centro_costo] [varchar](100) NULL, " & vbTab &
            "[partida] [varchar](30) NULL, " & vbTab &
            "[flag_complementarios] [char](1) NULL, " & vbTab &
            "[cuenta] [varchar](20) NULL,  CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE] PRIMARY KEY NONCLUSTERED  ( " & vbTab &
            "[IDORDEN] ASC, " & vbTab &
            "[CODIGO_PRODUCTO] ASC, " & vbTab &
            "[IDALMACEN] ASC, " & vbTab &
            "[IDSOLICITUD] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds usuario_aprobacion to compras_orden_cabecera as varchar(30), the same width used for
    ''' usuario_aprobador_ppto.
    ''' </summary>
    Public Shared Function Campo_add_usuario_aprobacion_compras_orden_cabecera() As Boolean

        If Existe_Campo("usuario_aprobacion", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sqlText As String = "alter table compras_orden_cabecera add usuario_aprobacion varchar(30) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds area_trabajo to compras_orden_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_area_trabajo_compras_orden_cabecera() As Boolean

        If Existe_Campo("area_trabajo", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        ' varchar(2) allows at most two characters, for example "01". A longer code would need
        ' this width changed both here and in any table already upgraded.
        Dim sqlText As String = "alter table compras_orden_cabecera add area_trabajo varchar(2) "

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Command As Common.DbCommand
        Command = db.GetSqlStringCommand(sqlText)

        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Command)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
