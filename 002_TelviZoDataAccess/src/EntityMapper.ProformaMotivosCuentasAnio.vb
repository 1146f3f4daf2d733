' Adds missing columns to existing SQL Server tables, one schema change per public shared function
' of the partial EntityMapper class. Each function takes the same path: it asks Existe_Campo about
' the column, returns True at once when the result is above zero, and otherwise builds a
' SqlDatabase from General.Conexion and runs a fixed ALTER TABLE ... ADD statement. The
' IMPORTE_TOTAL function checks six columns and sends one batch that adds whichever are missing.
' The functions share only General.Conexion and add distinct columns, so they need no call order
' among themselves, but each table must already exist. Failures in the ALTER reach the caller as a
' plain System.Exception carrying the original message.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Newtonsoft

Partial Public Class EntityMapper
    ''' <summary>
    ''' Adds idempresa as an integer to kardex_valorizado unless it is already there. True therefore
    ''' means either that the column was present or that the ALTER ran without raising, because
    ''' failures throw rather than return False.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_kardex_valorizado() As Boolean
        ' The existence test sits outside the Try, so an exception from Existe_Campo reaches the
        ' caller unwrapped, unlike errors from the ALTER below.
        If Existe_Campo("idempresa", "kardex_valorizado") > 0 Then Return True
        Dim strSQL As String
        ' The statement is a fixed literal with no parameters. The check above looks only at the
        ' name, so an idempresa column that already exists with another type is left as it is.
        strSQL = "alter table kardex_valorizado add idempresa integer"
        ' A new SqlDatabase is built from General.Conexion on every call, and nothing is cached
        ' between these functions.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is in seconds, so this value lets the ALTER wait on a locked or large
            ' table instead of giving up after the default 30 seconds.
            dbCommand.CommandTimeout = 100000000
            ' For DDL, ExecuteNonQuery reports -1 rather than a row count, and -1 <> 0 is True. A
            ' completed ALTER thus gives the same result as the early return above.
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            ' Rewrapping keeps only the message text, so the caller gets a plain System.Exception
            ' without the SqlException type, error number or inner stack trace.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds codigo_producto to importaciones_detalle as varchar(20), so codes longer than 20
    ''' characters will not fit in the new column.
    ''' </summary>
    Public Shared Function Campo_add_codigo_producto_importaciones_detalle() As Boolean
        If Existe_Campo("codigo_producto", "importaciones_detalle") > 0 Then Return True
        Dim strSQL As String
        strSQL = "alter table importaciones_detalle add codigo_producto varchar(20)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a one-character flag to inventarios_parametros. The next function adds a second char(1)
    ''' flag to the same table, and each adds only its own column, so both must be called to get
    ''' both flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_partidas_inventarios_inventarios_parametros() As Boolean
        If Existe_Campo("flag_partidas_inventarios", "inventarios_parametros") > 0 Then Return True
        Dim strSQL As String
        strSQL = "alter table inventarios_parametros add flag_partidas_inventarios char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_flag_maquinaria_inventarios_inventarios_parametros() As Boolean
        If Existe_Campo("flag_maquinaria_inventarios", "inventarios_parametros") > 0 Then Return True
        Dim strSQL As String
        strSQL = "alter table inventarios_parametros add flag_maquinaria_inventarios char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The column and table names are passed to Existe_Campo in the same upper case used in the
    ''' ALTER statement. The new NUMERO_DUA column holds up to 60 characters.
    ''' </summary>
    Public Shared Function Campo_add_NUMERO_DUA_IMPORTACIONES_CABECERA() As Boolean
        If Existe_Campo("NUMERO_DUA", "IMPORTACIONES_CABECERA") > 0 Then Return True
        Dim strSQL As String
        strSQL = "alter table IMPORTACIONES_CABECERA add NUMERO_DUA VARCHAR(60)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only the bare IDGRUPO integer column is created on PRODUCTOS; the statement adds no key,
    ''' index or default.
    ''' </summary>
    Public Shared Function Campo_add_IDGRUPO_PRODUCTOS() As Boolean
        If Existe_Campo("IDGRUPO", "PRODUCTOS") > 0 Then Return True
        Dim strSQL As String
        strSQL = "alter table PRODUCTOS add IDGRUPO INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This and the next two functions each add one VARCHAR(30) account column to
    ''' M_TIPO_PRODUCTO_CUENTA_ANIO. They are independent, so a caller that needs all three must
    ''' call all three.
    ''' </summary>
    Public Shared Function Campo_add_CUENTA_ACTIVO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
        If Existe_Campo("CUENTA_ACTIVO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_ACTIVO VARCHAR(30)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same shape as CUENTA_ACTIVO above, for CUENTA_GASTO; its check sees only this column, so it
    ''' works whether or not the other two exist.
    ''' </summary>
    Public Shared Function Campo_add_CUENTA_GASTO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
        If Existe_Campo("CUENTA_GASTO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_GASTO VARCHAR(30)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Last of the three account columns, with the same 30-character limit as the other two.
    ''' </summary>
    Public Shared Function Campo_add_CUENTA_COSTO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
        If Existe_Campo("CUENTA_COSTO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_COSTO VARCHAR(30)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' ABREVIADO on M_AREA_TRABAJO holds at most 30 characters.
    ''' </summary>
    Public Shared Function Campo_add_ABREVIADO_M_AREA_TRABAJO() As Boolean
        If Existe_Campo("ABREVIADO", "M_AREA_TRABAJO") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE M_AREA_TRABAJO add ABREVIADO VARCHAR(30)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDMODULO as an integer to COMPRAS_SOLICITUD_CABECERA.
    ''' </summary>
    Public Shared Function Campo_add_IDMODULO_COMPRAS_SOLICITUD_CABECERA() As Boolean
        If Existe_Campo("IDMODULO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE COMPRAS_SOLICITUD_CABECERA add IDMODULO INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This function returns early only when all six columns exist; if even one is missing, the
    ''' whole guarded batch is sent.
    ''' </summary>
    Public Shared Function Campo_add_IMPORTE_TOTAL_compras_proforma_proveedor() As Boolean
        ' All six columns of the batch below are checked; it is skipped only when all are there.
        If Existe_Campo("IMPORTE_TOTAL", "compras_proforma_proveedor ") > 0 AndAlso
          Existe_Campo("PORC_IMPUESTO", "compras_proforma_proveedor ") > 0 AndAlso
          Existe_Campo("IMPORTE_SUBTOTAL", "compras_proforma_proveedor ") > 0 AndAlso
          Existe_Campo("IMPORTE_IMPUESTO", "compras_proforma_proveedor ") > 0 AndAlso
          Existe_Campo("IMPORTE_DESCUENTO", "compras_proforma_proveedor ") > 0 AndAlso
          Existe_Campo("IMPORTE_INAFECTO", "compras_proforma_proveedor ") > 0 Then Return True
        Dim strSQL As String
        ' Each of the six columns is added only when it is missing, so a column already there
        ' (or left by an earlier run that stopped partway) does not make the batch fail.
        strSQL = "if COL_LENGTH('compras_proforma_proveedor','PORC_IMPUESTO') is null alter table compras_proforma_proveedor add PORC_IMPUESTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_SUBTOTAL') is null alter table compras_proforma_proveedor add IMPORTE_SUBTOTAL decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_IMPUESTO') is null alter table compras_proforma_proveedor add IMPORTE_IMPUESTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_TOTAL') is null alter table compras_proforma_proveedor add IMPORTE_TOTAL decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_DESCUENTO') is null alter table compras_proforma_proveedor add IMPORTE_DESCUENTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_INAFECTO') is null alter table compras_proforma_proveedor add IMPORTE_INAFECTO decimal(18,2);"
        ' The six guarded statements go in one command text separated by semicolons, so they run
        ' in a single round trip. decimal(18,2) keeps two places after the point: 12.345 becomes
        ' 12.35.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' No transaction wraps the batch, so columns added before a failure stay added. On the
            ' next call the COL_LENGTH guards skip those and add only the rest.
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds FLAG_COMPRAS to m_personas_contacto as a single character.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_COMPRAS_M_PERSONAS_CONTACTO() As Boolean
        If Existe_Campo("FLAG_COMPRAS", "m_personas_contacto") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE m_personas_contacto add FLAG_COMPRAS CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This targets the same table as the six-column batch but is checked and added on its own, so
    ''' it works whichever of the two runs first.
    ''' </summary>
    Public Shared Function Campo_add_documento_referencia_compras_proforma_proveedor() As Boolean
        If Existe_Campo("DOCUMENTO_REFERENCIA", "compras_proforma_proveedor") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_proforma_proveedor add DOCUMENTO_REFERENCIA VARCHAR(80)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' GLOSA on compras_proforma_proveedor allows 300 characters.
    ''' </summary>
    Public Shared Function Campo_add_GLOSA_compras_proforma_proveedor() As Boolean
        If Existe_Campo("GLOSA", "compras_proforma_proveedor") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_proforma_proveedor add GLOSA VARCHAR(300)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This and the next two functions each add one char(1) flag to compras_parametros; none adds
    ''' the others' columns.
    ''' </summary>
    Public Shared Function Campo_add_flag_verdetalleap_compras_parametros() As Boolean
        If Existe_Campo("flag_verdetalleap", "compras_parametros") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_parametros add flag_verdetalleap CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Second of the compras_parametros flags, with the same one-character width.
    ''' </summary>
    Public Shared Function Campo_add_flag_partidaoc_compras_parametros() As Boolean
        If Existe_Campo("flag_partidaoc", "compras_parametros") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_parametros add flag_partidaoc CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Third compras_parametros flag; running it before or after the other two gives the same final
    ''' columns.
    ''' </summary>
    Public Shared Function Campo_add_flag_partidasc_compras_parametros() As Boolean
        If Existe_Campo("flag_partidasc", "compras_parametros") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_parametros add flag_partidasc CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' GLOSA_PROFORMA_PROVEEDOR is VARCHAR(300), the same length as GLOSA on
    ''' compras_proforma_proveedor, so a value copied from that column fits without being cut.
    ''' </summary>
    Public Shared Function Campo_add_glosa_proforma_proveedor_compras_proforma_comparativo_detalle() As Boolean
        If Existe_Campo("GLOSA_PROFORMA_PROVEEDOR", "compras_proforma_comparativo_detalle") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE compras_proforma_comparativo_detalle add GLOSA_PROFORMA_PROVEEDOR VARCHAR(300)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This and the next two functions extend documentos_motivos by one column each, two integers
    ''' and one char(1) flag.
    ''' </summary>
    Public Shared Function Campo_add_IDMOVIMIENTO_documentos_motivos() As Boolean
        If Existe_Campo("IDMOVIMIENTO", "documentos_motivos") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE documentos_motivos add IDMOVIMIENTO INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDAUDITORIA is added as a plain integer with no default, in the same way as IDMOVIMIENTO
    ''' above.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_documentos_motivos() As Boolean
        If Existe_Campo("IDAUDITORIA", "documentos_motivos") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE documentos_motivos add IDAUDITORIA INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' FLAG_CONTRA_OD completes the three documentos_motivos additions; each one checks only its
    ''' own column name.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CONTRA_OD_documentos_motivos() As Boolean
        If Existe_Campo("FLAG_CONTRA_OD", "documentos_motivos") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE documentos_motivos add FLAG_CONTRA_OD CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDKARDEX as an integer to DETALLE_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_add_IDKARDEX_DETALLE_DOCUMENTO() As Boolean
        If Existe_Campo("IDKARDEX", "DETALLE_DOCUMENTO") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE DETALLE_DOCUMENTO add IDKARDEX INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDTRANSACCION as an integer to DETALLE_KARDEX, following the same check-then-ALTER
    ''' path.
    ''' </summary>
    Public Shared Function Campo_add_IDTRANSACCION_DETALLE_KARDEX() As Boolean
        If Existe_Campo("IDTRANSACCION", "DETALLE_KARDEX") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE DETALLE_KARDEX add IDTRANSACCION INTEGER"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This and the next function each add a char(1) flag to almacenes_movimientos, independently
    ''' of each other.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_USUARIO_REFERENCIA2_almacenes_movimientos() As Boolean
        If Existe_Campo("FLAG_USUARIO_REFERENCIA2", "almacenes_movimientos") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE almacenes_movimientos add FLAG_USUARIO_REFERENCIA2 CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_FLAG_ESTABLECIMIENTO_almacenes_movimientos() As Boolean
        If Existe_Campo("FLAG_ESTABLECIMIENTO", "almacenes_movimientos") > 0 Then Return True
        Dim strSQL As String
        strSQL = "ALTER TABLE almacenes_movimientos add FLAG_ESTABLECIMIENTO CHAR(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            ' As in every function here, the ALTER error reaches the caller only as its message
            ' inside a new System.Exception.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
End Class
