' Reads and writes course openings (the matricula_curso table) and their monthly price tiers
' (matricula_curso_precio), always limited to the company code read from the codigo_empresa app
' setting. The read methods run one query each and return a DataTable, a count or a filled
' Matricula_Curso_BE. Nuevo and Actualiza share one pattern on a single connection and
' transaction. They first ensure an audit record through Auditoria_DAO and log a movement, then
' write the header row. Then they send every price-tier statement as one batch with positional @pN
' parameters, and commit only when the affected-row counts match what was sent. Elimina removes
' prices and header in one transactional batch, and Agregar_Parametro builds every bound
' parameter.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Public Class Matricula_Curso_DAO
    ''' <summary>
    ''' Returns every opening of the company with its descriptive names. The LEFT JOINs keep an
    ''' opening even when a program, course, site or location lookup is missing, with those columns
    ''' NULL. With SQL Server's default NULL concatenation, one missing part makes the combined
    ''' matricula text NULL. ISNULL reports an unset audit id as 0 and an unset state as '01'.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        Dim Query As String = "SELECT a.codigo_matricula,b.programa,c.curso,d.sede,e.ubicacion," & _
                              "(b.programa + ' ' + c.curso + ' ' + d.sede + ' ' + e.ubicacion) AS matricula," & _
                              "ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.codigo_estado,'01') AS codigo_estado " & _
                              "FROM matricula_curso a " & _
                              "LEFT JOIN m_programas b ON a.codigo_programa=b.codigo_programa " & _
                              "LEFT JOIN m_programas_cursos c ON a.codigo_programa=c.codigo_programa AND a.codigo_curso=c.codigo_curso " & _
                              "LEFT JOIN m_sedes d ON a.codigo_sede=d.codigo_sede " & _
                              "LEFT JOIN m_sede_ubicacion e ON a.codigo_sede=e.codigo_sede AND a.codigo_ubicacion=e.codigo_ubicacion " & _
                              "WHERE a.codigo_empresa=@codigo_empresa "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Query)
        ' The company code is bound as a parameter, and if the setting is absent Agregar_Parametro
        ' sends an empty string, so no row matches.
        Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Try
            dbCommand.CommandTimeout = 100000000
            ' The query yields a single result set, so the first table of the DataSet holds all
            ' rows.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the price tiers of one opening: how many classes per month and the total amount for
    ''' that tier. An opening without tiers gives an empty table, not an error.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Matricula As Integer) As DataTable
        Dim Query As String = "SELECT clases_mes,importe_total " & _
                              "FROM matricula_curso_precio " & _
                              "WHERE codigo_matricula='" & Codigo_Matricula & "' " & _
                              "AND codigo_empresa=@codigo_empresa"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Query)
        Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts the company's openings, narrowed by course and/or location only when the value is
    ''' above zero. For example, Contar_Registro(0, 5) counts openings of any course at location 5,
    ''' and (0, 0) counts all of them.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Curso As Integer, ByVal Codigo_Ubicacion As Integer) As Integer
        Dim Query As String = "SELECT COUNT(codigo_matricula) " & _
                              "FROM matricula_curso " & _
                              "WHERE codigo_empresa=@codigo_empresa "

        If Codigo_Curso > 0 Then
            Query = Query & "AND codigo_curso='" & Codigo_Curso & "' "
        End If

        If Codigo_Ubicacion > 0 Then
            Query = Query & "AND codigo_ubicacion='" & Codigo_Ubicacion & "' "
        End If

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Query)
        Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Try
            dbCommand.CommandTimeout = 100000000
            ' COUNT always returns one non-NULL row, so CInt receives a number even when nothing
            ' matches.
            Return CInt(db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates an opening and its price tiers in one transaction, and returns True only when
    ''' everything committed. The new codigo_matricula is computed here rather than passed in. TBDet
    ''' rows must contain clases_mes and importe_total columns, and TBDet may be Nothing.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Matricula_Curso_BE, ByVal TBDet As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim dbCommandDet As DbCommand
        Dim codigo As Integer
        Dim Contador_P As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim DbTransaction As DbTransaction = cn.BeginTransaction
                Try
                    ' An audit id of 0 means none exists yet, so one is created inside the same
                    ' transaction. The id is stored back into BE so the header insert below
                    ' records it.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("MATRICULA_CURSO", DbTransaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is logged with the opening text. If logging fails,
                        ' control falls through to the rollback and the method returns False.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "APERTURA DE CURSO", DbTransaction) Then
                            ' UPDLOCK with HOLDLOCK keeps the read range locked until commit or
                            ' rollback, so two concurrent Nuevo calls for the same company wait on
                            ' each other instead of reading the same highest code.
                            Dim query As String = "SELECT TOP 1 codigo_matricula " & _
                                                  "FROM matricula_curso WITH (UPDLOCK, HOLDLOCK) " & _
                                                  "WHERE codigo_empresa=@codigo_empresa " & _
                                                  "ORDER BY codigo_matricula DESC"
                            dbCommand = db.GetSqlStringCommand(query)
                            Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                            dbCommand.CommandTimeout = 100000000
                            Using dr As DbDataReader = db.ExecuteReader(dbCommand, DbTransaction)
                                ' The next code is the highest existing one plus one. For example,
                                ' a highest code of 41 gives 42, and a company with no openings
                                ' starts at 1.
                                If dr.HasRows Then
                                    While dr.Read
                                        codigo = dr("codigo_matricula") + 1
                                    End While
                                Else
                                    codigo = 1
                                End If
                                ' The reader must be closed before another command runs on this
                                ' connection inside the transaction.
                                dr.Close()
                            End Using
                            query = ""
                            dbCommand.Dispose()

                            ' A code of 0 in BE is written as SQL NULL, which Obtener maps back to
                            ' 0. Flag_Recuperable is concatenated as the text True or False, which
                            ' SQL Server converts when the column is bit.
                            query = "INSERT INTO matricula_curso (codigo_empresa,codigo_matricula," & _
                                    "codigo_programa,codigo_curso,codigo_admision,codigo_sede,codigo_ubicacion," & _
                                    "flag_recuperable,min_alumnos,max_alumnos,idauditoria,codigo_estado) " & _
                                    "VALUES (@codigo_empresa," & _
                                    "'" & codigo & "'," & _
                                    "" & IIf(BE.Codigo_Programa = 0, "NULL", "'" & BE.Codigo_Programa & "'") & "," & _
                                    "" & IIf(BE.Codigo_Curso = 0, "NULL", "'" & BE.Codigo_Curso & "'") & "," & _
                                    "" & IIf(BE.Codigo_Admision = 0, "NULL", "'" & BE.Codigo_Admision & "'") & "," & _
                                    "" & IIf(BE.Codigo_Sede = 0, "NULL", "'" & BE.Codigo_Sede & "'") & "," & _
                                    "" & IIf(BE.Codigo_Ubicacion = 0, "NULL", "'" & BE.Codigo_Ubicacion & "'") & "," & _
                                    "'" & BE.Flag_Recuperable & "'," & _
                                    "'" & BE.Min_Alumnos & "','" & BE.Max_Alumnos & "'," & _
                                    "'" & BE.IdAuditoria & "',@codigo_estado)"
                            dbCommand = db.GetSqlStringCommand(query)
                            Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                            Agregar_Parametro(dbCommand, "@codigo_estado", BE.Codigo_Estado)
                            dbCommand.CommandTimeout = 100000000
                            ' Exactly one header row must be inserted; any other count leads to
                            ' rollback.
                            If db.ExecuteNonQuery(dbCommand, DbTransaction) = 1 Then
                                Dim Query_Detalle As String = ""
                                Dim Valores As New List(Of Object)
                                If Not IsNothing(TBDet) Then
                                    For Each dr As DataRow In TBDet.Rows
                                        Contador_P += 1
                                        ' All tier inserts go into one batch string, each taking
                                        ' the next two parameter slots. For example, two tier rows
                                        ' produce @p0,@p1 and @p2,@p3, with Valores holding the
                                        ' four values in that order.
                                        Query_Detalle = Query_Detalle & "INSERT INTO matricula_curso_precio (" & _
                                                   "codigo_empresa," & _
                                                   "codigo_matricula," & _
                                                   "clases_mes,importe_total)" & _
                                                   "VALUES (@codigo_empresa," & _
                                                   "'" & codigo & "'," & _
                                                   "@p" & Valores.Count & ",@p" & (Valores.Count + 1) & "); "
                                        Valores.Add(dr("clases_mes"))
                                        Valores.Add(dr("importe_total"))
                                    Next
                                End If

                                ' With no tiers, the header alone is committed.
                                If Query_Detalle = "" Then
                                    DbTransaction.Commit()
                                    Return True
                                End If

                                dbCommandDet = db.GetSqlStringCommand(Query_Detalle)
                                Agregar_Parametro(dbCommandDet, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                                ' Parameter names follow Valores positions, so the list order must
                                ' match the @pN numbering built above.
                                For i As Integer = 0 To Valores.Count - 1
                                    Agregar_Parametro(dbCommandDet, "@p" & i, Valores(i))
                                Next
                                dbCommandDet.CommandTimeout = 100000000
                                ' For a batch, ExecuteNonQuery returns the rows affected across
                                ' all its statements, so every tier insert must have succeeded.
                                ' For example, 3 tier rows must give 3.
                                If db.ExecuteNonQuery(dbCommandDet, DbTransaction) = Contador_P Then
                                    DbTransaction.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Reached when audit creation returned 0, the movement failed, or a row count
                    ' did not match. The whole transaction, including the audit rows, is undone.
                    DbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' The transaction is rolled back before the error is rethrown, so nothing
                    ' partial is committed.
                    DbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one opening of the current company into a new Matricula_Curso_BE. NULL columns get
    ''' defaults: 0 for codes and audit id, False for the flag, 1 for the minimum and maximum
    ''' students, and '01' for the state.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Matricula As Integer) As Matricula_Curso_BE
        Dim Query As String = "SELECT codigo_matricula,codigo_programa,codigo_curso,codigo_admision,codigo_sede," & _
                              "codigo_ubicacion,flag_recuperable,min_alumnos,max_alumnos," & _
                              "idauditoria,codigo_estado " & _
                              "FROM matricula_curso " & _
                              "WHERE codigo_matricula='" & Codigo_Matricula & "' " & _
                              "AND codigo_empresa=@codigo_empresa"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Query)
        Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Dim BE As New Matricula_Curso_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Matricula = IIf(IsDBNull(dr("codigo_matricula")), 0, dr("codigo_matricula"))
                        BE.Codigo_Programa = IIf(IsDBNull(dr("codigo_programa")), 0, dr("codigo_programa"))
                        BE.Codigo_Curso = IIf(IsDBNull(dr("codigo_curso")), 0, dr("codigo_curso"))
                        BE.Codigo_Admision = IIf(IsDBNull(dr("codigo_admision")), 0, dr("codigo_admision"))
                        BE.Codigo_Sede = IIf(IsDBNull(dr("codigo_sede")), 0, dr("codigo_sede"))
                        BE.Codigo_Ubicacion = IIf(IsDBNull(dr("codigo_ubicacion")), 0, dr("codigo_ubicacion"))
                        BE.Flag_Recuperable = IIf(IsDBNull(dr("flag_recuperable")), False, dr("flag_recuperable"))
                        BE.Min_Alumnos = IIf(IsDBNull(dr("min_alumnos")), 1, dr("min_alumnos"))
                        BE.Max_Alumnos = IIf(IsDBNull(dr("max_alumnos")), 1, dr("max_alumnos"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    End While
                    ' codigo_matricula and codigo_empresa select at most one row, so the loop
                    ' fills BE once before returning it.
                    Return BE
                End If
            End Using
            ' When no row is found, Codigo_Programa is set to 0 so callers receive an entity with
            ' no program.
            BE.Codigo_Programa = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates an opening's header and applies only the changed price tiers in one transaction.
    ''' TBDet is expected to carry DataRow states from the caller's edits, and the DataTable is not
    ''' accepted or modified here.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Matricula_Curso_BE, ByVal TBDet As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim dbCommandDet As DbCommand
        Dim Cont_Detalle As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim DbTransaction As DbTransaction = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("MATRICULA_CURSO", DbTransaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 records the change on the same audit id that the header
                        ' keeps.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "APERTURA DE CURSO", DbTransaction) Then
                            ' This uses the same 0-to-NULL rule as Nuevo. The audit id is
                            ' rewritten too, because one may have just been created above.
                            Dim Query As String = "UPDATE matricula_curso SET " & _
                                                  "codigo_programa=" & IIf(BE.Codigo_Programa = 0, "NULL", "'" & BE.Codigo_Programa & "'") & "," & _
                                                  "codigo_curso=" & IIf(BE.Codigo_Curso = 0, "NULL", "'" & BE.Codigo_Curso & "'") & "," & _
                                                  "codigo_admision=" & IIf(BE.Codigo_Admision = 0, "NULL", "'" & BE.Codigo_Admision & "'") & "," & _
                                                  "codigo_sede=" & IIf(BE.Codigo_Sede = 0, "NULL", "'" & BE.Codigo_Sede & "'") & "," & _
                                                  "codigo_ubicacion=" & IIf(BE.Codigo_Ubicacion = 0, "NULL", "'" & BE.Codigo_Ubicacion & "'") & "," & _
                                                  "flag_recuperable='" & BE.Flag_Recuperable & "'," & _
                                                  "min_alumnos='" & BE.Min_Alumnos & "'," & _
                                                  "max_alumnos='" & BE.Max_Alumnos & "'," & _
                                                  "codigo_estado=@codigo_estado," & _
                                                  "idauditoria='" & BE.IdAuditoria & "' " & _
                                                  "WHERE codigo_matricula='" & BE.Codigo_Matricula & "' AND " & _
                                                  "codigo_empresa=@codigo_empresa"
                            dbCommand = db.GetSqlStringCommand(Query)
                            Agregar_Parametro(dbCommand, "@codigo_estado", BE.Codigo_Estado)
                            Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                            dbCommand.CommandTimeout = 100000000
                            ' Exactly one header row must match the code and company; otherwise no
                            ' tier change is sent and the transaction is rolled back.
                            If db.ExecuteNonQuery(dbCommand, DbTransaction) = 1 Then
                                Dim Query_det As String = ""
                                Dim Valores As New List(Of Object)
                                If Not IsNothing(TBDet) Then
                                    For Each dr As DataRow In TBDet.Rows
                                        ' Cont_Detalle counts the rows of TBDet that are added,
                                        ' modified or deleted.
                                        If dr.RowState <> DataRowState.Unchanged Then Cont_Detalle += 1
                                        Select Case dr.RowState
                                            ' New tiers are inserted under the existing opening
                                            ' code, using the same two-slot parameter numbering as
                                            ' in Nuevo.
                                            Case DataRowState.Added
                                                Query_det = Query_det & "INSERT INTO matricula_curso_precio (" & _
                                                          "codigo_empresa," & _
                                                          "codigo_matricula," & _
                                                          "clases_mes,importe_total)" & _
                                                          "VALUES (@codigo_empresa," & _
                                                          "'" & BE.Codigo_Matricula & "'," & _
                                                          "@p" & Valores.Count & ",@p" & (Valores.Count + 1) & "); "
                                                Valores.Add(dr("clases_mes"))
                                                Valores.Add(dr("importe_total"))
                                            Case DataRowState.Deleted
                                                ' A Deleted row's current fields cannot be read, so
                                                ' clases_mes is taken from the original version and
                                                ' the row stays Deleted in the caller's table.
                                                ' A tier is identified by clases_mes within the
                                                ' opening and company, so clases_mes acts as the key
                                                ' of a price row.
                                                Query_det = Query_det & "DELETE FROM matricula_curso_precio " & _
                                                            "WHERE clases_mes=@p" & Valores.Count & " AND " & _
                                                            "codigo_matricula='" & BE.Codigo_Matricula & "' AND " & _
                                                            "codigo_empresa=@codigo_empresa; "
                                                Valores.Add(dr("clases_mes", DataRowVersion.Original))

                                            ' Only the amount changes, and the tier is found by
                                            ' its current clases_mes. For example, changing the
                                            ' 8-class tier to 300 binds @pN=300 and @pN+1=8.
                                            Case DataRowState.Modified
                                                Query_det = Query_det & "UPDATE matricula_curso_precio SET " & _
                                                            "importe_total=@p" & Valores.Count & " " & _
                                                            "WHERE clases_mes=@p" & (Valores.Count + 1) & " AND " & _
                                                            "codigo_matricula='" & BE.Codigo_Matricula & "' AND " & _
                                                            "codigo_empresa=@codigo_empresa; "
                                                Valores.Add(dr("importe_total"))
                                                Valores.Add(dr("clases_mes"))
                                        End Select

                                    Next
                                End If
                                ' When every row is Unchanged or TBDet is Nothing, only the header
                                ' update is committed.
                                If Query_det = "" Then
                                    DbTransaction.Commit()
                                    Return True
                                Else
                                    dbCommandDet = db.GetSqlStringCommand(Query_det)
                                    Agregar_Parametro(dbCommandDet, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                                    For i As Integer = 0 To Valores.Count - 1
                                        Agregar_Parametro(dbCommandDet, "@p" & i, Valores(i))
                                    Next
                                    dbCommandDet.CommandTimeout = 100000000
                                    ' The batch total must equal the number of changed rows. For
                                    ' example, one added, one modified and one deleted tier must
                                    ' affect 3 rows; otherwise the header update is rolled back as
                                    ' well.
                                    If db.ExecuteNonQuery(dbCommandDet, DbTransaction) = Cont_Detalle Then
                                        DbTransaction.Commit()
                                        Return True
                                    End If
                                End If

                            End If
                        End If
                    End If
                    DbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    DbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an opening and all its price tiers in one transaction, and returns False when
    ''' nothing was removed.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Matricula As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim DbTransaction As DbTransaction = cn.BeginTransaction
                Try
                    ' Tiers are deleted before the header in the same batch, so no price rows
                    ' remain for a removed opening.
                    Dim Query As String = "DELETE FROM matricula_curso_precio " & _
                                          "WHERE codigo_matricula='" & Codigo_Matricula & "' " & _
                                          "AND codigo_empresa=@codigo_empresa; " & _
                                          "DELETE FROM matricula_curso " & _
                                          "WHERE codigo_matricula='" & Codigo_Matricula & "' " & _
                                          "AND codigo_empresa=@codigo_empresa; "
                    dbCommand = db.GetSqlStringCommand(Query)
                    Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                    dbCommand.CommandTimeout = 100000000
                    ' The count covers both deletes. An opening without tiers gives 1, and an
                    ' unknown code gives 0, which rolls back and returns False.
                    If db.ExecuteNonQuery(dbCommand, DbTransaction) >= 1 Then
                        DbTransaction.Commit()
                        Return True
                    End If
                    DbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    DbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same list as Listar_Todos_Cabecera, but only for openings whose state is '01' or
    ''' unset. With no declared return type, the DataTable is returned typed as Object.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim Query As String = "SELECT a.codigo_matricula,b.programa,c.curso,d.sede,e.ubicacion," & _
                       "(b.programa + ' ' + c.curso + ' ' + d.sede + ' ' + e.ubicacion) AS matricula," & _
                       "ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.codigo_estado,'01') AS codigo_estado " & _
                       "FROM matricula_curso a " & _
                       "LEFT JOIN m_programas b ON a.codigo_programa=b.codigo_programa " & _
                       "LEFT JOIN m_programas_cursos c ON a.codigo_programa=c.codigo_programa AND a.codigo_curso=c.codigo_curso " & _
                       "LEFT JOIN m_sedes d ON a.codigo_sede=d.codigo_sede " & _
                       "LEFT JOIN m_sede_ubicacion e ON a.codigo_sede=e.codigo_sede AND a.codigo_ubicacion=e.codigo_ubicacion " & _
                       "WHERE a.codigo_empresa=@codigo_empresa AND ISNULL(a.codigo_estado,'01')='01'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Query)
        Agregar_Parametro(dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a provider-neutral parameter whose database type is inferred from the value. Nothing
    ''' becomes an empty string, while DBNull.Value coming from a DataRow is not Nothing and is
    ''' passed through as SQL NULL.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(ByVal Comando As DbCommand, ByVal Nombre As String, ByVal Valor As Object)
        Dim Parametro As DbParameter = Comando.CreateParameter()
        Parametro.ParameterName = Nombre
        Parametro.Value = If(Valor, "")
        Comando.Parameters.Add(Parametro)
    End Sub

End Class
