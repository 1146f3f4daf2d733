' Cancels or removes inventory movement documents (kardex headers and details), numbers them, and
' keeps linked vouchers, requirements, purchase orders and separations in step. The full Anula
' opens its own connection and transaction and marks the header cancelled ('05'). In that same
' transaction it clears movement links and production costs and cancels the linked voucher. After
' the commit, it recomputes purchase-order attendance and separation states. The
' transaction-taking Anula overload and Extorna work inside the caller's transaction and touch
' only the two kardex tables. ActualizaCabecera and actualizaAtencionOC each manage their own
' connection and transaction.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class Kardex_DAO

#Region " Metodos Generador "
    ''' <summary>
    ''' Returns True when the batched header update affects at least one row and False when it
    ''' affects none. Every failure is rethrown as a plain Exception carrying only the original
    ''' message, so the original exception type and stack trace are lost to callers.
    ''' </summary>
    Public Shared Function Anula(IdKardex As Integer, IdAuditoria As Integer, Documento As String, Optional idalmacen As Integer = 0, Optional idVoucher As Integer = 0) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim cmdDetalle As Common.DbCommand
        Dim sql As String
        Dim sqlDetalle As String

        Dim dtDetalle As New DataTable
        Dim cnx As Common.DbConnection
        Dim tx As Common.DbTransaction
        Try
            cnx = db.CreateConnection
            Using cnx
                cnx.Open()

                tx = cnx.BeginTransaction
                Try

                    ' Whatever audit id the caller passes is replaced here, so both the voucher
                    ' cancellation and the header update below always receive 0.
                    IdAuditoria = 0
                    ' The voucher is cancelled inside tx, so it is undone together with the kardex
                    ' changes if anything later in the transaction fails. The note names Documento
                    ' only when it is non-empty.
                    If idVoucher > 0 Then
                        Dim obs As String = ""
                        If Documento = "" Then
                            obs = "El Voucher fue anulado desde un documento asociado"
                        Else
                            obs = "El Voucher fue anulado por el documento " & Documento

                        End If
                        Voucher_DAO.Anula(idVoucher, IdAuditoria, obs, tx)
                    End If
                    ' Four statements go in one batch. The header gets state '05' and the audit
                    ' columns, the movement rows that reference this kardex are deleted, its
                    ' production costs are deleted, and the voucher found on the header is marked
                    ' cancelled.
                    sql = "UPDATE cabecera_kardex SET idauditoria='" & IdAuditoria & "',codigo_estado='05', MAQUINA_ACTUALIZA=@maquina, FECHA_ACTUALIZA=@fecha,USUARIO_ACTUALIZA=@usuario WHERE idkardex='" & IdKardex & "'"
                    sql = sql + ";delete from detalle_kardex_movimiento where idkardex_referencia=" & IdKardex & ""
                    sql = sql + ";delete from PRODUCCION_COSTOS where idkardex='" & IdKardex & "'"
                    sql = sql + ";update cabecera_voucher set codigo_estado='05',anulado='S' where idvoucher=(select idvoucher from cabecera_kardex  with(nolock) where idkardex=" & IdKardex & ") "
                    cmd = db.GetSqlStringCommand(sql)
                    ' CommandTimeout is in seconds, so this value imposes no practical limit on
                    ' the batch.
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@maquina", SqlDbType.VarChar))
                    ' The If(x, "") coalescing turns a missing machine name, date or configured
                    ' user into an empty string instead of a null parameter value.
                    cmd.Parameters("@maquina").Value = If(BusinessEntities.Definiciones.Maquina, "")
                    cmd.Parameters.Add(New SqlParameter("@fecha", SqlDbType.VarChar))
                    cmd.Parameters("@fecha").Value = If(BusinessEntities.Definiciones.MiFecha(Now), "")
                    cmd.Parameters.Add(New SqlParameter("@usuario", SqlDbType.VarChar))
                    cmd.Parameters("@usuario").Value = If(ConfigurationManager.AppSettings("usuario_id"), "")

                    ' For a batch, ExecuteNonQuery returns the rows affected across all the
                    ' statements together. Any single deleted movement row or updated voucher
                    ' therefore satisfies this test, even if the header update itself matched
                    ' nothing.
                    If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                        sqlDetalle = "UPDATE detalle_kardex SET codigo_estado='05' WHERE idkardex='" & IdKardex & "'"
                        cmdDetalle = db.GetSqlStringCommand(sqlDetalle)
                        cmdDetalle.CommandTimeout = 100000000
                        db.ExecuteNonQuery(cmdDetalle, tx)
                        Dim drMovimientos As New DataTable
                        ' Only detail lines tied to a requirement (idrequerimiento above 0) are
                        ' read, and they are handed to Des_Atiende inside tx so the requirement
                        ' attendance is released with the cancellation.
                        drMovimientos = Kardex_DAO.Listar_Todos_Detalles(IdKardex, 0, "ISNULL(idrequerimiento,0)>0")
                        If drMovimientos.Rows.Count > 0 Then
                            Requerimiento_Kardex_DAO.Des_Atiende(drMovimientos, "", tx)
                        End If
                        ' The kardex cancellation is committed here. The purchase-order and
                        ' separation work below runs after this point, so a failure there still
                        ' throws but cannot undo the cancellation.
                        tx.Commit()
                        ' Only runs when a warehouse is given. The loop stops at the first detail
                        ' line with a non-zero idorden, so one order is recomputed per call.
                        ' Because the header is now '05', actualizaAtencionOC no longer counts
                        ' this document's quantities.
                        If idalmacen <> 0 Then
                            dtDetalle = Listar_Todos_Detalles(IdKardex, idalmacen, "")
                            For Each dr As DataRow In dtDetalle.Rows
                                If IIf(IsDBNull(dr("idorden")), 0, dr("idorden")) = 0 Then
                                Else
                                    actualizaAtencionOC(dr("idorden"), dr("codigo_producto"), idalmacen, IIf(IsDBNull(dr("idsolicitud")), 0, dr("idsolicitud")))
                                    Exit For
                                End If
                            Next
                        End If
                        Dim kBE As New BusinessEntities.Kardex_BE
                        Dim dtSeparaciones_detalle As New DataTable
                        Dim dtSeparaciones As New DataTable
                        Dim Separaciones_DAO As New Separaciones_DAO
                        Dim Separaciones_BE As New BusinessEntities.Separaciones_BE
                        ' The header is read again after the commit, and separations are handled
                        ' only when its Flag_separacion is "S".
                        kBE = Obtener_Cabecera(IdKardex)
                        If kBE.Flag_separacion = "S" Then
                            Dim idDespacho As Integer
                            ' The dispatch linked to this kardex is deleted, and its returned id
                            ' is what the active-state change below is applied to.
                            idDespacho = Separaciones_DAO.eliminaDespachoSeparacionesPorIDKardex(IdKardex)

                            dtSeparaciones = Separaciones_DAO.traerDespachoSeparacionesPorIDKardex(IdKardex)
                            ' When the lookup returns a table, the record identified by idDespacho
                            ' is set back to state '01' (active).
                            If Not IsNothing(dtSeparaciones) Then
                                Separaciones_DAO.cambiaEstadoSP(idDespacho, Separaciones_BE.IDAUDITORIA, "01", "CAMBIO AL ESTADO ACTIVO", "", Nothing)
                            Else
                                For Each dsp As DataRow In dtSeparaciones.Rows
                                    Separaciones_BE = Separaciones_DAO.traerSeparacionPorID(dsp("idseparacion"))
                                    dtSeparaciones_detalle = Separaciones_DAO.totalAtencionPorID(dsp("idseparacion"), Nothing)
                                    If Not IsNothing(dtSeparaciones_detalle) Then
                                        If dtSeparaciones_detalle.Rows.Count > 0 Then
                                            Dim cantidadtotalseparada As Decimal
                                            Dim cantidadtotalatendida As Decimal
                                            cantidadtotalseparada = dtSeparaciones_detalle.Rows(0)("cantidad_separacion")
                                            cantidadtotalatendida = dtSeparaciones_detalle.Rows(0)("cantidad_atendida")
                                            ' The order of tests matters. With 10 separated,
                                            ' attended 10 gives '10', attended 0 gives '01', and
                                            ' attended 4 gives '32'. With 0 separated and 0
                                            ' attended, the first test already holds and the state
                                            ' becomes '10'.
                                            If cantidadtotalatendida >= cantidadtotalseparada Then
                                                Separaciones_DAO.cambiaEstadoSP(dsp("idseparacion"), Separaciones_BE.IDAUDITORIA, "10", "CAMBIO AL ESTADO ATENDIDO", "", Nothing)

                                            ElseIf cantidadtotalatendida = 0 Then
                                                Separaciones_DAO.cambiaEstadoSP(dsp("idseparacion"), Separaciones_BE.IDAUDITORIA, "01", "CAMBIO AL ESTADO ACTIVO", "", Nothing)

                                            ElseIf cantidadtotalatendida < cantidadtotalseparada Then 'se entrega parcialmente
                                                Separaciones_DAO.cambiaEstadoSP(dsp("idseparacion"), Separaciones_BE.IDAUDITORIA, "32", "CAMBIO AL ESTADO ENTREGA PARCIAL", "", Nothing)

                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        Return True
                    End If
                    ' Reached with tx neither committed nor rolled back. Disposing the connection
                    ' at the end of the Using rolls the pending transaction back, so the voucher
                    ' cancellation is undone as well.
                    Return False
                Catch ex As Exception
                    ' After Commit or Rollback, a SqlTransaction reports no Connection. Failures
                    ' raised after the commit at 62 therefore skip this rollback and leave the
                    ' cancellation saved.
                    If tx.Connection IsNot Nothing Then tx.Rollback()
                    Throw New Exception(ex.Message)

                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This overload joins the caller's transaction and neither commits nor rolls back itself. It
    ''' creates an audit record when none is given, logs an Anula movement carrying Glosa, and then
    ''' sets state '05' on the header and all its details.
    ''' </summary>
    Public Shared Function Anula(IdKardex As Integer, IdAuditoria As Integer, Glosa As String, transaction As Common.DbTransaction) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim sql As String
        Try
            ' A zero id means there is no document to cancel, and this counts as success.
            If IdKardex = 0 Then Return True
            If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", transaction)
            ' A non-positive audit id or a failed movement log skips the update and falls through
            ' to return False.
            If IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, BusinessEntities.Estado_Auditoria.Anula, "ANULACION DE UN PARTE DE ENTRADA/SALIDA POR " & Glosa, transaction) Then
                    sql = "UPDATE cabecera_kardex SET idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idkardex='" & IdKardex & "'; " & _
                    "UPDATE detalle_kardex SET codigo_estado='05' WHERE idkardex='" & IdKardex & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' The header and detail updates run as one batch, so the summed row count is
                    ' at least 1 whenever the header exists.
                    If db.ExecuteNonQuery(cmd, transaction) >= 1 Then Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Unlike Anula, this physically deletes the document: details first, then the header, inside
    ''' the caller's transaction. It returns True for a zero id or when any row is deleted, and
    ''' False when neither table had rows for this kardex.
    ''' </summary>
    Public Shared Function Extorna(IdKardex As Integer, transaction As Common.DbTransaction) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim sql As String
        Try
            If IdKardex = 0 Then Return True
            sql = "DELETE FROM detalle_kardex WHERE idkardex='" & IdKardex & "'; " & _
            "DELETE FROM cabecera_kardex WHERE idkardex='" & IdKardex & "'"
            cmd = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            If db.ExecuteNonQuery(cmd, transaction) >= 1 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' This assigns the next number of document '005' in the given series to every header with
    ''' this idtransaccion, then saves that number back to the series. For example, if the
    ''' series shows 41, the header gets 42 and the series is set to 42. If no series row
    ''' exists, the number is 1, the series update finds no row, and nothing is saved.
    ''' </summary>
    Public Shared Function ActualizaCabecera(ByVal idtransaccion As Integer, ByVal idalmacen As Integer, ByVal glosa As String, ByVal idtransportista As Integer, ByVal numero_serie As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim res As Boolean
        Dim sSql As String
        Dim resultado As Integer
        res = False
        Dim dt As New DataTable
        Dim numero_actual As Integer
        Dim ar As Integer
        Dim cn As Common.DbConnection = Nothing
        Dim tx As Common.DbTransaction = Nothing
        Try
            cn = db.CreateConnection()
            cn.Open()
            tx = cn.BeginTransaction

            ' The series lookup for document '005' runs on tx, so the number is read within the
            ' same transaction that later stores it.
            dt = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie("005", numero_serie, 0, tx)

            If dt.Rows.Count > 0 Then
                numero_actual = dt.Rows(0).Item("numero_actual") + 1
            Else
                numero_actual = 1
            End If
            'actualiza el numero de serie
            sSql = "update cabecera_kardex set idalmacen=@1,glosa=@2,numero_serie=@3,numero_documento=@4,fecha_actualiza=getdate(), usuario_actualiza=@6, maquina_actualiza=@7 where idtransaccion=@5"
            cmd = db.GetSqlStringCommand(sSql)
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idalmacen
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = glosa
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = numero_serie
            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
            cmd.Parameters("@4").Value = numero_actual
            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
            cmd.Parameters("@5").Value = idtransaccion
            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
            cmd.Parameters("@6").Value = ConfigurationManager.AppSettings("usuario_id")
            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
            cmd.Parameters("@7").Value = BusinessEntities.Definiciones.Maquina
            ' This update and the series update run in one transaction with the locked series
            ' read, so two saves of the same series cannot take the same number.
            resultado = db.ExecuteNonQuery(cmd, tx)


            ' Execution continues only when exactly one header row matched. Otherwise the
            ' result is False and the header update is rolled back.
            If resultado = 1 Then
                ar = Almacen_DAO.Obtener_IdAuditoria(idalmacen)

                ' The series row is matched by series number, document '005', and the company and
                ' branch from app settings. A missing setting becomes an empty string, which then
                ' matches no row and leads to a rollback.
                sSql = "UPDATE documentos_series SET numero_actual=" & numero_actual & " WHERE numero_serie='" & numero_serie & "' AND codigo_documento='005' AND idempresa=@idempresa  and idsucursal=@idsucursal"


                ' The header command is disposed before the variable is reused for the series
                ' update, which runs on the same tx.
                cmd.Dispose()
                cmd = db.GetSqlStringCommand(sSql)
                cmd.CommandTimeout = 100000000
                cmd.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
                cmd.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                cmd.Parameters.Add(New SqlParameter("@idsucursal", SqlDbType.VarChar))
                cmd.Parameters("@idsucursal").Value = If(ConfigurationManager.AppSettings("idsucursal"), "")
                resultado = db.ExecuteNonQuery(cmd, tx)

                ' Success requires exactly one series row to be updated; otherwise both updates
                ' are rolled back.
                If resultado = 1 Then
                    res = True
                End If
            Else
                res = False
            End If
            ' A mismatch in either row count ends in a rollback and a False result without any
            ' exception, so callers must check the return value.
            If res Then tx.Commit() Else tx.Rollback()


        Catch ex As Exception
            If tx IsNot Nothing AndAlso tx.Connection IsNot Nothing Then tx.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ' The connection is disposed on every path, including after the rethrow.
            If Not cn Is Nothing Then cn.Dispose()
        End Try
        Return res

    End Function
    ''' <summary>
    ''' Recomputes each non-cancelled line of the order from the kardex, then sets the order state
    ''' from its totals. It returns True only when at least one line was updated and committed.
    ''' Exceptions are swallowed and reported as False.
    ''' </summary>
    Public Shared Function actualizaAtencionOC(ByVal idorden As Integer, Optional ByVal codigo_producto As String = "", Optional idalmacen As Integer = 0, Optional ByVal idsolicitud As Integer = 0) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim resultado As Integer
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim cmd As DbCommand
        Dim cmdConsulta As DbCommand
        Dim res As Boolean = False
        Dim tx As DbTransaction = Nothing
        Dim cantidad_atendida As Decimal
        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                tx = cnx.BeginTransaction
                sSql = "select codigo_producto,cantidad,cantidad_atendida,idsolicitud from compras_orden_detalle  with(nolock) where codigo_estado<>'05' and idorden=" & idorden
                cmd = db.GetSqlStringCommand(sSql)
                cmd.CommandTimeout = 100000000
                ' This reader is not given tx, so the order lines are read outside the transaction
                ' that the updates below use.
                Using dr1 As Common.DbDataReader = db.ExecuteReader(cmd)
                    If dr1.HasRows Then
                        While dr1.Read


                            ' Sums quantity per warehouse and solicitation over non-cancelled
                            ' kardex headers. For example, lines of 3 and 5 for one product in
                            ' warehouse 2 with no solicitation give one row of 8.
                            sSql = "select  sum(cantidad) as cantidad,codigo_producto,a.idalmacen,b.idsolicitud as idsolicitud from cabecera_kardex a  with(nolock)  left join detalle_kardex b  with(nolock) on a.idkardex = b.idkardex where a.codigo_estado<>'05' and  b.idorden = " & idorden & " and codigo_producto=@codigo_producto group by codigo_producto,a.idalmacen,b.idsolicitud "
                            cmdConsulta = db.GetSqlStringCommand(sSql)
                            cmdConsulta.CommandTimeout = 100000000
                            cmdConsulta.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                            cmdConsulta.Parameters("@codigo_producto").Value = dr1("codigo_producto").ToString
                            dt = db.ExecuteDataSet(cmdConsulta).Tables(0)
                            If dt.Rows.Count > 0 Then


                                For Each dr As DataRow In dt.Rows
                                    ' The served quantity is overwritten, not incremented, so
                                    ' repeated calls give the same result. In the example, the
                                    ' order line for warehouse 2 with solicitation 0 gets 8.
                                    sSql = "update compras_orden_detalle set cantidad_atendida=" & dr("cantidad") & "  where idorden = " & idorden & " and codigo_producto = @codigo_producto and idalmacen = " & dr("idalmacen") & " and isnull(idsolicitud,0) = " & IIf(IsDBNull(dr("idsolicitud")), 0, dr("idsolicitud"))

                                    cmd.Dispose()
                                    cmd = db.GetSqlStringCommand(sSql)
                                    cmd.CommandTimeout = 100000000
                                    cmd.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                                    cmd.Parameters("@codigo_producto").Value = dr("codigo_producto").ToString

                                    resultado = db.ExecuteNonQuery(cmd, tx)
                                    If resultado >= 1 Then
                                        res = True
                                    End If
                                Next
                            Else

                                ' When no non-cancelled kardex quantity remains, the line for the
                                ' given warehouse and the order line's own solicitation is reset
                                ' to 0. With the default idalmacen of 0, only lines stored with
                                ' warehouse 0 match.
                                sSql = "update compras_orden_detalle set cantidad_atendida=0  where idorden = " & idorden & " and codigo_producto = @codigo_producto and idalmacen = " & idalmacen & " and isnull(idsolicitud,0) = " & IIf(IsDBNull(dr1("idsolicitud")), 0, dr1("idsolicitud"))

                                cmd.Dispose()
                                cmd = db.GetSqlStringCommand(sSql)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                                cmd.Parameters("@codigo_producto").Value = dr1("codigo_producto").ToString

                                resultado = db.ExecuteNonQuery(cmd, tx)
                                If resultado >= 1 Then
                                    res = True
                                End If
                            End If

                        End While
                    End If
                End Using


                ' The solicitation item states are refreshed only after a successful commit,
                ' outside the transaction.
                If res Then
                    tx.Commit()
                    Compra_Solicitud_DAO.AtiendeEstadoItemSC(idorden)
                Else
                    tx.Rollback()
                End If
            End Using
            ' The state recalculation runs whether or not any line was updated, and it sums the
            ' quantities across the whole order.
            sSql = "select SUM(CANTIDAD) as cantidad,SUM(CANTIDAD_ATENDIDA) as cantidad_atendida,a.idauditoria,a.idorden from compras_orden_cabecera a with(nolock)  left join compras_orden_detalle b with(nolock)  on a.idorden=b.idorden where a.idorden = " & idorden & " group by a.idauditoria,a.idorden"
            cmd.Dispose()
            cmd = db.GetSqlStringCommand(sSql)
            cmd.CommandTimeout = 100000000
            cantidad_atendida = 0
            Using dr2 As Common.DbDataReader = db.ExecuteReader(cmd)
                If dr2.HasRows Then
                    While dr2.Read
                        cantidad_atendida = IIf(IsDBNull(dr2("cantidad_atendida")), 0, dr2("cantidad_atendida"))
                        ' actualiza el estado de la compra
                        If cantidad_atendida >= (dr2("cantidad")) Then
                            Compra_Orden_DAO.cambiaEstadoOC(dr2("idorden"), IIf(IsDBNull(dr2("idauditoria")), 0, dr2("idauditoria")), "10", "CAMBIO AL ESTADO ATENDIDO", "", 14)
                        ElseIf cantidad_atendida = 0 Then
                            Compra_Orden_DAO.cambiaEstadoOC(dr2("idorden"), IIf(IsDBNull(dr2("idauditoria")), 0, dr2("idauditoria")), "31", "CAMBIO AL ESTADO PEND. ENTREGA", "", 2)
                        ElseIf cantidad_atendida > 0 Then
                            Compra_Orden_DAO.cambiaEstadoOC(dr2("idorden"), IIf(IsDBNull(dr2("idauditoria")), 0, dr2("idauditoria")), "32", "CAMBIO AL ESTADO ENTREGA PARCIAL", "", 2)
                        End If
                    End While
                End If
            End Using

        Catch ex As Exception
            ' Any failure, including one in the state changes after the commit, makes the result
            ' False. The rollback is attempted only while tx still has a connection.
            res = False
            If tx IsNot Nothing AndAlso tx.Connection IsNot Nothing Then tx.Rollback()
        End Try
        Return res
    End Function

End Class
