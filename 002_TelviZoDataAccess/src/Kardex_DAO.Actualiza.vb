' Rewrites an existing kardex movement, meaning a cabecera_kardex row and its detalle_kardex rows,
' inside one database transaction. It can save a linked voucher first, and afterwards it can
' update or create an inverse movement. Actualiza ensures an audit id, logs an audit movement,
' updates the header, deletes every detail row of the kardex and reinserts the current Detalles as
' one batched command. Any unmet step rolls back and returns False, and exceptions roll back and
' are rethrown. The inverse movement is handled only after the first transaction commits, so it
' never shares that transaction.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe


Partial Public Class Kardex_DAO

#Region "Actualización de Movimientos de Inventario"
    ''' <summary>
    ''' Returns True only when every required step succeeded. It returns False when the audit log,
    ''' the header update or the detail count check fails, and every write made in the transaction
    ''' up to that point is rolled back. BEMovInverso and BEVoucher are optional, and passing
    ''' Nothing skips their handling.
    ''' </summary>
    Public Shared Function Actualiza(BE As Kardex_BE, Optional BEMovInverso As Kardex_BE = Nothing, Optional BEVoucher As Voucher_BE = Nothing) As Boolean

        Dim miConexion As New SqlDatabase(General.Conexion)
        ' Counts the detail rows added to the batch. It is the suffix for each row's parameter
        ' names, and it is also the minimum affected-row count the batch must report.
        Dim secuencia As Integer = 0
        Dim secuencia_voucher As Integer = 0

        Try
            Using unaConexion As DbConnection = miConexion.CreateConnection()
                unaConexion.Open()
                ' The same transaction is passed to the audit and voucher DAO calls, so their
                ' writes commit or roll back together with the kardex header and detail.
                Dim unaTransaccion As DbTransaction = unaConexion.BeginTransaction

                Try

                    Dim sSQL, sSQL_Detalle As String
                    Dim unaOrden As DbCommand

                    ' An audit id is created only when the entity has none. BE keeps the assigned
                    ' id on the object even if the transaction is later rolled back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", unaTransaccion)
                    End If

                    ' The voucher is written only when one is supplied and its Codigo_Libro is not
                    ' Nothing. It goes through Voucher_DAO.Nuevo when IdVoucher is 0 and through
                    ' Voucher_DAO.Actualiza otherwise.
                    If Not IsNothing(BEVoucher) Then

                        If Not IsNothing(BEVoucher.Codigo_Libro) Then

                            If BEVoucher.IdVoucher = 0 Then
                                secuencia_voucher = Voucher_DAO.Nuevo(BEVoucher, unaTransaccion)
                            Else
                                secuencia_voucher = Voucher_DAO.Actualiza(BEVoucher, unaTransaccion)
                            End If

                        End If

                    End If


                    ' A non-positive audit id skips all writes, and execution falls through to the
                    ' rollback and the False return.
                    If BE.IdAuditoria > 0 Then

                        ' Left caps the glosa at 100 characters for the audit entry, and it yields
                        ' an empty string when Glosa is Nothing. A False result from
                        ' Nuevo_Movimientos also leads to the rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, Left(BE.Glosa, 100), unaTransaccion) Then

                            '.- Cabecera
                            sSQL = "UPDATE cabecera_kardex SET " & _
                                   "codigo_documento=@codigo_documento," & _
                                   "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                                   "fecha_traslado='" & Left(Definiciones.MiFecha(BE.Fecha_traslado), 8) & "'," & _
                                   "tipo_persona=" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                   "idpersona=" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                   "tipo_cambio_almacen='" & BE.Tipo_Cambio_Almacen & "'," & _
                                   "nombre=@nombre," & _
                                   "glosa=@glosa," & _
                                   "codigo_moneda=@codigo_moneda," & _
                                   "direccion_entrega=@direccion_entrega," & _
                                   "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," & _
                                   "usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                   "maquina_actualiza='" & Definiciones.Maquina & "'," & _
                                   "idauditoria='" & BE.IdAuditoria & "'," & _
                                   "codigo_documento_factura=@codigo_documento_factura," & _
                                   "numero_documento_factura=@numero_documento_factura," & _
                                   "codigo_transportista=" & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & ", " & _
                                   "idmaquinaria=" & BE.Idmaquinaria & ", " & _
                                   "idalmacen=" & BE.IdAlmacen & ", " & _
                                   "idtransportista=" & BE.Codigo_Transportista & ", " & _
                                   "idmovimiento=" & BE.IdMovimiento & ", " & _
                                   "numero_serie=" & BE.Numero_Serie & ", " & _
                                   "iddistribucion=" & IIf(BE.Iddistribucion = 0, "Null", BE.Iddistribucion) & ", " & _
                                   "idkardex_origen=" & IIf(BE.Idkardex_origen = 0, "NULL", "'" & BE.Idkardex_origen & "'") & ", " & _
                                   "idalmacen_destino=" & IIf(BE.Idalmacen_destino = 0, "NULL", "'" & BE.Idalmacen_destino & "'") & ", " & _
                                   "idobra=" & IIf(BE.Idobra = 0, "NULL", "'" & BE.Idobra & "'") & ", " & _
                                   "idsucursal_referencia=" & IIf(BE.Idsucursal_referencia = 0, "NULL", "'" & BE.Idsucursal_referencia & "'") & ", " & _
                                   "idpersona_referencia=" & IIf(BE.Idpersona_referencia = 0, "NULL", "'" & BE.Idpersona_referencia & "'") & ", " & _
                                   "codigo_punto_emision_referencia=" & IIf(BE.Codigo_punto_emision = 0, "NULL", "'" & BE.Codigo_punto_emision & "'") & " " & _
                                   ",codigo_guia_almacen=" & IIf(BE.Codigo_guia_alamcen = 0, "NULL", "'" & BE.Codigo_guia_alamcen & "'") & " " & _
                                   ",codigo_almacen=@codigo_almacen " & _
                                   ",codigo_empresa=@codigo_empresa " & _
                                   ",idpersona_referencia2=" & IIf(BE.idpersona_referencia2 = 0, "NULL", "'" & BE.idpersona_referencia2 & "'") & " " & _
                                   ",idvoucher=" & IIf(BE.idvoucher = 0, "NULL", "'" & BE.idvoucher & "'") & " " & _
                                   ",folio=@folio " & _
                                   "WHERE idkardex='" & BE.IdKardex & "'"

                            ' Free-text and code fields are sent as parameters. Numeric ids, dates
                            ' and the audit id are concatenated directly into the SQL. Each id
                            ' equal to 0 is written as NULL, except idmaquinaria, idalmacen,
                            ' idtransportista, idmovimiento and numero_serie, which are always
                            ' written as their value.
                            unaOrden = miConexion.GetSqlStringCommand(sSQL)
                            unaOrden.CommandTimeout = 100000000
                            ' If(x, "") stores an empty string rather than NULL when Nombre, Glosa
                            ' or Direccion_entrega is Nothing. The factura, almacen, empresa and
                            ' folio fields go through TextoONulo and become NULL instead.
                            miConexion.AddInParameter(unaOrden, "@nombre", DbType.String, If(BE.Nombre, ""))
                            miConexion.AddInParameter(unaOrden, "@glosa", DbType.String, If(BE.Glosa, ""))
                            miConexion.AddInParameter(unaOrden, "@direccion_entrega", DbType.String, If(BE.Direccion_entrega, ""))
                            miConexion.AddInParameter(unaOrden, "@codigo_documento", DbType.String, "" & BE.Codigo_Documento)
                            miConexion.AddInParameter(unaOrden, "@codigo_moneda", DbType.String, "" & BE.Codigo_Moneda)
                            miConexion.AddInParameter(unaOrden, "@codigo_documento_factura", DbType.String, TextoONulo(BE.Codigo_Documento_Factura))
                            miConexion.AddInParameter(unaOrden, "@numero_documento_factura", DbType.String, TextoONulo(BE.Numero_Documento_Factura))
                            miConexion.AddInParameter(unaOrden, "@codigo_almacen", DbType.String, TextoONulo(BE.Codigo_almacen))
                            miConexion.AddInParameter(unaOrden, "@codigo_empresa", DbType.String, TextoONulo(BE.Codigo_empresa))
                            miConexion.AddInParameter(unaOrden, "@folio", DbType.String, TextoONulo(BE.folio))

                            ' At least one header row must match BE.IdKardex. Zero affected rows
                            ' means the kardex does not exist, and the method rolls back and
                            ' returns False.
                            If miConexion.ExecuteNonQuery(unaOrden, unaTransaccion) >= 1 Then


                                ' For consignment movements ("S") only the header is updated. The
                                ' existing detail rows are left untouched, and the voucher and
                                ' inverse movement steps after this point are skipped.
                                If BE.Flag_consignacion = "S" Then
                                    unaTransaccion.Commit()
                                    Return True
                                End If

                                '.- Detalle: Se elimina todo el detalle y se vuelven a ingresar con los nuevos registros
                                sSQL_Detalle = "DELETE FROM detalle_kardex WHERE idkardex='" & BE.IdKardex & "'"
                                ' The delete runs inside the transaction. If the reinsert later
                                ' fails, the rollback restores the previous detail rows.
                                Dim unaOrden_Detalle As DbCommand = miConexion.GetSqlStringCommand(sSQL_Detalle)

                                unaOrden_Detalle.CommandTimeout = 100000000
                                miConexion.ExecuteNonQuery(unaOrden_Detalle, unaTransaccion)

                                sSQL_Detalle = ""
                                unaOrden_Detalle.Dispose()

                                ' The dictionary collects the parameters for the single batched
                                ' INSERT command. @codigo_almacen and @codigo_empresa are added
                                ' once and shared by every detail row.
                                Dim parametrosDetalle As New Dictionary(Of String, Object)
                                ' VB's Trim turns Nothing into "", so Nothing and whitespace-only
                                ' codes both become NULL here. The header used TextoONulo, which
                                ' keeps whitespace-only text.
                                parametrosDetalle.Add("@codigo_almacen", If(Trim(BE.Codigo_almacen) = "", CObj(DBNull.Value), CObj(BE.Codigo_almacen)))
                                parametrosDetalle.Add("@codigo_empresa", If(Trim(BE.Codigo_empresa) = "", CObj(DBNull.Value), CObj(BE.Codigo_empresa)))

                                ' Each detail gets parameter names suffixed with the running
                                ' counter. For example, two details produce @codigo_producto1 and
                                ' @codigo_producto2. The stored secuencia column comes from
                                ' unDetalle.Secuencia, not from this counter.
                                For Each unDetalle As Kardex_BE.DetalleBE In BE.Detalles
                                    secuencia = secuencia + 1
                                    parametrosDetalle.Add("@glosa_detalle" & secuencia, "" & unDetalle.Glosa_detalle)
                                    parametrosDetalle.Add("@codigo_producto" & secuencia, "" & unDetalle.Codigo_Producto)
                                    parametrosDetalle.Add("@codigo_unimed" & secuencia, TextoONulo(unDetalle.Codigo_UniMed))
                                    parametrosDetalle.Add("@partida" & secuencia, If(Trim(unDetalle.Partida) = "", CObj(DBNull.Value), CObj(unDetalle.Partida)))
                                    parametrosDetalle.Add("@codigo_producto_conversion" & secuencia, TextoONulo(unDetalle.Codigo_producto_conversion))
                                    ' An empty Flag_inafecto defaults to "N".
                                    parametrosDetalle.Add("@flag_inafecto" & secuencia, IIf(unDetalle.Flag_inafecto = "", "N", unDetalle.Flag_inafecto))
                                    ' A numero_lote equal to Nothing is stored as NULL.
                                    parametrosDetalle.Add("@numero_lote" & secuencia, If(unDetalle.numero_lote = Nothing, CObj(DBNull.Value), CObj(unDetalle.numero_lote)))

                                    ' Every row takes its date, tipo_persona, idpersona,
                                    ' tipo_cambio, idkardex and codigo_guia_almacen from the
                                    ' header BE, and codigo_estado is fixed at '01'. The INSERT
                                    ' statements are joined with "; " so the whole batch runs as
                                    ' one command.
                                    sSQL_Detalle = sSQL_Detalle & _
                                                   "INSERT INTO detalle_kardex (" & _
                                                   "secuencia,idmovimiento," & _
                                                   "fecha,codigo_estado," & _
                                                   "cantidad,precio_unitario," & _
                                                   "codigo_producto,valor_manual," & _
                                                   "codigo_unimed," & _
                                                   "tipo_cambio," & _
                                                   "costo_movimiento," & _
                                                   "costo_movimientod," & _
                                                   "tipo_persona," & _
                                                   "idpersona," & _
                                                   "idorden," & _
                                                   "cantidad_atendida_orden_compra," & _
                                                   "idrequerimiento," & _
                                                   "cantidad_atendida_requerimiento," & _
                                                   "partida," & _
                                                   "idkardex," & _
                                                   "idmaquinaria," & _
                                                   "glosa_detalle" & _
                                                   ",codigo_guia_almacen" & _
                                                   ",codigo_almacen" & _
                                                   ",codigo_empresa" & _
                                                   ",codigo_producto_conversion" & _
                                                   ",idsolicitud" & _
                                                   ",flag_inafecto" & _
                                                   ",idpedido" & _
                                                   ",iditem_frente" & _
                                                   ",numero_lote" & _
                                                   ")" & _
                                                   "VALUES ('" & unDetalle.Secuencia & _
                                                   "','" & BE.IdMovimiento & "'," & _
                                                   "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & _
                                                   "'" & unDetalle.Cantidad & "','" & unDetalle.Precio_Unitario & "'," & _
                                                   "@codigo_producto" & secuencia & ",'" & unDetalle.Valor_manual & "'," & _
                                                   "@codigo_unimed" & secuencia & "," & _
                                                   "'" & BE.Tipo_Cambio_Almacen & "'," & _
                                                   "'" & unDetalle.Costo_Movimiento & "'," & _
                                                   "'" & unDetalle.Costo_MovimientoD & "'," & _
                                                   IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                                   IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                                   IIf(unDetalle.IdOrden = 0, "NULL", "'" & unDetalle.IdOrden & "'") & ",'" & _
                                                   unDetalle.Cantidad_Atendida_Orden_Compra & "'," & _
                                                   IIf(unDetalle.IdRequerimiento = 0, "NULL", "'" & unDetalle.IdRequerimiento & "'") & ",'" & _
                                                   unDetalle.Cantidad_Atendida_Requerimiento & "'," & _
                                                   "@partida" & secuencia & ",'" & _
                                                   BE.IdKardex & "'," & _
                                                   IIf(Trim(unDetalle.Idmaquinaria) = "", "NULL", "'" & unDetalle.Idmaquinaria & "'") & ", " & _
                                                   "@glosa_detalle" & secuencia & "," & _
                                                   IIf(Trim(BE.Codigo_guia_alamcen) = 0, "NULL", "'" & BE.Codigo_guia_alamcen & "'") & ", " & _
                                                   "@codigo_almacen, " & _
                                                   "@codigo_empresa," & _
                                                   "@codigo_producto_conversion" & secuencia & ", " & _
                                                   IIf(unDetalle.Idsolicitud = 0, "NULL", "'" & unDetalle.Idsolicitud & "'") & "," & _
                                                   "@flag_inafecto" & secuencia & ", " & _
                                                   IIf(unDetalle.idpedido = 0, "NULL", "'" & unDetalle.idpedido & "'") & ", " & _
                                                   IIf(unDetalle.iditem_frente = 0, "NULL", "'" & unDetalle.iditem_frente & "'") & _
                                                   ",@numero_lote" & secuencia & _
                                                   "); "

                                Next

                                ' With no details, the command text becomes "SELECT 0" only so a
                                ' valid command exists. The OrElse below short-circuits, so that
                                ' command is never executed.
                                unaOrden_Detalle = miConexion.GetSqlStringCommand(If(secuencia = 0, "SELECT 0", sSQL_Detalle))
                                unaOrden_Detalle.CommandTimeout = 100000000
                                ' Every collected parameter, including the DBNull ones, is added
                                ' with DbType.String.
                                For Each parametro As KeyValuePair(Of String, Object) In parametrosDetalle
                                    miConexion.AddInParameter(unaOrden_Detalle, parametro.Key, DbType.String, parametro.Value)
                                Next

                                ' Each INSERT affects one row, so the batch must report at least
                                ' as many rows as there are details. For example, 3 details need a
                                ' result of 3 or more. A lower count falls through to the
                                ' rollback.
                                If secuencia = 0 OrElse miConexion.ExecuteNonQuery(unaOrden_Detalle, unaTransaccion) >= secuencia Then

                                    ' The main movement is committed before the inverse movement
                                    ' is touched. If the inverse step then returns False or
                                    ' throws, the header and detail changes above stay committed.
                                    If Not IsNothing(BEMovInverso) Then
                                        unaTransaccion.Commit()

                                        ' An inverse movement that already exists is linked back
                                        ' to this kardex and rewritten by a recursive Actualiza.
                                        ' Passing Nothing for both optional arguments keeps the
                                        ' recursion to one level.
                                        If BEMovInverso.IdKardex <> 0 Then
                                            BEMovInverso.Idkardex_origen = BE.IdKardex
                                            If Not Actualiza(BEMovInverso, Nothing, Nothing) Then Return False
                                        Else
                                            If Not IsNothing(BEMovInverso) Then
                                                ' Clearing IdAuditoria and IdKardex lets Nuevo treat
                                                ' the inverse movement as a new record, with a fresh
                                                ' audit id, that points back through
                                                ' Idkardex_origen.
                                                BEMovInverso.IdAuditoria = 0
                                                BEMovInverso.IdKardex = 0
                                                BEMovInverso.Idkardex_origen = BE.IdKardex

                                                ' A reference is appended to the inverse glosa,
                                                ' using "GS" for document code "005" and "PS"
                                                ' otherwise. For example, serie 1 and document 45
                                                ' give "| GS 001-000045".
                                                If BE.Codigo_Documento = "005" Then
                                                    BEMovInverso.Glosa = BEMovInverso.Glosa & "| GS " & Format(BE.Numero_Serie, "000") & "-" & Format(BE.Numero_Documento, "000000")
                                                Else
                                                    BEMovInverso.Glosa = BEMovInverso.Glosa & "| PS " & Format(BE.Numero_Serie, "000") & "-" & Format(BE.Numero_Documento, "000000")
                                                End If

                                                Dim IdKardexDestino As Integer
                                                ' The id returned by Nuevo is stored as this
                                                ' kardex's idkardex_destino.
                                                IdKardexDestino = Nuevo(BEMovInverso, Nothing, Nothing, Nothing, Nothing, Nothing)

                                                ' This update also filters by the idempresa app
                                                ' setting. The header update above filtered by
                                                ' idkardex alone.
                                                sSQL = "update cabecera_kardex set idkardex_destino = '" &
                                                       IdKardexDestino & "' where idkardex='" & BE.IdKardex & "' and idempresa='" &
                                                       ConfigurationManager.AppSettings("idempresa") & "'"

                                                unaOrden.Dispose()

                                                unaOrden = miConexion.GetSqlStringCommand(sSQL)
                                                unaOrden.CommandTimeout = 100000000

                                                ' The command runs without the committed
                                                ' transaction, so the database object executes it on
                                                ' its own connection. Its affected-row count is not
                                                ' checked.
                                                miConexion.ExecuteNonQuery(unaOrden)
                                            End If
                                        End If


                                    Else
                                        unaTransaccion.Commit()
                                    End If

                                    Return True

                                End If

                            End If

                        End If
                    End If
                    ' This point is reached only when a guard above failed: a non-positive audit
                    ' id, a failed audit log, a header update that matched no rows, or a short
                    ' detail count.
                    unaTransaccion.Rollback()
                    Return False

                Catch ex As Exception
                    ' After Commit or Rollback, the transaction's Connection becomes Nothing.
                    ' Rollback is therefore attempted only while the transaction is still active,
                    ' for example when an exception is raised after the commit.
                    If unaTransaccion.Connection IsNot Nothing Then unaTransaccion.Rollback()
                    ' Only the message is kept. The new Exception drops the original type and
                    ' stack trace.
                    Throw New Exception(ex.Message)
                End Try


            End Using
        Catch ex As Exception
            ' Exceptions from opening the connection, or rethrown from the inner block, are
            ' wrapped again, and again only the message is kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns an empty text value into DBNull for a parameter. VB's string equality treats Nothing
    ''' as equal to "", so Nothing also becomes DBNull, while whitespace-only text is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function TextoONulo(valor As String) As Object
        If valor = "" Then Return DBNull.Value
        Return valor
    End Function
#End Region


End Class
