' Records changes to cheque and receipt item rows, and supplies the lists behind the bank-account
' and chequebook selectors. The two "a rendir" methods and the account-change method follow the
' same path. Each gets or reuses an audit record through Auditoria_DAO and logs a movement on it.
' It then builds a batch of two UPDATE statements per affected cheque: one stamps detalle_chequera
' with the audit id, and the other alters detalle_chequera_item. Success means the affected-row
' count is exactly two per cheque. Cancela_A_Rendir and Quita_A_Rendir run inside the caller's
' transaction, while Cambio_Cuenta_Partida_Concepto opens, commits and rolls back its own.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities


Partial Public Class Chequera_DAO
    'GUARDADO
    Public Shared Function Cancela_A_Rendir(ByVal Idliquidacion As Integer, ByVal IdCompensacion As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal Item As Integer, ByVal IdAuditoria As Integer, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlAudit As String = ""

        Try
            ' An IdAuditoria of zero means the cheque has no audit record yet, so one is created
            ' in the same transaction. A result that is not positive is treated as failure just
            ' below.
            If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", transaction)
            If IdAuditoria > 0 Then
                ' Movement type 17 is logged, and the description depends on Idliquidacion: a zero
                ' liquidation id makes the text refer to a compensation. The item update writes
                ' NULL for whichever id is zero.
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 17, "CANCELACION DE UN EGRESO A RENDIR CON UNA " & IIf(Idliquidacion > 0, "LIQUIDACION", "CONPENSACION"), transaction) Then
                    'AUDITORIA
                    sqlAudit &= "UPDATE detalle_chequera SET " & _
                                "idauditoria='" & CStr(IdAuditoria) & "' " & _
                                "WHERE idempresa=@idempresa AND " & _
                                "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " & _
                                "secuencia='" & Secuencia & "' AND cheque='" & Cheque & "'; "
                    'UPDATE
                    sqlAudit &= "UPDATE detalle_chequera_item SET " & _
                                "idliquidacion=" & IIf(Idliquidacion = 0, "NULL", "'" & Idliquidacion & "'") & "," & _
                                "idcompensacion=" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & " " & _
                                "WHERE idempresa=@idempresa AND " & _
                                "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " & _
                                "secuencia='" & Secuencia & "' AND cheque='" & Cheque & "' AND " & _
                                "item='" & Item & "'; "
                Else
                    'Error en Auditoria
                    Return False
                End If
            Else
                'Error en Auditoria
                Return False
            End If
            cmd = db.GetSqlStringCommand(sqlAudit)
            ' The company id comes from the idempresa app setting, so both statements only touch
            ' rows of the configured company.
            db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
            db.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
            cmd.CommandTimeout = 100000000
            ' Returns True only when the batch affects exactly two rows, one header and one item.
            ' If Item matches no row, the count is 1 and False is returned. The header update
            ' stays in the caller's transaction for the caller to commit or roll back.
            Return (db.ExecuteNonQuery(cmd, transaction) = 2)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Undoes the cancellation for several rows in one batch, clearing idcompensacion and
    ''' idliquidacion on each item with movement type 11. Each row must carry
    ''' idauditoria_cheque_recibo, codigo_banco, cuenta_banco, secuencia, cheque and cheque_item.
    ''' </summary>
    Public Shared Function Quita_A_Rendir(ByVal Filas() As DataRow, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlAudit As String = ""
        ' Cont_Act counts rows whose audit step succeeded and suffixes each row's parameter names.
        ' For example, the second row uses @codigo_banco2 and @cuenta_banco2, so rows on different
        ' accounts don't collide.
        Dim Cont_Act As Integer = 0
        Dim Filas_Act As New List(Of DataRow)

        Try
            For Each fila As DataRow In Filas
                ' A newly created audit id is written back into the caller's DataRow, so the row
                ' keeps that value after this call.
                If fila.Item("idauditoria_cheque_recibo") = 0 Then fila.Item("idauditoria_cheque_recibo") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", transaction)
                If fila.Item("idauditoria_cheque_recibo") > 0 Then
                    ' Any audit failure returns False at once. No UPDATE has run yet because the
                    ' batch executes only after the loop, but audit records created for earlier
                    ' rows remain in the caller's transaction.
                    If Auditoria_DAO.Nuevo_Movimientos(fila.Item("idauditoria_cheque_recibo"), 11, "EXTORNACION DE LA CANCELACION DE UN EGRESO A RENDIR", transaction) Then
                        Cont_Act += 1
                        Filas_Act.Add(fila)
                        'AUDITORIA
                        sqlAudit &= "UPDATE detalle_chequera SET " & _
                                    "idauditoria='" & fila.Item("idauditoria_cheque_recibo") & "' " & _
                                    "WHERE idempresa=@idempresa AND " & _
                                    "codigo_banco=@codigo_banco" & Cont_Act & " AND cuenta_banco=@cuenta_banco" & Cont_Act & " AND " & _
                                    "secuencia='" & fila.Item("secuencia") & "' AND cheque='" & fila.Item("cheque") & "'; "
                        'UPDATE
                        sqlAudit &= "UPDATE detalle_chequera_item SET " & _
                                    "idcompensacion=NULL," & _
                                    "idliquidacion=NULL " & _
                                    "WHERE idempresa=@idempresa AND " & _
                                    "codigo_banco=@codigo_banco" & Cont_Act & " AND cuenta_banco=@cuenta_banco" & Cont_Act & " AND " & _
                                    "secuencia='" & fila.Item("secuencia") & "' AND cheque='" & fila.Item("cheque") & "' AND " & _
                                    "item='" & fila.Item("cheque_item") & "'; "
                    Else
                        'Error en Auditoria
                        Return False
                    End If
                Else
                    'Error en Auditoria
                    Return False
                End If
            Next
            ' An empty Filas array leaves the batch empty, and that is reported as success without
            ' a database call.
            If sqlAudit <> "" Then
                cmd = db.GetSqlStringCommand(sqlAudit)
                db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
                ' Filas_Act holds the processed rows in the same order used to number the SQL, so
                ' entry i-1 supplies the parameters suffixed with i.
                For i As Integer = 1 To Filas_Act.Count
                    db.AddInParameter(cmd, "@codigo_banco" & i, DbType.String, Filas_Act(i - 1).Item("codigo_banco"))
                    db.AddInParameter(cmd, "@cuenta_banco" & i, DbType.String, Filas_Act(i - 1).Item("cuenta_banco"))
                Next
                cmd.CommandTimeout = 100000000
                ' Two rows are expected per processed cheque; with three rows the batch must
                ' affect exactly 6.
                Return (db.ExecuteNonQuery(cmd, transaction) = Cont_Act * 2)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per bank/account pair found in the company's chequebook headers, grouped to
    ''' remove duplicates. Each row has a display text of bank name, currency abbreviation and
    ''' account description, and rows are ordered by that text. With no As clause the declared
    ''' return type is Object, but a DataTable is returned.
    ''' </summary>
    Public Shared Function Lista_CB_Cabecera()
        Dim sql As String = "SELECT " & _
                            "a.codigo_banco,a.cuenta_banco,(b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion) AS descripcion,b.caja_banco,c.descripcion AS cuenta,d.moneda,c.codigo_moneda,c.descripcion AS cuenta_banco_desc " & _
                            "FROM cabecera_chequera a " & _
                            "LEFT JOIN m_cajabanco b ON a.codigo_banco=b.codigo_banco " & _
                            "LEFT JOIN m_cuentabanco c ON a.idempresa=c.idempresa AND a.codigo_banco=c.codigo_banco AND a.cuenta_banco=c.cuenta_banco " & _
                            "LEFT JOIN m_moneda d ON c.codigo_moneda=d.codigo_moneda " & _
                            "WHERE a.idempresa=@idempresa " & _
                            "GROUP BY a.codigo_banco,a.cuenta_banco,b.caja_banco,d.abreviado,c.descripcion,b.caja_banco,c.descripcion,d.moneda,c.codigo_moneda " & _
                            "ORDER BY (b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim dtt As New DataTable
        Dim dcIndice As New DataColumn
        Dim cont As Integer = 0

        Try
            db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
            cmd.CommandTimeout = 100000000
            ' Only the first table of the result set is used.
            dtt = db.ExecuteDataSet(cmd).Tables(0)

            'AGREGAR COLUMNA PARA INDICE AUTO-INCREMENTAL
            dcIndice = New DataColumn()
            ' An Int32 "indice" column is added after the query and numbered in row order, giving
            ' each list item a position key independent of the data; three rows get 1, 2 and 3.
            dcIndice.DataType = System.Type.GetType("System.Int32")
            dcIndice.ColumnName = "indice"
            dtt.Columns.Add(dcIndice)
            ' AcceptChanges after adding the column and again after numbering leaves the rows
            ' Unchanged, so the numbering does not appear as pending edits.
            dtt.AcceptChanges()

            For Each dr As DataRow In dtt.Rows
                cont += 1
                dr("indice") = cont
            Next
            dtt.AcceptChanges()

            Return dtt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists each chequebook (secuencia) of one bank account with the range of cheque numbers it
    ''' holds; cheques 101 to 150 give "DEL: 101 AL: 150". Sequence '0' is excluded, and
    ''' flag_predeterminado falls back to 'N' when no header row matches.
    ''' </summary>
    Public Shared Function Lista_CB_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String)
        Dim sql As String = "SELECT a.codigo_banco,a.cuenta_banco,a.secuencia,ISNULL(b.flag_predeterminado,'N') AS flag_predeterminado,('DEL: ' + CAST(MIN(a.cheque) AS VARCHAR) + ' AL: ' + CAST(MAX(a.cheque) AS VARCHAR)) AS descripcion " & _
                            "FROM detalle_chequera a " & _
                            "LEFT JOIN cabecera_chequera b ON a.idempresa=b.idempresa AND a.codigo_banco=b.codigo_banco AND a.cuenta_banco=b.cuenta_banco AND a.secuencia=b.secuencia " & _
                            "WHERE a.secuencia<>'0' AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco AND a.idempresa=@idempresa " & _
                            "GROUP BY a.codigo_banco,a.cuenta_banco,a.secuencia,b.flag_predeterminado " & _
                            "ORDER BY ('CHEQUERA DEL: ' + CAST(MIN(a.cheque) AS VARCHAR) + ' AL: ' + CAST(MAX(a.cheque) AS VARCHAR)) "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim dtt As New DataTable
        Dim dcIndice As New DataColumn
        Dim cont As Integer = 0

        Try
            db.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
            db.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
            db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
            cmd.CommandTimeout = 100000000
            ' Same first-table read as the header list.
            dtt = db.ExecuteDataSet(cmd).Tables(0)

            'AGREGAR COLUMNA PARA INDICE AUTO-INCREMENTAL
            dcIndice = New DataColumn()
            ' Same 1-based indice numbering as Lista_CB_Cabecera.
            dcIndice.DataType = System.Type.GetType("System.Int32")
            dcIndice.ColumnName = "indice"
            dtt.Columns.Add(dcIndice)
            dtt.AcceptChanges()

            For Each dr As DataRow In dtt.Rows
                cont += 1
                dr("indice") = cont
            Next
            dtt.AcceptChanges()

            Return dtt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes the account, partida, concept, cost center and annex of one cheque item and keeps
    ''' its voucher in step, all in a transaction opened here. Empty strings and zero ids are stored
    ''' as NULL.
    ''' </summary>
    Public Shared Function Cambio_Cuenta_Partida_Concepto(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, _
                                                          ByVal Cheque As Integer, ByVal IdAuditoria As Integer, ByVal Item As Integer, _
                                                          ByVal Cuenta As String, ByVal Partida As String, ByVal Codigo_Concepto As Integer, _
                                                          ByVal Centro_Costo As String, ByVal IdAnexo As Integer, _
                                                          ByVal Be_Vou As Voucher_BE, ByVal Codigo_Estado As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlAudit As String = ""
        Try
            Using cnn As DbConnection = db.CreateConnection
                cnn.Open()
                ' Every exit from the inner Try either commits or rolls back this transaction, and
                ' callers cannot enlist it in their own.
                Dim tx As DbTransaction = cnn.BeginTransaction()
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", tx)
                    If IdAuditoria > 0 Then
                        ' Movement type 24 is logged before any voucher or item change.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 24, "CAMBIO DE CUENTA O PARTIDA O CONCEPTO", tx) Then
                            'Voucher
                            If Be_Vou.IdVoucher > 0 Then
                                ' An existing voucher (IdVoucher > 0) is updated; otherwise a new
                                ' one is created and linked to this bank, account, sequence and
                                ' cheque. The returned id overwrites Be_Vou.IdVoucher, so a result
                                ' of 0 or less ends in rollback.
                                Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, tx)
                            Else
                                Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, 0, 0, 0, 0, 0, True, tx)
                            End If
                            If Be_Vou.IdVoucher > 0 Then
                                'AUDITORIA
                                sqlAudit = "UPDATE detalle_chequera SET " & _
                                            "idauditoria='" & CStr(IdAuditoria) & "'," & _
                                            "idvoucher='" & CStr(Be_Vou.IdVoucher) & "' " & _
                                            "WHERE idempresa=@idempresa AND " & _
                                            "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " & _
                                            "secuencia='" & Secuencia & "' AND cheque='" & Cheque & "'; "
                                'UPDATE
                                sqlAudit &= "UPDATE detalle_chequera_item SET " & _
                                            "cuenta=" & IIf(Cuenta = "", "NULL", "@cuenta") & "," & _
                                            "partida=" & IIf(Partida = "", "NULL", "@partida") & "," & _
                                            "codigo_concepto=" & IIf(Codigo_Concepto = 0, "NULL", "'" & Codigo_Concepto & "'") & "," & _
                                            "centro_costo=" & IIf(Centro_Costo = "", "NULL", "@centro_costo") & "," & _
                                            "idanexo=" & IIf(IdAnexo = 0, "NULL", "'" & IdAnexo & "'") & " " & _
                                            "WHERE idempresa=@idempresa AND " & _
                                            "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " & _
                                            "secuencia='" & Secuencia & "' AND cheque='" & Cheque & "' AND " & _
                                            "item='" & Item & "'; "

                                ' Besides the audit id, the header row is stamped with the voucher
                                ' id.
                                cmd = db.GetSqlStringCommand(sqlAudit)
                                db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
                                db.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                                db.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                                ' @cuenta, @partida and @centro_costo are always bound, even when
                                ' the SQL writes NULL instead of referencing them.
                                db.AddInParameter(cmd, "@cuenta", DbType.String, Cuenta)
                                db.AddInParameter(cmd, "@partida", DbType.String, Partida)
                                db.AddInParameter(cmd, "@centro_costo", DbType.String, Centro_Costo)
                                cmd.CommandTimeout = 100000000
                                ' Both the header and the item must be updated before the state
                                ' check is reached.
                                If db.ExecuteNonQuery(cmd, tx) = 2 Then
                                    ' State "05" also requires annulling the voucher, and the
                                    ' commit happens only if that succeeds. The description names
                                    ' the document by Secuencia: 0 receipt, -1 manager's cheque,
                                    ' -2 mass payment, -3 detraction payment, anything else a
                                    ' cheque, followed by the cheque number.
                                    If Codigo_Estado = "05" Then 'INACTIVO
                                        If Voucher_DAO.Anula(Be_Vou.IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DEL " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, tx) Then
                                            tx.Commit()
                                            Return True
                                        End If
                                    Else
                                        tx.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when any step fails without throwing: no audit id, a failed
                    ' movement, no voucher id, a row count other than 2, or a failed annulment.
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Exceptions roll back here and are rethrown with only their message, then
                    ' rethrown again the same way by the outer Catch.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
