' Cancels, deletes or re-dates transaction documents and their movement rows, each write running
' inside a database transaction. Anula and Elimina open their own connection and transaction and
' pass it to Voucher_DAO, Kardex_DAO and Pedidos_DAO, so every step commits or rolls back
' together. Anula commits before it optionally calls AnulaFacturaElectronica. Extorna_Movimiento
' and both Cambio_Periodo_Movimiento overloads build one SQL batch with a statement per DataRow
' and run it on the caller's transaction, leaving commit and rollback to the caller.
' guardaRetencionEcuador reserves the next retention id under a lock, calls Nuevo_Movimiento on
' the same transaction, then inserts the retention row.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Returns True only when three checks pass: the state update touches at least one row,
    ''' Voucher_DAO.Anula returns True, and Kardex_DAO.Anula returns True. If any check fails, the
    ''' whole transaction is rolled back and False is returned. The optional collection voucher is
    ''' cancelled only when idvoucher_cobranza is above zero, and its result is not checked. The
    ''' electronic-invoice step runs only when motivoAnulacion is non-empty.
    ''' </summary>
    Public Shared Function Anula(IdTransaccion As Integer, IdAuditoria As Integer, Documento As String, IdVoucher As Integer, IdAuditoria_Vou As Integer, IdKardex As Integer, IdAuditoria_Kardex As Integer, Optional idvoucher_cobranza As Integer = 0, Optional motivoAnulacion As String = "") As Boolean
        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim cmd As Common.DbCommand
        Dim cnx As Common.DbConnection
        Dim tr As Common.DbTransaction
        Dim evoucher_be As Voucher_BE
        Dim dt As DataTable

        Try
            cnx = cn.CreateConnection
            Using cnx
                cnx.Open()
                ' The voucher, kardex and order DAOs below all receive this transaction, so their
                ' writes commit or roll back together with the document's.
                tr = cnx.BeginTransaction

                Try

                    '--------------------------------      ANULAR VOUCHER    -----------------------------------
                    strSQL = "UPDATE cabecera_documento SET codigo_estado='05' WHERE idtransaccion='" & IdTransaccion & "'; UPDATE detalle_documento SET codigo_estado='05' WHERE idtransaccion='" & IdTransaccion & "'"

                    ' The batch holds three statements. ExecuteNonQuery on SQL Server returns the
                    ' rows affected summed over all of them. For example, one header row, three
                    ' detail rows and no kardex rows give 4. So the check below passes if any of
                    ' the three statements changed a row.
                    strSQL = strSQL + ";delete from detalle_kardex_movimiento where idtransaccion_referencia='" & IdTransaccion & "'"

                    cmd = cn.GetSqlStringCommand(strSQL)
                    ' CommandTimeout is in seconds, so this value leaves the batch effectively
                    ' without a time limit.
                    cmd.CommandTimeout = 100000000

                    'SE ACTUALIZA
                    If cn.ExecuteNonQuery(cmd, tr) >= 1 Then

                        If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACIÓN DEL DOCUMENTO " & Documento, tr) = True Then

                            ' The default of 0 skips this block. The collection voucher's
                            ' IdAuditoria is looked up by Obtener_IdAuditoria, which is given no
                            ' transaction argument. The following Anula call does receive tr.
                            If idvoucher_cobranza > 0 Then
                                evoucher_be = New Voucher_BE
                                evoucher_be.IdAuditoria = Voucher_DAO.Obtener_IdAuditoria(idvoucher_cobranza)

                                Voucher_DAO.Anula(idvoucher_cobranza, evoucher_be.IdAuditoria, "LA ANULACIÓN DEL DOCUMENTO" & Documento, tr)
                            End If
                            '--------------------------------       ANULAR KARDEX    -----------------------------------
                            If Kardex_DAO.Anula(IdKardex, IdAuditoria_Kardex, "LA ANULACIÓN DEL DOCUMENTO " & Documento, tr) = True Then
                                strSQL = ""
                                ' Returns one row per distinct order referenced by the document's
                                ' detail lines. The left join yields an idauditoria of 0 when the
                                ' order has no pedido_cabecera row. The group by keeps each order
                                ' from being attended more than once.
                                strSQL = "select a.idpedido, idauditoria=isnull(b.idauditoria,0) from detalle_documento a left join pedido_cabecera b on a.idpedido=b.idpedido where idtransaccion=" & IdTransaccion & " group by a.idpedido,b.idauditoria "
                                cmd.Dispose()
                                cmd = cn.GetSqlStringCommand(strSQL)
                                dt = New DataTable
                                dt = cn.ExecuteDataSet(cmd, tr).Tables(0)


                                ' If the document has no order-linked lines, the loop is skipped
                                ' and control goes straight to the commit.
                                If Not IsNothing(dt) Then
                                    If dt.Rows.Count > 0 Then

                                        'atiende pedido 
                                        Dim pedidosDAO As New Pedidos_DAO
                                        For Each r As DataRow In dt.Rows
                                            ' Detail lines with no order produce a row with a null
                                            ' idpedido. That row is skipped here.
                                            If Not IsDBNull(r("idpedido")) Then
                                                ' Runs on the same transaction, so a failure here
                                                ' reaches the catch block and undoes the
                                                ' cancellation as well.
                                                pedidosDAO.atiendePedido(CInt(r("idpedido")), CInt(r("idauditoria")), tr)
                                            End If

                                        Next
                                    End If
                                End If
                                ' The commit happens before the electronic-invoice call. An
                                ' exception thrown by that call leaves the database changes
                                ' committed, yet it still propagates to the caller.
                                tr.Commit()

                                ' The setting must be exactly "S". A missing key reads as Nothing
                                ' and does not match, so the electronic step is skipped.
                                If ConfigurationManager.AppSettings("EsDocFactElect") = "S" Then
                                    AnulaFacturaElectronica(IdTransaccion, motivoAnulacion)
                                End If
                                Return True
                            End If
                        End If
                    End If

                    ' Reached when the update affected no rows or when either DAO cancellation
                    ' returned False.
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    ' After a commit, the transaction's Connection is Nothing. This guard keeps an
                    ' exception raised after commit (from the electronic-invoice call) from
                    ' attempting a second rollback.
                    If tr.Connection IsNot Nothing Then tr.Rollback()
                    ' Only the message text is carried into the new exception. The original
                    ' exception type and stack trace are not kept.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' In Visual Basic, a string compared with Nothing is treated as "". So both an empty reason
    ''' and Nothing skip the call, including Anula's default argument. The request codes are passed
    ''' to fnDelHDocumento as given.
    ''' </summary>
    Public Shared Sub AnulaFacturaElectronica(IdTransaccion As Integer, motivoAnulacion As String)
        If motivoAnulacion <> Nothing Then
            Dim hdocumentoBE As New HDocumentoBE
            Dim hdocumentoDAO As New HDocumento_DAO
            hdocumentoBE.IDDocumento = IdTransaccion
            hdocumentoBE.TipoConsulta = "03"
            hdocumentoBE.vcMotivoSustento = motivoAnulacion

            hdocumentoDAO.fnDelHDocumento(hdocumentoBE)
        End If


    End Sub

    ''' <summary>
    ''' Fills the number and code fields and calls fnResDDocumento. It returns True whatever that
    ''' call does, unless the call throws.
    ''' </summary>
    Public Shared Function ResumenFacturaElectronica(nroDocumento As String) As Boolean
        Dim hdocumentoBE As New HDocumentoBE
        Dim hdocumentoDAO As New HDocumento_DAO

        hdocumentoBE.cNumeroDocumento = nroDocumento
        hdocumentoBE.cTipoDocumentoEmisor = "03"
        hdocumentoBE.TipoConsulta = "09"
        hdocumentoDAO.fnResDDocumento(hdocumentoBE)
        Return True
    End Function

    ''' <summary>
    ''' Undoes the document in order: reverses the voucher, then the kardex, then deletes the
    ''' document rows. Returns True only when both reversals succeed and the delete batch removes at
    ''' least one row; otherwise everything is rolled back.
    ''' </summary>
    Public Shared Function Elimina(IdTransaccion As Integer, IdVoucher As Integer, IdKardex As Integer) As Boolean
        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim cmd As Common.DbCommand
        Dim cnx As Common.DbConnection
        Dim tr As Common.DbTransaction

        Try
            cnx = cn.CreateConnection
            Using cnx
                cnx.Open()
                tr = cnx.BeginTransaction

                Try

                    '--------------------------------      ELIMINAR VOUCHER    -----------------------------------

                    If Voucher_DAO.Extorna(IdVoucher, tr) = True Then
                        '--------------------------------      ANULAR KARDEX    -----------------------------------
                        If Kardex_DAO.Extorna(IdKardex, tr) = True Then
                            ' Rows keyed by idtransaccion are removed from three tables before the
                            ' header row in cabecera_documento, which is deleted last.
                            strSQL = "delete from DETALLE_KARDEX_FACTURACION where idtransaccion='" & IdTransaccion & "';" & _
                                     "delete from movimiento_documento where idtransaccion='" & IdTransaccion & "';" & _
                                     "DELETE FROM detalle_documento WHERE idtransaccion='" & IdTransaccion & "' ;" & _
                                     "DELETE FROM cabecera_documento WHERE idtransaccion='" & IdTransaccion & "'"

                            cmd = cn.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            'SE ACTUALIZA
                            If cn.ExecuteNonQuery(cmd, tr) >= 1 Then
                                ' Runs inside the transaction before the commit. Its return value
                                ' is ignored, so only an exception from it stops the commit.
                                Kardex_DAO.EliminaDocumento(IdKardex, tr)
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If

                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    ' Unlike Anula, the rollback here is unconditional, because the commit is the
                    ' last call that can throw inside this block.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Extorna_Movimiento(ByVal Filas() As DataRow, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, IdCompensacion As Integer, IdLiquidacion As Integer, IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim cmd As Common.DbCommand
        Dim c_nro As Integer = 0

        Try
            For Each row As DataRow In Filas
                c_nro += 1

                strSQL = strSQL & _
                         "DELETE FROM movimiento_documento " & _
                         "WHERE idtransaccion=@idtransaccion" & c_nro & " AND " & _
                               "ISNULL(idempresa,@idempresa)=@idempresa "
                ' Each bank filter is added only when its value is non-empty. The matching
                ' parameter is added below under the same condition, and the two conditions must
                ' stay identical for the batch to find its declared parameters.
                If Codigo_Banco <> "" Then strSQL += "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then strSQL += "AND cuenta_banco=@cuenta_banco "
                ' With Chequera set, only the exact sequence matches. Without it, only rows with a
                ' null sequence match, and Secuencia is ignored.
                If Chequera = True Then
                    strSQL += "AND secuencia='" & CStr(Secuencia) & "' "
                Else
                    strSQL += "AND secuencia IS NULL "
                End If
                ' A value of zero or below means no filter on that column.
                If Cheque > 0 Then strSQL += "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then strSQL += "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then strSQL += "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then strSQL += "AND idfinanciamiento='" & IdFinanciamiento & "' "


                strSQL += "; "

            Next

            If strSQL <> "" Then
                cmd = cn.GetSqlStringCommand(strSQL)
                cmd.CommandTimeout = 100000000
                ' Appending "" turns a missing idempresa setting into an empty string rather than
                ' a null parameter value.
                cn.AddInParameter(cmd, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa") & "")
                If Codigo_Banco <> "" Then cn.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then cn.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                ' This counter walks Filas in the same order as c_nro above, so @idtransaccionN
                ' binds to row N's id.
                Dim n_par As Integer = 0
                For Each row As DataRow In Filas
                    n_par += 1
                    cn.AddInParameter(cmd, "@idtransaccion" & n_par, DbType.String, row("idtransaccion").ToString())
                Next
                ' The affected-row count is discarded. True is returned even when no row matched.
                cn.ExecuteNonQuery(cmd, transaction)

                Return True
            End If


            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Moves the matching movement rows to a new date on the caller's transaction. Filtering works
    ''' the same way as in Extorna_Movimiento, plus an optional idcredito filter. Empty Filas
    ''' returns True without running SQL.
    ''' </summary>
    Public Shared Function Cambio_Periodo_Movimiento(ByVal Fecha As Date, _
                                                     ByVal Filas() As DataRow, _
                                                     ByVal Codigo_Banco As String, _
                                                     ByVal Cuenta_Banco As String, _
                                                     ByVal Secuencia As Integer, _
                                                     ByVal Cheque As Integer, _
                                                     ByVal IdCompensacion As Integer, _
                                                     ByVal IdLiquidacion As Integer, _
                                                     ByVal IdFinanciamiento As Integer, _
                                                     ByVal Chequera As Boolean, _
                                                     ByVal transaction As System.Data.Common.DbTransaction, _
                                                     ByVal IdCredito As Integer) As Boolean
        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim cmd As Common.DbCommand
        Dim c_nro As Integer = 0

        Try
            For Each row As DataRow In Filas
                c_nro += 1

                strSQL = strSQL & _
                         "UPDATE movimiento_documento SET " & _
                               "fecha='" & Definiciones.MiFecha(Fecha.Date) & "' " & _
                         "WHERE idtransaccion=@idtransaccion" & c_nro & " AND " & _
                               "ISNULL(idempresa,@idempresa)=@idempresa "
                If Codigo_Banco <> "" Then strSQL += "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then strSQL += "AND cuenta_banco=@cuenta_banco "
                If Chequera = True Then
                    strSQL += "AND secuencia='" & CStr(Secuencia) & "' "
                Else
                    strSQL += "AND secuencia IS NULL "
                End If
                If Cheque > 0 Then strSQL += "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then strSQL += "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then strSQL += "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then strSQL += "AND idfinanciamiento='" & IdFinanciamiento & "' "
                ' Only a positive IdCredito adds this filter. With 0, the SQL equals that of the
                ' overload without IdCredito.
                If IdCredito > 0 Then strSQL += "AND idcredito='" & IdCredito & "' "

                strSQL += "; "

            Next

            If strSQL <> "" Then
                cmd = cn.GetSqlStringCommand(strSQL)
                cmd.CommandTimeout = 100000000
                cn.AddInParameter(cmd, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa") & "")
                If Codigo_Banco <> "" Then cn.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then cn.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                Dim n_par As Integer = 0
                For Each row As DataRow In Filas
                    n_par += 1
                    cn.AddInParameter(cmd, "@idtransaccion" & n_par, DbType.String, row("idtransaccion").ToString())
                Next
                cn.ExecuteNonQuery(cmd, transaction)

                Return True
            End If


            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gives the same result as the overload above called with IdCredito 0: the same UPDATE and the
    ''' same filters, with no idcredito condition.
    ''' </summary>
    Public Shared Function Cambio_Periodo_Movimiento(ByVal Fecha As Date, _
                                                     ByVal Filas() As DataRow, _
                                                     ByVal Codigo_Banco As String, _
                                                     ByVal Cuenta_Banco As String, _
                                                     ByVal Secuencia As Integer, _
                                                     ByVal Cheque As Integer, _
                                                     ByVal IdCompensacion As Integer, _
                                                     ByVal IdLiquidacion As Integer, _
                                                     ByVal IdFinanciamiento As Integer, _
                                                     ByVal Chequera As Boolean, _
                                                     ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim cmd As Common.DbCommand
        Dim c_nro As Integer = 0

        Try
            For Each row As DataRow In Filas
                c_nro += 1

                strSQL = strSQL & _
                         "UPDATE movimiento_documento SET " & _
                               "fecha='" & Definiciones.MiFecha(Fecha.Date) & "' " & _
                         "WHERE idtransaccion=@idtransaccion" & c_nro & " AND " & _
                               "ISNULL(idempresa,@idempresa)=@idempresa "
                If Codigo_Banco <> "" Then strSQL += "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then strSQL += "AND cuenta_banco=@cuenta_banco "
                If Chequera = True Then
                    strSQL += "AND secuencia='" & CStr(Secuencia) & "' "
                Else
                    strSQL += "AND secuencia IS NULL "
                End If
                If Cheque > 0 Then strSQL += "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then strSQL += "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then strSQL += "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then strSQL += "AND idfinanciamiento='" & IdFinanciamiento & "' "

                strSQL += "; "

            Next

            If strSQL <> "" Then
                cmd = cn.GetSqlStringCommand(strSQL)
                cmd.CommandTimeout = 100000000
                ' The company and bank parameters are added once and shared by every statement in
                ' the batch. Only the transaction ids are numbered per row.
                cn.AddInParameter(cmd, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa") & "")
                If Codigo_Banco <> "" Then cn.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then cn.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                Dim n_par As Integer = 0
                For Each row As DataRow In Filas
                    n_par += 1
                    cn.AddInParameter(cmd, "@idtransaccion" & n_par, DbType.String, row("idtransaccion").ToString())
                Next
                ' The row count is not checked. A date change that matches nothing still returns
                ' True.
                cn.ExecuteNonQuery(cmd, transaction)

                Return True
            End If


            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when Nuevo_Movimiento succeeds and the insert adds a row; otherwise the
    ''' transaction is rolled back and False is returned.
    ''' </summary>
    Public Shared Function guardaRetencionEcuador(ByVal be As Retencion_BE,
                                                  ByVal bemov As List(Of Documento_Transaccion_BE.MovimientoBE)) As Boolean

        Dim cn As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strSQL, sql_comp As String
        Dim cmd As Common.DbCommand
        Dim cnx As Common.DbConnection
        Dim tr As Common.DbTransaction
        Dim dr As Common.DbDataReader
        Dim idretencion As Integer

        Try
            cnx = cn.CreateConnection
            Using cnx
                cnx.Open()
                tr = cnx.BeginTransaction

                Try

                    ' UPDLOCK with HOLDLOCK keeps the read range locked until this transaction
                    ' ends. A concurrent caller doing the same read waits rather than reading the
                    ' same maximum.
                    sql_comp = "SELECT TOP 1 idretencion FROM retencion_documento WITH (UPDLOCK, HOLDLOCK) ORDER BY idretencion DESC"
                    cmd = cn.GetSqlStringCommand(sql_comp)
                    cmd.CommandTimeout = 100000000

                    dr = cn.ExecuteReader(cmd, tr)

                    Using dr
                        ' Example: a highest id of 57 gives 58, and an empty table gives 1.
                        ' Because of TOP 1, the loop reads at most one row.
                        If dr.HasRows Then
                            While dr.Read()
                                idretencion = dr("idretencion") + 1
                            End While
                        Else
                            idretencion = 1
                        End If
                    End Using

                    cmd.Dispose()

                    sql_comp = ""

                    ' The movements are written on the same transaction. A False result, or an
                    ' exception, undoes the reserved id and any rows written so far.
                    If Nuevo_Movimiento(bemov, 0, 0, 0, 0, False, tr) Then

                        ' idmovimiento is always stored as 0. Importe and Porcentaje are formatted
                        ' with the invariant culture so the decimal separator is a period. Under a
                        ' comma-decimal culture, 12.5 would otherwise become "12,5" and shift the
                        ' values list by one column.
                        strSQL = "insert into retencion_documento (idretencion,idtransaccion,idmovimiento,numero_establecimiento,punto_emision,numero_retencion,autorizacion,rubro,importe,porcentaje) values(" &
                                    idretencion & "," & be.Idtransaccion & ",0," & be.Numero_establecimiento & "," & be.Punto_emision & " ," & be.Numero_documento & ",@autorizacion,@rubro," &
                                    Convert.ToString(be.Importe, System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(be.Porcentaje, System.Globalization.CultureInfo.InvariantCulture) & ")"

                        cmd = cn.GetSqlStringCommand(strSQL)
                        cmd.CommandTimeout = 100000000
                        ' Appending "" turns a Nothing Autorizacion or Rubro into an empty string
                        ' instead of a null parameter value.
                        cn.AddInParameter(cmd, "@autorizacion", DbType.String, be.Autorizacion & "")
                        cn.AddInParameter(cmd, "@rubro", DbType.String, be.Rubro & "")

                        If cn.ExecuteNonQuery(cmd, tr) >= 1 Then

                            tr.Commit()
                            Return True

                        End If
                    End If

                    ' Reached when Nuevo_Movimiento returned False or the insert affected no rows.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
