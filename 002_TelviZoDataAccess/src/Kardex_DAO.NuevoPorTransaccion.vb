' Inserts one stock movement (kardex) as a header row in cabecera_kardex plus all its lines in
' detalle_kardex, inside a transaction owned by the caller. Codes 005 and 035 take their document
' number from a document series; every other code takes it from the warehouse counter. The same
' source is then advanced through the matching DAO. The header is inserted first and its identity
' is read back and stamped on every detail row. The new id is returned only when the counter
' update succeeds; other outcomes roll the transaction back, and committing is left to the caller.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Configuration

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Returns the new kardex id on success. It rolls back and returns 0 when a row count or
    ''' counter update falls short. It rolls back and throws on any exception. It never commits the
    ''' transaction it is given.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Kardex_BE, ByVal IdTransaccion As Integer, ByVal transaction As Data.Common.DbTransaction) As Integer

        Dim sql, sql_detalle As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd, cmd_detalle As DbCommand
        Dim filas As Integer = 0
        Dim IdKardex As Integer = 0
        Dim numero_documento As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Try
                    ' The header always stores 0 as its audit id, whatever the caller had set.
                    BE.IdAuditoria = 0
                    sql = ""
                    ' For series documents, an explicit Numero_Documento above 0 wins; otherwise
                    ' the next number is numero_actual + 1, so 41 gives 42. The lookup must return
                    ' at least one row.
                    If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                        Dim dt As New DataTable
                        dt = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie(BE.Codigo_Documento, BE.Numero_Serie, BE.idempresa)
                        If BE.Numero_Documento > 0 Then
                            numero_documento = BE.Numero_Documento
                        Else
                            numero_documento = dt.Rows(0).Item("numero_actual") + 1
                        End If
                    Else
                        ' Other codes read the warehouse counter, with "S" for code 008 and "I"
                        ' for every other code.
                        numero_documento = Almacen_DAO.Obtener_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, 0)
                    End If
                    ' The header SQL mixes literal values with named parameters. Each id of 0 and
                    ' each empty invoice field becomes a NULL literal, the state is fixed at '10'
                    ' and all four flags at 'N'.
                    sql += "INSERT INTO cabecera_kardex (codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona,nombre,glosa,codigo_estado,codigo_moneda,flag_pos,flag_diferido,flag_rapido,flag_recepcionado,idmovimiento,idauditoria,codigo_documento_factura,numero_documento_factura,idempresa,idalmacen,idtransportista,idmaquinaria,iddistribucion,idtransaccion,fecha_traslado,direccion_entrega,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (" & "@codigo_documento" & "," & "@numero_serie" & ",'" & numero_documento & "'" & ",'"
                    sql += Definiciones.MiFecha(BE.Fecha.Date) & "'" & "," & "'" & BE.Tipo_Cambio_Almacen & "'" & "," & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & ""
                    sql += "," & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & "@nombre" & "," & "@glosa" & "," & "'10'," & "@codigo_moneda" & "," & "'N','N','N','N'," & "'" & BE.IdMovimiento & "','" & BE.IdAuditoria & "'," & "" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "@codigo_documento_factura") & ","
                    ' An idempresa of 0 falls back to the idempresa application setting.
                    sql += "" & IIf(BE.Numero_Documento_Factura = "", "NULL", "@numero_documento_factura") & "," & "'" & IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'," & "'" & BE.IdAlmacen & "'" & "," & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & "," & IIf(BE.Idmaquinaria = 0, "NULL", "'" & BE.Idmaquinaria & "'") & "," & IIf(BE.Iddistribucion = 0, "NULL", BE.Iddistribucion) & "," & IIf(IdTransaccion = 0, "NULL", "'" & IdTransaccion & "'")
                    ' A Fecha_traslado left at the default date is stored as NULL; otherwise only
                    ' the first 8 characters of the formatted date are kept.
                    sql += "," & IIf(BE.Fecha_traslado = #12:00:00 AM#, "NULL", "'" & Left(Definiciones.MiFecha(BE.Fecha_traslado), 8) & "'") & "," & IIf(BE.Direccion_entrega = Nothing, "NULL", "@direccion_entrega")
                    sql += ",getdate()" & ",'" & ConfigurationManager.AppSettings("usuario_id") & "'" & ",'" & Definiciones.Maquina & "'" & ")"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' Every parameter is added even when the SQL text used NULL in its place, in
                    ' which case the statement does not reference it. Nothing values are sent as
                    ' empty strings.
                    db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                    db.AddInParameter(cmd, "@numero_serie", DbType.String, If(BE.Numero_Serie, ""))
                    db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                    db.AddInParameter(cmd, "@codigo_documento_factura", DbType.String, If(BE.Codigo_Documento_Factura, ""))
                    db.AddInParameter(cmd, "@nombre", DbType.String, If(BE.Nombre, ""))
                    db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                    db.AddInParameter(cmd, "@numero_documento_factura", DbType.String, If(BE.Numero_Documento_Factura, ""))
                    db.AddInParameter(cmd, "@direccion_entrega", DbType.String, If(BE.Direccion_entrega, ""))
                    If db.ExecuteNonQuery(cmd, transaction) >= 1 Then

                        cmd.Dispose()
                        sql = ""

                        ' @@IDENTITY is read on the same transaction right after the header
                        ' insert, giving the id that links each detail row to its header.
                        sql = "SELECT @@IDENTITY"

                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        IdKardex = db.ExecuteScalar(cmd, transaction)

                        sql_detalle = ""
                        sql_detalle = "INSERT INTO detalle_kardex (secuencia,idmovimiento,fecha,codigo_estado,cantidad,precio_unitario,codigo_producto,valor_manual,codigo_unimed,tipo_cambio,costo_movimiento,tipo_persona,idpersona,idorden,cantidad_atendida_orden_compra,idrequerimiento,cantidad_atendida_requerimiento,partida,idkardex,idsolicitud,precio_venta,glosa_detalle,idpedido,numero_lote,costo_movimientoD) VALUES "
                        For Each row As Kardex_BE.DetalleBE In BE.Detalles
                            filas += 1
                            ' Each line becomes one tuple of a single multi-row INSERT, and its
                            ' string parameters are suffixed with its 1-based position, so the
                            ' second line uses @codigo_producto2 and @glosa_detalle2. Cost is
                            ' computed on the server as the product's cost for this warehouse (0
                            ' when none) times the quantity. costo_movimientoD divides that cost
                            ' by the current selling exchange rate.
                            sql_detalle += " ('" & row.Secuencia & "','" & BE.IdMovimiento & "'," & "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & "'" & row.Cantidad & "','" & row.Precio_Unitario & "'," & "@codigo_producto" & filas & ",'N'," & "" & IIf(row.Codigo_UniMed = "", "NULL", "@codigo_unimed" & filas) & "," & "'" & BE.Tipo_Cambio_Almacen & "'," & "(IsNull(dbo.OBTIENECOSTOFECHA(1," & BE.IdAlmacen & ",GETDATE()," & "@codigo_producto" & filas & ",'01'),0) * " & row.Cantidad & ")" & "," & "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & IIf(row.IdOrden = 0, "NULL", "'" & row.IdOrden & "'") & "," & "'" & row.Cantidad_Atendida_Orden_Compra & "'," & "" & IIf(row.IdRequerimiento = 0, "NULL", "'" & row.IdRequerimiento & "'") & "," & "'" & row.Cantidad_Atendida_Requerimiento & "'," & "" & IIf(Trim(row.Partida) = "", "NULL", "@partida" & filas) & "," & "'" & IdKardex & "'," & IIf(row.Idsolicitud = 0, "NULL", row.Idsolicitud) & ",'" & row.Precio_venta & "', " & "@glosa_detalle" & filas & ",'" & row.idpedido & "'" & "," & IIf(row.numero_lote = Nothing, "NULL", "@numero_lote" & filas) & "" & ",((IsNull(dbo.OBTIENECOSTOFECHA(1," & BE.IdAlmacen & ",GETDATE()," & "@codigo_producto" & filas & ",'01'),0) * " & row.Cantidad & ") / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE())) " & "),"
                        Next
                    End If
                    ' Drops the comma left after the last tuple.
                    sql_detalle = sql_detalle.Substring(0, sql_detalle.Length - 1)
                    cmd_detalle = db.GetSqlStringCommand(sql_detalle)
                    cmd_detalle.CommandTimeout = 100000000
                    Dim indice As Integer = 0
                    ' Walks Detalles in the same order as the SQL loop, so indice matches the
                    ' suffix that filas gave each tuple.
                    For Each row As Kardex_BE.DetalleBE In BE.Detalles
                        indice += 1
                        db.AddInParameter(cmd_detalle, "@glosa_detalle" & indice, DbType.String, If(row.Glosa_detalle, ""))
                        db.AddInParameter(cmd_detalle, "@codigo_producto" & indice, DbType.String, If(row.Codigo_Producto, ""))
                        db.AddInParameter(cmd_detalle, "@codigo_unimed" & indice, DbType.String, If(row.Codigo_UniMed, ""))
                        db.AddInParameter(cmd_detalle, "@partida" & indice, DbType.String, If(row.Partida, ""))
                        ' A missing lot number is sent as DBNull rather than as an empty string.
                        db.AddInParameter(cmd_detalle, "@numero_lote" & indice, DbType.String, IIf(row.numero_lote = Nothing, DBNull.Value, row.numero_lote))
                    Next
                    ' At least one affected row per line is required before the document counter
                    ' is advanced. For series documents, the number just used is passed to the
                    ' series update.
                    If db.ExecuteNonQuery(cmd_detalle, transaction) >= filas Then

                        If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                            If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, numero_documento, transaction, BE.idempresa, "", CInt(ConfigurationManager.AppSettings("idsucursal"))) Then
                                Return IdKardex
                            End If
                        Else
                            ' The warehouse counter is advanced using the warehouse's current
                            ' audit id, and the id is returned only if that update reports
                            ' success.
                            If Almacen_DAO.Actualiza_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, Almacen_DAO.Obtener_IdAuditoria(BE.IdAlmacen), transaction, 0) Then
                                Return IdKardex
                            End If
                        End If
                    End If

                    ' Reached when any row count or counter update falls short. The caller's
                    ' transaction is rolled back here, and 0 signals the failure.
                    transaction.Rollback()
                    Return 0

                Catch ex As Exception
                    ' On any exception the transaction is rolled back and only the message is
                    ' rethrown, so the original exception type and stack trace are lost.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Errors from opening the connection also surface here, wrapped once more as a plain
            ' Exception with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
