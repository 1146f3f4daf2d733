' Idempotent schema upgrades for the purchasing, inventory, product and contact tables: each
' shared function adds one column to one table, but only when that column is missing. Every
' function follows the same path. It asks Existe_Campo whether the column is present and returns
' True at once if so. Otherwise it builds a fixed ALTER TABLE statement, runs it through a new
' Enterprise Library SqlDatabase opened on General.Conexion, and converts the ExecuteNonQuery
' result to Boolean. The functions share no state and do not depend on each other, so they can run
' in any order and be repeated on every start-up.
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds titulo_uso as varchar(80) to compras_solicitud_cabecera, so values longer than 80
    ''' characters will not fit. The other functions in this class repeat this exact pattern. When
    ''' changing one, keep the column and table names in the Existe_Campo call identical to those in
    ''' the ALTER text, or the check will miss and the ALTER will fail against an existing column.
    ''' </summary>
    Public Shared Function Campo_Add_titulo_uso_compras_solicitud_cabecera() As Boolean

        ' A positive result from Existe_Campo means the column already exists. Returning True here
        ' is what lets the function run repeatedly without SQL Server rejecting a duplicate
        ' column.
        If Existe_Campo("titulo_uso", "compras_solicitud_cabecera") > 0 Then
            Return True
        End If

        ' The column is added as nullable with no default, so every existing row gets NULL in it.
        ' Readers of this column must therefore handle NULL.
        Dim sql As String = "alter table compras_solicitud_cabecera add titulo_uso varchar(80) "
        Dim cmd As System.Data.Common.DbCommand
        ' A fresh SqlDatabase is built from General.Conexion on every call, so each function runs
        ' on whatever connection string that holds at the time of the call.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is measured in seconds. 100000000 seconds is about 1157 days, so an
            ' ALTER on a large or locked table is in effect never cut off by the client and can
            ' block the caller for as long as the server takes.
            cmd.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer, which is implicitly converted to Boolean. Any
            ' nonzero value becomes True and only 0 becomes False. SqlClient reports -1 for
            ' statements other than INSERT, UPDATE and DELETE, so a successful ALTER normally
            ' yields True.
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            ' The original exception is replaced by a plain Exception that carries only its
            ' message. Callers cannot catch SqlException here or read its error number, and the
            ' original stack trace is not kept.
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds area_trabajo as varchar(2) to compras_solicitud_cabecera. The column holds at most two
    ''' characters per value, such as a short code.
    ''' </summary>
    Public Shared Function Campo_Add_area_trabajo_compras_solicitud_cabecera() As Boolean

        If Existe_Campo("area_trabajo", "compras_solicitud_cabecera") > 0 Then
            Return True
        End If

        ' Uses the same nullable, no-default ALTER pattern as the first function, so existing
        ' request headers get NULL in area_trabajo.
        Dim sql As String = "alter table compras_solicitud_cabecera add area_trabajo varchar(2) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds importe_total as decimal(18,4) to compras_solicitud_detalle. That allows 14 integer
    ''' digits and 4 decimals, so a value such as 1234.56789 is stored as 1234.5679.
    ''' </summary>
    Public Shared Function Campo_Add_importe_total_compras_solicitud_detalle() As Boolean

        If Existe_Campo("importe_total", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add importe_total decimal(18,4) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idalmacen as a nullable int to compras_solicitud_detalle. Existing detail rows start
    ''' with no warehouse value.
    ''' </summary>
    Public Shared Function Campo_Add_idalmacen_compras_solicitud_detalle() As Boolean

        If Existe_Campo("idalmacen", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add idalmacen int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds centro_costo as varchar(20) to compras_solicitud_detalle. On m_sucursales, further
    ''' down, a column with the same name is an int, so values moved between the two tables need
    ''' conversion.
    ''' </summary>
    Public Shared Function Campo_Add_centro_costo_compras_solicitud_detalle() As Boolean

        If Existe_Campo("centro_costo", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add centro_costo varchar(20) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds fecha_entrega to compras_solicitud_detalle with the date type, which stores no time of
    ''' day. Any time part sent from .NET is dropped on save.
    ''' </summary>
    Public Shared Function Campo_Add_fecha_entrega_compras_solicitud_detalle() As Boolean

        If Existe_Campo("fecha_entrega", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add fecha_entrega date "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds codigo_estado as varchar(2) to compras_solicitud_detalle, which allows status codes of
    ''' at most two characters.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_estado_compras_solicitud_detalle() As Boolean

        If Existe_Campo("codigo_estado", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add codigo_estado varchar(2) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idalmacen as an int to compras_orden_detalle, matching the column of the same name and
    ''' type added to compras_solicitud_detalle above.
    ''' </summary>
    Public Shared Function Campo_Add_idalmacen_compras_orden_detalle() As Boolean

        If Existe_Campo("idalmacen", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_orden_detalle add idalmacen int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds deadline to compras_proforma_cabecera as datetime. Unlike fecha_entrega, this type
    ''' keeps the time of day.
    ''' </summary>
    Public Shared Function Campo_Add_deadline_compras_proforma_cabecera() As Boolean

        If Existe_Campo("deadline", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_proforma_cabecera add deadline datetime "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds lugar_entrega to compras_proforma_cabecera as an int, so the place is held as a numeric
    ''' value rather than as text.
    ''' </summary>
    Public Shared Function Campo_Add_lugar_entrega_compras_proforma_cabecera() As Boolean

        If Existe_Campo("lugar_entrega", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_proforma_cabecera add lugar_entrega int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds codigo_forpag as varchar(3) to m_personas, which limits values to three characters.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_forpag_m_personas() As Boolean

        If Existe_Campo("codigo_forpag", "m_personas") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_personas add codigo_forpag varchar(3) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' The column checked and added is idsolicitud, an int on compras_proforma_proveedor_detalle.
    ''' Search for that column string, not for the function name, when tracing where it is used.
    ''' </summary>
    Public Shared Function Campo_Add_idsolidictud_compras_proforma_proveedor_detalle() As Boolean

        If Existe_Campo("idsolicitud", "compras_proforma_proveedor_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_proforma_proveedor_detalle add idsolicitud int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds ciudad as varchar(80) to m_personas_contacto. Existing contacts start with NULL.
    ''' </summary>
    Public Shared Function Campo_Add_ciudad_m_personas_contacto() As Boolean

        If Existe_Campo("ciudad", "m_personas_contacto") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_personas_contacto add ciudad varchar(80) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds cantidad_atendida_solicitud as decimal(18,4) to compras_solicitud_detalle, with the
    ''' same range and four-decimal rounding as importe_total.
    ''' </summary>
    Public Shared Function Campo_Add_cantidad_atendida_solicitud_compras_solicitud_detalle() As Boolean

        If Existe_Campo("cantidad_atendida_solicitud", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add cantidad_atendida_solicitud decimal(18,4) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds cantidad_proforma as decimal(18,4) to compras_solicitud_detalle. Like the other columns
    ''' here it starts as NULL, not 0, so sums or comparisons over old rows must allow for NULL.
    ''' </summary>
    Public Shared Function Campo_Add_cantidad_proforma_compras_solicitud_detalle() As Boolean

        If Existe_Campo("cantidad_proforma", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_solicitud_detalle add cantidad_proforma decimal(18,4) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idmaquinaria as an int to cabecera_kardex.
    ''' </summary>
    Public Shared Function Campo_Add_idmaquinaria_cabecera_kardex() As Boolean

        If Existe_Campo("idmaquinaria", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table cabecera_kardex add idmaquinaria int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds iddistribucion as an int to cabecera_kardex. It is independent of the other
    ''' cabecera_kardex columns, which can be added in any order.
    ''' </summary>
    Public Shared Function Campo_Add_iddistribucion_cabecera_kardex() As Boolean

        If Existe_Campo("iddistribucion", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table cabecera_kardex add iddistribucion int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds codigo_referencia as varchar(20) to productos.
    ''' </summary>
    Public Shared Function Campo_Add_codigo_referencia_productos() As Boolean

        If Existe_Campo("codigo_referencia", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add codigo_referencia varchar(20) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds flag_planificacion as char(1) to productos. A char(1) column holds exactly one
    ''' character, and existing products keep NULL until they are set.
    ''' </summary>
    Public Shared Function Campo_Add_flag_planificacion_productos() As Boolean

        If Existe_Campo("flag_planificacion", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add flag_planificacion char(1) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Both the check and the ALTER name the table in upper case as ALMACENES_MOVIMIENTOS. The
    ''' flag_permitir_compra column is char(1).
    ''' </summary>
    Public Shared Function Campo_Add_flag_permitir_compra_almacenes_movimientos() As Boolean

        If Existe_Campo("flag_permitir_compra", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table ALMACENES_MOVIMIENTOS add flag_permitir_compra char(1) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idkardex_origen as an int to cabecera_kardex. Existing kardex headers start with NULL
    ''' in it.
    ''' </summary>
    Public Shared Function Campo_Add_idkardex_origen_cabecera_kardex() As Boolean

        If Existe_Campo("idkardex_origen", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table cabecera_kardex add idkardex_origen int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function
    ''' <summary>
    ''' Adds codigo_botella as varchar(20) to productos.
    ''' </summary>
    Public Shared Function Campo_add_codigo_botella_productos() As Boolean

        If Existe_Campo("codigo_botella", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add codigo_botella varchar(20) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function
    ''' <summary>
    ''' Adds codigo_caja as varchar(20) to productos, the same size as codigo_botella and
    ''' codigo_referencia.
    ''' </summary>
    Public Shared Function Campo_add_codigo_caja_productos() As Boolean

        If Existe_Campo("codigo_caja", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add codigo_caja varchar(20) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function


    ''' <summary>
    ''' Adds flag_retornable as char(1) to productos, holding one character per product.
    ''' </summary>
    Public Shared Function Campo_add_flag_retornable_productos() As Boolean

        If Existe_Campo("flag_retornable", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add flag_retornable char(1) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds factor as decimal(18,4) to productos. Existing products get NULL rather than 1, so code
    ''' that multiplies by factor must handle a missing value.
    ''' </summary>
    Public Shared Function Campo_add_factor_productos() As Boolean

        If Existe_Campo("factor", "productos") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table productos add factor decimal(18,4) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds centro_costo to m_sucursales as an int, unlike the varchar(20) column of the same name
    ''' on compras_solicitud_detalle.
    ''' </summary>
    Public Shared Function Campo_add_centro_costo_m_sucursales() As Boolean

        If Existe_Campo("centro_costo", "m_sucursales") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_sucursales add centro_costo int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idsucursal as an int to m_personas. It is a separate column from codigo_forpag, which
    ''' another function adds to the same table.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_m_personas() As Boolean

        If Existe_Campo("idsucursal", "m_personas") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table m_personas add idsucursal int "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds flag_comparativo as char(1) to compras_orden_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_flag_comparativo_compras_orden_cabecera() As Boolean

        If Existe_Campo("flag_comparativo", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table compras_orden_cabecera add flag_comparativo char(1) "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function

    ''' <summary>
    ''' Adds idpersona to clientes_vendedores. In SQL Server, integer is the same type as int, so
    ''' this column matches the other id columns added here.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_clientes_vendedores() As Boolean

        If Existe_Campo("idpersona", "clientes_vendedores") > 0 Then
            Return True
        End If

        Dim sql As String = "alter table clientes_vendedores add idpersona integer "
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw (New Exception(ex.Message))


        End Try
    End Function


End Class
