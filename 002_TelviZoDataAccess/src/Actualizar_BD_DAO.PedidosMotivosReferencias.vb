' Adds columns to existing tables, one column per function. Each shared function asks Existe_Campo
' whether the named column is already on the table. Only when that result is not positive does it
' send an ALTER TABLE batch through an Enterprise Library SqlDatabase built from
' BE.General.Conexion. Because of that guard, each function can be called again and returns True
' once the column is present, instead of failing on a duplicate column name. The functions share
' no state besides the connection string, so they can run in any order. Each builds its own
' command, runs without a transaction, and reports failures as a plain Exception carrying the
' database message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports BE = TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

#Region "ALTER TABLE"

#Region "09-03-2020"

    ''' <summary>
    ''' Adds the one-character FLAG_USUARIO_REFERENCIA2 column to almacenes_movimientos. There is no
    ''' DEFAULT clause, so rows already in the table hold NULL in it.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_USUARIO_REFERENCIA2_almacenes_movimientos() As Boolean
        ' A positive Existe_Campo result is taken to mean the column exists, so the method returns
        ' True without touching the schema.
        If Existe_Campo("FLAG_USUARIO_REFERENCIA2", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE almacenes_movimientos add FLAG_USUARIO_REFERENCIA2 CHAR(1)"

        ' A fresh SqlDatabase is built per call. The Enterprise Library opens the connection for
        ' ExecuteNonQuery and closes it afterwards, so no connection is held between these
        ' methods.
        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            ' CommandTimeout is in seconds, and 100000000 s is about 1157 days. In practice the
            ' ALTER waits for locks on a busy table rather than timing out.
            command.CommandTimeout = 100000000
            ' The Integer from ExecuteNonQuery is converted to Boolean: any nonzero value becomes
            ' True and zero becomes False. ADO.NET reports -1 for DDL such as ALTER TABLE, so a
            ' successful add returns True.
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            ' Only ex.Message is carried over. Callers receive a plain Exception rather than the
            ' original SqlException, with no inner exception attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same guard-then-ALTER sequence. FLAG_ESTABLECIMIENTO is CHAR(1), so any value
    ''' longer than one character does not fit in it.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_ESTABLECIMIENTO_almacenes_movimientos() As Boolean
        If Existe_Campo("FLAG_ESTABLECIMIENTO", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE almacenes_movimientos add FLAG_ESTABLECIMIENTO CHAR(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Targets m_personas_cuenta_banco. The guard and the ALTER name the same table and column,
    ''' which is what makes a second call return True without running SQL.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_COMPRAS_m_personas_cuenta_banco() As Boolean
        If Existe_Campo("FLAG_COMPRAS", "m_personas_cuenta_banco") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE m_personas_cuenta_banco add FLAG_COMPRAS CHAR(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDALMACEN_ORIGEN is a plain INTEGER with no constraint in the DDL, so the database does not
    ''' check its values against any other table.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_ORIGEN_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDALMACEN_ORIGEN", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_KARDEX add IDALMACEN_ORIGEN INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The guard is per column, so this method is independent of the IDALMACEN_ORIGEN method on the
    ''' same CABECERA_KARDEX table, and either may be called first.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_REFERENCIA2_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDPERSONA_REFERENCIA2", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_KARDEX add IDPERSONA_REFERENCIA2 INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CODIGO_MOTIVO is fixed-width CHAR(2). A one-character code such as 'A' is stored padded as
    ''' 'A ' and reads back into .NET with the trailing space unless trimmed.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_MOTIVO_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("CODIGO_MOTIVO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_DOCUMENTO add CODIGO_MOTIVO CHAR(2)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDMOVIMIENTO is added as a nullable INTEGER. Existing CABECERA_DOCUMENTO rows stay NULL
    ''' until some other code writes them.
    ''' </summary>
    Public Shared Function Campo_add_IDMOVIMIENTO_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("IDMOVIMIENTO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_DOCUMENTO add IDMOVIMIENTO INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The same ALMACENES literal is passed to Existe_Campo and to the ALTER, so the check and the
    ''' change refer to the same object.
    ''' </summary>
    Public Shared Function Campo_add_flag_no_kardex_contable_almacenes() As Boolean
        If Existe_Campo("FLAG_NO_KARDEX_CONTABLE", "ALMACENES") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE ALMACENES add FLAG_NO_KARDEX_CONTABLE CHAR(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' If another session adds IDAUDITORIA between the Existe_Campo check and the ALTER, SQL Server
    ''' rejects the duplicate name. The catch then turns that into an Exception instead of returning
    ''' True.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_M_TIPO_PRODUCTO() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_TIPO_PRODUCTO") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE M_TIPO_PRODUCTO add IDAUDITORIA INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True on both paths that complete: the early exit when IDOT already exists, and the
    ''' -1 from a successful ALTER.
    ''' </summary>
    Public Shared Function Campo_add_IDOT_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDOT", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_KARDEX add IDOT INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The type is written in lower case here (char(1)), but SQL Server treats type names
    ''' case-insensitively, so this is the same CHAR(1) type as the other flags.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CONTRA_PEDIDO_DOCUMENTOS_MOTIVOS() As Boolean
        If Existe_Campo("FLAG_CONTRA_PEDIDO", "DOCUMENTOS_MOTIVOS") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE DOCUMENTOS_MOTIVOS add FLAG_CONTRA_PEDIDO char(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends two statements in one batch, separated by ';': adding CODIGO_DOCUMENTO_ALMACEN and
    ''' widening ABREVIADO to VARCHAR(30). The guard checks only CODIGO_DOCUMENTO_ALMACEN, so the
    ''' ABREVIADO change runs only while that column is absent.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_DOCUMENTO_ALMACEN_DOCUMENTOS_MOTIVOS() As Boolean
        If Existe_Campo("CODIGO_DOCUMENTO_ALMACEN", "DOCUMENTOS_MOTIVOS") > 0 Then
            Return True
        End If

        Dim strsql As String
        ' Without a transaction each statement commits on its own. If the ALTER COLUMN fails after
        ' the add succeeds, the new column stays, and the next call returns True at the guard
        ' without retrying the widening.
        strsql = "ALTER TABLE DOCUMENTOS_MOTIVOS add CODIGO_DOCUMENTO_ALMACEN varchar(3);" &
                 "ALTER TABLE DOCUMENTOS_MOTIVOS ALTER COLUMN ABREVIADO  VARCHAR(30)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only DESCUENTO_IMPORTE is added, to pedido_Cabecera, whatever the method name says.
    ''' decimal(18,8) keeps 8 decimal places and 10 integer digits, so the largest value is
    ''' 9999999999.99999999.
    ''' </summary>
    Public Shared Function Campo_add_DESCUENTO_IMPORTE_ALMACEN_pedido_Cabecera() As Boolean
        If Existe_Campo("DESCUENTO_IMPORTE", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE pedido_Cabecera add DESCUENTO_IMPORTE decimal(18,8)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' FLAG_APROBADO and the next two pedido_Cabecera columns each have their own method and guard.
    ''' After a partial run, later calls add only the columns still absent.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_APROBADO_pedido_Cabecera() As Boolean
        If Existe_Campo("FLAG_APROBADO", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE pedido_Cabecera add FLAG_APROBADO char(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' FLAG_RECHAZADO is a separate CHAR(1) column from FLAG_APROBADO, and nothing in the DDL stops
    ''' both flags from being set on one row.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_RECHAZADO_pedido_Cabecera() As Boolean
        If Existe_Campo("FLAG_RECHAZADO", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE pedido_Cabecera add FLAG_RECHAZADO char(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' USUARIO_APROBACION is VARCHAR(30), so a value longer than 30 characters cannot be stored in
    ''' it.
    ''' </summary>
    Public Shared Function Campo_add_USUARIO_APROBACION_pedido_Cabecera() As Boolean
        If Existe_Campo("USUARIO_APROBACION", "pedido_Cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE pedido_Cabecera add USUARIO_APROBACION VARCHAR(30)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDPEDIDO to DETALLE_DOCUMENTO. A column of the same name goes to DETALLE_KARDEX in a
    ''' later method, and each is checked against its own table.
    ''' </summary>
    Public Shared Function Campo_add_IDPEDIDO_DETALLE_DOCUMENTO() As Boolean
        If Existe_Campo("IDPEDIDO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE DETALLE_DOCUMENTO add IDPEDIDO INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDEMPRESA is also added to detalle_despacho further down. Existe_Campo receives the table
    ''' name as well, so the two checks do not interfere.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_PEDIDO_DETALLE() As Boolean
        If Existe_Campo("IDEMPRESA", "PEDIDO_DETALLE") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE PEDIDO_DETALLE add IDEMPRESA INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This method writes the table as PEDIDO_CABECERA, while the methods above write
    ''' pedido_Cabecera. Whether SQL Server treats these names alike depends on the database
    ''' collation.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PRECIO_IMPONIBLE_PEDIDO_CABECERA() As Boolean
        If Existe_Campo("FLAG_PRECIO_IMPONIBLE", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE PEDIDO_CABECERA add FLAG_PRECIO_IMPONIBLE CHAR(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FECHA_PUERTO is DATETIME with no default. Existing importaciones_cabecera rows read back as
    ''' NULL, which .NET code receives as DBNull rather than a DateTime.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_PUERTO_importaciones_cabecera() As Boolean
        If Existe_Campo("FECHA_PUERTO", "importaciones_cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE importaciones_cabecera add FECHA_PUERTO DATETIME"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Each date column is checked and added separately, so either of the two can exist without the
    ''' other.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_VENCIMIENTO_ALMACENAJE_importaciones_cabecera() As Boolean
        If Existe_Campo("FECHA_VENCIMIENTO_ALMACENAJE", "importaciones_cabecera") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE importaciones_cabecera add FECHA_VENCIMIENTO_ALMACENAJE DATETIME"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This IDPEDIDO is a separate column from the one on DETALLE_DOCUMENTO, and the DDL does not
    ''' link the two.
    ''' </summary>
    Public Shared Function Campo_add_IDPEDIDO_DETALLE_KARDEX() As Boolean
        If Existe_Campo("IDPEDIDO", "DETALLE_KARDEX") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE DETALLE_KARDEX add IDPEDIDO INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDPERSONA_CAJERO is another nullable INTEGER. Rows created before the change keep NULL, so
    ''' readers must handle a missing value.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_CAJERO_PEDIDO_CABECERA() As Boolean
        If Existe_Campo("IDPERSONA_CAJERO", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE PEDIDO_CABECERA add IDPERSONA_CAJERO INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' MODO_IMPRESION is stored as INTEGER rather than as a one-character flag, and this DDL sets
    ''' no rule on which values it may hold.
    ''' </summary>
    Public Shared Function Campo_add_MODO_IMPRESION_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("MODO_IMPRESION", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE CABECERA_DOCUMENTO add MODO_IMPRESION INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' BE.General.Conexion is read on every call, so changing it before calling this method sends
    ''' the ALTER to whichever database it then names.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_detalle_despacho() As Boolean
        If Existe_Campo("IDEMPRESA", "detalle_despacho") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE detalle_despacho add IDEMPRESA INTEGER"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FLAG_CHEQUE uses the same CHAR(1) type as the other FLAG_ columns, and like every method
    ''' here it can be invoked on its own.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CHEQUE_movimiento_documento() As Boolean
        If Existe_Campo("FLAG_CHEQUE", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim strsql As String
        strsql = "ALTER TABLE movimiento_documento add FLAG_CHEQUE CHAR(1)"

        Dim db As New SqlDatabase(BE.General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(command) ' Ejecuta el comando
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


#End Region

End Class
