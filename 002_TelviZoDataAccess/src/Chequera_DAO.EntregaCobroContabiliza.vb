' Updates rows of the detalle_chequera table for a batch of cheques (signature reversal, delivery,
' collection and their reversals) and links a single cheque to an accounting voucher. Every method
' opens its own connection and transaction and passes that transaction to Auditoria_DAO. Audit
' headers, audit movements and the table update therefore commit or roll back together. The batch
' methods walk the DataRows, give each one an audit id, log one movement per row, and append one
' UPDATE per row to a single SQL string whose key values travel as numbered parameters. Each batch
' commits only if the rows affected reach the number of statements queued, while Contabiliza works
' on one cheque and also creates, updates or annuls its voucher through Voucher_DAO.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Chequera_DAO

#Region "Mantenimientos"

#Region "DETALLE_CHEQUERA"

#Region "Firma"

    ''' <summary>
    ''' Reverses the signature on each given cheque row in one transaction. It returns True only
    ''' when every row was audited and the batched update touched at least as many rows as were
    ''' queued. Unlike the other batch methods, it remembers which rows received a brand-new audit
    ''' id so it can reset them on any failure path.
    ''' </summary>
    Public Shared Function Quita_Firma(ByVal Filas() As DataRow) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        ' Nuevos collects only the rows whose idauditoria was 0 on entry; Restaura_Auditoria uses
        ' it to undo those in-memory assignments.
        Dim Nuevos As New List(Of DataRow)
        Dim Sql As String = ""
        Dim Cont As Integer = 0
        Dim Valores As New List(Of Object)
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                ' Tx is shared by the audit calls and the final UPDATE batch, so a rollback at any
                ' point also discards the audit headers and movements already written for earlier
                ' rows.
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    For Each Dr In Filas
                        ' A zero idauditoria means the row has no audit header yet. One is created
                        ' inside the transaction and stored straight into the DataRow, so the
                        ' caller's row changes even before commit.
                        If Dr.Item("idauditoria") = 0 Then
                            Dr.Item("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                            Nuevos.Add(Dr)
                        End If
                        ' A value of 0 or less here means Auditoria_DAO.Nuevo did not yield a
                        ' usable id, and the whole batch is abandoned.
                        If Dr.Item("idauditoria") > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(Dr.Item("idauditoria"), 11, "EXTORNACION DE UN CHEQUE FIRMADO", Tx) Then
                                Cont += 1
                                ' P is the parameter index of this row's first key value. Four
                                ' values are added per row, so the first row uses @p0 to @p3, the
                                ' second @p4 to @p7 and the third @p8 to @p11. These indexes must
                                ' stay in step with the loop that later creates the parameters
                                ' from Valores.
                                Dim P As Integer = Valores.Count
                                Valores.Add(Dr.Item("codigo_banco"))
                                Valores.Add(Dr.Item("cuenta_banco"))
                                Valores.Add(Dr.Item("secuencia"))
                                Valores.Add(Dr.Item("cheque"))
                                ' Each row adds one statement ending in a semicolon, so two rows
                                ' produce two UPDATEs in one command text. The audit id is written
                                ' into the text directly, while the four key columns and idempresa
                                ' are bound as parameters.
                                Sql &= "UPDATE detalle_chequera SET " & _
                                       "idauditoria='" & Dr.Item("idauditoria") & "'," & _
                                       "codigo_estado='04'," & _
                                       "flag_firmado='N'," & _
                                       "fecha_firma=NULL " & _
                                       "WHERE idempresa=@idempresa AND " & _
                                             "codigo_banco=@p" & P & " AND " & _
                                             "cuenta_banco=@p" & (P + 1) & " AND " & _
                                             "secuencia=@p" & (P + 2) & " AND " & _
                                             "cheque=@p" & (P + 3) & "; "
                            Else
                                ' Failure paths roll back, then reset idauditoria to 0 on the rows
                                ' listed in Nuevos, because the audit headers those rows pointed
                                ' to no longer exist after the rollback.
                                Tx.Rollback() : Restaura_Auditoria(Nuevos) : Return False
                            End If
                        Else
                            Tx.Rollback() : Restaura_Auditoria(Nuevos) : Return False
                        End If
                    Next
                    Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                    ' The timeout is in seconds and set very high so that a large batch of
                    ' statements is not cut off by the default command timeout.
                    sqlCommand.CommandTimeout = 100000000
                    ' @idempresa is shared by every statement in the batch and comes from the
                    ' idempresa application setting, which limits all updates to that company.
                    Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    ' Parameter names are rebuilt from each value's position in Valores, matching
                    ' the P offsets used when the text was assembled. All values are bound as
                    ' strings whatever their column type.
                    For I As Integer = 0 To Valores.Count - 1
                        Db.AddInParameter(sqlCommand, "@p" & I, DbType.String, Valores(I))
                    Next

                    ' For a batch, ExecuteNonQuery returns the total rows affected across all
                    ' statements. With three rows queued, Cont is 3: a total of 3 or more commits,
                    ' while 2 rolls back and returns False.
                    If Db.ExecuteNonQuery(sqlCommand, Tx) >= Cont Then
                        Tx.Commit()
                        Return True
                    Else
                        Tx.Rollback()
                        Restaura_Auditoria(Nuevos)
                        Return False
                    End If
                Catch ex As Exception
                    ' Any exception rolls back and resets new audit ids, then is rethrown as a
                    ' plain Exception carrying only the original message, so the original
                    ' exception type is not kept.
                    Tx.Rollback()
                    Restaura_Auditoria(Nuevos)
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches errors from opening the connection or starting the transaction, and
            ' rethrows them in the same message-only form.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Puts idauditoria back to 0 on rows that received a new audit id during a failed Quita_Firma.
    ''' A later call then treats them again as having no audit header and creates a fresh one.
    ''' </summary>
    Private Shared Sub Restaura_Auditoria(ByVal Nuevos As List(Of DataRow))
        For Each R As DataRow In Nuevos
            R.Item("idauditoria") = 0
        Next
    End Sub

#End Region

#Region "Entrega"

    Public Shared Function Entrega(ByVal Fecha As Date, ByVal Filas() As DataRow) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim Cont As Integer = 0
        Dim Valores As New List(Of Object)
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    For Each Dr In Filas
                        If Dr.Item("idauditoria") = 0 Then
                            Dr.Item("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                        End If
                        If Dr.Item("idauditoria") > 0 Then
                            ' The movement text embeds Fecha.Date converted to a string with the
                            ' current culture's date format, so the logged wording depends on the
                            ' machine's regional settings.
                            If Auditoria_DAO.Nuevo_Movimientos(Dr.Item("idauditoria"), 20, "ENTREGA EL CHEQUE EL DIA " & Fecha.Date, Tx) Then
                                Cont += 1
                                Dim P As Integer = Valores.Count
                                Valores.Add(Dr.Item("codigo_banco"))
                                Valores.Add(Dr.Item("cuenta_banco"))
                                Valores.Add(Dr.Item("secuencia"))
                                Valores.Add(Dr.Item("cheque"))
                                ' Unlike the key columns, the delivery date goes into the SQL text
                                ' as a literal formatted by Definiciones.MiFecha, so all rows in
                                ' one call share the same fecha_entrega.
                                Sql &= "UPDATE detalle_chequera SET " & _
                                       "idauditoria='" & Dr.Item("idauditoria") & "'," & _
                                       "codigo_estado='23'," & _
                                       "entregado='S'," & _
                                       "fecha_entrega='" & TelviZo.BusinessEntities.Definiciones.MiFecha(Fecha.Date) & "' " & _
                                       "WHERE idempresa=@idempresa AND " & _
                                             "codigo_banco=@p" & P & " AND " & _
                                             "cuenta_banco=@p" & (P + 1) & " AND " & _
                                             "secuencia=@p" & (P + 2) & " AND " & _
                                             "cheque=@p" & (P + 3) & "; "
                            Else
                                Tx.Rollback() : Return False
                            End If
                        Else
                            Tx.Rollback() : Return False
                        End If
                    Next
                    Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                    sqlCommand.CommandTimeout = 100000000
                    Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    For I As Integer = 0 To Valores.Count - 1
                        Db.AddInParameter(sqlCommand, "@p" & I, DbType.String, Valores(I))
                    Next

                    ' Same rule as the other batch methods: with Cont rows queued, a total of at
                    ' least Cont affected rows is required to commit.
                    If Db.ExecuteNonQuery(sqlCommand, Tx) >= Cont Then
                        Tx.Commit()
                        Return True
                    Else
                        Tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Undoes a delivery for each given row: clears entregado and fecha_entrega and logs movement
    ''' type 11 with a reversal text, the same type Quita_Firma and Quita_Cobro use. The state is
    ''' set to the fixed value '27' rather than to a prior state read from the row.
    ''' </summary>
    Public Shared Function Quita_Entrega(ByVal Filas() As DataRow) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim Cont As Integer = 0
        Dim Valores As New List(Of Object)
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    For Each Dr In Filas
                        If Dr.Item("idauditoria") = 0 Then
                            Dr.Item("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                        End If
                        If Dr.Item("idauditoria") > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(Dr.Item("idauditoria"), 11, "EXTORNACION DE UN CHEQUE ENTREGADO", Tx) Then
                                Cont += 1
                                Dim P As Integer = Valores.Count
                                Valores.Add(Dr.Item("codigo_banco"))
                                Valores.Add(Dr.Item("cuenta_banco"))
                                Valores.Add(Dr.Item("secuencia"))
                                Valores.Add(Dr.Item("cheque"))
                                ' Only the delivery columns, the state and the audit id change.
                                ' The four key values are again bound at offsets P to P+3.
                                Sql &= "UPDATE detalle_chequera SET " & _
                                       "idauditoria='" & Dr.Item("idauditoria") & "'," & _
                                       "codigo_estado='27'," & _
                                       "entregado='N'," & _
                                       "fecha_entrega=NULL " & _
                                       "WHERE idempresa=@idempresa AND " & _
                                             "codigo_banco=@p" & P & " AND " & _
                                             "cuenta_banco=@p" & (P + 1) & " AND " & _
                                             "secuencia=@p" & (P + 2) & " AND " & _
                                             "cheque=@p" & (P + 3) & "; "
                            Else
                                Tx.Rollback() : Return False
                            End If
                        Else
                            Tx.Rollback() : Return False
                        End If
                    Next
                    Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                    sqlCommand.CommandTimeout = 100000000
                    Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    For I As Integer = 0 To Valores.Count - 1
                        Db.AddInParameter(sqlCommand, "@p" & I, DbType.String, Valores(I))
                    Next

                    If Db.ExecuteNonQuery(sqlCommand, Tx) >= Cont Then
                        Tx.Commit()
                        Return True
                    Else
                        Tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Cobro"

    ''' <summary>
    ''' Marks each given cheque as collected on Fecha: sets flag_conciliado to 'S' and fecha_cobro,
    ''' logs movement type 21, and commits under the same affected-row rule as Entrega.
    ''' </summary>
    Public Shared Function Cobro(ByVal Fecha As Date, ByVal Filas() As DataRow) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim Cont As Integer = 0
        Dim Valores As New List(Of Object)
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    For Each Dr In Filas
                        If Dr.Item("idauditoria") = 0 Then
                            Dr.Item("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                        End If
                        If Dr.Item("idauditoria") > 0 Then
                            ' As in Entrega, the date in the audit text uses the current culture's
                            ' string form, while fecha_cobro in the UPDATE uses the MiFecha
                            ' format.
                            If Auditoria_DAO.Nuevo_Movimientos(Dr.Item("idauditoria"), 21, "CROBO EL CHEQUE EL DIA " & Fecha.Date, Tx) Then
                                Cont += 1
                                Dim P As Integer = Valores.Count
                                Valores.Add(Dr.Item("codigo_banco"))
                                Valores.Add(Dr.Item("cuenta_banco"))
                                Valores.Add(Dr.Item("secuencia"))
                                Valores.Add(Dr.Item("cheque"))
                                Sql &= "UPDATE detalle_chequera SET " & _
                                       "idauditoria='" & Dr.Item("idauditoria") & "'," & _
                                       "codigo_estado='28'," & _
                                       "flag_conciliado='S'," & _
                                       "fecha_cobro='" & TelviZo.BusinessEntities.Definiciones.MiFecha(Fecha.Date) & "' " & _
                                       "WHERE idempresa=@idempresa AND " & _
                                             "codigo_banco=@p" & P & " AND " & _
                                             "cuenta_banco=@p" & (P + 1) & " AND " & _
                                             "secuencia=@p" & (P + 2) & " AND " & _
                                             "cheque=@p" & (P + 3) & "; "
                            Else
                                Tx.Rollback() : Return False
                            End If
                        Else
                            Tx.Rollback() : Return False
                        End If
                    Next
                    Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                    sqlCommand.CommandTimeout = 100000000
                    Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    For I As Integer = 0 To Valores.Count - 1
                        Db.AddInParameter(sqlCommand, "@p" & I, DbType.String, Valores(I))
                    Next

                    ' A batch of five queued rows commits only if the summed affected count is 5
                    ' or more.
                    If Db.ExecuteNonQuery(sqlCommand, Tx) >= Cont Then
                        Tx.Commit()
                        Return True
                    Else
                        Tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses a collection: clears flag_conciliado and fecha_cobro and sets the state back to
    ''' '23', the same value Entrega writes. A reversed collection therefore returns to the state of
    ''' a delivered cheque.
    ''' </summary>
    Public Shared Function Quita_Cobro(ByVal Filas() As DataRow) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim Cont As Integer = 0
        Dim Valores As New List(Of Object)
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    For Each Dr In Filas
                        If Dr.Item("idauditoria") = 0 Then
                            Dr.Item("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                        End If
                        If Dr.Item("idauditoria") > 0 Then
                            ' A False result from the audit call rolls back everything already
                            ' done for earlier rows in this batch.
                            If Auditoria_DAO.Nuevo_Movimientos(Dr.Item("idauditoria"), 11, "EXTORNACION DE UN CHEQUE COBRADO", Tx) Then
                                Cont += 1
                                Dim P As Integer = Valores.Count
                                Valores.Add(Dr.Item("codigo_banco"))
                                Valores.Add(Dr.Item("cuenta_banco"))
                                Valores.Add(Dr.Item("secuencia"))
                                Valores.Add(Dr.Item("cheque"))
                                Sql &= "UPDATE detalle_chequera SET " & _
                                       "idauditoria='" & Dr.Item("idauditoria") & "'," & _
                                       "codigo_estado='23'," & _
                                       "flag_conciliado='N'," & _
                                       "fecha_cobro=NULL " & _
                                       "WHERE idempresa=@idempresa AND " & _
                                             "codigo_banco=@p" & P & " AND " & _
                                             "cuenta_banco=@p" & (P + 1) & " AND " & _
                                             "secuencia=@p" & (P + 2) & " AND " & _
                                             "cheque=@p" & (P + 3) & "; "
                            Else
                                Tx.Rollback() : Return False
                            End If
                        Else
                            Tx.Rollback() : Return False
                        End If
                    Next
                    Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                    sqlCommand.CommandTimeout = 100000000
                    Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    For I As Integer = 0 To Valores.Count - 1
                        Db.AddInParameter(sqlCommand, "@p" & I, DbType.String, Valores(I))
                    Next

                    If Db.ExecuteNonQuery(sqlCommand, Tx) >= Cont Then
                        Tx.Commit()
                        Return True
                    Else
                        Tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

#Region "Contabiliza"

    ''' <summary>
    ''' Links one cheque row to an accounting voucher in a single transaction. It logs a
    ''' CONTABILIZACION movement, saves Be_Vou through Voucher_DAO, writes the audit and voucher ids
    ''' into detalle_chequera and, when Codigo_Estado is "05", also annuls that voucher. It returns
    ''' True only when all of these succeed; any other outcome rolls back and returns False or
    ''' rethrows.
    ''' </summary>
    Public Shared Function Contabiliza(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal IdAuditoria As Integer, ByVal Be_Vou As Voucher_BE, ByVal Codigo_Estado As String) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        ' Be_Vou is changed in place by the voucher save, so its id on entry is kept here and
        ' restored on every rollback path, leaving the caller's object with its original id.
        Dim IdVoucher_Previo As Integer = Be_Vou.IdVoucher
        Dim Sql As String = ""
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    ' IdAuditoria is a by-value parameter, so a newly created audit id is used
                    ' only within this call and is not returned to the caller.
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", Tx)
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.CONTABILIZACION, "CONTABILIZACION", Tx) Then
                            ' An existing voucher (IdVoucher > 0) is updated, and otherwise a new
                            ' one is created. Either way the result is written back to
                            ' Be_Vou.IdVoucher; a later rollback puts the previous value back.
                            If Be_Vou.IdVoucher > 0 Then Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, Tx) Else Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, 0, 0, 0, 0, 0, True, Tx)
                            ' A voucher id of 0 or less from either Voucher_DAO call counts as
                            ' failure and falls through to the rollback below.
                            If Be_Vou.IdVoucher > 0 Then
                                ' Only idempresa, codigo_banco and cuenta_banco are parameters
                                ' here; the integer Secuencia and Cheque are placed in the text as
                                ' quoted literals.
                                Sql = "UPDATE detalle_chequera SET " & _
                                      "idauditoria='" & IdAuditoria & "'," & _
                                      "idvoucher='" & Be_Vou.IdVoucher & "' " & _
                                      "WHERE idempresa=@idempresa AND " & _
                                            "codigo_banco=@codigo_banco AND " & _
                                            "cuenta_banco=@cuenta_banco AND " & _
                                            "secuencia='" & Secuencia & "' AND " & _
                                            "cheque='" & Cheque & "'"
                                Dim sqlCommand As DbCommand = Db.GetSqlStringCommand(Sql)
                                sqlCommand.CommandTimeout = 100000000
                                Db.AddInParameter(sqlCommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                                Db.AddInParameter(sqlCommand, "@codigo_banco", DbType.String, Codigo_Banco)
                                Db.AddInParameter(sqlCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)

                                ' Exactly one row must match, and zero or several matches both
                                ' lead to rollback, unlike the batch methods, which accept any
                                ' total at or above the count.
                                If Db.ExecuteNonQuery(sqlCommand, Tx) = 1 Then
                                    If Codigo_Estado = "05" Then
                                        ' The annulment text depends on Secuencia: 0 gives "RECIBO
                                        ' #", -1 "CHEQUE DE GERENCIA #", -2 "PAGO MASIVO #", -3
                                        ' "PAGO DE DETRACCION #", and anything else "CHEQUE #",
                                        ' followed by the cheque number. For Secuencia -2 and
                                        ' Cheque 15 it reads "LA ANULACION DEL PAGO MASIVO #15".
                                        ' The audit id passed is Be_Vou.IdAuditoria, not the local
                                        ' IdAuditoria, and a False result falls through to the
                                        ' rollback.
                                        If Voucher_DAO.Anula(Be_Vou.IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DEL " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, Tx) Then
                                            Tx.Commit()
                                            Return True
                                        End If
                                    Else
                                        Tx.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached by every unsuccessful branch above: no usable audit id, a failed
                    ' audit movement, no voucher id, a row count other than 1, or a failed
                    ' annulment.
                    Tx.Rollback()
                    Be_Vou.IdVoucher = IdVoucher_Previo
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    ' Restores the voucher id before rethrowing, so after an exception Be_Vou
                    ' holds the id it had on entry.
                    Be_Vou.IdVoucher = IdVoucher_Previo
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

End Class
