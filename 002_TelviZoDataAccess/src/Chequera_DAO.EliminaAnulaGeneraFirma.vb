' Provides the delete, void, voucher-link and signing operations for cheque book rows
' (detalle_chequera, plus cabecera_chequera on delete) through an Enterprise Library SqlDatabase
' built from General.Conexion, always filtered by the idempresa app setting. Elimina,
' Anula_Detalles and Firma open their own connection and transaction and commit or roll back
' themselves. Genera and Quita_Genera run inside a transaction the caller passes and never commit
' or roll back, so the caller must do so. Before a row is changed, an audit record is ensured
' through Auditoria_DAO.Nuevo when its id is zero, and an audit movement is added. Only then is
' the row updated with that audit id. The batch methods build one multi-statement command with
' numbered parameters per row and compare the affected-row total with the number of statements.
Imports System.Data.Common
Imports SPM = Microsoft.Practices.EnterpriseLibrary
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Chequera_DAO

    ''' <summary>
    ''' Deletes one cheque book, meaning its details and then its header, matched by bank code,
    ''' account and sequence in a single two-statement batch. ExecuteNonQuery returns the rows
    ''' affected by both DELETEs added together. For example, a book with 3 details and 1 header
    ''' gives 4, so the transaction commits and the method returns True. When nothing matches, the
    ''' total is 0, so it rolls back and returns False.
    ''' </summary>
    Public Shared Function Elimina(Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer) As Boolean

        Dim Sql As String
        ' The details and the header are deleted in the same command and transaction, so either
        ' both disappear or neither does. Secuencia is written into the text as a quoted literal,
        ' while the other keys go in as parameters.
        Sql = "DELETE FROM detalle_chequera WHERE " + _
              "idempresa=@idempresa AND " + _
              "codigo_banco=@codigo_banco AND " + _
              "cuenta_banco=@cuenta_banco AND " + _
              "secuencia='" & Secuencia & "'; " & _
            "DELETE FROM cabecera_chequera WHERE " + _
              "idempresa=@idempresa AND " + _
              "codigo_banco=@codigo_banco AND " + _
              "cuenta_banco=@cuenta_banco AND " + _
              "secuencia='" & Secuencia & "'"

        Dim database As New SPM.Data.Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand
        Try
            Using connection As DbConnection = database.CreateConnection
                connection.Open()
                ' The transaction is begun on the opened connection and passed to ExecuteNonQuery,
                ' so the delete batch runs inside it.
                Dim MiTransaccion As DbTransaction = connection.BeginTransaction
                Try
                    Cmd = database.GetSqlStringCommand(Sql)
                    Cmd.CommandTimeout = 100000000
                    database.AddInParameter(Cmd, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    database.AddInParameter(Cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                    database.AddInParameter(Cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)
                    Dim Anulado As Boolean = database.ExecuteNonQuery(Cmd, MiTransaccion) >= 1
                    If Anulado Then
                        MiTransaccion.Commit()
                        Return True
                    Else
                        MiTransaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Rolls back and rethrows a new Exception that carries only the original
                    ' message. The outer Catch wraps it again, so callers see the message text but
                    ' not the original exception type.
                    MiTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Voids one cheque and reverses what it paid, as a chain of dependent steps in one
    ''' transaction. Each DAO call receives MiTransaccion and must return True for the next step to
    ''' run. A False at any level falls through to the shared rollback and returns False. An
    ''' exception rolls back and is rethrown. The caller passes in the ids of the existing bank
    ''' movement, the voucher and their audit records.
    ''' </summary>
    Public Shared Function Anula_Detalles(Codigo_Banco As String, Cuenta_Banco As String, Secuencia As Integer,
                                          Cheque As Integer, IdAuditoria As Integer, Movimiento As Integer, IdAuditoria_CtaBco As Integer,
                                          IdVoucher As Integer, IdAuditoria_Vou As Integer) As Boolean

        Dim database As New SPM.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Dim Cmd As DbCommand
        Dim TB_Items As Data.DataTable = New DataTable
        Sql = ""
        Try
            Using connection As DbConnection = database.CreateConnection
                connection.Open()
                Dim MiTransaccion As DbTransaction = connection.BeginTransaction
                Try

                    'Crea Auditoria para Detalle Chequera
                    If IdAuditoria = Nothing Then
                        ' Comparing an Integer to Nothing compares it to 0, so a zero id leads to
                        ' creating a new DETALLE_CHEQUERA audit record inside this transaction.
                        IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", MiTransaccion)
                    End If
                    If IdAuditoria > 0 Then
                        ' The label in the audit text comes from Secuencia: 0 gives RECIBO, -1
                        ' CHEQUE DE GERENCIA, -2 PAGO MASIVO, -3 PAGO DE DETRACCION, and any other
                        ' value gives CHEQUE. For example, Secuencia -1 and Cheque 125 give
                        ' "ANULACION DE UN CHEQUE DE GERENCIA #125".
                        Dim Nuevo_Movimiento As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.ANULACION, "ANULACION DE UN " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, MiTransaccion)
                        If Nuevo_Movimiento Then

                            'Obtenemos los Item que Pertenecen al Cheque
                            TB_Items = Listar_Todos_Detalles_Items(Codigo_Banco, Cuenta_Banco, Secuencia, Cheque)

                            'Extornamos las provisiones que pagaron
                            Nuevo_Movimiento = Provision_DAO.Extorna(0, 0, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, True, MiTransaccion)
                            If Nuevo_Movimiento Then

                                ' TB_Items was loaded before the reversals began, so these filters
                                ' see the cheque's items as they were. Only items with
                                ' no_registrado='N' and a positive idprovision have their
                                ' provision movements reversed.
                                Dim Filas() As DataRow = TB_Items.Select("no_registrado='N' AND idprovision>0")
                                Nuevo_Movimiento = Provision_DAO.Extorna_Movimiento(Filas, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, 0, 0, 0, True, MiTransaccion)
                                If Nuevo_Movimiento Then

                                    'Extornamos los Documentos que pagaron los proveedores ó se utilizaron para afectar a las provisiones
                                    Dim Filas_Doc() As DataRow = TB_Items.Select("no_registrado='N' AND idtransaccion>0")
                                    ' Registered items that carry a positive idtransaccion have
                                    ' their document movements reversed in the same transaction.
                                    Nuevo_Movimiento = Documento_Transaccion_DAO.Extorna_Movimiento(Filas_Doc, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, 0, 0, 0, True, MiTransaccion)
                                    If Nuevo_Movimiento Then

                                        'Eliminamos las Detracciones
                                        Dim Filas_Detraccion() As DataRow = TB_Items.Select("no_registrado='N' AND es_detraccion='S' AND idprovision>0")
                                        ' Detraction items are the registered provision items
                                        ' flagged es_detraccion='S'; their detraction is removed
                                        ' here.
                                        Nuevo_Movimiento = Provision_DAO.Quita_Detraccion(Filas_Detraccion, MiTransaccion)
                                        If Nuevo_Movimiento Then

                                            ' Reverses the bank account movements tied to this
                                            ' cheque, and only after that voids the specific
                                            ' Movimiento the caller passed, using its own audit
                                            ' id.
                                            Nuevo_Movimiento = Movimiento_Cuenta_Banco_DAO.Extorna(0, 0, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, True, "I", MiTransaccion)
                                            If Nuevo_Movimiento Then

                                                Dim Nuevo = Movimiento_Cuenta_Banco_DAO.Anula(Movimiento, Codigo_Banco, Cuenta_Banco, IdAuditoria_CtaBco, MiTransaccion)
                                                If Nuevo Then

                                                    ' Marks the detail row as voided. It stores the
                                                    ' audit id and a timestamp from
                                                    ' Definiciones.MiFecha(Now), takes the user from the
                                                    ' usuario_id app setting, and takes the machine from
                                                    ' Definiciones.Maquina.
                                                    Sql = "UPDATE detalle_chequera SET " +
                                "idauditoria='" & IdAuditoria & "',codigo_estado='05',flag_anulado='S',fecha_actualizacion='" & Definiciones.MiFecha(Now) & "',usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion " +
                                "WHERE idempresa=@idempresa AND " +
                                "codigo_banco=@codigo_banco AND " +
                                "cuenta_banco=@cuenta_banco AND " +
                                "secuencia='" & Secuencia & "' AND " +
                                "cheque='" & Cheque & "'"

                                                    Cmd = database.GetSqlStringCommand(Sql)
                                                    Cmd.CommandTimeout = 100000000
                                                    database.AddInParameter(Cmd, "@usuario_actualizacion", DbType.String, Configuration.ConfigurationManager.AppSettings("usuario_id"))
                                                    database.AddInParameter(Cmd, "@maquina_actualizacion", DbType.String, Definiciones.Maquina)
                                                    database.AddInParameter(Cmd, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                                                    database.AddInParameter(Cmd, "@codigo_banco", DbType.String, Codigo_Banco)
                                                    database.AddInParameter(Cmd, "@cuenta_banco", DbType.String, Cuenta_Banco)

                                                    ' Exactly one detail row must be updated. Zero
                                                    ' matches, or more than one, leave Nuevo False and
                                                    ' lead to a rollback.
                                                    Nuevo = database.ExecuteNonQuery(Cmd, MiTransaccion) = 1
                                                    If Nuevo Then

                                                        'Anulamos el voucher Generado
                                                        Nuevo_Movimiento = Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "LA ANULACION DEL " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, MiTransaccion)
                                                        If Nuevo_Movimiento Then

                                                            ' This is the only commit point, reached only when
                                                            ' every step above returned True.
                                                            MiTransaccion.Commit()
                                                            Return True

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when any step in the chain returns False. Everything written so far
                    ' in this transaction is undone.
                    MiTransaccion.Rollback()
                    Return False

                Catch ex As Exception
                    MiTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links each row of TB to the outgoing voucher Codigo_Voucher_Egreso inside the caller's
    ''' transaction. Audit records and movements created before an early False stay pending in that
    ''' transaction, so the caller must roll back on False. New audit ids are written back into TB's
    ''' rows.
    ''' </summary>
    Public Shared Function Genera(Codigo_Voucher_Egreso As Integer, Numeracion_Proyecto As String, TB As Data.DataTable, transaction As Common.DbTransaction) As Boolean

        Dim Cmd As DbCommand
        Dim database As New SPM.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Sql = ""
        Dim Contador As Integer = 0

        Try

            For Each fila As DataRow In TB.Rows
                ' The comparison is made on the column's Object value. A new audit id is stored
                ' directly into the DataRow, so the caller's table changes even if the method
                ' later returns False.
                If fila("idauditoria") = 0 Then
                    fila("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", transaction)
                End If
                If fila("idauditoria") > 0 Then
                    ' Adds an audit movement of type 16 with text such as "GENERACION DE VOUCHER
                    ' DE EGRESO Nº E-7 DE UN RECIBO #55", for Numeracion_Proyecto "E-7", secuencia
                    ' 0 and cheque 55.
                    Dim Nuevo_Movimiento As Boolean = Auditoria_DAO.Nuevo_Movimientos(fila("idauditoria"), 16, "GENERACION DE VOUCHER DE EGRESO Nº " & Numeracion_Proyecto & " DE UN " & IIf(fila("secuencia") = 0, "RECIBO #", IIf(fila("secuencia") = -1, "CHEQUE DE GERENCIA #", IIf(fila("secuencia") = -2, "PAGO MASIVO #", IIf(fila("secuencia") = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & fila("cheque"), transaction)
                    If Nuevo_Movimiento Then
                        ' Any failure returns at once, so Contador always equals the row index
                        ' plus one when a statement is appended. That keeps @codigo_banco1,
                        ' @cheque1 and the rest aligned with the parameter loop below.
                        Contador += 1
                        Sql += "UPDATE detalle_chequera SET " &
                                "idauditoria='" & fila("idauditoria") & "'," &
                                "codigo_voucher_egreso='" & Codigo_Voucher_Egreso & "' " &
                                "WHERE idempresa=@idempresa AND " &
                                "codigo_banco=@codigo_banco" & Contador & " AND cuenta_banco=@cuenta_banco" & Contador & " AND " &
                                "secuencia='" & fila("secuencia") & "' AND cheque=@cheque" & Contador & "; "
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Next

            Cmd = database.GetSqlStringCommand(Sql)
            Cmd.CommandTimeout = 100000000
            database.AddInParameter(Cmd, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
            ' Adds one numbered set of parameters per row, in the same order the UPDATE statements
            ' were appended.
            For i As Integer = 0 To TB.Rows.Count - 1
                database.AddInParameter(Cmd, "@codigo_banco" & (i + 1), DbType.String, TB.Rows(i)("codigo_banco"))
                database.AddInParameter(Cmd, "@cuenta_banco" & (i + 1), DbType.String, TB.Rows(i)("cuenta_banco"))
                database.AddInParameter(Cmd, "@cheque" & (i + 1), DbType.String, TB.Rows(i)("cheque"))
            Next

            ' The batch's total affected rows must equal the number of statements. For example, 3
            ' rows must update 3 records; if they update 2, the method returns False and leaves
            ' the rollback to the caller.
            Dim Nuevo = database.ExecuteNonQuery(Cmd, transaction) = Contador

            Return Nuevo

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Unlinks each row of TB from its outgoing voucher by setting codigo_voucher_egreso to NULL,
    ''' inside the caller's transaction. Like Genera, it writes new audit ids back into TB and never
    ''' commits or rolls back.
    ''' </summary>
    Public Shared Function Quita_Genera(TB As Data.DataTable, transaction As Common.DbTransaction) As Boolean

        Dim Cmd As DbCommand
        Dim database As New SPM.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Sql = ""
        Dim Contador As Integer = 0

        Try

            For Each fila As DataRow In TB.Rows
                If fila("idauditoria") = 0 Then
                    fila("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", transaction)
                End If
                If fila("idauditoria") > 0 Then
                    ' Adds an audit movement of type 11. For example, secuencia -2 and cheque 9
                    ' give "EXTORNACION UN PAGO MASIVO #9 CON VOUCHER DE EGRESO GENERADO".
                    Dim Nuevo_Movimiento As Boolean = Auditoria_DAO.Nuevo_Movimientos(fila("idauditoria"), 11, "EXTORNACION UN " & IIf(fila("secuencia") = 0, "RECIBO #", IIf(fila("secuencia") = -1, "CHEQUE DE GERENCIA #", IIf(fila("secuencia") = -2, "PAGO MASIVO #", IIf(fila("secuencia") = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & fila("cheque") & " CON VOUCHER DE EGRESO GENERADO", transaction)
                    If Nuevo_Movimiento Then
                        Contador += 1
                        ' The statements and parameters are numbered by Contador exactly as in
                        ' Genera, so the i + 1 loop below matches each statement's placeholders.
                        Sql += "UPDATE detalle_chequera SET " &
                                "idauditoria='" & fila("idauditoria") & "'," &
                                "codigo_voucher_egreso=NULL " &
                                "WHERE idempresa=@idempresa AND " &
                                "codigo_banco=@codigo_banco" & Contador & " AND cuenta_banco=@cuenta_banco" & Contador & " AND " &
                                "secuencia='" & fila("secuencia") & "' AND cheque=@cheque" & Contador & "; "
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Next

            Cmd = database.GetSqlStringCommand(Sql)
            Cmd.CommandTimeout = 100000000
            database.AddInParameter(Cmd, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
            For i As Integer = 0 To TB.Rows.Count - 1
                database.AddInParameter(Cmd, "@codigo_banco" & (i + 1), DbType.String, TB.Rows(i)("codigo_banco"))
                database.AddInParameter(Cmd, "@cuenta_banco" & (i + 1), DbType.String, TB.Rows(i)("cuenta_banco"))
                database.AddInParameter(Cmd, "@cheque" & (i + 1), DbType.String, TB.Rows(i)("cheque"))
            Next

            ' Returns True only when the total updated rows equals the number of statements.
            ' Rollback on False is left to the caller.
            Dim Nuevo = database.ExecuteNonQuery(Cmd, transaction) = Contador
            Return Nuevo

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks the given detail rows as signed on Fecha in a transaction this method owns. Filas must
    ''' come from a table with idauditoria, secuencia, codigo_banco, cuenta_banco and cheque
    ''' columns, and new audit ids are written back into those rows.
    ''' </summary>
    Public Shared Function Firma(Fecha As Date, Filas() As DataRow) As Boolean

        Dim Cmd As DbCommand
        Dim database As New SPM.Data.Sql.SqlDatabase(General.Conexion)
        Dim Sql As String
        Sql = ""
        Dim Contador As Integer = 0

        Try
            Using connection As DbConnection = database.CreateConnection
                connection.Open()
                Dim MiTransaccion As DbTransaction = connection.BeginTransaction
                Try
                    For Each fila In Filas
                        If fila("idauditoria") = 0 Then
                            fila("idauditoria") = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", MiTransaccion)
                        End If
                        If fila("idauditoria") > 0 Then
                            ' The audit text embeds Fecha.Date converted to text with default
                            ' formatting, while fecha_firma below uses Definiciones.MiFecha on the
                            ' date without its time part.
                            Dim Nuevo_Movimiento As Boolean = Auditoria_DAO.Nuevo_Movimientos(fila("idauditoria"), 19, "FIRMA EL CHEQUE EL DIA " & Fecha.Date, MiTransaccion)
                            If Nuevo_Movimiento Then
                                Contador += 1
                                Sql += "UPDATE detalle_chequera SET " &
                                        "idauditoria='" & fila("idauditoria") & "'," &
                                        "codigo_estado='27'," &
                                        "flag_firmado='S'," &
                                        "fecha_firma='" & Definiciones.MiFecha(Fecha.Date) & "' " &
                                        "WHERE idempresa=@idempresa AND " &
                                        "codigo_banco=@codigo_banco" & Contador & " AND cuenta_banco=@cuenta_banco" & Contador & " AND " &
                                        "secuencia='" & fila("secuencia") & "' AND cheque=@cheque" & Contador & "; "
                            Else
                                ' Because this method owns the transaction, it rolls back itself
                                ' before returning False, unlike Genera and Quita_Genera.
                                MiTransaccion.Rollback()
                                Return False
                            End If
                        Else
                            MiTransaccion.Rollback()
                            Return False
                        End If
                    Next

                    Cmd = database.GetSqlStringCommand(Sql)
                    Cmd.CommandTimeout = 100000000
                    database.AddInParameter(Cmd, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))
                    For i As Integer = 0 To Filas.Length - 1
                        database.AddInParameter(Cmd, "@codigo_banco" & (i + 1), DbType.String, Filas(i)("codigo_banco"))
                        database.AddInParameter(Cmd, "@cuenta_banco" & (i + 1), DbType.String, Filas(i)("cuenta_banco"))
                        database.AddInParameter(Cmd, "@cheque" & (i + 1), DbType.String, Filas(i)("cheque"))
                    Next

                    ' Commits when the affected total is at least the number of statements. For
                    ' example, 4 rows updating 4 records commits, while 3 records rolls back and
                    ' returns False.
                    Dim Nuevo = database.ExecuteNonQuery(Cmd, MiTransaccion) >= Contador

                    If Nuevo Then
                        MiTransaccion.Commit()
                        Return True
                    Else
                        MiTransaccion.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    MiTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
