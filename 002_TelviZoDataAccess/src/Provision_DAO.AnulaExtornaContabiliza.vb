' Annuls, reverses and posts provisions in the cabecera_provision, detalle_provision and
' movimiento_provision tables, building each SQL statement as concatenated text and running it
' through an Enterprise Library SqlDatabase. Quita_Detraccion, Extorna and both Extorna_Movimiento
' overloads run on a transaction the caller passes in, so the caller decides whether their work is
' committed or rolled back. Anula and Contabiliza instead open their own connection and
' transaction, and they commit only when every step reports success. Audited changes first make
' sure the provision has an audit id from Auditoria_DAO.Nuevo, then log a movement with
' Auditoria_DAO.Nuevo_Movimientos, and only then change the header row. The company filter comes
' from the idempresa app setting.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports TelviZo.BusinessEntities
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Utilitarios

Partial Public Class Provision_DAO

    ''' <summary>
    ''' Clears the detraction-cancelled flag on each given provision row. All UPDATE statements are
    ''' gathered into one batch and sent as a single command on the caller's transaction. If any row
    ''' fails to get an audit id or a movement, the method returns False before running the batch,
    ''' but the audit work already done for earlier rows stays in the caller's transaction until the
    ''' caller rolls back. An empty array builds no SQL, so the method returns True without touching
    ''' the database.
    ''' </summary>
    Public Shared Function Quita_Detraccion(ByVal Filas() As DataRow, ByVal transaction As Data.Common.DbTransaction) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""
        Dim iContador As Integer = 0

        Dim Fila As DataRow

        Try

            For Each Fila In Filas

                ' A zero id means the row has no audit record yet. The new id is written back into
                ' the DataRow itself, so the caller's table keeps it after the call.
                If Fila("idauditoria_provision") = 0 Then
                    Fila("idauditoria_provision") = DataAccess.Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                End If

                ' Auditoria_DAO.Nuevo can return zero or less, and that counts as failure. In that
                ' case no SQL for this row is added.
                If Fila("idauditoria_provision") > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(Fila("idauditoria_provision"), 11, "EXTORNACION DE LA CANCELACION DE DETRACCION CON UN EGRESO", transaction) Then
                        iContador += 1

                        ' The statements are joined only by a trailing space, which SQL Server
                        ' accepts as separate statements in one batch. The audit id and the
                        ' current user and machine are stamped on the header along with the flag.
                        msgSQL &= "UPDATE cabecera_provision SET " &
                                  "idauditoria='" & Fila("idauditoria_provision") & "'," &
                                  "flag_cancelado_detraccion='N'," &
                                  "fecha_actualizacion='" & BusinessEntities.Definiciones.MiFecha(Now) & "'," &
                                  "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," &
                                  "maquina_actualizacion='" & BusinessEntities.Definiciones.Maquina & "' " &
                                  "WHERE idprovision='" & Fila("idprovision") & "' "
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Next

            If msgSQL <> "" Then
                cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
                cmd.CommandTimeout = 100000000
                ' ExecuteNonQuery returns the total rows affected across the whole batch, and that
                ' total is compared with the number of UPDATEs. For example, with three rows that
                ' each match one provision it returns 3 >= 3, which is True; if one idprovision
                ' matches nothing, it returns 2 < 3, which is False.
                Return Db_TelviZo.ExecuteNonQuery(cmd, transaction) >= iContador
            End If

            Return True

        Catch ex As Exception
            ' Only the message is carried into the new exception, so callers lose the original
            ' exception type and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Annuls one provision inside its own transaction, taking one of two paths. With a Be_Vou, a
    ''' new annulment voucher is created and its id is stored in idvoucher_anulado. Without one, the
    ''' provision's existing voucher IdVoucher is annulled through Voucher_DAO.Anula using
    ''' IdAuditoria_Vou. The header is marked with codigo_estado '05' and anulado 'S'. Returns True
    ''' only after a commit; any step that fails leads to a rollback and False.
    ''' </summary>
    Public Shared Function Anula(ByVal IdProvision As Integer,
                                 ByVal IdAuditoria As Integer,
                                 ByVal Documento As String,
                                 ByVal IdVoucher As Integer,
                                 ByVal IdAuditoria_Vou As Integer,
                                 ByVal Be_Vou As Voucher_BE) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""
        Dim IdVoucher_Anu As Integer = 0

        Try
            Using Dbc_Soluto = Db_TelviZo.CreateConnection()
                Dbc_Soluto.Open()
                ' This method owns the transaction. The Using block disposes the connection on
                ' every exit path, including the early Return statements that follow a commit.
                Dim Transaccion = Dbc_Soluto.BeginTransaction()
                Try

                    If IdAuditoria = 0 Then IdAuditoria = DataAccess.Auditoria_DAO.Nuevo("CABECERA_PROVISION", Transaccion)

                    If IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE UN DOCUMENTO", Transaccion) Then

                            If Not IsNothing(Be_Vou) Then
                                IdVoucher_Anu = Voucher_DAO.Nuevo(Be_Vou,
                                                                  IdProvision,
                                                                  0, "", "",
                                                                  0,
                                                                  0,
                                                                  0,
                                                                  0,
                                                                  0,
                                                                  0,
                                                                  0,
                                                                  False, Transaccion)
                            End If

                            ' The method continues only if a voucher was created, or if no voucher
                            ' was requested. If a Be_Vou was supplied but Voucher_DAO.Nuevo
                            ' returned zero, control falls through to the rollback.
                            If IdVoucher_Anu > 0 Or (IdVoucher_Anu = 0 And IsNothing(Be_Vou)) Then

                                ' When no new voucher exists, idvoucher_anulado is written as SQL
                                ' NULL rather than the quoted text '0'.
                                msgSQL = "UPDATE cabecera_provision SET " &
                                              "idauditoria='" & IdAuditoria & "'," &
                                              "codigo_estado='05'," &
                                              "anulado='S'," &
                                              "fecha_anulacion='" & BusinessEntities.Definiciones.MiFecha(Now) & "'," &
                                              "idvoucher_anulado=" & IIf(IdVoucher_Anu = 0, "NULL", "'" & IdVoucher_Anu & "'") & " " &
                                              "WHERE idprovision='" & IdProvision & "' "

                                cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
                                cmd.CommandTimeout = 100000000

                                ' If no row was updated, for example because IdProvision does not
                                ' exist, nothing is committed and the rollback below runs.
                                If Db_TelviZo.ExecuteNonQuery(cmd, Transaccion) >= 1 Then
                                    If Not IsNothing(Be_Vou) Then
                                        Transaccion.Commit()
                                        Return True
                                    Else
                                        ' The existing voucher is annulled in the same
                                        ' transaction, so the header update and the voucher
                                        ' annulment either commit together or are rolled back
                                        ' together.
                                        If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACION DEL DOCUMENTO " & Documento, Transaccion) Then
                                            Transaccion.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' Every failed check above ends up here, so a False result always leaves the
                    ' database unchanged.
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    ' The rollback must come before the rethrow so that the open transaction is
                    ' not left pending on the connection. The outer Catch wraps the message once
                    ' more.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes provision details and then headers that match the given filters, as a single
    ''' two-statement batch on the caller's transaction. It returns True whatever the number of rows
    ''' affected, and database errors surface only as exceptions. The detail rows are found by
    ''' joining to their header, so the details must be deleted first; if the headers went first,
    ''' the join would find nothing.
    ''' </summary>
    Public Shared Function Extorna(ByVal IdProvision As Integer, ByVal IdFinanciamiento As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal Chequera As Boolean, ByVal transaction As Data.Common.DbTransaction) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""

        Try
            'DETALLE_PROVISION
            msgSQL = "DELETE FROM detalle_provision " &
                     "FROM detalle_provision a " &
                     "LEFT JOIN cabecera_provision b ON a.idprovision=b.idprovision " &
                     "WHERE b.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
            ' A zero or empty argument means that filter is skipped. If IdProvision,
            ' IdFinanciamiento and Cheque are all zero and both bank strings are empty, only the
            ' company and secuencia conditions remain, so every matching provision of the company
            ' is deleted.
            If IdProvision > 0 Then
                msgSQL &= "AND b.idprovision='" & IdProvision & "' "
            End If
            If IdFinanciamiento > 0 Then
                msgSQL &= "AND b.idfinanciamiento='" & IdFinanciamiento & "' "
            End If
            If Codigo_Banco <> "" Then
                msgSQL &= "AND b.codigo_banco=@codigo_banco "
            End If
            If Cuenta_Banco <> "" Then
                msgSQL &= "AND b.cuenta_banco=@cuenta_banco "
            End If
            ' When Chequera is False, Secuencia is ignored and only rows with a NULL secuencia
            ' match. When it is True, rows must match Secuencia exactly.
            If Chequera Then
                msgSQL &= "AND b.secuencia='" & Secuencia & "' "
            Else
                msgSQL &= "AND b.secuencia IS NULL "
            End If
            If Cheque > 0 Then
                msgSQL &= "AND b.cheque='" & Cheque & "' "
            End If
            msgSQL &= "; "

            'CABECERA_PROVISION
            msgSQL &= "DELETE FROM cabecera_provision " &
                      "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
            If IdProvision > 0 Then
                msgSQL &= "AND idprovision='" & IdProvision & "' "
            End If
            If IdFinanciamiento > 0 Then
                msgSQL &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
            End If
            If Codigo_Banco <> "" Then
                msgSQL &= "AND codigo_banco=@codigo_banco "
            End If
            If Cuenta_Banco <> "" Then
                msgSQL &= "AND cuenta_banco=@cuenta_banco "
            End If
            If Chequera Then
                msgSQL &= "AND secuencia='" & Secuencia & "' "
            Else
                msgSQL &= "AND secuencia IS NULL "
            End If
            If Cheque > 0 Then
                msgSQL &= "AND cheque='" & Cheque & "' "
            End If
            msgSQL &= "; "

            cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
            cmd.CommandTimeout = 100000000
            ' A parameter is added only when its placeholder was written into the SQL. One
            ' parameter is shared by both statements in the batch.
            If Codigo_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
            If Cuenta_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)

            Db_TelviZo.ExecuteNonQuery(cmd, transaction)

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes movement rows for each given provision, one DELETE per DataRow, sent as a single
    ''' batch on the caller's transaction. Each zero or empty filter is skipped, and the Chequera
    ''' and secuencia rule works as in Extorna. This overload adds the IdCredito and IdProvision_Ref
    ''' filters. An empty array sends nothing and still returns True.
    ''' </summary>
    Public Shared Function Extorna_Movimiento(ByVal Filas() As DataRow,
                                              ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String,
                                              ByVal Secuencia As Integer, ByVal Cheque As Integer,
                                              ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer,
                                              ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean,
                                              ByVal transaction As Data.Common.DbTransaction, ByVal IdCredito As Integer, ByVal IdProvision_Ref As Integer) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""
        Dim iContador As Integer = 0

        Dim Fila As DataRow

        Try

            For Each Fila In Filas

                iContador += 1

                ' ISNULL makes rows with no idempresa count as belonging to the current company.
                ' With the setting equal to 01, a row whose idempresa is NULL becomes 01 and is
                ' deleted, while a row with 02 is kept.
                msgSQL &= "DELETE FROM movimiento_provision " &
                          "WHERE idprovision='" & Fila("idprovision") & "' AND " &
                          "ISNULL(idempresa,'" & ConfigurationManager.AppSettings("idempresa") & "')='" & ConfigurationManager.AppSettings("idempresa") & "' "
                If Codigo_Banco <> "" Then
                    msgSQL &= "AND codigo_banco=@codigo_banco "
                End If
                If Cuenta_Banco <> "" Then
                    msgSQL &= "AND cuenta_banco=@cuenta_banco "
                End If
                If Chequera Then
                    msgSQL &= "AND secuencia='" & Secuencia & "' "
                Else
                    msgSQL &= "AND secuencia IS NULL "
                End If
                If Cheque > 0 Then
                    msgSQL &= "AND cheque='" & Cheque & "' "
                End If
                If IdCompensacion > 0 Then
                    msgSQL &= "AND idcompensacion='" & IdCompensacion & "' "
                End If
                If IdLiquidacion > 0 Then
                    msgSQL &= "AND idliquidacion='" & IdLiquidacion & "' "
                End If
                If IdFinanciamiento > 0 Then
                    msgSQL &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
                End If
                If IdCredito > 0 Then
                    msgSQL &= "AND idcredito='" & IdCredito & "' "
                End If
                If IdProvision_Ref > 0 Then
                    msgSQL &= "AND idprovision_ref='" & IdProvision_Ref & "' "
                End If
                msgSQL &= "; "

            Next

            If msgSQL <> "" Then
                cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
                cmd.CommandTimeout = 100000000
                ' The bank parameters are added once and are used by every DELETE in the batch, so
                ' all the given rows are filtered by the same bank and account.
                If Codigo_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                Db_TelviZo.ExecuteNonQuery(cmd, transaction)
            End If

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but without the IdCredito and IdProvision_Ref filters. A change
    ''' to the shared filter logic has to be made in both overloads.
    ''' </summary>
    Public Shared Function Extorna_Movimiento(ByVal Filas() As DataRow,
                                              ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String,
                                              ByVal Secuencia As Integer, ByVal Cheque As Integer,
                                              ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer,
                                              ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean,
                                              ByVal transaction As Data.Common.DbTransaction) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""
        Dim iContador As Integer = 0

        Dim Fila As DataRow

        Try

            For Each Fila In Filas

                iContador += 1

                msgSQL &= "DELETE FROM movimiento_provision " &
                          "WHERE idprovision='" & Fila("idprovision") & "' AND " &
                          "ISNULL(idempresa,'" & ConfigurationManager.AppSettings("idempresa") & "')='" & ConfigurationManager.AppSettings("idempresa") & "' "
                If Codigo_Banco <> "" Then
                    msgSQL &= "AND codigo_banco=@codigo_banco "
                End If
                If Cuenta_Banco <> "" Then
                    msgSQL &= "AND cuenta_banco=@cuenta_banco "
                End If
                If Chequera Then
                    msgSQL &= "AND secuencia='" & Secuencia & "' "
                Else
                    msgSQL &= "AND secuencia IS NULL "
                End If
                If Cheque > 0 Then
                    msgSQL &= "AND cheque='" & Cheque & "' "
                End If
                If IdCompensacion > 0 Then
                    msgSQL &= "AND idcompensacion='" & IdCompensacion & "' "
                End If
                If IdLiquidacion > 0 Then
                    msgSQL &= "AND idliquidacion='" & IdLiquidacion & "' "
                End If
                If IdFinanciamiento > 0 Then
                    msgSQL &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
                End If
                msgSQL &= "; "

            Next

            If msgSQL <> "" Then
                cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
                cmd.CommandTimeout = 100000000
                If Codigo_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then Db_TelviZo.AddInParameter(cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                Db_TelviZo.ExecuteNonQuery(cmd, transaction)
            End If

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Posts a provision inside its own transaction. It logs an audit movement, then either updates
    ''' the existing voucher (when IdVoucher is greater than zero) or creates a new one, and finally
    ''' links the voucher id to the header. Be_Vou.IdVoucher is overwritten with the returned id, so
    ''' the caller's object changes even if the transaction is later rolled back. Be_Vou must not be
    ''' Nothing; if it is, the exception from dereferencing it triggers the rollback and is
    ''' rethrown.
    ''' </summary>
    Public Shared Function Contabiliza(ByVal IdProvision As Integer, ByVal IdAuditoria As Integer, ByVal Be_Vou As Voucher_BE, ByVal Documento As String, ByVal Codigo_Estado As String) As Boolean
        Dim cmd As DbCommand
        Dim Db_TelviZo As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim msgSQL As String = ""

        Try
            Using Dbc_Soluto = Db_TelviZo.CreateConnection()
                Dbc_Soluto.Open()
                Dim Transaccion = Dbc_Soluto.BeginTransaction()
                Try

                    If IdAuditoria = 0 Then IdAuditoria = DataAccess.Auditoria_DAO.Nuevo("CABECERA_PROVISION", Transaccion)

                    If IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 22, "CONTABILIZACION", Transaccion) Then

                            If Be_Vou.IdVoucher > 0 Then
                                Be_Vou.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, Transaccion)
                            Else
                                Be_Vou.IdVoucher = Voucher_DAO.Nuevo(Be_Vou,
                                                                     IdProvision,
                                                                     0, "", "",
                                                                     0,
                                                                     0,
                                                                     0,
                                                                     0,
                                                                     0,
                                                                     0,
                                                                     0,
                                                                     False, Transaccion)
                            End If

                            ' Both Voucher_DAO.Actualiza and Voucher_DAO.Nuevo signal failure by
                            ' returning zero, and that leads to a rollback.
                            If Be_Vou.IdVoucher > 0 Then

                                msgSQL = "UPDATE cabecera_provision SET idauditoria='" & IdAuditoria & "',idvoucher='" & Be_Vou.IdVoucher & "' " &
                                         "WHERE idprovision='" & IdProvision & "' "

                                cmd = Db_TelviZo.GetSqlStringCommand(msgSQL)
                                cmd.CommandTimeout = 100000000
                                If Db_TelviZo.ExecuteNonQuery(cmd, Transaccion) >= 1 Then
                                    ' "05" is the code that Anula writes. For a provision in that
                                    ' state, the voucher just posted is annulled in the same
                                    ' transaction, using the voucher's own audit id.
                                    If Codigo_Estado = "05" Then
                                        If Voucher_DAO.Anula(Be_Vou.IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DEL DOCUMENTO " & Documento, Transaccion) Then
                                            Transaccion.Commit()
                                            Return True
                                        End If
                                    Else
                                        Transaccion.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' Reached when the audit step, the voucher step, the header update or the
                    ' voucher annulment fails. All work done in this call is undone.
                    Transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
