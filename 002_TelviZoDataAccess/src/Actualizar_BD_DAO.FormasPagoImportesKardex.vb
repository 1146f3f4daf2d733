' Brings an existing SQL Server schema up to date one change at a time. Each public shared
' function first asks Existe_Campo or Existe_Tabla whether its column or table already exists, and
' returns True at once if it does. Otherwise it runs one ALTER TABLE or CREATE TABLE text command
' through an Enterprise Library SqlDatabase built from General.Conexion. Because of that check,
' every function can be called again on each start without touching a database that is already
' upgraded. The functions share only the connection string, so their order matters only where one
' object depends on another, as ALMACENES_TOPES does on ALMACENES and PRODUCTOS.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Utilitarios
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds a nullable decimal(12,2) importe_subtotal column to detalle_kardex. The Boolean result
    ''' is ExecuteNonQuery's Integer converted implicitly: any nonzero value, including the -1 that
    ''' SQL Server reports for DDL statements, becomes True, and only 0 becomes False. The same
    ''' conversion applies to every function below.
    ''' </summary>
    Public Shared Function Campo_add_importe_subtotal_detalle_kardex() As Boolean
        ' Existe_Campo takes the column name first and the table name second. A count above zero
        ' means the column is already present, so no SQL runs and the method reports success.
        If Existe_Campo("importe_subtotal", "detalle_kardex") > 0 Then
            Return True
        End If

        ' decimal(12,2) keeps 10 integer digits and 2 decimals, so the largest storable amount is
        ' 9999999999.99. A value such as 10.125 is rounded to two decimals when SQL Server stores
        ' it.
        Dim strSQL As String = "alter table detalle_kardex " & _
                "add importe_subtotal decimal(12,2) "
        ' A new SqlDatabase is built from the shared connection string on every call.
        ' GetSqlStringCommand sends the text as an ad hoc batch, not as a stored procedure name.
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is measured in seconds, so 100000000 is roughly 1157 days. An ALTER
            ' on a large or locked detalle_kardex therefore keeps waiting instead of timing out.
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            ' Callers get a plain Exception with only the original message text. The original
            ' exception is not attached as InnerException, so its type, SQL error number and stack
            ' are not available above this point.
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Same check-then-alter sequence as the subtotal column, here for the tax amount. The column
    ''' is added with no default, so rows already in detalle_kardex read NULL in it until some other
    ''' code writes a value.
    ''' </summary>
    Public Shared Function Campo_add_importe_impuesto_detalle_kardex() As Boolean
        If Existe_Campo("importe_impuesto", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table detalle_kardex " & _
                "add importe_impuesto decimal(12,2) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Third amount column on detalle_kardex, with the same precision as importe_subtotal and
    ''' importe_impuesto. The statement only creates the column and puts no rule between the three
    ''' amounts.
    ''' </summary>
    Public Shared Function Campo_add_importe_total_detalle_kardex() As Boolean
        If Existe_Campo("importe_total", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table detalle_kardex " & _
                "add importe_total decimal(12,2) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' char(1) stores exactly one character per row. Existing rows get NULL, so code reading the
    ''' flag has to handle NULL as well as the values it writes.
    ''' </summary>
    Public Shared Function Campo_add_flag_inafecto_detalle_kardex() As Boolean
        If Existe_Campo("flag_inafecto", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table detalle_kardex " & _
                "add flag_inafecto char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates SYS_PARAMETROS_COMERCIAL only when Existe_Tabla finds no table of that name; an
    ''' existing table is left exactly as it is, even if its columns differ from this definition.
    ''' </summary>
    Public Shared Function Tabla_Add_SYS_PARAMETROS_COMERCIAL() As Boolean
        If Existe_Tabla("SYS_PARAMETROS_COMERCIAL") > 0 Then
            Return True
        End If

        ' The clustered primary key on IDEMPRESA allows one parameter row per company, and a
        ' second insert for the same IDEMPRESA fails. Three NOT NULL columns use the user-defined
        ' type dbo.FLAG, so the CREATE fails if that type is not already in the database. Every
        ' insert must also supply those three values. The vbTab characters only lay out the text
        ' and do not change the statement.
        Dim strSQL As String = "CREATE TABLE  SYS_PARAMETROS_COMERCIAL( " & _
                 vbTab & "[IDEMPRESA] [int] NOT NULL, " & _
                 vbTab & "[REDONDEA_IGV] [dbo].[FLAG] NOT NULL, " & _
                 vbTab & "[FLAG_VENTA_SIN_STOCK] [char](1) NULL, " & _
                 vbTab & "[FLAG_ASIENTO_AUTO_VENTAS] [dbo].[FLAG] NOT NULL, " & _
                 vbTab & "[FLAG_ASIENTO_AUTO_CXC] [dbo].[FLAG] NOT NULL, " & _
                 vbTab & "[flag_tiene_pos] [char](1) NULL, " & _
                 vbTab & "[flag_tiene_ticket] [char](1) NULL, " & _
                 vbTab & "[flag_numerador_caja] [char](1) NULL, " & _
                 " CONSTRAINT [XPKSYS_PARAMETROS_COMERCIAL] PRIMARY KEY CLUSTERED  " & _
                 "( " & _
                 vbTab & "[IDEMPRESA] ASC " & _
                 ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                 ") ON [PRIMARY] "
        ' This runs the CREATE TABLE through the same connection, timeout and error path as the
        ' column functions.
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds flag_consignacion to cabecera_documento as a nullable one-character flag, following the
    ''' same pattern as the detalle_kardex flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_consignacion_cabecera_documento() As Boolean
        If Existe_Campo("flag_consignacion", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table cabecera_documento " & _
                "add flag_consignacion char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Existe_Tabla is checked only for ALMACENES_TOPES itself. The key and the two foreign keys
    ''' below are never checked on their own.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_TOPES() As Boolean
        If Existe_Tabla("ALMACENES_TOPES") > 0 Then
            Return True
        End If

        ' One command sends four statements: CREATE TABLE, then a composite primary key on
        ' (IDALMACEN, CODIGO_PRODUCTO), then two foreign keys. With this key, warehouse 3 and
        ' product 'A1' can have only one min/max row. With ON DELETE NO ACTION, deleting a
        ' warehouse or product that still has a row here is refused. ALMACENES and PRODUCTOS must
        ' already exist, with matching key columns.
        Dim strSQL As String = "CREATE TABLE ALMACENES_TOPES ( " & _
                 "     IDALMACEN             integer  NOT NULL , " & _
                 "     TOPE_MINIMO           decimal(18,8)  NULL , " & _
                 "     TOPE_MAXIMO           decimal(18,8)  NULL , " & _
                 "     CODIGO_PRODUCTO       varchar(20)  NOT NULL " & _
                 ") " & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  XPKALMACENES_TOPES PRIMARY KEY   CLUSTERED  " & _
                 "(IDALMACEN  ASC,CODIGO_PRODUCTO  ASC)" & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  R_664 FOREIGN KEY (IDALMACEN) REFERENCES  " & _
                 "ALMACENES(IDALMACEN) " & _
                 "         ON DELETE NO ACTION " & _
                 "         ON UPDATE NO ACTION " & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  R_665 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  " & _
                 "PRODUCTOS(CODIGO_PRODUCTO) " & _
                 "         ON DELETE NO ACTION " & _
                 "         ON UPDATE NO ACTION "
        ' The four statements are not wrapped in a transaction. If CREATE TABLE succeeds and a
        ' later ALTER fails, the table stays in place. The next call then finds it through
        ' Existe_Tabla and returns True without adding the missing constraints.
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' mes_gasto is a plain nullable int. Nothing here limits it to a month range, so any int value
    ''' is accepted by the column.
    ''' </summary>
    Public Shared Function Campo_add_mes_gasto_compras_orden_cabecera() As Boolean
        If Existe_Campo("mes_gasto", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_orden_cabecera " & _
                "add mes_gasto int "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' cuenta on compras_orden_detalle is varchar(20). With SQL Server's default settings, longer
    ''' strings are rejected with a truncation error on insert or update, not silently cut.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compras_orden_detalle() As Boolean
        If Existe_Campo("cuenta", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_orden_detalle " & _
                "add cuenta varchar(20) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' First of several independent flag columns added to m_formapago. Each function handles one
    ''' column only, so a caller that needs all the flags must call every one of them.
    ''' </summary>
    Public Shared Function Campo_add_flag_efectivo_m_formapago() As Boolean
        If Existe_Campo("flag_efectivo", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_efectivo char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' The code checks and adds the column tecla_atajo. Being char(10), it is padded with trailing
    ''' spaces: 'F5' comes back as 'F5' followed by 8 spaces. SQL Server comparisons ignore trailing
    ''' spaces, but client code comparing the read string must trim it.
    ''' </summary>
    Public Shared Function Campo_add_tecla_tajo_m_formapago() As Boolean
        If Existe_Campo("tecla_atajo", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add tecla_atajo char(10) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds the flag_notacredito flag to m_formapago, with NULL in every existing row.
    ''' </summary>
    Public Shared Function Campo_add_flag_notacredito_m_formapago() As Boolean
        If Existe_Campo("flag_notacredito", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_notacredito char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds flag_pagocredito to m_formapago. Like the other flags, it has no CHECK constraint, so
    ''' any single character can be stored.
    ''' </summary>
    Public Shared Function Campo_add_flag_pagocredito_m_formapago() As Boolean
        If Existe_Campo("flag_pagocredito", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_pagocredito char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds flag_canje to m_formapago using the same existence check and single ALTER.
    ''' </summary>
    Public Shared Function Campo_add_flag_canje_m_formapago() As Boolean
        If Existe_Campo("flag_canje", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_canje char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds the debit-card flag, which sits beside flag_tarjeta_credito. These are two separate
    ''' columns, not one column with several values.
    ''' </summary>
    Public Shared Function Campo_add_flag_tarjeta_debito_m_formapago() As Boolean
        If Existe_Campo("flag_tarjeta_debito", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_tarjeta_debito char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds the credit-card flag, the counterpart of flag_tarjeta_debito. Both start as NULL on
    ''' existing payment forms.
    ''' </summary>
    Public Shared Function Campo_add_flag_tarjeta_credito_m_formapago() As Boolean
        If Existe_Campo("flag_tarjeta_credito", "m_formapago") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_formapago " & _
                "add flag_tarjeta_credito char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' idguia is added as a plain int with no foreign key. The database does not check that a
    ''' stored value refers to an existing row anywhere.
    ''' </summary>
    Public Shared Function Campo_add_idguia_detalle_kardex() As Boolean
        If Existe_Campo("idguia", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table detalle_kardex " & _
                "add idguia int "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds flag_ppto to compras_orden_cabecera. It sits alongside mes_gasto and
    ''' usuario_aprobador_ppto, which are added by their own calls.
    ''' </summary>
    Public Shared Function Campo_add_flag_ppto_compras_orden_cabecera() As Boolean
        If Existe_Campo("flag_ppto", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_orden_cabecera " & _
                "add flag_ppto char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' The method name says orden_cabecera, but the check and the ALTER both target
    ''' compras_orden_cabecera. The new column holds a user name of up to 30 characters.
    ''' </summary>
    Public Shared Function Campo_add_usuario_aprobador_ppto_orden_cabecera() As Boolean
        If Existe_Campo("usuario_aprobador_ppto", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_orden_cabecera " & _
                "add usuario_aprobador_ppto varchar(30) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds flag_venta_guia to comercial_parametros, which is a different table from the
    ''' SYS_PARAMETROS_COMERCIAL table created above.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_guia_comercial_parametros() As Boolean
        If Existe_Campo("flag_venta_guia", "comercial_parametros") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table comercial_parametros " & _
                "add flag_venta_guia char(1) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Here cuenta is varchar(30), while compras_orden_detalle.cuenta is varchar(20). A
    ''' 25-character account would fit on a request detail but not when written to an order detail.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compras_solicitud_detalle() As Boolean
        If Existe_Campo("cuenta", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_solicitud_detalle " & _
                "add cuenta varchar(30) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' constancia_inscripcion is added to m_transportistas as varchar(35), nullable, with no
    ''' uniqueness rule.
    ''' </summary>
    Public Shared Function Campo_add_constancia_inscripcion_m_transportistas() As Boolean
        If Existe_Campo("constancia_inscripcion", "m_transportistas") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table m_transportistas " & _
                "add constancia_inscripcion varchar(35) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' glosa_detalle allows up to 250 characters per kardex detail line. The column is
    ''' variable-length, so short or NULL notes use little space.
    ''' </summary>
    Public Shared Function Campo_add_glosa_detalle_detalle_kardex() As Boolean
        If Existe_Campo("glosa_detalle", "detalle_kardex") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table detalle_kardex " & _
                "add glosa_detalle varchar(250) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' First of three calls that add the same varchar(30) usuario_comprador column to
    ''' familia_categorias, familia_lineas and familia_sublineas. Each call checks only its own
    ''' table, so the three can end up in different states.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_categorias() As Boolean
        If Existe_Campo("usuario_comprador", "familia_categorias") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table familia_categorias " & _
                "add usuario_comprador varchar(30) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Same column as on familia_categorias, here on familia_lineas.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_lineas() As Boolean
        If Existe_Campo("usuario_comprador", "familia_lineas") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table familia_lineas " & _
                "add usuario_comprador varchar(30) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Same column again, on familia_sublineas. No foreign key or default links these values to the
    ''' other two tables.
    ''' </summary>
    Public Shared Function Campo_add_usuario_comprador_familia_sublineas() As Boolean
        If Existe_Campo("usuario_comprador", "familia_sublineas") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table familia_sublineas " & _
                "add usuario_comprador varchar(30) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' codigo_forpag is varchar(3), so payment-form codes longer than three characters cannot be
    ''' stored on compras_proforma_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_codigo_forpag_compras_proforma_cabecera() As Boolean
        If Existe_Campo("codigo_forpag", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim strSQL As String = "alter table compras_proforma_cabecera " & _
                "add codigo_forpag varchar(3) "
        Dim db = New SqlDatabase(General.Conexion)
        Dim dbc As System.Data.Common.DbCommand
        dbc = db.GetSqlStringCommand(strSQL)
        Try
            dbc.CommandTimeout = 100000000
            Dim result As Integer = db.ExecuteNonQuery(dbc)
            Return result
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

End Class
