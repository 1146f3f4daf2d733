Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities

Partial Public Class Movimiento_Cuenta_Banco_DAO
    ''' <summary>
    ''' Saves edits to an existing bank movement inside the caller's transaction. It makes sure an
    ''' audit id exists and logs the change. It then rewrites the header row matched by company,
    ''' bank, account and movement number, and replaces every detail line with those in BE.Detalles.
    ''' Returns BE.Movimiento on success and 0 when any step reports an unexpected row count.
    ''' Nothing is rolled back here, so the caller must roll back on 0.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As TelviZo.BusinessEntities.Movimiento_Cuenta_Banco_BE, ByVal transaction As System.Data.Common.DbTransaction) As Integer

        Dim ObjDatabase As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim Sql As String
        Dim Contador As Integer = 0
        Dim Command As System.Data.Common.DbCommand
        Dim Command_Det As System.Data.Common.DbCommand
        Dim _Comprobante As String = ""

        Try
            ' A zero audit id gets a new audit record under MOVIMIENTO_CUENTA_BANCO, and the new
            ' id is written back into BE so the caller keeps it.
            If BE.IdAuditoria = 0 Then
                BE.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)
            End If

            ' If no positive audit id could be obtained, or the audit entry below is not written,
            ' control falls through to return 0 without touching the movement.
            If BE.IdAuditoria > 0 Then
                ' The change is logged under the audit id with code 2 and the movement's
                ' description before the header is updated.
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, transaction) = True Then

                    ' The key (company from configuration, bank, account, movement number) is only
                    ' matched, never changed. A zero Tipo_Persona, IdPersona or IdProyecto becomes
                    ' NULL, and quotes in text fields are doubled. The row is stamped with the
                    ' current time, the configured user and the machine.
                    Sql = "UPDATE movimiento_cuenta_banco SET fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                        "ingreso_egreso='" & Replace(BE.Ingreso_Egreso, "'", "''") & "'," &
                        "descripcion='" & Replace(BE.Descripcion, "'", "''") & "'," &
                        "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                        "importe='" & BE.Importe & "'," &
                        "codigo_concepto_movimiento='" & Replace(BE.Codigo_Concepto_Movimiento, "'", "''") & "'," &
                        "responsable='" & Replace(BE.Responsable, "'", "''") & "'," &
                        "tipo_persona=" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                        "idpersona=" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                        "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," &
                        "usuario_actualizacion='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," &
                        "maquina_actualizacion='" & Definiciones.Maquina & "'," &
                        "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," &
                        "idauditoria='" & BE.IdAuditoria & "', " &
                        "automatico='" & BE.Automatico & "' " &
                        "WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " &
                        "codigo_banco='" & Replace(BE.Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(BE.Cuenta_Banco, "'", "''") & "' AND " &
                        "movimiento='" & BE.Movimiento & "'"

                    Command = ObjDatabase.GetSqlStringCommand(Sql)
                    Command.CommandTimeout = 100000000
                    ' If no header row matches the key, the details are left alone and the method
                    ' returns 0.
                    If ObjDatabase.ExecuteNonQuery(Command, transaction) >= 1 Then
                        _Comprobante = ""
                        ' Detail lines are replaced wholesale: every existing line of this
                        ' movement is deleted first. The deleted count is not checked, so a
                        ' movement that had no lines passes.
                        _Comprobante = "DELETE FROM movimiento_cuenta_banco_detalle WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " &
                            "codigo_banco='" & Replace(BE.Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(BE.Cuenta_Banco, "'", "''") & "' AND " &
                            "movimiento='" & BE.Movimiento & "' "

                        Command_Det = ObjDatabase.GetSqlStringCommand(_Comprobante)
                        Command_Det.CommandTimeout = 100000000
                        ObjDatabase.ExecuteNonQuery(Command_Det, transaction)
                        ' Cleared so the same string then collects only the INSERT batch below.
                        _Comprobante = ""
                        Command_Det.Dispose()

                        ' A Nothing or empty Detalles list leaves the string empty. The check
                        ' below treats that as success, leaving the movement with no lines.
                        If IsNothing(BE.Detalles) = False Then
                            For Each it_det As Movimiento_Cuenta_Banco_BE.DetalleBE In BE.Detalles
                                ' Contador counts the lines queued, to compare with the rows the
                                ' batch reports.
                                Contador = Contador + 1
                                ' Each line keeps its own Secuencia from the entity, not Contador.
                                ' Empty text and zero ids become NULL, and both dates are stored
                                ' without their time part.
                                _Comprobante = _Comprobante &
                                        "INSERT INTO movimiento_cuenta_banco_detalle (" &
                                        "idempresa," &
                                        "codigo_banco,cuenta_banco," &
                                        "movimiento,secuencia," &
                                        "partida," &
                                        "codigo_concepto," &
                                        "cuenta," &
                                        "tipo_persona," & _
                                        "idpersona," & _
                                        "glosa,codigo_moneda," & _
                                        "codigo_documento," & _
                                        "documento," & _
                                        "centro_costo," & _
                                        "dh,importe," & _
                                        "importe_soles,importe_dolares," & _
                                        "fecha_emision,fecha_vence," & _
                                        "analitico_contable," & _
                                        "idanexo) " & _
                                        "VALUES ('" & ConfigurationManager.AppSettings.Item("idempresa") & "'," &
                                        "'" & Replace(BE.Codigo_Banco, "'", "''") & "','" & Replace(BE.Cuenta_Banco, "'", "''") & "'," &
                                        "'" & BE.Movimiento & "','" & it_det.Secuencia & "'," &
                                        "" & IIf(it_det.Partida = "", "NULL", "'" & Replace(it_det.Partida, "'", "''") & "'") & "," &
                                        "" & IIf(it_det.Codigo_Concepto = 0, "NULL", "'" & it_det.Codigo_Concepto & "'") & "," &
                                        "" & IIf(it_det.Cuenta = "", "NULL", "'" & Replace(it_det.Cuenta, "'", "''") & "'") & "," &
                                        "" & IIf(it_det.Tipo_Persona = 0, "NULL", "'" & it_det.Tipo_Persona & "'") & "," &
                                        "" & IIf(it_det.IdPersona = 0, "NULL", "'" & it_det.IdPersona & "'") & "," &
                                        "'" & Replace(it_det.Glosa, "'", "''") & "','" & it_det.Codigo_Moneda & "'," &
                                        "" & IIf(it_det.Codigo_Documento = "", "NULL", "'" & Replace(it_det.Codigo_Documento, "'", "''") & "'") & "," &
                                        "" & IIf(it_det.Documento = "", "NULL", "'" & Replace(it_det.Documento, "'", "''") & "'") & "," &
                                        "" & IIf(it_det.Centro_Costo = "", "NULL", "'" & Replace(it_det.Centro_Costo, "'", "''") & "'") & "," &
                                        "'" & it_det.DH & "','" & it_det.Importe & "'," &
                                        "'" & it_det.Importe_Soles & "','" & it_det.Importe_Dolares & "'," &
                                        "'" & Definiciones.MiFecha(it_det.Fecha_Emision.Date) & "','" & Definiciones.MiFecha(it_det.Fecha_Vence.Date) & "'," &
                                        "'" & it_det.Analitico_Contable & "'," &
                                        "" & IIf(it_det.IdAnexo = 0, "NULL", "'" & it_det.IdAnexo & "'") & "); "

                            Next
                        End If

                        If _Comprobante <> "" Then
                            Command_Det = ObjDatabase.GetSqlStringCommand(_Comprobante)
                            Command_Det.CommandTimeout = 100000000
                            ' The batch returns the total rows of all its INSERTs. For example,
                            ' three lines must report 3, otherwise control falls through to return
                            ' 0.
                            If ObjDatabase.ExecuteNonQuery(Command_Det, transaction) = Contador Then
                                Return BE.Movimiento
                            End If
                        Else
                            ' With no lines to insert, the updated header alone counts as the
                            ' result.
                            Return BE.Movimiento
                        End If
                    End If
                End If
            End If

            ' 0 tells the caller the update was incomplete. Rows already changed stay in the
            ' transaction until the caller rolls back.
            Return 0

        Catch ex As Exception
            ' Only the message is kept, so the original exception type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Voids a movement by setting its importe to 0 and restamping the update fields. The header
    ''' and its detail lines stay in place. Runs in the caller's transaction and returns True only
    ''' when exactly one header row is changed.
    ''' </summary>
    Public Shared Function Anula(ByVal Movimiento As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal IdAuditoria As Integer, ByVal transaction As System.Data.Common.DbTransaction) As Boolean

        Dim ObjDatabase As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim Sql As String = ""
        Dim Command As System.Data.Common.DbCommand

        Try
            ' A zero movement number means there is nothing to void and counts as success, with no
            ' audit entry written.
            If Movimiento = 0 Then Return True

            ' IdAuditoria is passed by value, so an audit id created here is not returned to the
            ' caller.
            If IdAuditoria = 0 Then
                IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)
            End If

            If IdAuditoria > 0 Then
                ' Logged with code 5 and a fixed text. If the log fails, the method returns False
                ' without updating.
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE MOVIMIENTO DE CUENTA", transaction) = True Then
                    Sql = "UPDATE movimiento_cuenta_banco SET importe='0.0',idauditoria='" & IdAuditoria & "',fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," &
                        "usuario_actualizacion='" & ConfigurationManager.AppSettings.Item("usuario_id") & "',maquina_actualizacion='" & Definiciones.Maquina & "' " & _
                        "WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " & _
                        "codigo_banco='" & Replace(Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(Cuenta_Banco, "'", "''") & "' AND movimiento='" & Movimiento & "'"
                    Command = ObjDatabase.GetSqlStringCommand(Sql)
                    Command.CommandTimeout = 100000000
                    ' Zero matching rows, for example from a wrong bank, account or number, yield
                    ' False.
                    If ObjDatabase.ExecuteNonQuery(Command, transaction) = 1 Then
                        Return True
                    End If
                End If
            End If

            Return False

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a movement with its detail lines and reverses its voucher in one transaction of its
    ''' own, on a fresh connection, so it never joins a caller's transaction. Commits only when rows
    ''' were deleted and Voucher_DAO.Extorna succeeds; otherwise everything is rolled back.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Movimiento As Integer, ByVal IdVoucher As Integer) As Boolean
        Dim ObjDatabase As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim Sql_Del As String = ""
        Dim Command As System.Data.Common.DbCommand

        Try
            Using IDbConnection As System.Data.Common.DbConnection = ObjDatabase.CreateConnection
                IDbConnection.Open()

                Dim transaction As Common.DbTransaction = IDbConnection.BeginTransaction()
                Try

                    ' Details go before the header in one batch. The count checked below is the
                    ' sum of both, so for example 2 lines plus 1 header give 3.
                    Sql_Del = "DELETE FROM movimiento_cuenta_banco_detalle WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " & _
                              "codigo_banco='" & Replace(Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(Cuenta_Banco, "'", "''") & "' AND " & _
                              "movimiento='" & Movimiento & "'; " & _
                              "DELETE FROM movimiento_cuenta_banco WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " & _
                              "codigo_banco='" & Replace(Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(Cuenta_Banco, "'", "''") & "' AND " & _
                              "movimiento='" & Movimiento & "'; "

                    Command = ObjDatabase.GetSqlStringCommand(Sql_Del)
                    Command.CommandTimeout = 100000000
                    If ObjDatabase.ExecuteNonQuery(Command, transaction) >= 1 Then
                        ' A failed voucher reversal undoes the deletes as well, so the movement
                        ' survives.
                        If Voucher_DAO.Extorna(IdVoucher, transaction) = True Then
                            transaction.Commit()
                            Return True
                        End If
                    End If
                    ' Reached when nothing was deleted or the voucher was not reversed.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolled back before rethrowing. The outer handler rethrows again with only
                    ' the message.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every header row of this bank and account tagged with idtransaccion, which may be
    ''' more than one, and leaves detail rows untouched. Without transactionx the delete runs on its
    ''' own connection and takes effect at once; with it, the delete runs inside the caller's
    ''' transaction. Returns True when at least one row was removed.
    ''' </summary>
    Public Shared Function Elimina(ByVal idtransaccion As Integer, ByVal codigo_banco As String, ByVal cuenta_banco As String, Optional transactionx As Data.Common.DbTransaction = Nothing) As Boolean
        Dim ObjDatabase As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim Sql_Del As String = ""
        Dim Command As System.Data.Common.DbCommand

        Try
            Using IDbConnection As System.Data.Common.DbConnection = ObjDatabase.CreateConnection
                IDbConnection.Open()
                Try
                    Sql_Del = "DELETE FROM movimiento_cuenta_banco WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' AND " & _
                                  "codigo_banco='" & Replace(codigo_banco, "'", "''") & "' AND cuenta_banco='" & Replace(cuenta_banco, "'", "''") & "' AND idtransaccion='" & idtransaccion & "'; "

                    Command = ObjDatabase.GetSqlStringCommand(Sql_Del)
                    Command.CommandTimeout = 100000000
                    ' Command.ExecuteNonQuery needs a connection set on the command. In the other
                    ' case ObjDatabase binds the command to the transaction's connection.
                    If transactionx Is Nothing Then Command.Connection = IDbConnection
                    ' The If operator evaluates only the chosen branch, so exactly one execution
                    ' happens.
                    If If(transactionx Is Nothing, Command.ExecuteNonQuery(), ObjDatabase.ExecuteNonQuery(Command, transactionx)) >= 1 Then
                        Return True
                    End If
                    Return False
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the movements, and their detail lines, that match an optional set of filters within
    ''' the caller's transaction. Zero numbers and empty strings drop their filter, but the company
    ''' and the secuencia condition always apply. Returns True whenever no exception occurs, even if
    ''' nothing matched.
    ''' </summary>
    Public Shared Function Extorna(ByVal Codigo_Transferencia As Integer, ByVal IdLiquidacion As Integer, ByVal Codigo_Banco_Ref As String, ByVal Cuenta_Banco_Ref As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal Chequera As Boolean, ByVal Ingreso_Egreso As String, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim ObjDatabase As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim Sql As String = ""
        Dim Command As System.Data.Common.DbCommand

        Try
            ' Detail rows are chosen through their header b, so every filter below tests header
            ' columns. With Chequera False, b.secuencia IS NULL also holds for a detail row that
            ' has no header.
            Sql = "DELETE FROM movimiento_cuenta_banco_detalle FROM movimiento_cuenta_banco_detalle a LEFT JOIN movimiento_cuenta_banco b ON a.idempresa=b.idempresa AND a.codigo_banco=b.codigo_banco AND a.cuenta_banco=b.cuenta_banco AND a.movimiento=b.movimiento WHERE a.idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' "
            ' For example, Codigo_Transferencia 15 with IdLiquidacion 0 adds only the
            ' codigo_transferencia test.
            If Codigo_Transferencia > 0 Then Sql = Sql & "AND b.codigo_transferencia='" & Codigo_Transferencia & "' "
            If IdLiquidacion > 0 Then Sql = Sql & "AND b.idliquidacion='" & IdLiquidacion & "' "
            If Codigo_Banco_Ref <> "" Then Sql = Sql & "AND b.codigo_banco_ref='" & Replace(Codigo_Banco_Ref, "'", "''") & "' "
            If Cuenta_Banco_Ref <> "" Then Sql = Sql & "AND b.cuenta_banco_ref='" & Replace(Cuenta_Banco_Ref, "'", "''") & "' "
            ' Chequera True matches the given Secuencia exactly. False ignores Secuencia and
            ' requires secuencia to be NULL.
            If Chequera = True Then
                Sql = Sql & "AND b.secuencia='" & Secuencia & "' "
            Else
                Sql = Sql & "AND b.secuencia IS NULL "
            End If
            If Cheque > 0 Then Sql = Sql & "AND b.cheque='" & Cheque & "' "
            If Ingreso_Egreso <> "" Then Sql = Sql & "AND b.ingreso_egreso='" & Replace(Ingreso_Egreso, "'", "''") & "' "
            Sql = Sql & "; "
            ' Headers are deleted after the details because the detail delete finds its rows by
            ' joining to these headers. The same filters are repeated so both deletes select the
            ' same movements.
            Sql = Sql & "DELETE FROM movimiento_cuenta_banco WHERE idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' "
            If Codigo_Transferencia > 0 Then Sql = Sql & "AND codigo_transferencia='" & Codigo_Transferencia & "' "
            If IdLiquidacion > 0 Then Sql = Sql & "AND idliquidacion='" & IdLiquidacion & "' "
            If Codigo_Banco_Ref <> "" Then Sql = Sql & "AND codigo_banco_ref='" & Replace(Codigo_Banco_Ref, "'", "''") & "' "
            If Cuenta_Banco_Ref <> "" Then Sql = Sql & "AND cuenta_banco_ref='" & Replace(Cuenta_Banco_Ref, "'", "''") & "' "
            If Chequera = True Then
                Sql = Sql & "AND secuencia='" & Secuencia & "' "
            Else
                Sql = Sql & "AND secuencia IS NULL "
            End If
            If Cheque > 0 Then Sql = Sql & "AND cheque='" & Cheque & "' "
            If Ingreso_Egreso <> "" Then Sql = Sql & "AND ingreso_egreso='" & Replace(Ingreso_Egreso, "'", "''") & "' "
            Sql = Sql & "; "
            Command = ObjDatabase.GetSqlStringCommand(Sql)
            Command.CommandTimeout = 100000000
            ' The affected row count is ignored, which is why True is returned unconditionally
            ' below.
            ObjDatabase.ExecuteNonQuery(Command, transaction)

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
