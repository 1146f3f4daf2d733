' Brings an existing SQL Server database up to the schema the program expects, one shared function
' per change: each adds one column to a table, or one row to documentos, only when a check defined
' elsewhere in Actualizar_BD_DAO reports it missing. Every function takes the same path: ask
' Existe_Campo or Existe_registro, return True at once if the item is found, and otherwise build a
' fixed SQL string and run it through a new SqlDatabase on the General.Conexion connection string.
' The functions share only that connection string and open no transaction, so each change commits
' on its own and does not depend on any other.
Option Strict Off
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

#Region "Campos"

    ''' <summary>
    ''' Adds factor to productos as decimal(18,4), which holds 18 digits with 4 after the point and
    ''' so allows up to 14 whole digits: 12345678901234.5678 fits, but 123456789012345 does not.
    ''' </summary>
    Public Shared Function Campo_add_factor_productos() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        ' Existe_Campo takes the column name first and the table name second. Any count above zero
        ' means the column is already there, so the function reports success without touching the
        ' schema, and a second run does nothing.
        If Existe_Campo("factor", "productos") > 0 Then
            Return True
        End If

        ' The statement is a fixed literal built from no input. No default value is given, so rows
        ' already in productos get nothing filled in by this statement.
        cadenaSQL = "alter table productos add factor decimal(18,4) "

        ' Each call builds its own SqlDatabase from General.Conexion. Enterprise Library's
        ' ExecuteNonQuery(DbCommand) opens the connection for the command and closes it
        ' afterwards.
        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            ' CommandTimeout is in seconds. This value stops an ALTER on a large or locked table
            ' from being cut off by the usual 30-second default.
            cmd.CommandTimeout = 100000000
            ' SQL Server reports -1 affected rows for DDL such as ALTER TABLE, so a successful run
            ' yields -1, which is <> 0, and the function returns True. A failed ALTER throws
            ' rather than returning False.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            ' Only the message text is carried over. Callers receive a plain Exception, not the
            ' SqlException, so they must catch Exception and read Message to tell causes apart.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds centro_costo to m_sucursales as an int. The guard, the timeout and the rule that -1
    ''' means True work as in Campo_add_factor_productos.
    ''' </summary>
    Public Shared Function Campo_add_centro_costo_m_sucursales() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("centro_costo", "m_sucursales") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_sucursales add centro_costo int "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idsucursal to m_personas as an int. It is checked and added independently of
    ''' direccion_entrega on the same table, so either column can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_m_personas() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("idsucursal", "m_personas") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas add idsucursal int "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_comparativo to compras_orden_cabecera as char(1), so each row holds exactly one
    ''' character. A shorter value is padded with a space, and a longer one is rejected by SQL
    ''' Server.
    ''' </summary>
    Public Shared Function Campo_add_flag_comparativo_compras_orden_cabecera() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("flag_comparativo", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_orden_cabecera add flag_comparativo char(1) "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idpersona to clientes_vendedores as integer, which SQL Server treats as a synonym of
    ''' int.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_clientes_vendedores() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("idpersona", "clientes_vendedores") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table clientes_vendedores add idpersona integer "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds direccion_entrega to m_personas as varchar(500). Strings longer than 500 characters
    ''' will not fit in this column.
    ''' </summary>
    Public Shared Function Campo_add_direccion_entrega_m_personas() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("direccion_entrega", "m_personas") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas add direccion_entrega varchar(500) "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds iddistribucion to movimiento_documento as an int. It is the first of three columns this
    ''' file adds to that table, each with its own existence check and its own statement.
    ''' </summary>
    Public Shared Function Campo_add_iddistribucion_movimiento_documento() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("iddistribucion", "movimiento_documento") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table movimiento_documento add iddistribucion int "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_retencion to movimiento_documento as char(1), following the same one-character
    ''' pattern as flag_comparativo.
    ''' </summary>
    Public Shared Function Campo_add_flag_retencion_movimiento_documento() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("flag_retencion", "movimiento_documento") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table movimiento_documento add flag_retencion char(1) "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds documento_referencia to movimiento_documento as varchar(30). A reference longer than 30
    ''' characters is rejected when written to this column.
    ''' </summary>
    Public Shared Function Campo_add_documento_referencia_movimiento_documento() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("documento_referencia", "movimiento_documento") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table movimiento_documento add documento_referencia varchar(30) "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds secuencia to compras_solicitud_detalle as an int. It is independent of the partida
    ''' column that Campo_add_partida_compras_solicitud_detalle adds to the same table.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_compras_solicitud_detalle() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("secuencia", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_solicitud_detalle add secuencia int "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds usuario_aprobacion to acuerdo_proveedor_cabecera as varchar(30), the same width used
    ''' for documento_referencia and the partida columns.
    ''' </summary>
    Public Shared Function Campo_add_usuario_aprobacion_acuerdo_proveedor_cabecera() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("usuario_aprobacion", "acuerdo_proveedor_cabecera") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table acuerdo_proveedor_cabecera add usuario_aprobacion varchar(30) "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idempresa to m_transportistas as an int. Unlike the earlier statements, this SQL text
    ''' has no trailing space, which makes no difference to SQL Server.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_m_transportistas() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("idempresa", "m_transportistas") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_transportistas add idempresa int"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idlista to m_personas_clientes_canal_venta as an int. Its sibling idprecio on the same
    ''' table is guarded and added separately.
    ''' </summary>
    Public Shared Function Campo_add_idlista_m_personas_clientes_canal_venta() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("idlista", "m_personas_clientes_canal_venta") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas_clientes_canal_venta add idlista int"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idprecio to m_personas_clientes_canal_venta as an int. If idlista was added first, this
    ''' call still finds idprecio missing and adds it.
    ''' </summary>
    Public Shared Function Campo_add_idprecio_m_personas_clientes_canal_venta() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("idprecio", "m_personas_clientes_canal_venta") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas_clientes_canal_venta add idprecio int"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds iddepartamento to m_personas_distribucion as an int. It is one of three columns this
    ''' file may add to that table.
    ''' </summary>
    Public Shared Function Campo_add_iddepartamento_m_personas_distribucion() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("iddepartamento", "m_personas_distribucion") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas_distribucion add iddepartamento int"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds latitud to m_personas_distribucion as varchar(50), so the value is stored as text. Any
    ''' numeric comparison or calculation on it needs a conversion first.
    ''' </summary>
    Public Shared Function Campo_add_latitud_m_personas_distribucion() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("latitud", "m_personas_distribucion") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas_distribucion add latitud varchar(50)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds longitud to m_personas_distribucion as varchar(50), matching latitud, so both
    ''' coordinates share the same type and width.
    ''' </summary>
    Public Shared Function Campo_add_longitud_m_personas_distribucion() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("longitud", "m_personas_distribucion") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table m_personas_distribucion add longitud varchar(50)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Seeds documentos with the row whose codigo_documento is '035'. Existe_registro takes the
    ''' table name first and a raw SQL condition second. That condition must match the
    ''' CODIGO_DOCUMENTO in the INSERT, or the check would miss the row and insert it again on each
    ''' run.
    ''' </summary>
    Public Shared Function Registro_Insert_guia_ingreso_documentos() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_registro("documentos", "codigo_documento='035'") > 0 Then
            Return True
        End If

        ' Columns and values are paired by position, so adding, removing or reordering an entry on
        ' one side must be matched on the other. Columns left NULL here hold no value in the new
        ' row.
        cadenaSQL = "INSERT INTO documentos (CODIGO_DOCUMENTO, DOCUMENTO, ABREVIADO, DH, FLAG_SISTEMA, FLAG_SERIE, CODIGO_ESTADO, USUARIO_CREACION, MAQUINA_CREACION, FECHA_CREACION, USUARIO_ACTUALIZA, MAQUINA_ACTUALIZA, FECHA_ACTUALIZA, FLAG_CREDITO, FLAG_ALMACEN, FLAG_VENTA, FLAG_OC, FLAG_LETRA_COBRAR, FLAG_LETRA, FLAG_NOTACREDITO, FLAG_DUA, FLAG_RPH, FLAG_IGV, AUTOGENERA, CODIGO_TRIBUTARIO, COMENTARIO, FLAG_COA, FLAG_OS, FLAG_POS, FLAG_COTIZACION, FLAG_PERCEPCION, FLAG_HONORARIOS, FLAG_COMPRA, FLAG_GASTO, FLAG_RETENCION, FLAG_PAGOADELANTADO, FLAG_LETRAXCOBRAR, FLAG_SOLICITUD, FLAG_OPAGO, IDAUDITORIA, FLAG_REQUERIMIENTO, FLAG_LIQUIDACION) VALUES ('035', 'GUIA DE INGRESO', 'GI', 'D', 'S', 'S', '01', NULL, NULL, NULL, NULL, NULL, NULL, 'N', 'S', 'N', 'N', NULL, NULL, NULL, NULL, NULL, 'N', 'N', '', NULL, 'N', 'N', 'N', 'N', 'N', 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            ' Unlike the Campo_add functions, this one ignores the affected-row count. It returns
            ' True after any run that does not throw.
            db.ExecuteNonQuery(cmd)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds partida to compras_solicitud_detalle as varchar(30). It is the first of five functions
    ''' that add a partida column of this same width to different tables.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_solicitud_detalle() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("partida", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_solicitud_detalle add partida varchar(30)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds partida to compras_solicitud_detalle_proforma as varchar(30). Because the width matches
    ''' the other partida columns, a value copied between these tables keeps its full length.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_solicitud_detalle_proforma() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("partida", "compras_solicitud_detalle_proforma") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_solicitud_detalle_proforma add partida varchar(30)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds partida to compras_proforma_comparativo_detalle as varchar(30). Existe_Campo checks
    ''' only this table, so a partida column on any other table does not affect this result.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_proforma_comparativo_detalle() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("partida", "compras_proforma_comparativo_detalle") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_proforma_comparativo_detalle add partida varchar(30)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds partida to compras_proforma_proveedor_detalle as varchar(30). Like the others, this
    ''' function holds no shared state and can be called before or after its siblings.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_proforma_proveedor_detalle() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("partida", "compras_proforma_proveedor_detalle") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_proforma_proveedor_detalle add partida varchar(30)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds partida to compras_orden_detalle as varchar(30), the last table in the partida group. A
    ''' successful ALTER returns True through the same -1 affected-row result.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_orden_detalle() As Boolean
        Dim cadenaSQL As String = ""
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        If Existe_Campo("partida", "compras_orden_detalle") > 0 Then
            Return True
        End If

        cadenaSQL = "alter table compras_orden_detalle add partida varchar(30)"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(cadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
