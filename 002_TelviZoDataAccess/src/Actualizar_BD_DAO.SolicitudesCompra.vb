' Adds columns to existing tables for purchase requests, orders, proformas, people, kardex,
' products and warehouse movements, so an older database schema can be brought up to date. Each
' public function is a self-contained step. It asks Existe_Campo whether the column is already
' present and returns True at once if so. Otherwise it runs one ALTER TABLE ... ADD statement
' through an Enterprise Library SqlDatabase built from General.Conexion. The functions share only
' that connection string and none calls another, so they can run in any order, and a repeat run
' skips columns already added.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds the two-character codigo_moneda column to compras_solicitud_cabecera. Returns True when
    ''' the column already exists or the statement ran. Every Campo_Add function in this class has
    ''' this same shape and differs only in table, column and type.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_moneda_compras_solicitud_cabecera() As Boolean
        ' Existe_Campo takes the column first, then the table. Any result above zero means the
        ' column is already there, so the function reports success without touching the schema,
        ' and an upgrade can run again without re-adding it.
        If Existe_Campo("codigo_moneda", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add codigo_moneda varchar(2)"
        ' A fresh SqlDatabase is built from the General.Conexion connection string on each call.
        ' Every column addition therefore runs on its own and shares no transaction with the
        ' others, so a failure partway through a sequence of calls leaves the earlier columns in
        ' place.
        oSqlDatabase = New SqlDatabase(General.Conexion)
        ' This line is outside the Try, so an error while creating the command reaches the caller
        ' as its original exception type rather than being wrapped below.
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            ' CommandTimeout is in seconds. 100000000 seconds is roughly 1157 days, so in practice
            ' the client never cuts off a long-running ALTER on a large table.
            oDbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that Visual Basic converts to Boolean: zero
            ' becomes False and any other value becomes True. For a DDL statement such as ALTER
            ' TABLE, SqlClient reports -1, which converts to True.
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            ' Only the message text is carried over. Callers receive a plain Exception and cannot
            ' filter on SqlException or read its error number or inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' usuario_creacion is added as varchar(50). Under default SQL Server settings, a later insert
    ''' of a longer string fails with a truncation error instead of being stored.
    ''' </summary>
    Public Shared Function Campo_Add_usuario_creacion_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("usuario_creacion", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        ' The double space before varchar has no effect, because SQL Server ignores repeated
        ' whitespace between tokens.
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add usuario_creacion  varchar(50)"
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' usuario_aprobacion matches usuario_creacion in type and length, so the two user columns on
    ''' the request header can hold the same values.
    ''' </summary>
    Public Shared Function Campo_Add_usuario_aprobacion_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("usuario_aprobacion", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add usuario_aprobacion  varchar(50)"
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' numero_solicitud is a plain int with no IDENTITY or DEFAULT. This step only creates the
    ''' column and assigns no numbers to existing or new rows.
    ''' </summary>
    Public Shared Function Campo_Add_numero_solicitud_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("numero_solicitud", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add numero_solicitud int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' tipo_cambio uses decimal(12,3), which is twelve digits in total with three after the point.
    ''' The largest storable value is 999999999.999, and a rate such as 3.7256 is rounded to 3.726
    ''' when stored.
    ''' </summary>
    Public Shared Function Campo_Add_tipo_cambio_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("tipo_cambio", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add tipo_cambio decimal(12,3) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' titulo_uso allows up to 80 characters, the widest text column this class adds to the request
    ''' header.
    ''' </summary>
    Public Shared Function Campo_Add_titulo_uso_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("titulo_uso", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add titulo_uso varchar(80) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' area_trabajo is varchar(2), the same width as codigo_moneda, so it holds short codes rather
    ''' than descriptive text.
    ''' </summary>
    Public Shared Function Campo_Add_area_trabajo_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("area_trabajo", "compras_solicitud_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_cabecera add area_trabajo varchar(2) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' importe_total on the request detail uses decimal(18,4), which gives fourteen integer digits
    ''' and four decimals. For example, 12345678901234.5678 fits, but a fifth decimal place is
    ''' rounded away.
    ''' </summary>
    Public Shared Function Campo_Add_importe_total_compras_solicitud_detalle() As Boolean
        If Existe_Campo("importe_total", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add importe_total decimal(18,4) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' idalmacen on the request detail is an int. This statement declares no foreign key, so any
    ''' link to another table is not enforced here.
    ''' </summary>
    Public Shared Function Campo_Add_idalmacen_compras_solicitud_detalle() As Boolean
        If Existe_Campo("idalmacen", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add idalmacen int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' centro_costo holds up to 20 characters on each request detail line.
    ''' </summary>
    Public Shared Function Campo_Add_centro_costo_compras_solicitud_detalle() As Boolean
        If Existe_Campo("centro_costo", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add centro_costo varchar(20) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' fecha_entrega uses the SQL Server date type, which stores only the calendar day. A time part
    ''' sent from a .NET DateTime is not kept.
    ''' </summary>
    Public Shared Function Campo_Add_fecha_entrega_compras_solicitud_detalle() As Boolean
        If Existe_Campo("fecha_entrega", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add fecha_entrega date "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' codigo_estado is a two-character code on each detail line, the same width as the currency
    ''' and work-area codes on the header.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_estado_compras_solicitud_detalle() As Boolean
        If Existe_Campo("codigo_estado", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add codigo_estado varchar(2) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds to compras_orden_detalle the same idalmacen int column that the request-detail function
    ''' adds to compras_solicitud_detalle. The two steps are independent, and either can run first.
    ''' </summary>
    Public Shared Function Campo_Add_idalmacen_compras_orden_detalle() As Boolean
        If Existe_Campo("idalmacen", "compras_orden_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_orden_detalle add idalmacen int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' deadline uses datetime rather than date, so unlike fecha_entrega it keeps the time of day.
    ''' </summary>
    Public Shared Function Campo_Add_deadline_compras_proforma_cabecera() As Boolean
        If Existe_Campo("deadline", "compras_proforma_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_proforma_cabecera add deadline datetime "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' lugar_entrega is added to the proforma header as an int column with no default or
    ''' constraint.
    ''' </summary>
    Public Shared Function Campo_Add_lugar_entrega_compras_proforma_cabecera() As Boolean
        If Existe_Campo("lugar_entrega", "compras_proforma_cabecera") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_proforma_cabecera add lugar_entrega int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' codigo_forpag adds a three-character code to m_personas, the only change this class makes to
    ''' that table. The contact table m_personas_contacto is handled by its own function.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_forpag_m_personas() As Boolean
        If Existe_Campo("codigo_forpag", "m_personas") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table m_personas add codigo_forpag varchar(3) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_idsolidictud_compras_proforma_proveedor_detalle() As Boolean
        ' The column name passed to Existe_Campo must stay identical to the one in the ALTER
        ' statement. If they differ, the check never finds the column, and a second run fails with
        ' a duplicate-column error from SQL Server.
        If Existe_Campo("idsolicitud", "compras_proforma_proveedor_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_proforma_proveedor_detalle add idsolicitud int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' ciudad is stored as text of up to 80 characters on each row of m_personas_contacto.
    ''' </summary>
    Public Shared Function Campo_Add_ciudad_m_personas_contacto() As Boolean
        If Existe_Campo("ciudad", "m_personas_contacto") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table m_personas_contacto add ciudad varchar(80) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cantidad_atendida_solicitud uses the same decimal(18,4) type as importe_total, so quantities
    ''' keep four decimal places; for example, 2.5 is stored as 2.5000.
    ''' </summary>
    Public Shared Function Campo_Add_cantidad_atendida_solicitud_compras_solicitud_detalle() As Boolean
        If Existe_Campo("cantidad_atendida_solicitud", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add cantidad_atendida_solicitud decimal(18,4) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' cantidad_proforma uses the same decimal(18,4) type as cantidad_atendida_solicitud, so both
    ''' quantity columns on a detail line have identical precision and scale.
    ''' </summary>
    Public Shared Function Campo_Add_cantidad_proforma_compras_solicitud_detalle() As Boolean
        If Existe_Campo("cantidad_proforma", "compras_solicitud_detalle") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table compras_solicitud_detalle add cantidad_proforma decimal(18,4) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' idmaquinaria is the first of three int columns this class adds to cabecera_kardex. Each has
    ''' its own existence check, so adding one does not depend on the others.
    ''' </summary>
    Public Shared Function Campo_Add_idmaquinaria_cabecera_kardex() As Boolean
        If Existe_Campo("idmaquinaria", "cabecera_kardex") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table cabecera_kardex add idmaquinaria int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' iddistribucion is an int on cabecera_kardex, created independently of idmaquinaria and
    ''' idkardex_origen.
    ''' </summary>
    Public Shared Function Campo_Add_iddistribucion_cabecera_kardex() As Boolean
        If Existe_Campo("iddistribucion", "cabecera_kardex") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table cabecera_kardex add iddistribucion int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' codigo_referencia gives each product a 20-character code column, the same width as
    ''' codigo_botella and codigo_caja further down.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_referencia_productos() As Boolean
        If Existe_Campo("codigo_referencia", "productos") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table productos add codigo_referencia varchar(20) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' flag_planificacion is a fixed one-character column with no check constraint, so this step
    ''' does not limit which characters are stored as flag values.
    ''' </summary>
    Public Shared Function Campo_Add_flag_planificacion_productos() As Boolean
        If Existe_Campo("flag_planificacion", "productos") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table productos add flag_planificacion char(1) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The table name is written in upper case in both the Existe_Campo call and the ALTER
    ''' statement. Whether it matches a table created in a different case depends on the database
    ''' collation.
    ''' </summary>
    Public Shared Function Campo_Add_flag_permitir_compra_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_permitir_compra", "ALMACENES_MOVIMIENTOS") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table ALMACENES_MOVIMIENTOS add flag_permitir_compra char(1) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' idkardex_origen is an int on cabecera_kardex. This statement declares no constraint tying it
    ''' to another kardex row.
    ''' </summary>
    Public Shared Function Campo_Add_idkardex_origen_cabecera_kardex() As Boolean
        If Existe_Campo("idkardex_origen", "cabecera_kardex") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table cabecera_kardex add idkardex_origen int "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' codigo_botella and codigo_caja are added by separate functions. If a run stops between the
    ''' two calls, the products table can end up with one column and not the other.
    ''' </summary>
    Public Shared Function Campo_add_codigo_botella_productos() As Boolean
        If Existe_Campo("codigo_botella", "productos") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table productos add codigo_botella varchar(20) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' codigo_caja is a 20-character column on productos, checked for and added on its own.
    ''' </summary>
    Public Shared Function Campo_add_codigo_caja_productos() As Boolean
        If Existe_Campo("codigo_caja", "productos") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table productos add codigo_caja varchar(20) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' flag_retornable is the second char(1) flag this class adds to productos, after
    ''' flag_planificacion. As with that column, no DEFAULT is supplied, so this step writes no
    ''' value into existing product rows.
    ''' </summary>
    Public Shared Function Campo_add_flag_retornable_productos() As Boolean
        If Existe_Campo("flag_retornable", "productos") > 0 Then Return True
        Dim oDbCommand As DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim sql_consulta As String = "alter table productos add flag_retornable char(1) "
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oDbCommand = oSqlDatabase.GetSqlStringCommand(sql_consulta)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oSqlDatabase.ExecuteNonQuery(oDbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
