Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common


''' <summary>
''' Reads and writes rows of the m_cajabanco table through an Enterprise Library SqlDatabase that
''' each shared method builds from General.Conexion. The two listing methods return DataTables,
''' Obtener fills a Caja_Banco_BE from one row, and Obtener_Archivo follows the row's idplantilla to
''' the archivo column of plantillas. Nuevo and Actualiza each run in one transaction in a fixed
''' order: make sure the entity has an audit id through Auditoria_DAO, log an audit movement (1 for
''' insert, 2 for update), then write the row, committing only when exactly one row is affected.
''' Every exception is rethrown as a plain Exception that carries only the original message.
''' </summary>
Public Class Caja_Banco_DAO

    Public Shared Function Listar_Todos() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""

        ' Code '000' is left out of this list, and a NULL idauditoria comes back as 0 so callers
        ' can test it as a number.
        sSQL = "SELECT codigo_banco,caja_banco,codigo_estado,ISNULL(idauditoria, 0) As idauditoria FROM m_cajabanco WHERE codigo_banco<>'000'"

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is passed on; the original exception type and stack trace are not
            ' kept.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Nuevo(ByVal BE As Caja_Banco_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""
        Dim codigo_banco As String = ""
        Dim dbCommand As DbCommand

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' With no audit id yet, a new audit header is created inside this transaction,
                    ' so a rollback discards it too. The new id is written back into BE, so the
                    ' caller sees it even when the insert fails.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_CAJABANCO", tr)
                    End If
                    ' A non-positive id from Auditoria_DAO.Nuevo skips the insert and ends in
                    ' rollback and False.
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is logged with the bank name. If logging fails, no row
                        ' is inserted.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Caja_Banco, tr) = True Then
                            ' Codes are stored as text but ranked as integers, so '010' ranks
                            ' above '009'. The read runs inside the transaction.
                            sSQL = "SELECT TOP 1 CAST(codigo_banco AS INT) AS codigo_banco FROM m_cajabanco ORDER BY CAST(codigo_banco AS INT) DESC"

                            dbCommand = db.GetSqlStringCommand(sSQL)
                            dbCommand.CommandTimeout = 100000000

                            Using rd As DbDataReader = db.ExecuteReader(dbCommand, tr)
                                If rd.HasRows = True Then
                                    Do While rd.Read
                                        ' The highest code plus one is padded to three digits, for
                                        ' example 41 gives "042". Past 999 the format simply
                                        ' widens, so 1000 gives "1000".
                                        Dim xnum As Double = Val(rd("codigo_banco")) + 1
                                        codigo_banco = xnum.ToString("000")
                                    Loop
                                Else
                                    ' An empty table starts numbering at "001".
                                    codigo_banco = "001"
                                End If
                            End Using

                            sSQL = ""
                            ' The reader command is disposed before the variable is reused for the
                            ' insert.
                            dbCommand.Dispose()
                            ' The column list and placeholders must stay in the same order. The
                            ' closing @idplantilla placeholder is appended next.
                            sSQL = "INSERT INTO m_cajabanco (codigo_banco,caja_banco,abreviado,codigo_afp,idauditoria,codigo_estado,idplantilla) " & _
                                    "VALUES (@codigo_banco,@caja_banco," & _
                                    "@abreviado,@codigo_afp," & _
                                    "@idauditoria,@codigo_estado," & _
                                    ""

                            sSQL = sSQL & "@idplantilla" & ")"

                            dbCommand = db.GetSqlStringCommand(sSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, codigo_banco)
                            ' Nothing strings are stored as empty strings, not NULL.
                            db.AddInParameter(dbCommand, "@caja_banco", DbType.String, If(BE.Caja_Banco, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_afp", DbType.String, If(BE.Codigo_AFP, ""))
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            ' IdPlantilla 0 means no template and is stored as NULL.
                            db.AddInParameter(dbCommand, "@idplantilla", DbType.Int32, IIf(BE.IdPlantilla = 0, DBNull.Value, BE.IdPlantilla))

                            ' Any affected-row count other than one falls through to the rollback
                            ' below.
                            If db.ExecuteNonQuery(dbCommand, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' Reached when the audit id, the movement log or the row-count check fails.
                    ' The audit rows from this call are undone as well.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    ' The transaction is rolled back before the rethrow, and the Using block then
                    ' closes the connection.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Obtener(ByVal Codigo_Banco As String) As Caja_Banco_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""
        sSQL = "SELECT codigo_banco,caja_banco,abreviado,codigo_afp,idauditoria,codigo_estado,idplantilla FROM m_cajabanco WHERE codigo_banco=@codigo_banco"

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        ' BE is created up front, so a missing code still returns an object rather than Nothing.
        Dim BE As New Caja_Banco_BE
        Try
            dbCommand.CommandTimeout = 100000000

            Using rd As DbDataReader = db.ExecuteReader(dbCommand)
                If rd.HasRows = True Then
                    ' If several rows matched, the last one read wins.
                    Do While rd.Read
                        ' NULL columns become "" or 0. A NULL codigo_estado becomes "01", the same
                        ' value Lista_CB treats as active.
                        BE.Codigo_Banco = IIf(IsDBNull(rd("codigo_banco")) = True, "", rd("codigo_banco"))
                        BE.Caja_Banco = IIf(IsDBNull(rd("caja_banco")) = True, "", rd("caja_banco"))
                        BE.Abreviado = IIf(IsDBNull(rd("abreviado")) = True, "", rd("abreviado"))
                        ' Only codigo_afp has surrounding spaces trimmed.
                        BE.Codigo_AFP = Trim(IIf(IsDBNull(rd("codigo_afp")) = True, "", rd("codigo_afp")))
                        BE.IdAuditoria = IIf(IsDBNull(rd("idauditoria")) = True, 0, rd("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(rd("codigo_estado")) = True, "01", rd("codigo_estado"))
                        BE.IdPlantilla = IIf(IsDBNull(rd("idplantilla")) = True, 0, rd("idplantilla"))
                    Loop
                    Return BE
                End If
            End Using
            ' An empty Codigo_Banco on the returned object is how callers detect that no row was
            ' found.
            BE.Codigo_Banco = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Obtener_Archivo(ByVal Codigo_Banco As String) As String
        ' The LEFT JOIN keeps a bank that has no template. Its archivo is then NULL and is
        ' returned as "".
        Dim sSQL As String = "SELECT b.archivo FROM m_cajabanco a LEFT JOIN plantillas b ON a.idplantilla=b.idplantilla WHERE codigo_banco=@codigo_banco"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        Dim _res As String = ""
        Try
            dbCommand.CommandTimeout = 100000000
            Using rd As DbDataReader = db.ExecuteReader(dbCommand)
                If rd.HasRows = True Then
                    Do While rd.Read
                        _res = IIf(IsDBNull(rd("archivo")) = True, "", rd("archivo"))
                    Loop
                    Return _res
                End If
            End Using
            ' An unknown bank also yields "", so callers cannot tell it apart from a bank without
            ' a template.
            _res = ""
            Return _res
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Actualiza(ByVal BE As Caja_Banco_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""
        Dim dbCommand As DbCommand

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' Audit setup is the same as in Nuevo and shares its transaction.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_CAJABANCO", tr)
                    End If
                    If BE.IdAuditoria > 0 Then

                        ' Movement type 2 marks an update.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Caja_Banco, tr) = True Then

                            ' codigo_banco appears only in the WHERE clause, so a bank's code
                            ' never changes here.
                            sSQL = "UPDATE m_cajabanco SET " & _
                                    "caja_banco=@caja_banco," & _
                                    "abreviado=@abreviado," & _
                                    "codigo_afp=@codigo_afp," & _
                                    "idauditoria=@idauditoria," & _
                                    "codigo_estado=@codigo_estado," & _
                                    "idplantilla=@idplantilla" & " " & _
                                    "WHERE codigo_banco=@codigo_banco"

                            dbCommand = db.GetSqlStringCommand(sSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@caja_banco", DbType.String, If(BE.Caja_Banco, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_afp", DbType.String, If(BE.Codigo_AFP, ""))
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(dbCommand, "@idplantilla", DbType.Int32, IIf(BE.IdPlantilla = 0, DBNull.Value, BE.IdPlantilla))
                            db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))

                            ' An unknown code updates zero rows, which rolls back the audit
                            ' entries and returns False.
                            If db.ExecuteNonQuery(dbCommand, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If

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
    ''' <summary>
    ''' No return type is declared, so callers receive an Object that holds a DataTable.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Filtro As String)
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""

        ' A NULL codigo_estado counts as '01', so such banks are listed as active.
        sSQL = "SELECT codigo_banco,caja_banco FROM m_cajabanco WHERE ISNULL(codigo_estado,'01')='01' "
        ' Filtro is added verbatim as an SQL condition after AND, so it must be a valid expression
        ' over m_cajabanco columns. Nothing or "" lists every active bank.
        If Filtro <> "" Then
            sSQL = sSQL & "AND " & Filtro & " "
        End If

        sSQL = sSQL & "ORDER BY caja_banco"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            ' No CommandTimeout is set here, so the provider default applies.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
