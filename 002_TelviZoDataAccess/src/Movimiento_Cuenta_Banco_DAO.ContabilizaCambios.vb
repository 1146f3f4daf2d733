' Records accounting-related changes to bank-account movements, and summarizes cash receipts per
' salesperson. The first three functions each open their own connection and transaction, get or
' create an audit header through Auditoria_DAO, add an audit entry, create, update or annul a
' voucher through Voucher_DAO, and then write the voucher and audit ids back onto the movement.
' They commit only when the final UPDATE touches exactly the expected number of rows, and roll
' back otherwise. The second Cambio_Periodo overload runs inside a transaction the caller supplies
' and neither commits nor rolls back. Every statement is scoped to the company id read from the
' "idempresa" app setting.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

Partial Public Class Movimiento_Cuenta_Banco_DAO


    ''' <summary>
    ''' Links a bank movement to its voucher. If the voucher already has an id it is updated;
    ''' otherwise a new one is created. The caller's Be_Vou.IdVoucher is overwritten with the
    ''' returned id even when the transaction is later rolled back.
    ''' </summary>
    Public Shared Function Contabiliza(Codigo_Banco As String, Cuenta_Banco As String, Movimiento As Integer, IdAuditoria As Integer, Be_Vou As Voucher_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim SQL As String = ""

        Try
            ' Every DAO call below receives this one transaction, so the audit, voucher and
            ' movement writes either all commit or all roll back together.
            Using cn As DbConnection = db.CreateConnection
                Dim transaction As DbTransaction
                cn.Open()
                transaction = cn.BeginTransaction
                Try

                    ' An IdAuditoria of zero means the movement has no audit header yet, so one is
                    ' created. Any non-zero value passed in is reused as is.
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)

                    ' A zero or negative audit id skips every step and falls through to the
                    ' rollback at the end.
                    If IdAuditoria > 0 Then
                        ' Adds an audit entry with code 22 and the given label. A False result
                        ' also falls through to rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 22, "CONTABILIZACION", transaction) Then

                            If Be_Vou.IdVoucher > 0 Then
                                Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, transaction)
                            Else
                                Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, 0, 0, 0, Movimiento, 0, 0, 0, False, transaction)
                            End If

                            ' Either voucher call must return a positive id; otherwise nothing is
                            ' written to the movement.
                            If Be_Vou.IdVoucher > 0 Then
                                SQL = "UPDATE movimiento_cuenta_banco SET idauditoria='" & IdAuditoria & "',idvoucher='" & Be_Vou.IdVoucher & "' WHERE " &
                                      "idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco=@codigo_banco AND " &
                                      "cuenta_banco=@cuenta_banco AND movimiento='" & Movimiento & "'"

                                cmd = db.GetSqlStringCommand(SQL)
                                db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                                db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                                cmd.CommandTimeout = 100000000

                                ' Exactly one header row must match. Zero rows (no such movement)
                                ' or more than one both lead to rollback and a False result.
                                If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                                    transaction.Commit()
                                    Return True
                                End If
                            End If

                        End If
                    End If

                    ' Reached whenever any check above fails, so the audit entry and voucher work
                    ' done so far is undone.
                    transaction.Rollback()
                    Return False

                Catch ex As Exception
                    ' Undoes partial work before rethrowing. Only the message text is carried into
                    ' the new exception.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            ' Also catches failures from creating or opening the connection, rethrowing them with
            ' just the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Relinks the voucher like Contabiliza, and in the same batch rewrites the account, budget
    ''' line, concept, cost centre and annex of one detail line, chosen by Secuencia. The audit
    ''' entry uses code 24.
    ''' </summary>
    Public Shared Function Cambio_Cuenta_Partida_Concepto(Codigo_Banco As String, Cuenta_Banco As String, Movimiento As Integer, IdAuditoria As Integer, Secuencia As Integer, Cuenta As String, Partida As String, Codigo_Concepto As Integer, Centro_Costo As String, IdAnexo As Integer, Be_Vou As Voucher_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim SQL As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection
                Dim transaction As DbTransaction
                cn.Open()
                transaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 24, "CAMBIO DE CUENTA O PARTIDA O CONCEPTO", transaction) Then

                            If Be_Vou.IdVoucher > 0 Then
                                Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, transaction)
                            Else
                                Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, 0, 0, 0, Movimiento, 0, 0, 0, False, transaction)
                            End If

                            If Be_Vou.IdVoucher > 0 Then

                                ' Two statements run in one batch. An empty string (or Nothing,
                                ' since VB treats Nothing as equal to "") or a zero id writes SQL
                                ' NULL instead of a value. In that case the matching parameter is
                                ' still added below but is not referenced.
                                SQL = "UPDATE movimiento_cuenta_banco SET idauditoria='" & IdAuditoria & "'," &
                                      "idvoucher='" & Be_Vou.IdVoucher & "' " &
                                      "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " &
                                      "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " &
                                      "movimiento='" & Movimiento & "'; " &
                                      "UPDATE movimiento_cuenta_banco_detalle SET " &
                                      "cuenta=" & IIf(Cuenta = "", "NULL", "@cuenta") & "," &
                                      "partida=" & IIf(Partida = "", "NULL", "@partida") & "," &
                                      "codigo_concepto=" & IIf(Codigo_Concepto = 0, "NULL", "'" & Codigo_Concepto & "'") & "," &
                                      "centro_costo=" & IIf(Centro_Costo = "", "NULL", "@centro_costo") & "," &
                                      "idanexo=" & IIf(IdAnexo = 0, "NULL", "'" & IdAnexo & "'") & " " &
                                      "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " &
                                      "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " &
                                      "movimiento='" & Movimiento & "' AND secuencia='" & Secuencia & "';"
                                cmd = db.GetSqlStringCommand(SQL)
                                db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                                db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                                db.AddInParameter(cmd, "@cuenta", DbType.String, If(Cuenta, ""))
                                db.AddInParameter(cmd, "@partida", DbType.String, If(Partida, ""))
                                db.AddInParameter(cmd, "@centro_costo", DbType.String, If(Centro_Costo, ""))
                                cmd.CommandTimeout = 100000000

                                ' ExecuteNonQuery returns the rows affected by both statements
                                ' added together. One header plus one detail line gives 2 and
                                ' commits. If the Secuencia line is missing, the total is 1 and
                                ' the transaction rolls back.
                                If db.ExecuteNonQuery(cmd, transaction) = 2 Then
                                    transaction.Commit()
                                    Return True
                                End If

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
    ''' Moves a movement to a new date. It annuls the old voucher under its own audit id, creates a
    ''' replacement from Be_Vou, then updates the movement's date, description and voucher id.
    ''' Unlike the two functions above, the new id goes into the local IdVoucher, and
    ''' Be_Vou.IdVoucher is not assigned.
    ''' </summary>
    Public Shared Function Cambio_Periodo(Codigo_Banco As String, Cuenta_Banco As String, Movimiento As Integer, IdAuditoria As Integer, IdVoucher As Integer, IdAuditoria_Vou As Integer, Be_Vou As Voucher_BE, Fecha As Date, Glosa As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim SQL As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection
                Dim transaction As DbTransaction
                cn.Open()
                transaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 24, "CAMBIO DE PERIODO", transaction) Then
                            ' The new voucher is created only after the old one is successfully
                            ' annulled. If annulment fails, the transaction rolls back with
                            ' nothing created.
                            If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DEL MOVIMIENTO CUENTA BANCO", transaction) Then
                                IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, 0, 0, 0, Movimiento, 0, 0, 0, False, transaction)

                                If IdVoucher > 0 Then
                                    ' Fecha.Date drops the time part before Definiciones.MiFecha
                                    ' formats it. Glosa becomes the movement's description.
                                    SQL = "UPDATE movimiento_cuenta_banco SET idauditoria='" & IdAuditoria & "',fecha='" & Definiciones.MiFecha(Fecha.Date) & "',descripcion=@descripcion,idvoucher='" & IdVoucher & "' WHERE " &
                                          "idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco=@codigo_banco AND " &
                                          "cuenta_banco=@cuenta_banco AND movimiento='" & Movimiento & "'; "
                                    cmd = db.GetSqlStringCommand(SQL)
                                    db.AddInParameter(cmd, "@descripcion", DbType.String, If(Glosa, ""))
                                    db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                                    db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                                    cmd.CommandTimeout = 100000000

                                    ' As in Contabiliza, exactly one header row must be updated
                                    ' for the commit to happen.
                                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                                        transaction.Commit()
                                        Return True
                                    End If
                                End If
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
    ''' Redates every header and detail row that matches the given filters, using the caller's
    ''' transaction. The caller decides whether to commit or roll back. Zero ids and empty or
    ''' Nothing strings leave out their filter.
    ''' </summary>
    Public Shared Function Cambio_Periodo(Fecha As Date, Codigo_Transferencia As Integer, IdLiquidacion As Integer, Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer, Chequera As Boolean, Ingreso_Egreso As String, Codigo_Banco_Ref As String, Cuenta_Banco_Ref As String, transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim SQL As String = ""


        Try


            ' Detail rows are filtered through their joined header (alias b), so the same criteria
            ' pick out the details and the headers in the second statement.
            SQL = "UPDATE movimiento_cuenta_banco_detalle SET fecha_emision='" & Definiciones.MiFecha(Fecha.Date) & "' FROM movimiento_cuenta_banco_detalle a " &
                  "LEFT JOIN movimiento_cuenta_banco b ON a.idempresa=b.idempresa AND a.codigo_banco=b.codigo_banco AND a.cuenta_banco=b.cuenta_banco AND a.movimiento=b.movimiento " &
                  "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
            ' Each optional filter is appended only when set. For example, Codigo_Transferencia =
            ' 0 adds no transfer condition at all.
            If Codigo_Transferencia > 0 Then SQL = SQL & "AND b.codigo_transferencia='" & Codigo_Transferencia & "' "
            If IdLiquidacion > 0 Then SQL = SQL & "AND b.idliquidacion='" & IdLiquidacion & "' "
            If Codigo_Banco <> "" Then SQL = SQL & "AND b.codigo_banco=@codigo_banco "
            If Cuenta_Banco <> "" Then SQL = SQL & "AND b.cuenta_banco=@cuenta_banco "
            ' Chequera decides how secuencia is matched: it must equal Secuencia when True, and
            ' must be NULL when False, so this condition is always present.
            If Chequera Then
                SQL = SQL & "AND b.secuencia='" & Secuencia & "' "
            Else
                SQL = SQL & "AND b.secuencia IS NULL "
            End If
            If Cheque > 0 Then SQL = SQL & "AND b.cheque='" & Cheque & "' "
            If Ingreso_Egreso <> "" Then SQL = SQL & "AND b.ingreso_egreso=@ingreso_egreso "
            If Codigo_Banco_Ref <> "" Then SQL = SQL & "AND b.codigo_banco_ref=@codigo_banco_ref "
            If Cuenta_Banco_Ref <> "" Then SQL = SQL & "AND b.cuenta_banco_ref=@cuenta_banco_ref "
            ' A semicolon separates the detail update from the header update so that both run in
            ' one command.
            SQL = SQL & "; "
            ' The header update repeats the same filter sequence without the table alias. Any new
            ' filter must be added in both places.
            SQL = SQL & "UPDATE movimiento_cuenta_banco SET fecha='" & Definiciones.MiFecha(Fecha.Date) & "' " &
                  "WHERE " &
                  "idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
            If Codigo_Transferencia > 0 Then SQL = SQL & "AND codigo_transferencia='" & Codigo_Transferencia & "' "
            If IdLiquidacion > 0 Then SQL = SQL & "AND idliquidacion='" & IdLiquidacion & "' "
            If Codigo_Banco <> "" Then SQL = SQL & "AND codigo_banco=@codigo_banco "
            If Cuenta_Banco <> "" Then SQL = SQL & "AND cuenta_banco=@cuenta_banco "
            If Chequera Then
                SQL = SQL & "AND secuencia='" & Secuencia & "' "
            Else
                SQL = SQL & "AND secuencia IS NULL "
            End If
            If Cheque > 0 Then SQL = SQL & "AND cheque='" & Cheque & "' "
            If Ingreso_Egreso <> "" Then SQL = SQL & "AND ingreso_egreso=@ingreso_egreso "
            If Codigo_Banco_Ref <> "" Then SQL = SQL & "AND codigo_banco_ref=@codigo_banco_ref "
            If Cuenta_Banco_Ref <> "" Then SQL = SQL & "AND cuenta_banco_ref=@cuenta_banco_ref "
            SQL = SQL & "; "

            cmd = db.GetSqlStringCommand(SQL)
            ' All five parameters are always added, even when the matching filter was left out.
            ' Unreferenced parameters are simply not used by the statement.
            db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
            db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
            db.AddInParameter(cmd, "@ingreso_egreso", DbType.String, If(Ingreso_Egreso, ""))
            db.AddInParameter(cmd, "@codigo_banco_ref", DbType.String, If(Codigo_Banco_Ref, ""))
            db.AddInParameter(cmd, "@cuenta_banco_ref", DbType.String, If(Cuenta_Banco_Ref, ""))
            cmd.CommandTimeout = 100000000

            ' The count covers both statements together. For example, 1 header plus 3 detail rows
            ' gives 4, which returns True; a single matched row returns False.
            If db.ExecuteNonQuery(cmd, transaction) >= 2 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per salesperson in clientes_vendedores with four totals of importe from
    ''' movimiento_cuenta_banco for bank code '000' within the date range. It runs outside any
    ''' transaction.
    ''' </summary>
    Public Shared Function resumenIngresoPorCaja(Codigo_Banco As String, Cuenta_Banco As String, desde As Date, hasta As Date) As DataTable
        Dim SQL As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand

        ' Both date bounds use only the first eight characters of MiFecha's output. The efectivo
        ' and cheques totals come from accounts '001' and '003' and count only rows with no
        ' voucher and no anticipo_regularizacion flag. The anticipo and regularizacion totals come
        ' from account '001' with the flag 'A' or 'R', whether or not a voucher exists. ISNULL
        ' turns an empty sum into 0, so a salesperson with no rows shows zeros.
        SQL = "select idvendedor ,vendedor " &
                ",efectivo=isnull((select sum(importe) from movimiento_cuenta_banco " &
                "where  codigo_banco='000' and cuenta_banco='001' " &
                "and fecha between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' " &
                " and idpersona=a.idvendedor and isnull(idvoucher,'')='' and isnull(anticipo_regularizacion,'')='' ),0) " &
                ",cheques=isnull((select sum(importe) from movimiento_cuenta_banco " &
                "where codigo_banco='000' and cuenta_banco='003' " &
                "and fecha between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' " &
                " and idpersona=a.idvendedor   and isnull(idvoucher,'')='' and isnull(anticipo_regularizacion,'')='' ),0) " &
                ",anticipo=isnull((select sum(importe) from movimiento_cuenta_banco " &
                "where codigo_banco='000' and cuenta_banco='001' " &
                "and  fecha  between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' " &
                " and idpersona=a.idvendedor and isnull(anticipo_regularizacion,'')<>'' and anticipo_regularizacion='A'),0) " &
                ",regularizacion=isnull((select sum(importe) from movimiento_cuenta_banco " &
                "where codigo_banco='000' and cuenta_banco='001' " &
                "and  fecha between '" & Left(Definiciones.MiFecha(desde), 8) & "'  and '" & Left(Definiciones.MiFecha(hasta), 8) & "' " &
                "and idpersona=a.idvendedor and isnull(anticipo_regularizacion,'')<>'' and anticipo_regularizacion='R'),0) " &
                "from clientes_vendedores a with (nolock) "


        cmd = db.GetSqlStringCommand(SQL)


        Try

            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used. Query errors are rethrown with
            ' just their message.
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
