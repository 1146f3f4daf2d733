' Annuls sales transactions in the database and lists today's temporary reservation notes. Both
' annul methods open a connection and start one transaction. Each then sends a single
' multi-statement SQL batch that marks the transaction's rows across document, kardex, gift card
' and related tables with status '05' and deletes its bank movements. Each commits only when the
' batch reports affected rows. Company scope comes from the idempresa app setting, and the editing
' machine and user come from Definiciones.Maquina and the usuario_id setting. Electronic-document
' annulment is delegated to HDocumento_DAO, and sale creation to NuevoFacturaElectronica.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Annuls a point-of-sale transaction. Unlike Anular, it ensures an audit record exists, logs
    ''' an audit movement before the batch and stamps idauditoria on the header, and it leaves
    ''' kardex details and vouchers untouched. Returns True after commit and False after rollback
    ''' when no row changed. It also returns False (the Boolean default) without committing when the
    ''' audit movement is not recorded.
    ''' </summary>
    Public Shared Function anular_POS(ByVal idtransaccion As Integer, ByVal idauditoria As Integer, ByVal glosa As String) As Boolean
        Dim dbSQLServer As New SqlDatabase(General.Conexion)
        Dim sSQL As String
        Dim cnSQLServer As System.Data.Common.DbConnection
        Dim cmdSQLServer As System.Data.Common.DbCommand

        Dim TX_SQLServer As System.Data.Common.DbTransaction = Nothing
        Dim Bln_FlagDocumento As Boolean

        Try
            cnSQLServer = dbSQLServer.CreateConnection()
            Using cnSQLServer
                cnSQLServer.Open()
                ' Se Inicia la Transacción... 
                TX_SQLServer = cnSQLServer.BeginTransaction()

                ' Every statement shares one parameter set, so @1 and @3 tie each table to this
                ' transaction and company; the last three statements filter on @1 alone.
                sSQL = "update movimiento_documento set codigo_estado='05' where idtransaccion=@1 and idempresa=@3; "
                sSQL = sSQL + "update cabecera_documento set codigo_estado='05',glosa=@2,idauditoria=@4,MAQUINA_ACTUALIZA=@7, USUARIO_ACTUALIZA=@8 " _
                + " where idtransaccion=@1 and idempresa=@3 ; "
                sSQL = sSQL + "update cabecera_kardex set codigo_estado='05' where idtransaccion=@1 and idempresa=@3; "
                sSQL = sSQL + "delete from movimiento_cuenta_banco where idtransaccion=@1 and idempresa=@3; "
                sSQL = sSQL + "update detalle_gift_card set codigo_estado='05' where idtransaccion=@1; "
                ' Consumption vouchers whose idtransaccion is this sale are reset to 'N' with a
                ' zero applied amount, and their idtransaccion link is cleared.
                sSQL = sSQL + "update vales_consumo set flag_aplicado = 'N', importe_aplicado=0, idtransaccion=null where idtransaccion=@1; "
                sSQL = sSQL + "update personas_onomastico set codigo_estado = '05' where idtransaccion=@1; "

                ' With no audit id supplied, a new CABECERA_DOCUMENTO audit row is created on the
                ' same transaction. This must come before @4 is filled so the header receives the
                ' new id.
                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", TX_SQLServer)
                End If

                cmdSQLServer = dbSQLServer.GetSqlStringCommand(sSQL)
                cmdSQLServer.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                cmdSQLServer.Parameters("@1").Value = idtransaccion
                cmdSQLServer.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                cmdSQLServer.Parameters("@2").Value = glosa
                cmdSQLServer.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                ' The setting is a string assigned to an Int parameter; the provider converts it
                ' when the command runs.
                cmdSQLServer.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
                cmdSQLServer.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                cmdSQLServer.Parameters("@4").Value = idauditoria
                cmdSQLServer.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                ' If() substitutes an empty string when the machine name or user setting is
                ' Nothing, so these VarChar parameters never carry Nothing.
                cmdSQLServer.Parameters("@7").Value = If(Definiciones.Maquina(), "")
                cmdSQLServer.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                cmdSQLServer.Parameters("@8").Value = If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), "")

                ' The audit movement (type 5) is written first on the same transaction; if it
                ' reports failure, the batch never runs.
                If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "ANULACION DE VENTA", TX_SQLServer) Then
                    ' ExecuteNonQuery on a batch returns the total rows affected across all
                    ' statements, so success means at least one statement touched a row. A
                    ' transaction id that matches nothing anywhere gives 0 and leads to a
                    ' rollback.
                    Bln_FlagDocumento = dbSQLServer.ExecuteNonQuery(cmdSQLServer, TX_SQLServer) >= 1
                    If Bln_FlagDocumento Then
                        TX_SQLServer.Commit()
                        Return True
                    Else
                        TX_SQLServer.Rollback()
                        Return False
                    End If
                End If
            End Using

        Catch ex As Exception
            ' Any failure undoes everything in the transaction, including the audit rows, and is
            ' rethrown as a plain Exception carrying only the original message.
            TX_SQLServer.Rollback()
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Asks HDocumento_DAO to annul the electronic document whose id equals the transaction id,
    ''' using query type "03".
    ''' </summary>
    Public Shared Sub AnulaFacturaElectronica(ByVal IdTransaccion As Integer, ByVal motivoAnulacion As String)
        Dim pEnBE As New TelviZo.BusinessEntities.HDocumentoBE
        Dim poDao As New HDocumento_DAO

        pEnBE.IDDocumento = IdTransaccion
        pEnBE.TipoConsulta = "03"
        ' The motive sent comes from the motivo_anulacion_pos setting, not from motivoAnulacion.
        pEnBE.vcMotivoSustento = System.Configuration.ConfigurationManager.AppSettings("motivo_anulacion_pos")

        poDao.fnDelHDocumento(pEnBE)
    End Sub

    ''' <summary>
    ''' Annuls a transaction and its sale and collection vouchers in one batch, with no audit id
    ''' used in the SQL. When EsDocFactElect is "S", it also annuls the electronic document before
    ''' committing. Returns True after commit and False after rollback when the batch changed no
    ''' rows.
    ''' </summary>
    Public Shared Function Anular(ByVal idtransaccion As Integer, ByVal idauditoria As Integer, ByVal idvoucher As Integer, ByVal idvoucher_cobranza As Integer, ByVal glosa As String, ByVal EsDocFactElect As String) As Boolean


        Dim dbSQLServer As New SqlDatabase(General.Conexion)
        Dim sSQL As String
        Dim cnSQLServer As System.Data.Common.DbConnection
        Dim cmdSQLServer As System.Data.Common.DbCommand

        Dim TX_SQLServer As System.Data.Common.DbTransaction = Nothing

        Try

            cnSQLServer = dbSQLServer.CreateConnection()
            Using cnSQLServer
                cnSQLServer.Open()
                ' Se Inicia la Transacción... 
                TX_SQLServer = cnSQLServer.BeginTransaction()

                sSQL = "update movimiento_documento set codigo_estado='05' where idtransaccion=@1 and idempresa=@3; "
                sSQL = sSQL + "update cabecera_documento set codigo_estado='05',glosa=@2 , MAQUINA_ACTUALIZA=@7, USUARIO_ACTUALIZA=@8 where idtransaccion=@1 and idempresa=@3 ; "
                sSQL = sSQL + "update cabecera_kardex set codigo_estado='05' where idtransaccion=@1 and idempresa=@3; "
                ' Kardex detail rows are found through their header's idkardex, so they are marked
                ' together with this transaction's kardex headers.
                sSQL = sSQL + "update detalle_kardex set codigo_estado='05' where idkardex in ( select idkardex from cabecera_kardex with (nolock) where idtransaccion=@1 and idempresa=@3 ); "
                sSQL = sSQL + "delete from movimiento_cuenta_banco where idtransaccion=@1 and idempresa=@3; "
                sSQL = sSQL + "update detalle_gift_card set codigo_estado='05' where idtransaccion=@1; "
                ' Both the sale voucher (@5) and the collection voucher (@6) are annulled; an id
                ' that matches no voucher simply updates nothing.
                sSQL = sSQL + "update cabecera_voucher set codigo_estado='05', anulado='S' where idvoucher=@5; "
                sSQL = sSQL + "update cabecera_voucher set codigo_estado='05', anulado='S' where idvoucher=@6; "
                sSQL = sSQL + "update vales_consumo set flag_aplicado = 'N', importe_aplicado=0, idtransaccion_aplicacion=null, codigo_estado = '05' where idtransaccion=@1; "
                sSQL = sSQL + "update personas_onomastico set codigo_estado = '05' where idtransaccion=@1; "

                ' Rows that reference this transaction through codigo_movimiento_caja_ref are
                ' deleted outright rather than marked.
                sSQL = sSQL + "delete from movimiento_documento where codigo_movimiento_caja_ref=@1; "
                ' Covers vouchers applied to this sale through idtransaccion_aplicacion, leaving
                ' importe_aplicado null. The earlier vales_consumo statement handles vouchers
                ' whose idtransaccion is this sale and also marks them '05'.
                sSQL = sSQL + "update vales_consumo set flag_aplicado = 'N', importe_aplicado=null, idtransaccion_aplicacion=null where idtransaccion_aplicacion=@1; "
                idauditoria = 0
                cmdSQLServer = dbSQLServer.GetSqlStringCommand(sSQL)
                cmdSQLServer.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                cmdSQLServer.Parameters("@1").Value = idtransaccion
                cmdSQLServer.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                cmdSQLServer.Parameters("@2").Value = glosa
                cmdSQLServer.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                cmdSQLServer.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
                cmdSQLServer.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                cmdSQLServer.Parameters("@5").Value = idvoucher
                cmdSQLServer.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                cmdSQLServer.Parameters("@6").Value = idvoucher_cobranza  'voucher cobranza
                cmdSQLServer.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                cmdSQLServer.Parameters("@7").Value = If(Definiciones.Maquina(), "")
                cmdSQLServer.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                cmdSQLServer.Parameters("@8").Value = If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), "")


                ' As in anular_POS, the summed row count decides between commit and rollback.
                If dbSQLServer.ExecuteNonQuery(cmdSQLServer, TX_SQLServer) >= 1 Then


                    ' AnulaFacturaElectronica receives no transaction object and runs before the
                    ' commit; if it throws, the catch rolls back the whole batch.
                    If EsDocFactElect = "S" Then
                        AnulaFacturaElectronica(idtransaccion, glosa)
                    End If



                    TX_SQLServer.Commit()
                    Return True
                Else
                    TX_SQLServer.Rollback()
                    Return False

                End If

            End Using

        Catch ex As Exception
            TX_SQLServer.Rollback()
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns reservation notes and times from tmp_detalle_documento for the codigo_empresa
    ''' setting, limited to rows whose fecha_reserva falls on the current local day.
    ''' </summary>
    Public Shared Function ListaTemporalGlosa() As DataTable


        Dim hoy As DateTime = Now
        ' Year, month and day of Now are concatenated as quoted literals without padding, so month
        ' 3 becomes '3'. SQL Server converts the literal to int when comparing it with MONTH(), so
        ' the match still holds. Only the company code is a parameter.
        Dim sSQL = "select glosa_reserva,hora_reserva from tmp_detalle_documento where codigo_empresa=@1 and year(fecha_reserva)='" & hoy.Year & "' and month(fecha_reserva)='" & hoy.Month & "' and day(fecha_reserva)='" & hoy.Day & "'"
        Dim dbSQLServer As New SqlDatabase(General.Conexion)
        Dim cmdSQLServer As System.Data.Common.DbCommand = dbSQLServer.GetSqlStringCommand(sSQL)
        cmdSQLServer.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
        cmdSQLServer.Parameters("@1").Value = If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), "")

        Try
            Dim dtTabla As DataTable
            ' Only the first result table is returned; a day with no reservations yields a table
            ' with no rows.
            dtTabla = dbSQLServer.ExecuteDataSet(cmdSQLServer).Tables(0)
            Return dtTabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves a sale by delegating to NuevoFacturaElectronica with the shared database and open
    ''' transaction. It commits when that call reports True and rolls back otherwise.
    ''' </summary>
    Public Shared Function NuevoComercial2(ByVal BE As TelviZo.BusinessEntities.DocumentoVenta_BE,
                                                 ByVal BE_Kardex As BusinessEntities.Kardex_BE,
                                                 ByVal BE_Mov_CuentaBanco As BusinessEntities.Movimiento_Cuenta_Banco_BE,
                                                 ByVal BE_Mov_CajaVenta_Cuotas As List(Of BusinessEntities.Movimiento_Caja_Venta_Cuotas_BE),
                                                 ByVal BE_GiftPos As BusinessEntities.Gift_Pos_BE,
                                                 ByVal BE_GiftCard As BusinessEntities.Gift_Card_Sede_Central_BE,
                                                 ByVal Amortizacion_Sep As Boolean,
                                                 ByVal BEVale As BusinessEntities.ValesConsumo_BE,
                                             ByVal BEChic As BusinessEntities.Puntos_Chic_BE,
                                             ByVal IdEncuesta As Integer,
                                             ByVal IdPregunta As Integer,
                                             ByVal IdPersona As Integer,
                                             ByVal Respuesta As String,
                                             ByVal IdtransaccionT As Integer,
                                                     ByVal idticket As Integer,
                                                 ByVal nro_trx As Integer,
                                                 ByVal nro_caja As Integer) As Integer

        Dim dbSQLServer As New SqlDatabase(General.Conexion)

        Dim Int_IDTRansaccion As Integer = 0

        Dim TX_SQLServer As System.Data.Common.DbTransaction = Nothing

        Dim cnSQLServer As System.Data.Common.DbConnection

        Try
            cnSQLServer = dbSQLServer.CreateConnection()
            Using cnSQLServer
                cnSQLServer.Open()

                ' Se Inicia la Transacción... 
                TX_SQLServer = cnSQLServer.BeginTransaction()

                Try


                    ' The audit id is reset to 0 before the call and again on failure, so BE
                    ' enters and leaves a failed attempt with no audit id set.
                    BE.IdAuditoria = 0
                    ' NuevoFacturaElectronica receives the open transaction, so its writes commit
                    ' or roll back here as one unit.
                    If NuevoFacturaElectronica(BE, dbSQLServer, TX_SQLServer) = True Then

                        TX_SQLServer.Commit()



                        Return Int_IDTRansaccion
                    Else
                        TX_SQLServer.Rollback()
                        Return ""
                    End If
                Catch ex As Exception
                    BE.IdAuditoria = 0
                    TX_SQLServer.Rollback()
                    ' The rethrown message carries Int_IDTRansaccion and the inner stack trace
                    ' instead of the inner message. The outer catch then wraps it again by message
                    ' only.
                    Throw New Exception("idtran:" & Int_IDTRansaccion & "-" & ex.StackTrace)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try



    End Function

End Class
