Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class Pedidos_DAO

    ''' <summary>
    ''' Decides whether an order is fully, partly or not at all served by comparing two totals: the
    ''' quantity on its document lines and the quantity it ordered. It then writes the matching
    ''' state to pedido_cabecera and an audit movement. Every read and write runs inside the
    ''' caller's transaction. It returns True only when the final UPDATE touches exactly one row.
    ''' </summary>
    Public Function atiendePedido(idpedido As Integer, idauditoria As Integer, transaction As Common.DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        Dim sql As String
        Dim cantidad1 As Decimal
        Dim cantidad2 As Decimal
        Dim retorno As Boolean
        ' An order id of 0 is treated as nothing to evaluate, so the method reports success
        ' without querying or writing anything.
        If idpedido = 0 Then
            Return True
        End If
        Try

            ' Adds up the quantities on document lines tied to this order. Documents whose header
            ' state is '05' or whose FLAG_SALDO_ANTERIOR is set are skipped, and a missing
            ' FLAG_SALDO_ANTERIOR counts as 'N'. ISNULL turns an empty sum into 0, so the Decimal
            ' conversion below never receives DBNull.
            sql = "select isnull(sum(cantidad),0) from cabecera_documento a  WITH(NOLOCK) left join detalle_documento b on a.idtransaccion=b.idtransaccion where b.idpedido='" & idpedido & "' and a.codigo_estado<>'05' and isnull(a.FLAG_SALDO_ANTERIOR,'N')='N'"
            cmd = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            cantidad1 = db.ExecuteScalar(cmd, transaction)
            cmd.Dispose()

            ' Total quantity ordered across all detail lines of the order, again 0 when there are
            ' none.
            sql = "select isnull(sum(cantidad),0) from pedido_detalle WITH(NOLOCK)  where idpedido=" & idpedido
            cmd = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            cantidad2 = db.ExecuteScalar(cmd, transaction)
            cmd.Dispose()
            ' Reuses the caller's audit id when one is given; otherwise a new audit header is
            ' opened inside the same transaction so it commits or rolls back together with the
            ' state change.
            If idauditoria = 0 Then
                idauditoria = Auditoria_DAO.Nuevo("PEDIDO_CABECERA", transaction)
            End If

            ' Branch order matters: with 10 served of 10 ordered, or 12 of 10, the state becomes
            ' '10'. With 0 served and 0 ordered the first branch also wins (0 >= 0), so an order
            ' without lines ends up '10' rather than '25'.
            If cantidad1 >= cantidad2 Then
                sql = "update pedido_cabecera set idauditoria='" & idauditoria & "',codigo_estado='10' where idpedido=" & idpedido
                Auditoria_DAO.Nuevo_Movimientos(idauditoria, 14, "CAMBIO AL ESTADO ATENDIDO", transaction)
            ElseIf cantidad1 = 0 Then
                ' Reached only when nothing has been served but something was ordered, for example
                ' 0 of 10. The order goes to state '25' with an audit movement of type 2.
                sql = "update pedido_cabecera set idauditoria='" & idauditoria & "',codigo_estado='25' where idpedido=" & idpedido
                Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "REGRESO AL ESTADO APROBADO", transaction)
            ElseIf cantidad1 < cantidad2 Then
                ' This branch takes the remaining case of a partial delivery, for example 4 of 10,
                ' and sets state '37'. Together the three branches cover every pair of totals, so
                ' sql always holds an UPDATE when it is executed below.
                sql = "update pedido_cabecera set idauditoria='" & idauditoria & "',codigo_estado='37' where idpedido=" & idpedido
                Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "CAMBIO AL ESTADO PARCIAL ATENDIDO", transaction)
            End If


            cmd = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            ' Any row count other than 1, such as a nonexistent idpedido, makes the method return
            ' False. The audit movement above has already been written by then, so the caller's
            ' transaction decides whether it is kept.
            If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                retorno = True
            Else
                retorno = False
            End If

        Catch ex As Exception
            ' Failures reach the caller as a plain Exception that carries only the original
            ' message.
            Throw New Exception(ex.Message)
        End Try

        Return retorno
    End Function
    ''' <summary>
    ''' Reads every payment movement of one order, outside any transaction. Currency and
    ''' payment-form descriptions are resolved through left joins, so movements without a matching
    ''' currency or payment form still appear.
    ''' </summary>
    Public Function traerMovimientosPorID(ByVal Idpedido As Integer) As DataTable
        Dim Sql As String = "SELECT a.movimiento,a.fecha,a.tipo_cambio,ISNULL(a.idauditoria,0) AS idauditoria,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_mn ELSE 0.0 END,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_me ELSE 0.0 END,doc='',a.documento_referencia ,fecha_cobranza ,a.importe,a.nc_documento,a.nc_fecha,a.nc_saldo,a.nc_origen,a.codigo_movimiento_caja_ref ,a.flag_nc_otro_pos,a.gift_card,a.gift_fecha,a.gift_saldo,a.tarjeta_cuotas,a.flag_cheque,a.flag_venta_personal,a.flag_vale ,a.flag_pos ,a.codigo_forma_pagoventa ,a.codigo_moneda ,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE (CASE WHEN a.codigo_forma_pagoventa='012' THEN f.forma_pagoventa + ' ' + isnull((select abreviado from m_moneda where codigo_moneda=a.codigo_moneda_cheque),'') ELSE f.forma_pagoventa + ' ' + c.abreviado END) END ,abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE f.abreviado + ' ' + c.abreviado END,importe_total=(CASE WHEN a.codigo_moneda='02' THEN a.importe * a.tipo_cambio ELSE a.importe END) ,isnull(a.nc_saldo,0.0) as nc_importe_total ,isnull(a.nc_saldo,0.0) as nc_diferencia ,isnull(a.gift_saldo,0.0) as gift_importe_total,isnull(a.gift_saldo,0.0) as gift_saldo,isnull(a.gift_saldo,0.0) as gift_diferencia ,ISNULL(f.flag_credito,'N') AS flag_credito ,ISNULL(f.flag_gift_card,'N') AS flag_gift_card,a.fecha_emision_cheque ,a.fecha_cobranza_cheque ,banco_cheque=isnull(a.banco_cheque,'') ,numero_cheque=isnull(a.numero_cheque,'') ,a.iddistribucion ,a.idauditoria  ,flag_cancelacion_auto=isnull(flag_cancelacion_auto,'') ,codigo_moneda_cheque ,idtransaccion_notacredito ,a.idpedido " & _
                         "FROM pedido_movimiento a  WITH(NOLOCK) " & _
                         "LEFT JOIN pedido_cabecera  b  WITH(NOLOCK) ON a.idpedido=b.idpedido LEFT JOIN m_moneda c  WITH(NOLOCK) ON a.codigo_moneda=c.codigo_moneda LEFT JOIN m_forma_pagoventa f  WITH(NOLOCK) on a.codigo_forma_pagoventa = f.codigo_forma_pagoventa " & _
                         "WHERE a.idpedido='" & Idpedido & "'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        cmd = db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first result table is returned; the command produces a single SELECT.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a value for embedding inside a single-quoted SQL literal. Nothing comes back as
    ''' Nothing, so the IIf calls in actualiza_Movimiento, which evaluate both branches, never fail
    ''' on a null field.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return Nothing
        ' Doubling each quote keeps it inside the literal: 12'A becomes 12''A.
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Replaces every payment movement of an order. First it builds one batch of INSERT statements,
    ''' giving each item an audit id and an audit movement. Only then does it delete the order's
    ''' existing rows and run the batch. Both steps use the caller's transaction.
    ''' </summary>
    Public Function actualiza_Movimiento(idpedido As Integer, BE As List(Of Pedidos_BE.MovimientoBE), transaction As Common.DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand

        Dim retorno As Integer = 0
        Dim idauditoria As Int32 = 0
        Dim sql As String
        Dim sq As String
        Try
            sql = ""
            ' A Nothing or empty list leaves sql empty, which makes the method return True further
            ' down without deleting the existing movements.
            If Not IsNothing(BE) Then
                For Each item As Pedidos_BE.MovimientoBE In BE
                    ' A new audit header is assigned back to the item, so the id stored in the
                    ' inserted row matches the audit movement written just below.
                    If item.idauditoria = 0 Then
                        item.idauditoria = Auditoria_DAO.Nuevo("PEDIDO_MOVIMIENTO", transaction)
                    End If
                    If item.idauditoria > 0 Then
                        ' If an audit step fails the method returns False before anything is
                        ' deleted. Audit rows already written for earlier items remain in the
                        ' caller's transaction.
                        If Auditoria_DAO.Nuevo_Movimientos(item.idauditoria, 1, " ", transaction) Then
                            ' Empty strings and zero ids are written as NULL rather than as empty
                            ' or 0 values. In VB a string compared with "" is also true for
                            ' Nothing, so unset fields become NULL as well. The row's idpedido
                            ' comes from the item, not from the idpedido parameter used by the
                            ' DELETE.
                            sql = sql & "INSERT INTO PEDIDO_MOVIMIENTO (" & _
                                    "idpedido" & _
                                    ",movimiento," & _
                                    "codigo_banco," & _
                                    "cuenta_banco," & _
                                    "secuencia" & _
                                    ",fecha" & _
                                    ",importe," & _
                                    "importe_mn" & _
                                    ",importe_me," & _
                                    "tipo_cambio" & _
                                    ",dif_tc," & _
                                    "codigo_moneda" & _
                                    ",idauditoria," & _
                                    "idcompensacion," & _
                                    "idliquidacion," & _
                                    "idempresa," & _
                                    "idfinanciamiento" & _
                                    ",flag_retencion" & _
                                    ",codigo_forma_pagoventa" & _
                                    ",flag_pos" & _
                                    ",fecha_emision_cheque" & _
                                    ",fecha_cobranza_cheque" & _
                                    ",banco_cheque" & _
                                    ",numero_cheque" & _
                                    ",iddistribucion" & _
                                    ",codigo_moneda_cheque" & _
                                    ",flag_cheque" & _
                                    ",idtransaccion_notacredito" & _
                                    ")" & _
                                    "VALUES ('" & item.idpedido & "'" & _
                                            ",'" & EscapeSql(item.movimiento) & "'," & _
                                            "" & _
                                            IIf(item.codigo_banco = "", "NULL", "'" & EscapeSql(item.codigo_banco) & "'") & "," & _
                                            "" & _
                                            IIf(item.cuenta_banco = "", "NULL", "'" & EscapeSql(item.cuenta_banco) & "'") & "," & _
                                            "" & _
                                            IIf(item.secuencia = 0, "NULL", "'" & item.secuencia & "'") & _
                                            "," & _
                                            "'"

                            ' The movement date goes through Definiciones.MiFecha. idempresa is
                            ' read from the idempresa application setting. An empty flag_retencion
                            ' is stored as 'N'. A cheque date left at Date.MinValue becomes NULL;
                            ' otherwise only the first 8 characters of its MiFecha text are kept.
                            sql = sql & Definiciones.MiFecha(item.fecha.Date) & "','" & item.importe & "'," & _
                            "'" & item.importe_mn & "'" & _
                            ",'" & item.importe_me & "'," & _
                            "'" & item.tipo_cambio & "'" & _
                            ",'" & item.dif_tc & "'," & _
                            "'" & EscapeSql(item.codigo_moneda) & "'" & _
                            ",'" & item.idauditoria & "'," & _
                            "" & _
                            "NULL" & _
                            "," & _
                            "" & _
                            "NULL" & _
                            "," & _
                                "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                            "" & _
                            "NULL" & _
                            "," & _
                            "'" & IIf(item.flag_retencion = "", "N", EscapeSql(item.flag_retencion)) & "'" & _
                            "," & _
                            "" & _
                            IIf(item.codigo_forma_pagoventa = "", "NULL", "'" & EscapeSql(item.codigo_forma_pagoventa) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.flag_pos = "", "NULL", "'" & EscapeSql(item.flag_pos) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.fecha_emision_cheque = Date.MinValue, "NULL", "'" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(item.fecha_emision_cheque), 8) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.fecha_cobranza_cheque = Date.MinValue, "NULL", "'" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(item.fecha_cobranza_cheque), 8) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.banco_cheque = "", "NULL", "'" & EscapeSql(item.banco_cheque) & "'") & _
                            ""
                            ' numero_cheque = Nothing is true for both Nothing and "", so either
                            ' becomes NULL. Every statement ends with "; " so the whole list runs
                            ' as one batch.
                            sql = sql & _
                            "," & _
                            IIf(item.numero_cheque = Nothing, "NULL", "'" & EscapeSql(item.numero_cheque) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.iddistribucion = 0, "NULL", "'" & item.iddistribucion & "'") & _
                            "" & _
                            "," & _
                            IIf(item.codigo_moneda_cheque = "", "NULL", "'" & EscapeSql(item.codigo_moneda_cheque) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.flag_cheque = "", "NULL", "'" & EscapeSql(item.flag_cheque) & "'") & _
                            "" & _
                            "," & _
                            IIf(item.idtransaccion_notacredito = 0, "NULL", "'" & item.idtransaccion_notacredito & "'") & _
                            "" & _
                            "); "
                            'Sin modificacion de descuento de stock
                        Else
                            ' An audit movement that could not be recorded aborts the whole
                            ' replacement.
                            Return False
                        End If

                    Else
                        ' Reached when Auditoria_DAO.Nuevo returned no positive id.
                        Return False
                    End If
                Next
            End If


            ' Without any INSERT there is nothing to replace, so the existing rows are kept.
            If sql = "" Then Return True

            ' Deletes by the idpedido parameter. This must happen before the INSERT batch, or the
            ' new rows would be removed as well.
            sq = "delete from PEDIDO_MOVIMIENTO where idpedido = " & idpedido
            cmd = db.GetSqlStringCommand(sq)
            cmd.CommandTimeout = 100000000
            db.ExecuteNonQuery(cmd, transaction)
            cmd.Dispose()

            ' All inserts go to the server as a single command in the same transaction as the
            ' delete.
            cmd = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            ' retorno stays 0, so this compares the affected-row count returned by the batch
            ' against 0.
            Return db.ExecuteNonQuery(cmd, transaction) >= retorno

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
