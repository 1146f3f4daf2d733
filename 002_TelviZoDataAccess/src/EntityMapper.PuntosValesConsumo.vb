' Adds optional columns to existing SQL Server tables, with one shared function per column. Each
' function first asks Existe_Campo whether the column is on the named table, and returns True at
' once when the result is above zero. Otherwise it builds a fixed ALTER TABLE ... ADD statement
' and runs it through an Enterprise Library SqlDatabase opened on the General.Conexion connection
' string. It then returns whether ExecuteNonQuery gave a nonzero value. The functions share only
' that connection string and need no call order among themselves; once a column is found, a
' repeated call stops at the check.
Imports TelviZo.BusinessEntities


Partial Public Class EntityMapper

    ''' <summary>
    ''' Ensures puntos_movimiento has an IDSUCURSAL integer column. It returns True when the column
    ''' was already there or the ALTER ran, and throws when the statement fails.
    ''' </summary>
    Public Shared Function Campo_add_IDSUCURSAL_puntos_movimiento() As Boolean
        ' Existe_Campo takes the column name first and the table second. Any result above zero
        ' counts as present, so no statement is sent and the table is left as it is.
        If (Existe_Campo("IDSUCURSAL", "puntos_movimiento") > 0) Then : Return True : End If


        ' Fixed DDL text with no parameters. It names the same column and table as the check
        ' above, so both must change together, or the check and the change would look at different
        ' places.
        Dim sSql As String = "alter table puntos_movimiento add IDSUCURSAL INTEGER"
        ' A new SqlDatabase is built on the connection string in General.Conexion on every call,
        ' and nothing is kept between calls.
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        ' GetSqlStringCommand wraps the text as a plain SQL command rather than a stored-procedure
        ' call.
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        ' CommandTimeout is in seconds, so 100000000 allows about 3.17 years. In practice the
        ' client does not cut off a long ALTER on a large table.
        Try : dbCommand.CommandTimeout = 100000000
            ' For a DDL statement such as ALTER TABLE, ExecuteNonQuery reports -1 rows affected.
            ' Since -1 <> 0 is True, a successful run returns True; only a result of exactly 0
            ' would give False.
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            ' The caller receives a plain Exception carrying only the message text of the database
            ' error. It cannot tell a SqlException apart by type or see the inner stack trace.
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when ExecuteNonQuery returned without throwing.
        Return resultado
    End Function

    ''' <summary>
    ''' Adds PUNTOS_APLICADOS to CABECERA_DOCUMENTO as DECIMAL(18,8): 18 digits in all with 8 after
    ''' the point, so values up to 9999999999.99999999 fit.
    ''' </summary>
    Public Shared Function Campo_add_PUNTOS_APLICADOS_CABECERA_DOCUMENTO() As Boolean
        If (Existe_Campo("PUNTOS_APLICADOS", "CABECERA_DOCUMENTO") > 0) Then : Return True : End If


        ' The statement gives no default, so rows already in the table get NULL for this column,
        ' and readers of older headers must allow for NULL.
        Dim sSql As String = "alter table CABECERA_DOCUMENTO add PUNTOS_APLICADOS DECIMAL(18,8)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds PUNTOS_GANADOS with the same DECIMAL(18,8) shape as PUNTOS_APLICADOS, so the two header
    ''' columns hold points to the same precision.
    ''' </summary>
    Public Shared Function Campo_add_PUNTOS_GANADOS_CABECERA_DOCUMENTO() As Boolean
        If (Existe_Campo("PUNTOS_GANADOS", "CABECERA_DOCUMENTO") > 0) Then : Return True : End If


        Dim sSql As String = "alter table CABECERA_DOCUMENTO add PUNTOS_GANADOS DECIMAL(18,8)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDTRANSACCION INTEGER to puntos_movimiento. The statement declares no key or reference,
    ''' so the column takes any 32-bit integer from -2147483648 to 2147483647.
    ''' </summary>
    Public Shared Function Campo_add_IDTRANSACCION_puntos_movimiento() As Boolean
        If (Existe_Campo("IDTRANSACCION", "puntos_movimiento") > 0) Then : Return True : End If


        Dim sSql As String = "alter table puntos_movimiento add IDTRANSACCION INTEGER"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDEMPRESA to puntos_movimiento. Each puntos_movimiento function (IDSUCURSAL,
    ''' IDTRANSACCION, IDEMPRESA, IDPERSONA) checks and adds one column on its own, so a failure in
    ''' one leaves the others as they were.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_puntos_movimiento() As Boolean
        If (Existe_Campo("IDEMPRESA", "puntos_movimiento") > 0) Then : Return True : End If


        Dim sSql As String = "alter table puntos_movimiento add IDEMPRESA INTEGER"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to puntos_movimiento. Existe_Campo is asked about this table only, so an
    ''' IDPERSONA column on puntos_cabecera, added further down, does not count here.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_puntos_movimiento() As Boolean
        If (Existe_Campo("IDPERSONA", "puntos_movimiento") > 0) Then : Return True : End If


        Dim sSql As String = "alter table puntos_movimiento add IDPERSONA INTEGER"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDVALE to movimiento_documento. The lowercase integer keyword is the same SQL Server
    ''' type as the INTEGER and INT used elsewhere.
    ''' </summary>
    Public Shared Function Campo_add_IDVALE_movimiento_documento() As Boolean
        If (Existe_Campo("IDVALE", "movimiento_documento") > 0) Then : Return True : End If


        Dim sSql As String = "alter table movimiento_documento add IDVALE integer"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_APLICADO to vales_consumo as CHAR(1), which holds exactly one character and is
    ''' padded with a space when given an empty string.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_APLICADO_vales_consumo() As Boolean
        If (Existe_Campo("FLAG_APLICADO", "vales_consumo") > 0) Then : Return True : End If


        ' The double space after table is ignored by the SQL parser.
        Dim sSql As String = "alter table  vales_consumo add FLAG_APLICADO CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDADJUNTAR INT to COMPRAS_ORDEN_CABECERA, following the same check-then-alter steps as
    ''' the other functions.
    ''' </summary>
    Public Shared Function Campo_add_IDADJUNTAR_COMPRAS_ORDEN_CABECERA() As Boolean
        If (Existe_Campo("IDADJUNTAR", "COMPRAS_ORDEN_CABECERA") > 0) Then : Return True : End If


        Dim sSql As String = "alter table  COMPRAS_ORDEN_CABECERA add IDADJUNTAR INT"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Both the check and the ALTER use COMPRAS_ORDEN_DETALLE, the singular table name, and add
    ''' IDPROYECTO INT there.
    ''' </summary>
    Public Shared Function Campo_add_IDPROYECTO_COMPRAS_ORDEN_DETALLES() As Boolean
        If (Existe_Campo("IDPROYECTO", "COMPRAS_ORDEN_DETALLE") > 0) Then : Return True : End If


        Dim sSql As String = "alter table  COMPRAS_ORDEN_DETALLE add IDPROYECTO INT"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds PORCENTAJE_AVANCE as DECIMAL(12,2): ten digits before the point and two after, so a
    ''' value such as 37.5 is stored as 37.50.
    ''' </summary>
    Public Shared Function Campo_add_PORCENTAJE_AVANCE_COMPRAS_ORDEN_CABECERA() As Boolean
        If (Existe_Campo("PORCENTAJE_AVANCE", "COMPRAS_ORDEN_CABECERA") > 0) Then : Return True : End If


        Dim sSql As String = "alter table COMPRAS_ORDEN_CABECERA add PORCENTAJE_AVANCE DECIMAL(12,2)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IMPORTE_AVANCE with the same DECIMAL(12,2) shape, so amounts above 9999999999.99
    ''' overflow on write, and extra decimals are rounded to two.
    ''' </summary>
    Public Shared Function Campo_add_IMPORTE_AVANCE_COMPRAS_ORDEN_CABECERA() As Boolean
        If (Existe_Campo("IMPORTE_AVANCE", "COMPRAS_ORDEN_CABECERA") > 0) Then : Return True : End If


        Dim sSql As String = "alter table COMPRAS_ORDEN_CABECERA add IMPORTE_AVANCE DECIMAL(12,2)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_CTS CHAR(1) to m_personas_cuenta_banco. It is one of three columns this file adds
    ''' to that table, each with its own check.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CTS_m_personas_cuenta_banco() As Boolean
        If (Existe_Campo("FLAG_CTS", "m_personas_cuenta_banco") > 0) Then : Return True : End If


        Dim sSql As String = "alter table m_personas_cuenta_banco add FLAG_CTS CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_PROVEEDORES CHAR(1) to m_personas_cuenta_banco. It runs independently of FLAG_CTS,
    ''' so either may exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PROVEEDORES_m_personas_cuenta_banco() As Boolean
        If (Existe_Campo("FLAG_PROVEEDORES", "m_personas_cuenta_banco") > 0) Then : Return True : End If


        Dim sSql As String = "alter table m_personas_cuenta_banco add FLAG_PROVEEDORES CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Although its name mentions PROVEEDORES, this function checks for and adds only CCI on
    ''' m_personas_cuenta_banco. CCI is VARCHAR(50), which keeps up to 50 characters without
    ''' padding.
    ''' </summary>
    Public Shared Function Campo_add_CCI_PROVEEDORES_m_personas_cuenta_banco() As Boolean
        If (Existe_Campo("CCI", "m_personas_cuenta_banco") > 0) Then : Return True : End If


        Dim sSql As String = "alter table m_personas_cuenta_banco add CCI VARCHAR(50)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Adds IDVOUCHER_COBRANZA INT to CABECERA_DOCUMENTO. This is the third column this file adds
    ''' to that table, each in its own call.
    ''' </summary>
    Public Shared Function Campo_add_IDVOUCHER_COBRANZA_CABECERA_DOCUMENTO() As Boolean
        If (Existe_Campo("IDVOUCHER_COBRANZA", "CABECERA_DOCUMENTO") > 0) Then : Return True : End If


        Dim sSql As String = "alter table CABECERA_DOCUMENTO add IDVOUCHER_COBRANZA INT"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Both the check and the ALTER work on puntos_parametros, adding FLAG_REDONDEO CHAR(1);
    ''' CABECERA_DOCUMENTO is not touched by this function.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REDONDEO_CABECERA_DOCUMENTO() As Boolean
        If (Existe_Campo("FLAG_REDONDEO", "puntos_parametros") > 0) Then : Return True : End If


        Dim sSql As String = "alter table puntos_parametros add FLAG_REDONDEO CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_PARTIDA_CONSUMO CHAR(1) to ALMACENES_MOVIMIENTOS, using the same check, timeout
    ''' and error handling as the first function.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PARTIDA_CONSUMO_ALMACENES_MOVIMIENTOS() As Boolean
        If (Existe_Campo("FLAG_PARTIDA_CONSUMO", "ALMACENES_MOVIMIENTOS") > 0) Then : Return True : End If


        Dim sSql As String = "alter table ALMACENES_MOVIMIENTOS add FLAG_PARTIDA_CONSUMO CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_REQUIERE_LOTE CHAR(1) to productos. The same column name goes onto
    ''' ALMACENES_MOVIMIENTOS in a separate function, and each one checks only its own table.
    ''' </summary>
    Public Shared Function Campo_add_flag_requiere_lote_productos() As Boolean
        If (Existe_Campo("FLAG_REQUIERE_LOTE", "productos") > 0) Then : Return True : End If


        Dim sSql As String = "alter table productos add FLAG_REQUIERE_LOTE CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_INVENTARIO CHAR(1) to COMPRAS_ORDEN_DETALLE, the second column this file adds to
    ''' that table after IDPROYECTO.
    ''' </summary>
    Public Shared Function Campo_add_flag_inventario_compras_orden_detalle() As Boolean
        If (Existe_Campo("FLAG_INVENTARIO", "COMPRAS_ORDEN_DETALLE") > 0) Then : Return True : End If


        Dim sSql As String = "alter table COMPRAS_ORDEN_DETALLE add FLAG_INVENTARIO CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds IDPERSONA INTEGER to puntos_cabecera. This check is separate from the one for
    ''' puntos_movimiento, so the two tables are brought up independently.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_puntos_cabecera() As Boolean
        If (Existe_Campo("IDPERSONA", "puntos_cabecera") > 0) Then : Return True : End If


        Dim sSql As String = "alter table puntos_cabecera add IDPERSONA INTEGER"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds CENTRO_COSTO INTEGER to M_PERSONAS. Rows already present get NULL until something fills
    ''' them.
    ''' </summary>
    Public Shared Function Campo_add_centro_costo_m_personas() As Boolean
        If (Existe_Campo("CENTRO_COSTO", "M_PERSONAS") > 0) Then : Return True : End If


        Dim sSql As String = "alter table M_PERSONAS add CENTRO_COSTO INTEGER"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Checks movimiento_documento for movimiento_cuenta_banco, then adds MOVIMIENTO_CUENTA_BANCO
    ''' INT. The column name is written in lower case in the check and upper case in the DDL.
    ''' </summary>
    Public Shared Function Campo_add_movimiento_cuenta_banco_movimiento_documento() As Boolean
        If (Existe_Campo("movimiento_cuenta_banco", "movimiento_documento") > 0) Then : Return True : End If


        Dim sSql As String = "alter table movimiento_documento add MOVIMIENTO_CUENTA_BANCO INT"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_REQUIERE_LOTE CHAR(1) to ALMACENES_MOVIMIENTOS, the second flag this file adds to
    ''' that table after FLAG_PARTIDA_CONSUMO.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REQUIERE_LOTE_ALMACENES_MOVIMIENTOS() As Boolean
        If (Existe_Campo("FLAG_REQUIERE_LOTE", "ALMACENES_MOVIMIENTOS") > 0) Then : Return True : End If


        Dim sSql As String = "alter table ALMACENES_MOVIMIENTOS add FLAG_REQUIERE_LOTE CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds FLAG_PRECIO_IMPONIBLE CHAR(1) to CABECERA_KARDEX, with the same True-on-present and
    ''' throw-on-failure contract as the rest.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PRECIO_IMPONIBLE_CABECERA_KARDEX() As Boolean
        If (Existe_Campo("FLAG_PRECIO_IMPONIBLE", "CABECERA_KARDEX") > 0) Then : Return True : End If


        Dim sSql As String = "alter table CABECERA_KARDEX add FLAG_PRECIO_IMPONIBLE CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Adds FLAG_ATIENDE_OC_COMPLETO CHAR(1) to compras_parametros. The table is named in lower
    ''' case in both the check and the ALTER.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_ATIENDE_OC_COMPLETO_compras_parametros() As Boolean
        If (Existe_Campo("FLAG_ATIENDE_OC_COMPLETO", "compras_parametros") > 0) Then : Return True : End If


        Dim sSql As String = "alter table compras_parametros add FLAG_ATIENDE_OC_COMPLETO CHAR(1)"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Adds CODIGO_MARCA int to m_sucursales. As with every function here, the result is True
    ''' either when the column was already present or when the ALTER completed.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_MARCA_m_sucursales() As Boolean
        If (Existe_Campo("CODIGO_MARCA", "m_sucursales") > 0) Then : Return True : End If


        Dim sSql As String = "alter table m_sucursales add CODIGO_MARCA int"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSql)

        Dim resultado As Boolean
        Try : dbCommand.CommandTimeout = 100000000
            resultado = (db.ExecuteNonQuery(dbCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function


End Class
