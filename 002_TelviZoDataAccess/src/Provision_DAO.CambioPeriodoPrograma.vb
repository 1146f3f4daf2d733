' Updates provision header rows in cabecera_provision and their movement rows in
' movimiento_provision for a change of accounting period, payment scheduling and its removal, and
' the cancelled flag in flag_cancelado_detraccion. Every header update first obtains an audit id,
' creating one through Auditoria_DAO.Nuevo when the given id is zero, and records an audit
' movement before it stamps the update date, the user id from app settings and the machine name.
' Methods that receive a DbTransaction run inside the caller's transaction and never commit or
' roll back. Methods that open their own connection commit only when every step succeeds and roll
' back otherwise. Batch methods join one UPDATE per DataRow into a single command text.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports SPM

Partial Public Class Provision_DAO

    ''' <summary>
    ''' Chains five steps that all return a success value: obtain an audit id, log an audit
    ''' movement, annul the old voucher, create the replacement voucher from Be_Vou, then rewrite
    ''' the header's period, glosa and voucher link. It returns True only after a commit. Any step
    ''' that reports failure skips the later steps and reaches the rollback below, so the annulment
    ''' and the new voucher are undone together.
    ''' </summary>
    Public Shared Function Cambio_Periodo(IdProvision As Integer, IdAuditoria As Integer, Documento As String, IdVoucher As Integer, IdAuditoria_Vou As Integer, Be_Vou As Voucher_BE, Anio_Contable As Integer, Mes_Contable As Integer, Glosa As String, Codigo_Estado As String) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                ' The same transaction object is handed to Auditoria_DAO and Voucher_DAO, so their
                ' writes and the header UPDATE commit or roll back as one unit.
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' IdAuditoria is passed ByVal, so a newly created audit id stays local and
                    ' reaches the database only through the idauditoria column written below.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 24, "CAMBIO DE PERIODO", transaction) Then
                            If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DEL DOCUMENTO " & Documento, transaction) Then
                                ' IdVoucher is reused here. From this point on it holds the id
                                ' returned for the new voucher, not the one just annulled, and it
                                ' is the id that gets linked and possibly annulled further down.
                                IdVoucher = Voucher_DAO.Nuevo(Be_Vou, IdProvision, 0, "", "", 0, 0, 0, 0, 0, 0, 0, False, transaction)
                                ' A zero voucher id is accepted only when Be_Vou is Nothing, which
                                ' is the case with no replacement voucher. For example, if Be_Vou
                                ' is Nothing and Nuevo returns 0, the update still runs and writes
                                ' idvoucher=NULL. If Be_Vou is set and Nuevo returns 0, the whole
                                ' change is rolled back.
                                If IdVoucher > 0 Or (IdVoucher = 0 And IsNothing(Be_Vou)) Then
                                    sql = "UPDATE cabecera_provision SET " _
                                          & "idauditoria='" & IdAuditoria & "'," _
                                          & "anio_contable='" & Anio_Contable & "'," _
                                          & "mes_contable='" & Mes_Contable & "'," _
                                          & "glosa=@glosa," _
                                          & "idvoucher=" & IIf(IdVoucher = 0, "NULL", "'" & IdVoucher & "'") & "," _
                                          & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                                          & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                          & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                                          & "WHERE idprovision='" & IdProvision & "' "
                                    dbCommand = db.GetSqlStringCommand(sql)
                                    ' A Nothing Glosa is sent as an empty string, so the @glosa
                                    ' placeholder always has a bound value.
                                    db.AddInParameter(dbCommand, "@glosa", DbType.String, If(Glosa, ""))
                                    ' CommandTimeout is in seconds, so this value puts no
                                    ' practical limit on the statement.
                                    dbCommand.CommandTimeout = 100000000
                                    ' At least one header row must change. If IdProvision matches
                                    ' no row, the voucher annulment and creation above are rolled
                                    ' back.
                                    If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
                                        If Codigo_Estado = "05" AndAlso Not IsNothing(Be_Vou) Then
                                            ' With status "05" and a voucher entity, the voucher just created is also
                                            ' annulled, under Be_Vou's audit id and in the same
                                            ' transaction.
                                            If Voucher_DAO.Anula(IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DEL DOCUMENTO " & Documento, transaction) Then
                                                transaction.Commit()
                                                Return True
                                            End If
                                        Else
                                            transaction.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a step returns False or a non-positive id, including a
                    ' failed annulment in the "05" branch, so no partial change is ever committed.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    ' Only the message is carried forward; the original exception type and stack
                    ' trace are not.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also wraps failures from opening the connection or starting the transaction, which
            ' happen before the inner handler exists.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets fecha on the movement rows of every provision in Filas. Each statement is narrowed by
    ''' company and by the optional bank, sequence, cheque, compensation, liquidation, financing,
    ''' credit and reference filters. It runs in the caller's transaction and returns True without
    ''' checking how many rows were affected.
    ''' </summary>
    Public Shared Function Cambio_Periodo_Movimiento(Fecha As Date, Filas() As DataRow, Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer, IdCompensacion As Integer, IdLiquidacion As Integer, IdFinanciamiento As Integer, Chequera As Boolean, transaction As DbTransaction, IdCredito As Integer, IdProvision_Ref As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Dim i As Integer = 0
        Try
            For Each row As DataRow In Filas
                i += 1
                ' Each row appends a complete UPDATE, which is closed with "; " at the end of the
                ' loop, so all rows go to the server as one batch.
                sql &= "UPDATE movimiento_provision SET " _
                    & "fecha='" & Definiciones.MiFecha(Fecha.Date) & "' " _
                    & "WHERE idprovision='" & row("idprovision") & "' AND " _
                    & "ISNULL(idempresa,'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "')='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
                ' The same @codigo_banco placeholder is repeated in every statement of the batch,
                ' and the single parameter added after the loop serves all of them.
                If Codigo_Banco <> "" Then sql &= "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then sql &= "AND cuenta_banco=@cuenta_banco "
                ' When Chequera is True, only rows with exactly this secuencia match. When it is
                ' False, only rows whose secuencia is NULL match and the Secuencia argument is
                ' ignored; for example, Chequera False with Secuencia 3 still filters on IS NULL.
                If Chequera Then
                    sql &= "AND secuencia='" & Secuencia & "' "
                Else
                    sql &= "AND secuencia IS NULL "
                End If
                ' A zero or negative value means "do not filter on this column", so a stored value
                ' of 0 can never be targeted specifically.
                If Cheque > 0 Then sql &= "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then sql &= "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then sql &= "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then sql &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
                If IdCredito > 0 Then sql &= "AND idcredito='" & IdCredito & "' "
                If IdProvision_Ref > 0 Then sql &= "AND idprovision_ref='" & IdProvision_Ref & "' "
                sql &= "; "
            Next
            ' sql is empty only when Filas has no rows. In that case nothing is executed and the
            ' result is still True.
            If sql <> "" Then
                dbCommand = db.GetSqlStringCommand(sql)
                ' Parameters are added under exactly the same conditions that added their
                ' placeholders, keeping the command text and the parameter list in step.
                If Codigo_Banco <> "" Then db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)
                dbCommand.CommandTimeout = 100000000
                db.ExecuteNonQuery(dbCommand, transaction)
                Return True
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same behaviour as the overload above, but without the idcredito and idprovision_ref filters.
    ''' A change to the shared filters must be made in both overloads.
    ''' </summary>
    Public Shared Function Cambio_Periodo_Movimiento(Fecha As Date, Filas() As DataRow, Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer, Cheque As Integer, IdCompensacion As Integer, IdLiquidacion As Integer, IdFinanciamiento As Integer, Chequera As Boolean, transaction As DbTransaction) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Dim i As Integer = 0
        Try
            For Each row As DataRow In Filas
                i += 1
                sql &= "UPDATE movimiento_provision SET " _
                    & "fecha='" & Definiciones.MiFecha(Fecha.Date) & "' " _
                    & "WHERE idprovision='" & row("idprovision") & "' AND " _
                    & "ISNULL(idempresa,'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "')='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
                If Codigo_Banco <> "" Then sql &= "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then sql &= "AND cuenta_banco=@cuenta_banco "
                If Chequera Then
                    sql &= "AND secuencia='" & Secuencia & "' "
                Else
                    sql &= "AND secuencia IS NULL "
                End If
                If Cheque > 0 Then sql &= "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then sql &= "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then sql &= "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then sql &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
                sql &= "; "
            Next
            If sql <> "" Then
                dbCommand = db.GetSqlStringCommand(sql)
                If Codigo_Banco <> "" Then db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)
                dbCommand.CommandTimeout = 100000000
                db.ExecuteNonQuery(dbCommand, transaction)
                Return True
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Schedules payment of every provision in Filas for Fecha, inside its own transaction. Each
    ''' row gets an audit id and an audit movement, then a queued UPDATE setting codigo_estado '14',
    ''' programado 'S' and programacion. If any row's audit step fails, everything is rolled back
    ''' before a single UPDATE runs.
    ''' </summary>
    Public Shared Function Programa(Fecha As Date, Filas() As DataRow) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Dim i As Integer = 0
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each row As DataRow In Filas
                        ' A newly created audit id is written back into the caller's DataRow. That
                        ' value remains in the row even if the transaction is later rolled back.
                        If row("idauditoria") = 0 Then row("idauditoria") = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                        If row("idauditoria") > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(row("idauditoria"), 10, "PROGRAMACION DE PAGO PARA EL DIA " & Fecha.Date, transaction) Then
                                i += 1
                                sql &= "UPDATE cabecera_provision SET " _
                                    & "idauditoria='" & row("idauditoria") & "'," _
                                    & "codigo_estado='14'," _
                                    & "programado='S'," _
                                    & "programacion='" & Definiciones.MiFecha(Fecha.Date) & "'," _
                                    & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                                    & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                    & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                                    & "WHERE idprovision='" & row("idprovision") & "'; "
                            Else
                                transaction.Rollback()
                                Return False
                            End If
                        Else
                            transaction.Rollback()
                            Return False
                        End If
                    Next
                    dbCommand = db.GetSqlStringCommand(sql)
                    dbCommand.CommandTimeout = 100000000
                    ' ExecuteNonQuery on the batch returns the total rows affected across all
                    ' statements. For example, with 3 rows queued and one idprovision missing, it
                    ' returns 2, which is less than i = 3, so the batch is rolled back.
                    If db.ExecuteNonQuery(dbCommand, transaction) >= i Then
                        transaction.Commit()
                        Return True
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
    ''' Single-provision form of Programa, run in the caller's transaction. It writes the same
    ''' state, flag and date, and returns True when at least one header row is updated. On an audit
    ''' failure it returns False and leaves the rollback to the caller.
    ''' </summary>
    Public Shared Function Programa(Fecha As Date, IdProvision As Integer, IdAuditoria As Integer, transaction As DbTransaction) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Try
            If IdAuditoria = 0 Then
                IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
            End If
            If IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 10, "PROGRAMACION DE PAGO PARA EL DIA " & Fecha.Date, transaction) Then
                    sql = "UPDATE cabecera_provision SET " _
                        & "idauditoria='" & IdAuditoria & "'," _
                        & "codigo_estado='14'," _
                        & "programado='S'," _
                        & "programacion='" & Definiciones.MiFecha(Fecha.Date) & "'," _
                        & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                        & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                        & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                        & "WHERE idprovision='" & IdProvision & "' "
                    dbCommand = db.GetSqlStringCommand(sql)
                    dbCommand.CommandTimeout = 100000000
                    Return (db.ExecuteNonQuery(dbCommand, transaction) >= 1)
                End If
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses scheduling for every provision in Filas inside its own transaction: codigo_estado
    ''' becomes '09', programado 'N' and programacion NULL, with audit movement 11. It follows the
    ''' same audit, queue and count-check sequence as the batch Programa.
    ''' </summary>
    Public Shared Function Quita_Programa(Filas() As DataRow) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Dim i As Integer = 0
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    For Each row As DataRow In Filas
                        If row("idauditoria") = 0 Then
                            ' As in Programa, the created audit id is stored back into the
                            ' caller's DataRow whether or not the transaction commits.
                            row("idauditoria") = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                        End If
                        If row("idauditoria") > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(row("idauditoria"), 11, "EXTORNACION DE UN DOCUMENTO PROGRAMADO", transaction) Then
                                i += 1
                                sql &= "UPDATE cabecera_provision SET " _
                                    & "idauditoria='" & row("idauditoria") & "'," _
                                    & "codigo_estado='09'," _
                                    & "programado='N'," _
                                    & "programacion=NULL," _
                                    & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                                    & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                    & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                                    & "WHERE idprovision='" & row("idprovision") & "'; "
                            Else
                                transaction.Rollback()
                                Return False
                            End If
                        Else
                            transaction.Rollback()
                            Return False
                        End If
                    Next
                    dbCommand = db.GetSqlStringCommand(sql)
                    dbCommand.CommandTimeout = 100000000
                    ' Commits only if the batch affected at least one row per queued statement;
                    ' otherwise every header change and audit entry is rolled back.
                    If db.ExecuteNonQuery(dbCommand, transaction) >= i Then
                        transaction.Commit()
                        Return True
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
    ''' Sets flag_cancelado_detraccion to 'S' on one provision header within the caller's
    ''' transaction, after logging audit movement 17.
    ''' </summary>
    Public Shared Function Cancela_Detraccion(IdProvision As Integer, IdAuditoria As Integer, transaction As DbTransaction) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim sql As String = ""
        Try
            If IdAuditoria = 0 Then
                IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
            End If
            If IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 17, "CANCELACION DE LA DETRACCION CON UN EGRESO", transaction) Then
                    sql &= "UPDATE cabecera_provision SET " _
                        & "idauditoria='" & IdAuditoria & "'," _
                        & "flag_cancelado_detraccion='S'," _
                        & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                        & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                        & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                        & "WHERE idprovision='" & IdProvision & "' "
                Else
                    ' Returns before any UPDATE is built. An audit id created above stays pending
                    ' in the caller's transaction, and the caller decides whether it is kept.
                    Return False
                End If
            Else
                Return False
            End If
            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            ' True only when the header row exists and was updated.
            Return (db.ExecuteNonQuery(dbCommand, transaction) >= 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
