' Adds columns to existing SQL Server tables on demand, one column or small batch per shared
' function, so the schema can be upgraded by calls that are safe to repeat. Each function first
' asks Existe_Campo about the column and returns True at once when it reports a count above zero.
' Otherwise it builds a fresh SqlDatabase from General.Conexion(), runs an ALTER TABLE text
' command and returns the row count converted to Boolean. The functions share no state, and none
' of them refers to a column that another one adds, so they can run in any order as long as each
' target table already exists.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds a one-character FLAG_COMPRAS column to m_personas_cuenta_banco. The guard, connection,
    ''' timeout, conversion and rethrow traced in this function repeat unchanged in every function
    ''' below.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_COMPRAS_m_personas_cuenta_banco() As Boolean

        ' The guard makes the call idempotent. ALTER TABLE ... ADD fails in SQL Server when the
        ' column already exists, so a second run returns True here instead of reaching the
        ' database.
        If Existe_Campo("FLAG_COMPRAS", "m_personas_cuenta_banco") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE m_personas_cuenta_banco add FLAG_COMPRAS CHAR(1)"

        Dim db As Database
        ' A new SqlDatabase is built on every call from whatever connection string
        ' General.Conexion() returns. This line and the command creation sit outside the Try, so
        ' failures here reach the caller with their original exception type rather than the
        ' rewrapped one.
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            ' CommandTimeout is measured in seconds, so 100000000 is about 1157 days (100000000 /
            ' 86400). An ALTER on a large table is therefore not cut off by the usual 30-second
            ' command limit.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer, and the assignment converts it to Boolean: any
            ' nonzero value becomes True and 0 becomes False. SQL Server reports -1 for schema
            ' statements such as ALTER TABLE, so a run that completes normally yields True.
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            ' The new Exception carries only the message text. The original exception's type, SQL
            ' error number and stack trace are not attached, so a caller can only catch a plain
            ' Exception and read its message.
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDALMACEN_ORIGEN column to CABECERA_KARDEX. INTEGER holds whole numbers from
    ''' -2147483648 to 2147483647, the same type used by every ID-style column in this class.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_ORIGEN_CABECERA_KARDEX() As Boolean

        If Existe_Campo("IDALMACEN_ORIGEN", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_KARDEX add IDALMACEN_ORIGEN INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Adds IDPERSONA_REFERENCIA2 to CABECERA_KARDEX. It has its own existence check, independent
    ''' of the other CABECERA_KARDEX columns added here, so each column is created at most once no
    ''' matter which functions ran before.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_REFERENCIA2_CABECERA_KARDEX() As Boolean

        If Existe_Campo("IDPERSONA_REFERENCIA2", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_KARDEX add IDPERSONA_REFERENCIA2 INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' CHAR(2) is fixed width, so a one-character value is padded with a trailing space; for
    ''' example, '5' is stored as '5 '. Comparisons against this column should allow for that
    ''' padding.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_MOTIVO_CABECERA_DOCUMENTO() As Boolean

        If Existe_Campo("CODIGO_MOTIVO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_DOCUMENTO add CODIGO_MOTIVO CHAR(2)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDMOVIMIENTO column to CABECERA_DOCUMENTO, guarded by its own check so
    ''' repeat calls return True.
    ''' </summary>
    Public Shared Function Campo_add_IDMOVIMIENTO_CABECERA_DOCUMENTO() As Boolean

        If Existe_Campo("IDMOVIMIENTO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_DOCUMENTO add IDMOVIMIENTO INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The function name is lowercase, but the check and the DDL both use the uppercase
    ''' FLAG_NO_KARDEX_CONTABLE on ALMACENES, and that uppercase form is what Existe_Campo receives.
    ''' </summary>
    Public Shared Function Campo_add_flag_no_kardex_contable_almacenes() As Boolean

        If Existe_Campo("FLAG_NO_KARDEX_CONTABLE", "ALMACENES") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE ALMACENES add FLAG_NO_KARDEX_CONTABLE CHAR(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDAUDITORIA column to M_TIPO_PRODUCTO, following the same check-then-alter
    ''' sequence.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_M_TIPO_PRODUCTO() As Boolean

        If Existe_Campo("IDAUDITORIA", "M_TIPO_PRODUCTO") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE M_TIPO_PRODUCTO add IDAUDITORIA INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDOT column to CABECERA_KARDEX. This is the third CABECERA_KARDEX column in
    ''' this class, each guarded separately.
    ''' </summary>
    Public Shared Function Campo_add_IDOT_CABECERA_KARDEX() As Boolean

        If Existe_Campo("IDOT", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_KARDEX add IDOT INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The lowercase char(1) is the same one-character fixed-width type as CHAR(1) elsewhere, since
    ''' SQL Server type names are not case sensitive.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CONTRA_PEDIDO_DOCUMENTOS_MOTIVOS() As Boolean

        If Existe_Campo("FLAG_CONTRA_PEDIDO", "DOCUMENTOS_MOTIVOS") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE DOCUMENTOS_MOTIVOS add FLAG_CONTRA_PEDIDO char(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    Public Shared Function Campo_add_CODIGO_DOCUMENTO_ALMACEN_DOCUMENTOS_MOTIVOS() As Boolean

        ' Only CODIGO_DOCUMENTO_ALMACEN is checked, so the whole two-statement batch below runs
        ' only on a call where that column is still absent. Once the column exists, the ABREVIADO
        ' resize is skipped as well.
        If Existe_Campo("CODIGO_DOCUMENTO_ALMACEN", "DOCUMENTOS_MOTIVOS") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        ' Both statements are sent in one command text separated by a semicolon. The second widens
        ' the existing ABREVIADO column to VARCHAR(30), so the ALTER COLUMN is tied to the first
        ' successful creation of CODIGO_DOCUMENTO_ALMACEN.
        sqlQuery = "ALTER TABLE DOCUMENTOS_MOTIVOS add CODIGO_DOCUMENTO_ALMACEN varchar(3);" +
                    "ALTER TABLE DOCUMENTOS_MOTIVOS ALTER COLUMN ABREVIADO  VARCHAR(30)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only DESCUENTO_IMPORTE is added, despite the extra word in the function name. DECIMAL(18,8)
    ''' keeps 18 digits, 8 of them after the point, so the largest value is 9999999999.99999999,
    ''' with ten integer digits.
    ''' </summary>
    Public Shared Function Campo_add_DESCUENTO_IMPORTE_ALMACEN_pedido_Cabecera() As Boolean

        If Existe_Campo("DESCUENTO_IMPORTE", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE pedido_Cabecera add DESCUENTO_IMPORTE decimal(18,8)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' FLAG_APROBADO and FLAG_RECHAZADO are added by separate functions with separate checks, so
    ''' one column can exist without the other, depending on which calls have run.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_APROBADO_pedido_Cabecera() As Boolean

        If Existe_Campo("FLAG_APROBADO", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE pedido_Cabecera add FLAG_APROBADO char(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds the one-character FLAG_RECHAZADO column to pedido_Cabecera. It is the counterpart of
    ''' FLAG_APROBADO and is checked only against its own name.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_RECHAZADO_pedido_Cabecera() As Boolean

        If Existe_Campo("FLAG_RECHAZADO", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE pedido_Cabecera add FLAG_RECHAZADO char(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' VARCHAR(30) stores up to 30 characters without padding, unlike the CHAR columns above.
    ''' </summary>
    Public Shared Function Campo_add_USUARIO_APROBACION_pedido_Cabecera() As Boolean

        If Existe_Campo("USUARIO_APROBACION", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE pedido_Cabecera add USUARIO_APROBACION VARCHAR(30)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDPEDIDO column to DETALLE_DOCUMENTO. The same column name is added to
    ''' DETALLE_KARDEX by a separate function, and each check looks only at its own table.
    ''' </summary>
    Public Shared Function Campo_add_IDPEDIDO_DETALLE_DOCUMENTO() As Boolean

        If Existe_Campo("IDPEDIDO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE DETALLE_DOCUMENTO add IDPEDIDO INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDEMPRESA column to PEDIDO_DETALLE. detalle_despacho gets a column with the
    ''' same name from its own guarded function further down.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_PEDIDO_DETALLE() As Boolean

        If Existe_Campo("IDEMPRESA", "PEDIDO_DETALLE") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE PEDIDO_DETALLE add IDEMPRESA INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds a one-character FLAG_PRECIO_IMPONIBLE column to PEDIDO_CABECERA. The check and the DDL
    ''' use the uppercase table name, while other functions write it as pedido_Cabecera.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PRECIO_IMPONIBLE_PEDIDO_CABECERA() As Boolean

        If Existe_Campo("FLAG_PRECIO_IMPONIBLE", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE PEDIDO_CABECERA add FLAG_PRECIO_IMPONIBLE CHAR(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' DATETIME stores a date and a time of day together in one value.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_PUERTO_importaciones_cabecera() As Boolean

        If Existe_Campo("FECHA_PUERTO", "importaciones_cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE importaciones_cabecera add FECHA_PUERTO DATETIME"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds a DATETIME FECHA_VENCIMIENTO_ALMACENAJE column to importaciones_cabecera. It is checked
    ''' independently of FECHA_PUERTO, so either function can run first.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_VENCIMIENTO_ALMACENAJE_importaciones_cabecera() As Boolean

        If Existe_Campo("FECHA_VENCIMIENTO_ALMACENAJE", "importaciones_cabecera") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE importaciones_cabecera add FECHA_VENCIMIENTO_ALMACENAJE DATETIME"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDPEDIDO column to DETALLE_KARDEX. Existe_Campo receives the table name, so
    ''' the IDPEDIDO already in DETALLE_DOCUMENTO does not stop this column from being added.
    ''' </summary>
    Public Shared Function Campo_add_IDPEDIDO_DETALLE_KARDEX() As Boolean

        If Existe_Campo("IDPEDIDO", "DETALLE_KARDEX") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE DETALLE_KARDEX add IDPEDIDO INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds an INTEGER IDPERSONA_CAJERO column to PEDIDO_CABECERA, following the same check, alter
    ''' and Boolean conversion as the rest of this class.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_CAJERO_PEDIDO_CABECERA() As Boolean

        If Existe_Campo("IDPERSONA_CAJERO", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE PEDIDO_CABECERA add IDPERSONA_CAJERO INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds MODO_IMPRESION to CABECERA_DOCUMENTO as an INTEGER, so whatever modes are stored here
    ''' are whole numbers, not codes.
    ''' </summary>
    Public Shared Function Campo_add_MODO_IMPRESION_CABECERA_DOCUMENTO() As Boolean

        If Existe_Campo("MODO_IMPRESION", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE CABECERA_DOCUMENTO add MODO_IMPRESION INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Adds an INTEGER IDEMPRESA column to detalle_despacho. The check is scoped to this table, so
    ''' the IDEMPRESA on PEDIDO_DETALLE has no effect on it.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_detalle_despacho() As Boolean

        If Existe_Campo("IDEMPRESA", "detalle_despacho") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE detalle_despacho add IDEMPRESA INTEGER"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Adds a one-character FLAG_CHEQUE column to movimiento_documento, following the same
    ''' idempotent pattern as the functions above.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CHEQUE_movimiento_documento() As Boolean

        If Existe_Campo("FLAG_CHEQUE", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE movimiento_documento add FLAG_CHEQUE CHAR(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' DECIMAL(12,2) keeps two places after the point, so a rate of 0.125 is rounded to 0.13 when
    ''' stored. The largest value is 9999999999.99. The trailing space inside the string has no
    ''' effect on the statement.
    ''' </summary>
    Public Shared Function Campo_add_porc_percepcion_cabecera_documento() As Boolean

        If Existe_Campo("PORC_PERCEPCION", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        sqlQuery = "ALTER TABLE cabecera_documento add PORC_PERCEPCION DECIMAL (12,2) "

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    Public Shared Function Campo_add_importe_percepcion_cabecera_documento() As Boolean

        ' The check looks only at IMPORTE_PERCEPCION, so this function treats the two columns in
        ' the batch below as a unit: both are added together on the first call and neither is
        ' added again.
        If Existe_Campo("IMPORTE_PERCEPCION", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim sqlQuery As String

        ' The batch adds IMPORTE_PERCEPCION as DECIMAL(12,2) and FLAG_PERCEPCION as CHAR(1) in a
        ' single ExecuteNonQuery call. No separate function in this class adds FLAG_PERCEPCION, so
        ' this is the only path that creates it.
        sqlQuery = "ALTER TABLE cabecera_documento add IMPORTE_PERCEPCION DECIMAL(12,2);" +
                   "ALTER TABLE cabecera_documento add FLAG_PERCEPCION CHAR(1)"

        Dim db As Database
        db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(sqlQuery)

        Dim result As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            result = db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

End Class
