' Updates provision records inside one database transaction per call, logging each change in the
' audit trail before touching the provision tables. Each of the three functions opens a connection
' and begins a transaction. It creates an audit header when none is passed, then adds an audit
' movement. Only after that does it run its UPDATE, committing on success and rolling back on any
' failed step. Exceptions roll back and are rethrown as a new Exception carrying only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data

Partial Public Class Provision_DAO
    ''' <summary>
    ''' Changes the account, budget item, concept, cost centre and annex of one provision detail
    ''' line, identified by IdProvision and Secuencia, and saves or creates the voucher header in
    ''' the same transaction. Returns False after rolling back when any step reports failure.
    ''' </summary>
    Public Shared Function Cambio_Cuenta_Partida_Concepto(ByVal IdProvision As Integer, ByVal IdAuditoria As Integer, ByVal Secuencia As Integer,
                                                     ByVal Cuenta As String, ByVal Partida As String, ByVal Codigo_Concepto As Integer,
                                                     ByVal Centro_Costo As String, ByVal IdAnexo As Integer, ByVal Be_Vou As Voucher_BE,
                                                     ByVal Documento As String, ByVal Codigo_Estado As String) As Boolean

        Dim _Sql As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand

        Dim Rpta As Integer
        Dim Consulta As String = ""

        ' Rpta holds the voucher id returned by Voucher_DAO and stays 0 when Be_Vou is Nothing,
        ' which later writes idvoucher as NULL.
        Rpta = 0
        'Inicia Transaccion
        Try
            Using cn As Common.DbConnection = _Sql.CreateConnection
                Dim tx As Common.DbTransaction

                'abre conexion y comienza la transaccion
                cn.Open()
                tx = cn.BeginTransaction

                Try
                    '---actualiza la auditoria
                    If IdAuditoria = 0 Then
                        ' A zero IdAuditoria means the provision has no audit header yet, so one
                        ' is created on the same transaction and its id is stored back in the
                        ' header below.
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", tx)
                    End If

                    If IdAuditoria > 0 Then
                        'inserta los movimientos de la auditoria
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Enumerados.Acciones.MODIFICAR, "CAMBIO DE " &
                            "CUENTA O PARTIDA O CONCEPTO", tx) Then

                            'crea el objeto de la cabecera del Vouchers                    
                            If Not IsNothing(Be_Vou) Then
                                ' An existing voucher (IdVoucher above 0) is updated; otherwise a
                                ' new one is inserted and linked to this provision.
                                If Be_Vou.IdVoucher > 0 Then
                                    Rpta = Voucher_DAO.Actualiza(Be_Vou, tx)
                                Else
                                    Rpta = Voucher_DAO.Nuevo(Be_Vou, IdProvision, 0, "", "", 0, 0, 0, 0, 0, 0, 0, False, tx)
                                End If
                            End If

                            'actualiza la provision
                            If Rpta > 0 Or (Rpta = 0 And IsNothing(Be_Vou)) Then
                                ' Two statements run as one batch: the first stamps the audit id
                                ' and voucher id on the header, and the second rewrites the detail
                                ' line. A zero concept or annex code is written as NULL.
                                Consulta = "UPDATE cabecera_provision SET idauditoria='" & IdAuditoria & "'," &
                                    "idvoucher=" & IIf(Rpta = 0, "NULL", "'" & Rpta & "'") & " " &
                                    "WHERE idprovision='" & IdProvision & "'; " &
                                    "UPDATE detalle_provision SET " &
                                    "cuenta=@cuenta," &
                                    "partida=@partida," &
                                    "codigo_concepto=" & IIf(Codigo_Concepto = 0, "NULL", "'" & Codigo_Concepto & "'") & "," &
                                    "centro_costo=@centro_costo," &
                                    "idanexo=" & IIf(IdAnexo = 0, "NULL", "'" & IdAnexo & "'") & " " &
                                    "WHERE idprovision='" & IdProvision & "' AND secuencia='" & Secuencia & "'; "

                                dbCommand = _Sql.GetSqlStringCommand(Consulta)
                                dbCommand.CommandTimeout = 100000000
                                ' In Visual Basic, Nothing compares equal to "", so both an empty
                                ' and a Nothing value are stored as NULL.
                                _Sql.AddInParameter(dbCommand, "@cuenta", DbType.String, IIf(Cuenta = "", DBNull.Value, Cuenta))
                                _Sql.AddInParameter(dbCommand, "@partida", DbType.String, IIf(Partida = "", DBNull.Value, Partida))
                                _Sql.AddInParameter(dbCommand, "@centro_costo", DbType.String, IIf(Centro_Costo = "", DBNull.Value, Centro_Costo))

                                ' The affected-row count is summed over both statements. One
                                ' header row plus one detail row gives 2. If the detail line does
                                ' not exist, the count is 1 and the change is rolled back.
                                If _Sql.ExecuteNonQuery(dbCommand, tx) >= 2 Then
                                    ' State "05" also voids the voucher whose id is in Rpta, with
                                    ' the document number in the reason. The whole change commits
                                    ' only if that void succeeds.
                                    If Codigo_Estado = "05" Then
                                        If Voucher_DAO.Anula(Rpta, IdAuditoria, "LA ANULACION DEL DOCUMENTO " & Documento, tx) Then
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

                    ' Reached whenever an audit, voucher, update or void step reports failure
                    ' without throwing, so partial writes are undone.
                    tx.Rollback()
                    Return False

                Catch ex As Exception
                    ' Rolls back before rethrowing so the connection is not disposed with open
                    ' changes.
                    tx.Rollback() 'anula todas las transacciones
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        'Fin Transaccion
    End Function

    ''' <summary>
    ''' Stores the withholding certificate number on the provision header and logs a REGISTRAR audit
    ''' movement containing that number. Returns True only when the header row was updated.
    ''' </summary>
    Public Shared Function Registra(ByVal Comprobante_Detraccion As String, ByVal IdProvision As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim _Sql As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand

        Dim Consulta As String = ""

        'Inicia Transaccion
        Try
            Using cn As Common.DbConnection = _Sql.CreateConnection
                Dim tx As Common.DbTransaction

                'abre conexion y comienza la transaccion
                cn.Open()
                tx = cn.BeginTransaction

                Try
                    '---actualiza la auditoria
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", tx)
                    End If

                    If IdAuditoria > 0 Then
                        'inserta los movimientos de la auditoria
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Enumerados.Acciones.REGISTRAR, "REGISTRO DE LA " &
                            "CONSTANCIA DE DETRACCION N° " & Comprobante_Detraccion, tx) Then

                            ' Only the header is touched, so one affected row is enough for
                            ' success.
                            Consulta = "UPDATE cabecera_provision SET idauditoria='" & IdAuditoria & "'," &
                                "comprobante_detraccion=@comprobante_detraccion " &
                                "WHERE idprovision='" & IdProvision & "'"

                            dbCommand = _Sql.GetSqlStringCommand(Consulta)
                            dbCommand.CommandTimeout = 100000000
                            ' A Nothing certificate is stored as an empty string rather than NULL,
                            ' unlike the clearing done in Quita_Registra.
                            _Sql.AddInParameter(dbCommand, "@comprobante_detraccion", DbType.String, If(Comprobante_Detraccion, String.Empty))

                            ' Zero rows means no header matched IdProvision, and the audit work
                            ' above is rolled back with it.
                            If _Sql.ExecuteNonQuery(dbCommand, tx) >= 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If

                    tx.Rollback()
                    Return False

                Catch ex As Exception
                    tx.Rollback() 'anula todas las transacciones
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        'Fin Transaccion
    End Function

    ''' <summary>
    ''' Reverses Registra by clearing the certificate number, logging an EXTORNAR audit movement in
    ''' the same transaction.
    ''' </summary>
    Public Shared Function Quita_Registra(ByVal IdProvision As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim _Sql As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand

        Dim Consulta As String = ""

        'Inicia Transaccion
        Try
            Using cn As Common.DbConnection = _Sql.CreateConnection
                Dim tx As Common.DbTransaction

                'abre conexion y comienza la transaccion
                cn.Open()
                tx = cn.BeginTransaction

                Try
                    '---actualiza la auditoria
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", tx)
                    End If

                    If IdAuditoria > 0 Then
                        'inserta los movimientos de la auditoria
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Enumerados.Acciones.EXTORNAR, "EXTORNACION DE " &
                            "LA CONSTANCIA DE DETRACCION", tx) Then

                            ' Sets the certificate column to NULL directly, so no parameter is
                            ' needed.
                            Consulta = "UPDATE cabecera_provision SET idauditoria='" & IdAuditoria & "'," &
                                "comprobante_detraccion=NULL WHERE idprovision='" & IdProvision & "' "

                            dbCommand = _Sql.GetSqlStringCommand(Consulta)
                            dbCommand.CommandTimeout = 100000000

                            ' Commits only when the header row exists; an unknown IdProvision
                            ' returns False after rollback.
                            If _Sql.ExecuteNonQuery(dbCommand, tx) >= 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' Covers a failed audit creation (id still 0) or a failed movement insert, as
                    ' well as a missing header row.
                    tx.Rollback()
                    Return False

                Catch ex As Exception
                    tx.Rollback() 'anula todas las transacciones
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        'Fin Transaccion
    End Function
End Class
