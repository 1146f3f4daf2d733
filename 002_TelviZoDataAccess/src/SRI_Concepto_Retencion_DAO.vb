' Reads and writes rows of the sri_t3_concepto_retencion table through Enterprise Library's
' SqlDatabase, and each method opens its own database from General.Conexion(). The read methods
' return a DataTable, a count or one populated entity. Nuevo and Actualiza run a single
' transaction on one connection. Inside it they first make sure the entity has an audit id, then
' record an audit movement through Auditoria_DAO, then write the row. The transaction commits only
' when the audit steps succeed and the write touches exactly one row.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports SPM
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Public Class SRI_Concepto_Retencion_DAO

    ''' <summary>
    ''' Returns every row of the table with no filter, taken from the first table of the DataSet the
    ''' query fills.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim strsql As String
        ' ISNULL maps a missing idauditoria to 0, which matches the 0-means-no-audit convention
        ' the write methods test.
        strsql = "SELECT " & _
                    " codigo_concepto_retencion,concepto_retencion," & _
                    "porcentaje,ISNULL(idauditoria,0) AS idauditoria,codigo_estado " & _
                    "FROM sri_t3_concepto_retencion"
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Wraps only the message in a new plain Exception, so callers receive neither the
            ' original exception type nor its stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows whose code equals the argument, so callers can check whether a code already
    ''' exists before inserting it.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Concepto_Retencion As String) As Integer
        Dim strsql As String
        strsql = "SELECT COUNT(codigo_concepto_retencion) FROM sri_t3_concepto_retencion WHERE codigo_concepto_retencion=@codigo_concepto_retencion "
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(strsql)
        ' A Nothing argument is sent as "", and that matches only rows whose code is an empty
        ' string.
        db.AddInParameter(cmd, "@codigo_concepto_retencion", DbType.String, If(Codigo_Concepto_Retencion, ""))
        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object, and it is converted implicitly to the Integer
            ' return type.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the entity and returns True only when the insert commits. It returns False on any
    ''' failed step, and it throws when the database raises an error.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As SRI_Concepto_Retencion_BE) As Boolean
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                ' The audit calls and the INSERT share this transaction, so one rollback undoes
                ' all of them together.
                Dim Transaccion As DbTransaction = Conn.BeginTransaction()
                ' Notes whether this call will create the audit id, so that a rollback can put the
                ' entity back to 0 and a retry creates a fresh audit record.
                Dim NuevaAuditoria As Boolean = (BE.IdAuditoria = 0)
                Try
                    Dim resultado As String = ""
                    Dim cmd As DbCommand
                    ' Auditoria_DAO.Nuevo is treated as returning a new positive id. A result of 0
                    ' or less skips the insert and leads to the rollback below.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_T3_CONCEPTO_RETENCION", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        ' Records movement type 1 for this insert and passes the concept text as
                        ' its description.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Concepto_Retencion, Transaccion) Then
                            resultado = "INSERT INTO sri_t3_concepto_retencion " & _
                                            "(codigo_concepto_retencion,concepto_retencion,porcentaje,codigo_estado,idauditoria) " & _
                                            "VALUES (@codigo_concepto_retencion,@concepto_retencion,@porcentaje,@codigo_estado,@idauditoria)"
                            cmd = db.GetSqlStringCommand(resultado)
                            db.AddInParameter(cmd, "@codigo_concepto_retencion", DbType.String, If(BE.Codigo_Concepto_Retencion, ""))
                            db.AddInParameter(cmd, "@concepto_retencion", DbType.String, If(BE.Concepto_Retencion, ""))
                            db.AddInParameter(cmd, "@porcentaje", DbType.Decimal, BE.Porcentaje)
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            ' Commits only when exactly one row was inserted. Any other count
                            ' falls through to the rollback.
                            If db.ExecuteNonQuery(cmd, Transaccion) = 1 Then
                                Transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, when the movement fails, or when
                    ' the insert count is not 1.
                    Transaccion.Rollback()
                    If NuevaAuditoria Then BE.IdAuditoria = 0
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    If NuevaAuditoria Then BE.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one entity by code. A missing row is signalled by an empty code on the returned
    ''' entity, never by Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Concepto_Retencion As String) As SRI_Concepto_Retencion_BE
        Dim strsql As String
        strsql = "SELECT codigo_concepto_retencion,concepto_retencion,porcentaje,idauditoria,codigo_estado FROM sri_t3_concepto_retencion WHERE codigo_concepto_retencion=@codigo_concepto_retencion "
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(strsql)
        db.AddInParameter(cmd, "@codigo_concepto_retencion", DbType.String, If(Codigo_Concepto_Retencion, ""))
        Dim BE As New SRI_Concepto_Retencion_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                ' If several rows matched, each pass of the loop overwrites the fields, so the
                ' values of the last row read are kept.
                If dr.HasRows Then
                    Do While dr.Read
                        BE.Codigo_Concepto_Retencion = IIf(IsDBNull(dr("codigo_concepto_retencion")) = True, "", dr("codigo_concepto_retencion"))
                        BE.Concepto_Retencion = IIf(IsDBNull(dr("concepto_retencion")) = True, "", dr("concepto_retencion"))
                        ' DBNull columns get defaults: "" for text, 0.0 for porcentaje, 0 for
                        ' idauditoria and "01" for codigo_estado.
                        BE.Porcentaje = IIf(IsDBNull(dr("porcentaje")) = True, 0.0, dr("porcentaje"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                    Loop
                    Return (BE)
                End If
            End Using
            ' No row was found, so the fresh entity is returned with an empty code for callers to
            ' test.
            BE.Codigo_Concepto_Retencion = ""
            Return (BE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the row matching the entity's code, using the same audit-then-write transaction as
    ''' Nuevo, and returns False when no single row was changed.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As SRI_Concepto_Retencion_BE) As Boolean
        Dim strsql As String
        strsql = ""
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                Dim Transaccion As DbTransaction = Conn.BeginTransaction()
                Dim NuevaAuditoria As Boolean = (BE.IdAuditoria = 0)
                Try
                    Dim cmd As DbCommand
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_T3_CONCEPTO_RETENCION", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        ' Records movement type 2 for this update and passes the code, not the
                        ' concept text, as its description.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Codigo_Concepto_Retencion, Transaccion) Then
                            strsql = "UPDATE sri_t3_concepto_retencion SET " & _
                                    "concepto_retencion=@concepto_retencion," & _
                                    "porcentaje=@porcentaje," & _
                                    "idauditoria=@idauditoria," & _
                                    "codigo_estado=@codigo_estado " & _
                                    "WHERE codigo_concepto_retencion=@codigo_concepto_retencion"
                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@concepto_retencion", DbType.String, If(BE.Concepto_Retencion, ""))
                            db.AddInParameter(cmd, "@porcentaje", DbType.Decimal, BE.Porcentaje)
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@codigo_concepto_retencion", DbType.String, If(BE.Codigo_Concepto_Retencion, ""))
                            cmd.CommandTimeout = 100000000
                            ' A code with no matching row updates 0 rows. That rolls back the
                            ' audit entries just written and returns False.
                            If db.ExecuteNonQuery(cmd, Transaccion) = 1 Then
                                Transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    If NuevaAuditoria Then BE.IdAuditoria = 0
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    If NuevaAuditoria Then BE.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
