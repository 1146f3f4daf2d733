Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Data access for separation documents (cabecera, detalle and movimiento tables): date-range
''' reports, creation, annulment, added payment movements and status updates, each scoped to the
''' codigo_empresa read from the app settings.
''' </summary>
Public Class Documento_Separacion_DAO
    ''' <summary>
    ''' Adds every dictionary entry as a String input parameter, turning a Nothing value into "".
    ''' Nuevo and Nuevo_Movimiento use it to bind their numbered parameters to the multi-statement
    ''' batches they build.
    ''' </summary>
    Private Shared Sub AgregarParametros(db As SqlDatabase, command As DbCommand, Parametros As Dictionary(Of String, String))
        For Each p In Parametros
            db.AddInParameter(command, p.Key, DbType.String, If(p.Value, ""))
        Next
    End Sub
    ''' <summary>
    ''' Flag_Fecha_Recojo picks which header date the range filters on: fecha_recojo when True,
    ''' fecha otherwise. Both bounds are widened to whole days.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Fecha_Incio As Date, Fecha_Fin As Date, Flag_Fecha_Recojo As Boolean) As DataTable
        ' Documents in the status that Anula writes ('05') report importe_total and
        ' importe_separacion as 0.0 while still being listed. Style 108 in CONVERT gives the
        ' creation time as hh:mi:ss, and a NULL idauditoria comes back as 0.
        Dim SqlQuery As String = "SELECT a.codigo_movimiento_sep,a.fecha,b.auxiliar,c.abreviado AS mon,a.codigo_documento,SUM(e.cantidad) AS cantidad,a.fecha_recojo,d.estado,a.codigo_estado,importe_total=CASE WHEN a.codigo_estado='05' THEN 0.0 ELSE a.importe_total END,importe_separacion=CASE WHEN a.codigo_estado='05' THEN 0.0 ELSE a.importe_separacion END,CONVERT(VARCHAR,a.fecha_creacion,108) AS hora,ISNULL(a.idauditoria,0) AS idauditoria,a.documento FROM cabecera_documento_separacion a LEFT JOIN m_auxiliares b ON a.codigo_empresa=b.codigo_empresa AND a.tipo_auxiliar=b.tipo_auxiliar AND a.codigo_auxiliar=b.codigo_auxiliar LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado LEFT JOIN detalle_documento_separacion e ON a.codigo_empresa=e.codigo_empresa AND a.codigo_movimiento_sep=e.codigo_movimiento_sep WHERE a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.codigo_auxiliar>'0' AND "
        If Flag_Fecha_Recojo = True Then
            ' The end bound is the end date's midnight plus 23h59m, so an end value at 15:00
            ' becomes that same day at 23:59:00. The start bound drops any time part and becomes
            ' midnight.
            SqlQuery += "a.fecha_recojo BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Else
            SqlQuery += "a.fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Every selected header column is in the GROUP BY, so the LEFT JOIN to detalle yields one
        ' row per document with SUM(e.cantidad). A document without detail rows still appears,
        ' with a NULL cantidad.
        SqlQuery += "GROUP BY a.codigo_movimiento_sep,a.fecha,b.auxiliar,c.abreviado,a.importe_total,a.importe_separacion,a.fecha_recojo,d.estado,a.codigo_estado,a.codigo_documento,a.documento,a.fecha_creacion,a.idauditoria"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
        Try
            ' The same timeout value is set on every command in this class except the one in
            ' ListarTodos.
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into the new exception, so the original exception type
            ' and stack trace are not passed to the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Totals the detail lines of documents in the date range, grouped by product and unit price.
    ''' The same product sold at two prices gives two rows.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Fecha_Incio As Date, Fecha_Fin As Date, Flag_Fecha_Recojo As Boolean) As DataTable
        ' The WHERE clause tests columns of b, so detail rows without a matching header are
        ' dropped even though the join is LEFT. It also excludes headers in status '05' (set by
        ' Anula) and '11' (set by ActualizaEstado).
        Dim SqlQuery As String = "SELECT a.codigo_producto,c.producto,d.unidad_medida,a.precio_unitario,SUM(a.cantidad) AS cantidad,SUM(a.cantidad_regalo) AS cantidad_regalo,SUM(a.importe_total) AS importe_total FROM detalle_documento_separacion a LEFT JOIN cabecera_documento_separacion b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_sep=b.codigo_movimiento_sep LEFT JOIN m_productos c ON a.codigo_empresa=c.codigo_empresa AND a.codigo_producto=c.codigo_producto LEFT JOIN m_unidadmedida d ON c.codigo_unimed=d.codigo_unimed WHERE a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND b.codigo_estado<>'05' AND b.codigo_estado<>'11' AND b.codigo_auxiliar>'0' AND "
        If Flag_Fecha_Recojo = True Then
            SqlQuery += "b.fecha_recojo BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Else
            SqlQuery += "b.fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' precio_unitario is part of the grouping, so quantities and totals are summed only across
        ' lines that share both product and price.
        SqlQuery += "GROUP BY a.codigo_producto,c.producto,d.unidad_medida,a.precio_unitario"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the new codigo_movimiento_sep, or 0 when any step fails its check and the
    ''' transaction is rolled back. The audit entry, number allocation, header, detail lines and
    ''' optional payment movements are all written in one transaction.
    ''' </summary>
    Public Shared Function Nuevo(BE As Documento_Separacion_BE) As Integer
        Dim SqlQueryDetalle As String
        Dim SqlQuery As String
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand
        Dim i As Integer
        ' j counts movement statements and i counts detail statements. Each count is later
        ' compared with the rows reported by ExecuteNonQuery.
        Dim j As Integer = 0
        Dim nro As Integer = 0
        Dim transaction As DbTransaction
        Dim command2 As DbCommand

        Try
            ' The audit calls, the locked number read and every insert share this one connection
            ' and transaction.
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                transaction = connection.BeginTransaction
                Try
                    'obtener numero
                    If BE.IdAuditoria = 0 Then
                        ' The new audit id is stored back on BE before the commit, so the caller's
                        ' object keeps it even when the transaction is later rolled back.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO_SEPARACION", transaction)
                    End If
                    ' An audit id that is not positive skips every insert and falls through to the
                    ' rollback that returns 0.
                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is recorded with action code 1 and a text containing
                        ' the pickup date. A False result rolls everything back.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "SEPARACION CON FECHA DE RECOJO PARA EL " & BE.Fecha_Recojo.Date, transaction) = True Then
                            ' UPDLOCK with HOLDLOCK keeps the lock on the read range until this
                            ' transaction ends. A concurrent Nuevo therefore waits here instead of
                            ' reading the same highest number.
                            SqlQuery = "SELECT TOP 1 codigo_movimiento_sep FROM cabecera_documento_separacion WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY codigo_movimiento_sep DESC"
                            command = db.GetSqlStringCommand(SqlQuery)
                            command.CommandTimeout = 100000000
                            Using reader As DbDataReader = db.ExecuteReader(command, transaction)
                                If reader.HasRows Then
                                    While reader.Read()
                                        ' The next number is the highest existing one plus 1, so a
                                        ' highest value of 41 gives 42. TOP 1 means the loop runs
                                        ' at most once.
                                        nro = reader("codigo_movimiento_sep") + 1
                                    End While
                                Else
                                    ' A company with no separation documents yet starts numbering
                                    ' at 1.
                                    nro = 1
                                End If
                                reader.Close()
                            End Using
                            command.Dispose()

                            'insertar cabecera
                            SqlQuery = ""
                            ' The header is always inserted with status '09', tipo_auxiliar '01'
                            ' and empty codigo_documento, documento and descripcion_auxiliar. The
                            ' stored dates are BE.Fecha and BE.Fecha_Recojo without their time
                            ' parts, and fecha_creacion is the current time.
                            SqlQuery = "INSERT INTO cabecera_documento_separacion (codigo_empresa,codigo_movimiento_sep,fecha,codigo_documento,documento,tipo_auxiliar,codigo_auxiliar,descripcion_auxiliar,codigo_moneda, porcentaje_impuesto,importe_subtotal,importe_impuesto,importe_descuento,importe_total,importe_separacion,codigo_estado,codigo_cajero_venta,codigo_banco,cuenta_banco,tipo_cambio,fecha_creacion,usuario_creacion,maquina_creacion,porcentaje_descuento,codigo_almacen,fecha_recojo,idauditoria) " & _
                                       "VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & nro & "','" & MiFecha(BE.Fecha.Date) & "','','','01','" & BE.Codigo_Auxiliar & "','',@codigo_moneda,'" & BE.Porcentaje_Impuesto & "','" & BE.Importe_SubTotal & "','" & BE.Importe_Impuesto & "','" & BE.Importe_Descuento & "','" & BE.Importe_Total & "','" & BE.Importe_Separacion & "','09','" & BE.Codigo_Cajero_Venta & "',@codigo_banco,@cuenta_banco,'" & BE.Tipo_Cambio & "','" & MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "','" & BE.Porcentaje_Descuento & "',@codigo_almacen,'" & MiFecha(BE.Fecha_Recojo.Date) & "','" & BE.IdAuditoria & "')"
                            command = db.GetSqlStringCommand(SqlQuery)
                            command.CommandTimeout = 100000000
                            ' The four optional text fields are bound as parameters, and a Nothing
                            ' value on BE is stored as "".
                            db.AddInParameter(command, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(command, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                            db.AddInParameter(command, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                            db.AddInParameter(command, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))

                            'insertar detalles
                            SqlQueryDetalle = ""
                            Dim SqlQueryMovimiento As String
                            Dim ParametrosDetalle As New Dictionary(Of String, String)
                            Dim ParametrosMovimiento As New Dictionary(Of String, String)

                            ' The detail and movement batches are built and run only after the
                            ' header insert reports exactly one affected row.
                            If db.ExecuteNonQuery(command, transaction) = 1 Then
                                ' Each detail becomes its own INSERT in a single batch. The
                                ' counter i gives every statement its own parameter names, such as
                                ' @codigo_producto1 and @codigo_producto2.
                                For Each det In BE.Detalles
                                    i = i + 1
                                    SqlQueryDetalle = SqlQueryDetalle & "INSERT INTO detalle_documento_separacion (codigo_empresa,codigo_movimiento_sep,codigo_detalle,codigo_producto,cantidad,precio_unitario,porcentaje_descuento,importe_subtotal,importe_impuesto,importe_total,cantidad_regalo,fecha_creacion,usuario_creacion,maquina_creacion,precio_unitario_real,porc_descuento_real,glosa_descuento,codigo_vendedor) " &
                                                      "VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'," & "'" & nro & "','" & det.Codigo_Detalle & "'," & "@codigo_producto" & i & ",'" & det.Cantidad & "'," & "'" & det.Precio_Unitario & "','" & det.Porcentaje_Descuento & "'," & "'" & det.Importe_SubTotal & "','" & det.Importe_Impuesto & "'," & "'" & det.Importe_Total & "','" & det.Cantidad_Regalo & "'," & "'" & MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & "'" & det.Precio_Unitario_Real & "','" & det.Porc_Descuento_Real & "'," & "@glosa_descuento" & i & "," & "" & IIf(det.Codigo_Vendedor = 0, "NULL", "'" & det.Codigo_Vendedor & "'") & "); "
                                    ' These keys match the numbered placeholders just written into
                                    ' the statement. They are bound in one pass by
                                    ' AgregarParametros.
                                    ParametrosDetalle("@codigo_producto" & i) = det.Codigo_Producto
                                    ParametrosDetalle("@glosa_descuento" & i) = det.Glosa_Descuento
                                Next

                                'insertar movimientos
                                If BE.Movimientos Is Nothing Then
                                    ' With no movement list the movement batch stays empty, and
                                    ' the code commits right after the details.
                                    SqlQueryMovimiento = ""
                                Else
                                    ' An empty but non-Nothing list also leaves this string empty,
                                    ' so it takes the same commit path as Nothing.
                                    SqlQueryMovimiento = ""
                                    ' A single pair of @codigo_documento and @documento parameters
                                    ' is shared by every movement row in the batch.
                                    ParametrosMovimiento("@codigo_documento") = BE.Codigo_Documento
                                    ParametrosMovimiento("@documento") = BE.Documento
                                    For Each mov In BE.Movimientos
                                        j = j + 1
                                        ' Movement rows take the newly allocated number, so they
                                        ' belong to the header inserted above. Their numbered
                                        ' @forma_pagoN and @monedaN parameters follow the same
                                        ' pattern as the detail statements.
                                        SqlQueryMovimiento = SqlQueryMovimiento & "INSERT INTO movimiento_documento_separacion (codigo_empresa,codigo_movimiento_sep,secuencia_movimiento,fecha,tipo_cambio,fecha_creacion,usuario_creacion,maquina_creacion,codigo_forma_pagoventa,codigo_moneda,importe_total,codigo_movimiento_caja,codigo_documento,documento) " &
                                                                                  "VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & nro & "','" & mov.Secuencia_Movimiento & "','" & MiFecha(mov.Fecha.Date) & "','" & mov.Tipo_Cambio & "','" & MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "',@forma_pago" & j & ",@moneda" & j & ",'" & mov.Importe_Total & "','" & mov.Codigo_Movimiento_Caja & "',@codigo_documento,@documento); "
                                        ParametrosMovimiento("@forma_pago" & j) = mov.Codigo_Forma_PagoVenta
                                        ParametrosMovimiento("@moneda" & j) = mov.Codigo_Moneda
                                    Next
                                End If

                                ' All detail INSERTs run as one command, and ExecuteNonQuery
                                ' returns the total rows affected by the batch.
                                command2 = db.GetSqlStringCommand(SqlQueryDetalle)
                                command2.CommandTimeout = 100000000
                                AgregarParametros(db, command2, ParametrosDetalle)
                                ' Each detail statement inserts one row, so the batch must report
                                ' exactly i rows. Any other count falls through to the rollback.
                                If db.ExecuteNonQuery(command2, transaction) = i Then
                                    If SqlQueryMovimiento = "" Then
                                        transaction.Commit()
                                        Return nro
                                    Else
                                        ' Movements run as a separate batch inside the same
                                        ' transaction, after the details have been checked.
                                        Dim command3 As DbCommand = db.GetSqlStringCommand(SqlQueryMovimiento)
                                        command3.CommandTimeout = 100000000
                                        AgregarParametros(db, command3, ParametrosMovimiento)
                                        ' The commit happens only if exactly j movement rows were
                                        ' inserted. Otherwise control reaches the rollback and the
                                        ' method returns 0.
                                        If db.ExecuteNonQuery(command3, transaction) = j Then
                                            transaction.Commit()
                                            Return nro
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This is reached whenever a check fails without an exception, and it undoes
                    ' the audit entry and any rows already inserted.
                    transaction.Rollback()
                    Return 0
                Catch ex As Exception
                    ' Any exception raised inside the transaction rolls it back before being
                    ' rethrown with its message only.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Annuls one document in a single transaction by writing an audit movement with action code 5
    ''' and then setting the header to status '05' with the given reason. It returns False, after
    ''' rolling back, if any step fails its check.
    ''' </summary>
    Public Shared Function Anula(Codigo_Movimiento_Sep As Integer, Motivo_Anulacion As String, IdAuditoria As Integer) As Boolean
        Dim SqlQuery As String = ""
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim transaction As DbTransaction
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                transaction = connection.BeginTransaction
                Try
                    ' As in Nuevo, an id of 0 creates an audit record inside this same
                    ' transaction. Here the new id lives only in the local parameter.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO_SEPARACION", transaction)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, Motivo_Anulacion, transaction) = True Then
                            ' The reason is bound as a parameter, and Nothing is stored as "". The
                            ' audit id, status, time, user and machine are written together in one
                            ' UPDATE.
                            SqlQuery = "UPDATE cabecera_documento_separacion SET idauditoria='" & IdAuditoria & "',codigo_estado='05',motivo_anulacion=@motivo_anulacion,fecha_actualizacion='" & MiFecha(Now) & "',usuario_actualizacion='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualizacion='" & Maquina() & "' WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_movimiento_sep='" & Codigo_Movimiento_Sep & "'"
                            Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
                            command.CommandTimeout = 100000000
                            db.AddInParameter(command, "@motivo_anulacion", DbType.String, If(Motivo_Anulacion, ""))
                            ' Exactly one header must match company and code. An unknown
                            ' Codigo_Movimiento_Sep updates 0 rows, which leads to a rollback and
                            ' a False result.
                            If db.ExecuteNonQuery(command, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Appends payment movements to an existing document identified by BE.Codigo_Movimiento_Sep,
    ''' all in one transaction. The result is True only if every row is inserted.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(BE As Documento_Separacion_BE) As Boolean
        Dim SqlQuery As String
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand
        Dim j As Integer = 0
        Dim transaction As DbTransaction
        Dim Parametros As New Dictionary(Of String, String)

        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                transaction = connection.BeginTransaction
                Try
                    'insertar movimientos
                    SqlQuery = ""
                    ' These two parameters are shared by every movement statement in the batch, as
                    ' they are in Nuevo.
                    Parametros("@codigo_documento") = BE.Codigo_Documento
                    Parametros("@documento") = BE.Documento
                    ' BE.Movimientos must not be Nothing. For Each would throw, and the Catch
                    ' would then roll back and rethrow.
                    For Each mov In BE.Movimientos
                        j = j + 1
                        ' Unlike Nuevo, this method allocates no number and writes no audit entry.
                        ' It relies on the caller's BE.Codigo_Movimiento_Sep and on
                        ' Secuencia_Movimiento values set on each movement.
                        SqlQuery = SqlQuery & "INSERT INTO movimiento_documento_separacion (codigo_empresa,codigo_movimiento_sep,secuencia_movimiento,fecha,tipo_cambio,fecha_creacion,usuario_creacion,maquina_creacion,codigo_forma_pagoventa,codigo_moneda,importe_total,codigo_movimiento_caja,codigo_documento,documento) " &
                                              "VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & BE.Codigo_Movimiento_Sep & "','" & mov.Secuencia_Movimiento & "','" & MiFecha(mov.Fecha.Date) & "','" & mov.Tipo_Cambio & "','" & MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "',@forma_pago" & j & ",@moneda" & j & ",'" & mov.Importe_Total & "','" & mov.Codigo_Movimiento_Caja & "',@codigo_documento,@documento); "
                        Parametros("@forma_pago" & j) = mov.Codigo_Forma_PagoVenta
                        Parametros("@moneda" & j) = mov.Codigo_Moneda
                    Next

                    command = db.GetSqlStringCommand(SqlQuery)
                    command.CommandTimeout = 100000000
                    AgregarParametros(db, command, Parametros)
                    ' Each statement inserts one row, so the batch must report j rows before the
                    ' commit.
                    If db.ExecuteNonQuery(command, transaction) = j Then
                        transaction.Commit()
                        Return True
                    End If
                    ' A row-count mismatch undoes every movement inserted by this call.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the detail lines of one document for editing or sale, with product flags that default
    ''' to 'N' and stock read from saldos_almacen. The store is chosen through
    ''' m_parametro_puntoventa, which is joined on company only.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Codigo_Movimiento_Sep As Integer) As DataTable
        ' stock_fecha is returned twice, as stock_fecha and as stock. total_afecto, total_inafecto
        ' and codigo_ubicacion are constant columns (0.0, 0.0 and 0). Missing product or stock
        ' data comes back as '' or 0.0 instead of NULL.
        Dim SqlQuery As String = "SELECT a.codigo_detalle,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(b.flag_inafecto,'N') AS flag_inafecto,a.cantidad,a.precio_unitario,a.porcentaje_descuento,a.importe_subtotal,a.importe_impuesto,a.importe_total,ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex,ISNULL(b.codigo_unimed,'') AS codigo_unimed,0.0 AS total_afecto,0.0 AS total_inafecto,ISNULL(a.cantidad_regalo,0.0) AS cantidad_regalo,a.precio_unitario_real,a.porc_descuento_real,ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,0 AS codigo_ubicacion,ISNULL(b.codigo_generico,'') AS codigo_generico,ISNULL(a.glosa_descuento,'') AS glosa_descuento FROM detalle_documento_separacion a LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa LEFT JOIN m_parametro_puntoventa c ON a.codigo_empresa=c.codigo_empresa LEFT JOIN saldos_almacen d ON a.codigo_empresa=d.codigo_empresa AND c.codigo_almacen=d.codigo_almacen AND a.codigo_producto=d.codigo_producto WHERE a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.codigo_movimiento_sep='" & Codigo_Movimiento_Sep & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the documents of one auxiliar that are in status '09' or '01'. A document created by
    ''' Nuevo ('09') appears here until Anula or ActualizaEstado changes its status.
    ''' </summary>
    Public Shared Function ListarTodos(Codigo_Auxiliar As Integer) As DataTable
        ' The cantidad column is the sum of the document's detail quantities, so a document
        ' without details still shows, with a NULL cantidad.
        Dim SqlQuery As String = "select a.codigo_movimiento_sep,a.fecha,a.tipo_cambio,a.importe_total,a.importe_separacion,sum(b.cantidad) as cantidad,c.abreviado as mon from cabecera_documento_separacion a left join detalle_documento_separacion b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_sep = b.codigo_movimiento_sep left join m_moneda c on a.codigo_moneda=c.codigo_moneda where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and a.Codigo_Auxiliar='" & Codigo_Auxiliar & "' and (a.codigo_estado='09' or a.codigo_estado='01') group by a.codigo_movimiento_sep,a.fecha,a.tipo_cambio,a.importe_total,a.importe_separacion,c.abreviado "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
        Try
            ' This is the only command in the class that does not raise CommandTimeout, so it
            ' keeps the provider's default.
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back itself, so the caller
    ''' owns the outcome.
    ''' </summary>
    Public Shared Function ActualizaEstado(Codigo_Movimiento_Sep As Integer, Codigo_Documento As String, Documento As String, Amortizacion_Sep As Boolean, transaction As DbTransaction) As Boolean
        ' A code of 0 means there is no document to update, and it is reported as success so the
        ' caller can continue.
        If Codigo_Movimiento_Sep = 0 Then
            Return True
        End If
        ' When Amortizacion_Sep is True the status is left unchanged, and the method still returns
        ' True.
        If Amortizacion_Sep = True Then
            Return True
        End If
        ' Sets status '11' and records the document codes. The timestamp comes from the database
        ' server's getdate() rather than from MiFecha(Now) as elsewhere in this class.
        Dim SqlQuery As String = "UPDATE cabecera_documento_separacion SET codigo_estado='11',CODIGO_DOCUMENTO=@codigo_documento,DOCUMENTO=@documento,fecha_actualizacion=getdate(),usuario_actualizacion='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualizacion='" & Maquina() & "' where codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_sep='" & Codigo_Movimiento_Sep & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(SqlQuery)
        ' A Nothing code or document number is stored as "".
        db.AddInParameter(command, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(command, "@documento", DbType.String, If(Documento, ""))
        Try
            ' The update counts only if exactly one header matched. A False result leaves the
            ' rollback decision to the caller.
            If db.ExecuteNonQuery(command, transaction) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
