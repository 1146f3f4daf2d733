Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports SPM

''' <summary>
''' Reads and writes the schedule rows of documentos_recepcion_programacion through SQL text run on
''' an Enterprise Library SqlDatabase built from General.Conexion. Listar_Todos, Obtener and
''' Obtener_Fecha read outside any transaction. Nuevo, Actualiza, Aprueba, Envia and Anula each open
''' one connection and transaction, reuse or create an audit id through Auditoria_DAO, record an
''' audit movement, and then run their own statements. Nuevo and Actualiza pass the DataTable TB to
''' Documento_Recepcion_DAO.Programa to attach headers to the schedule, and Actualiza and Anula
''' first read the attached headers with Documento_Recepcion_DAO.Listar_Todos_Cabecera so that
''' Quita_Programa can detach them. A writer commits only when every step reports success; otherwise
''' it rolls back and returns 0 or False, and exceptions roll back and are rethrown carrying only
''' the message.
''' </summary>
Public Class Documento_Recepcion_Programacion_DAO

    ''' <summary>
    ''' Returns one row per schedule of the company set in AppSettings("idempresa"), with project
    ''' and state names and correlated subqueries over documentos_recepcion_cabecera. Those
    ''' subqueries give the header count, the processed ('S') and rejected ('S') counts, and dollar
    ''' and sol totals. A header in state '05' adds 0 to the totals, and a header whose document has
    ''' flag_notacredito 'S' is subtracted. For example, headers of 100, a 30 credit note and a 50
    ''' in state '05' give 70. SUM over no headers yields NULL, so a schedule with no headers has
    ''' DBNull totals.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim CadenaSQL As String = "SELECT a.codigo_programacion,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,b.proyecto,a.fecha_pago,c.estado,ISNULL(a.numeracion_proyecto,'') " & _
                            "AS numeracion_proyecto,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,ISNULL(a.flag_enviado,'N') AS flag_enviado,(SELECT COUNT(d.codigo_recepcion) FROM documentos_recepcion_cabecera d " & _
                            "WHERE a.codigo_programacion=d.codigo_programacion AND b.idempresa=d.idempresa) AS nro_documentos,(SELECT COUNT(e.codigo_recepcion) FROM documentos_recepcion_cabecera e " & _
                            "WHERE e.flag_procesado='S' AND a.codigo_programacion=e.codigo_programacion AND b.idempresa=e.idempresa) AS nro_documentos_procesado,(SELECT COUNT(f.codigo_recepcion) " & _
                            "FROM documentos_recepcion_cabecera f WHERE f.flag_rechazado='S' AND a.codigo_programacion=f.codigo_programacion AND b.idempresa=f.idempresa) AS nro_documentos_rechazado," & _
                            "(SELECT SUM(CASE WHEN g.codigo_estado='05' THEN 0.0 ELSE (CASE WHEN ISNULL(h.flag_notacredito,'N')='S' THEN g.total_dolares*-1 ELSE g.total_dolares END) END) FROM documentos_recepcion_cabecera g " & _
                            "LEFT JOIN documentos h ON g.codigo_documento=h.codigo_documento WHERE a.codigo_programacion=g.codigo_programacion AND b.idempresa=g.idempresa) AS total_dolares," & _
                            "(SELECT SUM(CASE WHEN i.codigo_estado='05' THEN 0.0 ELSE (CASE WHEN ISNULL(j.flag_notacredito,'N')='S' THEN i.total_soles*-1 ELSE i.total_soles END) END) FROM documentos_recepcion_cabecera i " & _
                            "LEFT JOIN documentos j ON i.codigo_documento=j.codigo_documento WHERE a.codigo_programacion=i.codigo_programacion AND b.idempresa=i.idempresa) AS total_soles FROM documentos_recepcion_programacion a " & _
                            "LEFT JOIN proyectos b ON a.idproyecto=b.idproyecto LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado WHERE b.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' The date range applies only when both dates are set, because Nothing here is
        ' Date.MinValue. The upper bound is pushed to 23:59 of Fecha_Fin so that times later on
        ' the end day still match. For example, the 1st to the 31st covers the 1st at 00:00
        ' through the 31st at 23:59.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            CadenaSQL &= "AND a.fecha_pago BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is appended verbatim as one more AND condition. It must therefore be SQL written
        ' against the aliases a (schedule), b (proyectos) and c (m_estados).
        If Filtro <> "" Then
            CadenaSQL &= "AND " & Filtro & " "
        End If
        ' Groups rows by project with the highest numbering first. numeracion_proyecto has the
        ' form year-NNN, so descending text order sorts by year and then by number, and "2024-002"
        ' comes before "2023-999".
        CadenaSQL &= "ORDER BY a.idproyecto,ISNULL(a.numeracion_proyecto,'') DESC"

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The query yields a single result set, and its table is returned directly.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Any failure reaches the caller as a plain Exception holding only the original
            ' message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a schedule and returns its new codigo_programacion, or 0 when any step reports
    ''' failure. The code, the per-project sequence and the yearly numbering are all computed inside
    ''' the same transaction as the insert.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Recepcion_Programacion_BE, ByVal TB As DataTable) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim IdProgramacion As Integer = 0
        Dim Secuencia_Proyecto As Integer = 0
        Dim Numeracion_Proyecto As Integer = 0
        Dim CadenaSQL As String
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim Transaction As DbTransaction = Connection.BeginTransaction()
                Try

                    ' A caller-supplied audit id is reused; otherwise one is created. An id of
                    ' zero or less skips everything and falls through to rollback.
                    If (BE.IdAuditoria = 0) Then BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_PROGRAMACION", Transaction)
                    If BE.IdAuditoria > 0 Then
                        ' Audit movement type 1 records the glosa. A False result abandons the
                        ' insert.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, Transaction) = True Then
                            ' The new code is the highest existing code plus one, or 1 on an empty
                            ' table, so 41 gives 42. UPDLOCK with HOLDLOCK keeps the read range
                            ' locked until the transaction ends, so a concurrent Nuevo waits
                            ' instead of reading the same maximum.
                            CadenaSQL = "SELECT TOP 1 codigo_programacion FROM documentos_recepcion_programacion WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_programacion DESC"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            dbCommand.CommandTimeout = 100000000
                            Using Dr As DbDataReader = db.ExecuteReader(dbCommand, Transaction)
                                If Dr.HasRows Then
                                    While Dr.Read
                                        IdProgramacion = Dr!codigo_programacion + 1
                                    End While
                                Else
                                    IdProgramacion = 1
                                End If
                                Dr.Close()
                            End Using
                            dbCommand.Dispose()

                            CadenaSQL = ""
                            ' Next secuencia_proyecto is the project's highest sequence plus one,
                            ' with NULL read as 0. When IdProyecto is 0 the WHERE clause is
                            ' omitted, so the maximum is taken over every schedule. A project with
                            ' no schedules starts at 1.
                            CadenaSQL = "SELECT TOP 1 ISNULL(secuencia_proyecto,0) AS secuencia_proyecto FROM documentos_recepcion_programacion " & IIf(BE.IdProyecto = 0, "", "WHERE idproyecto='" & BE.IdProyecto & "'") & " " & "ORDER BY ISNULL(secuencia_proyecto,0) DESC"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            dbCommand.CommandTimeout = 100000000
                            Using Dr As DbDataReader = db.ExecuteReader(dbCommand, Transaction)
                                If Dr.HasRows Then
                                    While Dr.Read
                                        Secuencia_Proyecto = Dr!secuencia_proyecto + 1
                                    End While
                                Else
                                    Secuencia_Proyecto = 1
                                End If
                                Dr.Close()
                            End Using
                            dbCommand.Dispose()

                            CadenaSQL = ""
                            ' Takes the last three characters of numeracion_proyecto as an integer
                            ' and finds the highest among schedules paid in the same year as
                            ' BE.Fecha_Pago, and in the same project when IdProyecto is nonzero.
                            ' For example, "2024-007" gives 7, so the next value is 8, written as
                            ' "2024-008". An empty value yields SUBSTRING('', -2, 3) = '', which
                            ' casts to 0. A new year or project with no rows starts at 1, giving
                            ' "2025-001".
                            CadenaSQL = "SELECT TOP 1 CAST((SUBSTRING(ISNULL(numeracion_proyecto,''),LEN(ISNULL(numeracion_proyecto,''))-2,3)) AS INT) AS numeracion_proyecto FROM documentos_recepcion_programacion WHERE YEAR(fecha_pago)='" & BE.Fecha_Pago.Year & "' " & IIf(BE.IdProyecto = 0, "", "AND idproyecto='" & BE.IdProyecto & "'") & " " & "ORDER BY CAST((SUBSTRING(ISNULL(numeracion_proyecto,''),LEN(ISNULL(numeracion_proyecto,''))-2,3)) AS INT) DESC"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            dbCommand.CommandTimeout = 100000000
                            Using Dr As DbDataReader = db.ExecuteReader(dbCommand, Transaction)
                                If Dr.HasRows Then
                                    While Dr.Read
                                        Numeracion_Proyecto = Dr!numeracion_proyecto + 1
                                    End While
                                Else
                                    Numeracion_Proyecto = 1
                                End If
                                Dr.Close()
                            End Using
                            dbCommand.Dispose()

                            CadenaSQL = ""
                            ' Inserts the row with state '09', both flags 'N', a NULL project when
                            ' IdProyecto is 0, and numbering built as year-NNN. Only the glosa is
                            ' passed as a parameter, and Nothing becomes an empty string.
                            CadenaSQL = "INSERT INTO documentos_recepcion_programacion (codigo_programacion,fecha_pago,idproyecto,codigo_estado,flag_aprobado,flag_enviado,idauditoria,secuencia_proyecto,numeracion_proyecto,glosa) VALUES ('" & IdProgramacion & "','" & MiFecha(BE.Fecha_Pago.Date) & "'," & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & "'09','N','N'," & "'" & BE.IdAuditoria & "','" & Secuencia_Proyecto & "'," & "'" & BE.Fecha_Pago.Year & "-" & Numeracion_Proyecto.ToString("000") & "'," & "@glosa) "
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            db.AddInParameter(dbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' Exactly one inserted row is required. Programa then receives the new
                            ' code, the payment date and the same year-NNN text to attach the
                            ' headers listed in TB. The commit happens only when both steps
                            ' succeed.
                            If db.ExecuteNonQuery(dbCommand, Transaction) = 1 Then
                                If Documento_Recepcion_DAO.Programa(IdProgramacion, BE.Fecha_Pago, BE.Fecha_Pago.Year & "-" & Numeracion_Proyecto.ToString("000"), TB, Transaction) = True Then
                                    Transaction.Commit()
                                    Return IdProgramacion
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever an audit step, the insert or Programa reports failure, so
                    ' nothing from this call persists.
                    Transaction.Rollback()
                    Return 0
                Catch ex As Exception
                    ' The rollback runs before the rethrow. The outer handler wraps the exception
                    ' a second time, so the caller still sees only the message.
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one schedule by code, mapping database nulls to 0, Nothing, "" or "N". When no row
    ''' matches, the returned object has Codigo_Programacion 0, which is how absence shows.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Programacion As Integer) As Documento_Recepcion_Programacion_BE
        Dim CadenaSQL As String = "SELECT codigo_programacion,fecha_pago,idproyecto,codigo_estado,flag_aprobado,flag_enviado," &
                                  "fecha_entrega,idauditoria,numeracion_proyecto,glosa FROM documentos_recepcion_programacion " &
                                  "WHERE codigo_programacion='" & Codigo_Programacion & "'"
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Dim BE As New Documento_Recepcion_Programacion_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using Dr As DbDataReader = db.ExecuteReader(dbCommand)
                If Dr.HasRows = True Then
                    While Dr.Read
                        BE.Codigo_Programacion = IIf(IsDBNull(Dr("codigo_programacion")), 0, Dr("codigo_programacion"))
                        BE.Fecha_Pago = IIf(IsDBNull(Dr("fecha_pago")), Nothing, Dr("fecha_pago"))
                        BE.IdProyecto = IIf(IsDBNull(Dr("idproyecto")), 0, Dr("idproyecto"))
                        BE.Codigo_Estado = IIf(IsDBNull(Dr("codigo_estado")), "", Dr("codigo_estado"))
                        BE.Flag_Aprobado = IIf(IsDBNull(Dr("flag_aprobado")), "N", Dr("flag_aprobado"))
                        BE.Flag_Enviado = IIf(IsDBNull(Dr("flag_enviado")), "N", Dr("flag_enviado"))
                        BE.Fecha_Entrega = IIf(IsDBNull(Dr("fecha_entrega")), Nothing, Dr("fecha_entrega"))
                        BE.IdAuditoria = IIf(IsDBNull(Dr("idauditoria")), 0, Dr("idauditoria"))
                        BE.Numeracion_Proyecto = IIf(IsDBNull(Dr("numeracion_proyecto")), "", Dr("numeracion_proyecto"))
                        BE.Glosa = IIf(IsDBNull(Dr("glosa")), "", Dr("glosa"))
                    End While
                    Return BE
                End If
            End Using
            ' Reached only when the reader had no rows.
            BE.Codigo_Programacion = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest fecha_pago across all schedules regardless of company. It returns Nothing
    ''' (Date.MinValue) when the table is empty or that value is null.
    ''' </summary>
    Public Shared Function Obtener_Fecha() As Date
        Dim CadenaSQL As String = "SELECT TOP 1 fecha_pago FROM documentos_recepcion_programacion ORDER BY fecha_pago DESC"
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Using Dr As DbDataReader = db.ExecuteReader(dbCommand)
                If Dr.HasRows = True Then
                    While Dr.Read
                        ' Returns from inside the loop, so only the first row of the TOP 1 result
                        ' is read.
                        Return IIf(IsDBNull(Dr("fecha_pago")), Nothing, Dr("fecha_pago"))
                    End While
                End If
            End Using
            Return Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the payment date and glosa of an existing schedule and then rebuilds its header
    ''' links from TB. It returns False after rollback when any step fails.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Documento_Recepcion_Programacion_BE, ByVal TB As DataTable) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String
        Dim dbCommand As DbCommand
        Dim DT As New DataTable
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim Transaction As DbTransaction = Connection.BeginTransaction()
                Try

                    ' Uses the same audit handling as Nuevo, but with movement type 2.
                    If (BE.IdAuditoria = 0) Then BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_PROGRAMACION", Transaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, Transaction) = True Then
                            ' Captures the headers attached to this schedule before anything
                            ' changes. That old set goes to Quita_Programa and the new set in TB
                            ' goes to Programa.
                            DT = Documento_Recepcion_DAO.Listar_Todos_Cabecera(Nothing, Nothing, "a.codigo_programacion='" & BE.Codigo_Programacion & "'")
                            ' Project, sequence and numbering are left unchanged. Programa is
                            ' given BE.Numeracion_Proyecto as stored, so the caller must have
                            ' filled it, for example from Obtener. A date moved into another year
                            ' keeps its old year-NNN text.
                            CadenaSQL = "UPDATE documentos_recepcion_programacion SET idauditoria='" & BE.IdAuditoria & "',fecha_pago='" & MiFecha(BE.Fecha_Pago.Date) & "',glosa=@glosa WHERE codigo_programacion='" & BE.Codigo_Programacion & "'"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            db.AddInParameter(dbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' A code that matches no row updates 0 rows and leads to rollback.
                            ' Detaching must succeed before the new links are applied, and the
                            ' commit requires both.
                            If db.ExecuteNonQuery(dbCommand, Transaction) = 1 Then
                                If Documento_Recepcion_DAO.Quita_Programa(DT, Transaction) = True Then
                                    If Documento_Recepcion_DAO.Programa(BE.Codigo_Programacion, BE.Fecha_Pago, BE.Numeracion_Proyecto, TB, Transaction) = True Then
                                        Transaction.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a schedule approved by setting state '25', flag_aprobado 'S', the observations, and
    ''' usuario_aprobado from AppSettings("usuario_id"). The observations are also the text of audit
    ''' movement 7.
    ''' </summary>
    Public Shared Function Aprueba(ByVal Codigo_Programacion As Integer, ByVal IdAuditoria As Integer, ByVal Obs_Aprobado As String) As Boolean
        Dim CadenaSQL As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim Transaction As DbTransaction = Connection.BeginTransaction()
                Try

                    If (IdAuditoria = 0) Then IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_PROGRAMACION", Transaction)
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, Obs_Aprobado, Transaction) = True Then
                            CadenaSQL = "UPDATE documentos_recepcion_programacion SET idauditoria='" & IdAuditoria & "',codigo_estado='25',flag_aprobado='S',obs_aprobado=@obs_aprobado,usuario_aprobado='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "' WHERE codigo_programacion='" & Codigo_Programacion & "'"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            ' The observations travel as a parameter, and Nothing becomes an empty
                            ' string.
                            db.AddInParameter(dbCommand, "@obs_aprobado", DbType.String, If(Obs_Aprobado, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' Commits only when exactly one schedule row was updated; otherwise
                            ' the audit records are rolled back too.
                            If db.ExecuteNonQuery(dbCommand, Transaction) = 1 Then
                                Transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a schedule as sent by setting state '24', flag_enviado 'S' and fecha_entrega to the
    ''' local time of this call. Audit movement 8 is logged with fixed text.
    ''' </summary>
    Public Shared Function Envia(ByVal Codigo_Programacion As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String = ""
        Dim dbCommand As DbCommand
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim Transaction As DbTransaction = Connection.BeginTransaction()
                Try

                    If (IdAuditoria = 0) Then IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_PROGRAMACION", Transaction)
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 8, "ENVIACION DE LA PROGRAMACION DE DOCUMENTOS", Transaction) = True Then
                            CadenaSQL = "UPDATE documentos_recepcion_programacion SET idauditoria='" & IdAuditoria & "',codigo_estado='24',flag_enviado='S',fecha_entrega='" & MiFecha(Now) & "' WHERE codigo_programacion='" & Codigo_Programacion & "'"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            dbCommand.CommandTimeout = 100000000
                            ' An unknown code updates no row, so the audit movement is rolled back
                            ' and False is returned.
                            If db.ExecuteNonQuery(dbCommand, Transaction) = 1 Then
                                Transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cancels a schedule by setting state '05' and detaching its headers. The row itself stays, so
    ''' its code and year-NNN number still count when Nuevo computes the next values; after a
    ''' cancelled "2024-005", the next number is still "2024-006".
    ''' </summary>
    Public Shared Function Anula(ByVal Codigo_Programacion As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String
        Dim dbCommand As DbCommand
        Dim DT As New DataTable
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim Transaction As DbTransaction = Connection.BeginTransaction()
                Try

                    If (IdAuditoria = 0) Then IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_RECEPCION_PROGRAMACION", Transaction)
                    If IdAuditoria > 0 Then
                        ' Audit movement 5 is logged with fixed text before any data changes.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE LA PROGRAMACION DE DOCUMENTOS", Transaction) = True Then
                            ' The attached headers are read before the state update so that
                            ' Quita_Programa receives the full set.
                            DT = Documento_Recepcion_DAO.Listar_Todos_Cabecera(Nothing, Nothing, "a.codigo_programacion='" & Codigo_Programacion & "'")
                            CadenaSQL = "UPDATE documentos_recepcion_programacion SET idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE codigo_programacion='" & Codigo_Programacion & "'"
                            dbCommand = db.GetSqlStringCommand(CadenaSQL)
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, Transaction) = 1 Then
                                ' Commits only when the schedule row was updated and every
                                ' captured header was detached.
                                If Documento_Recepcion_DAO.Quita_Programa(DT, Transaction) = True Then
                                    Transaction.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
