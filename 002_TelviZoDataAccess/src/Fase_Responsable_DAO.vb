' Reads and writes the FASE_RESPONSABLE table through Enterprise Library's SqlDatabase, always
' connecting with General.Conexion. The list and lookup methods run a single query with no
' transaction. Nuevo and Actualiza share one connection and transaction with Auditoria_DAO: they
' create an audit header when the entity has none, record an audit movement, then write the row.
' They commit only when exactly one row is affected and roll back otherwise. Every method rethrows
' failures as a plain Exception carrying only the message.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports SPM
Imports Utilitarios
Imports TelviZo.BusinessEntities

Public Class Fase_Responsable_DAO

    ''' <summary>
    ''' Returns every row, inactive ones included, sorted by responsable, as the first table of the
    ''' resulting DataSet.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim strQuery As String = "SELECT " & _
            " idresponsable,responsable,codigo_estado,idauditoria" & _
            " from FASE_RESPONSABLE ORDER BY responsable"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbcom.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcom).Tables(0)
        Catch ex As Exception
            ' A new Exception keeps only the message, so callers lose the original exception type
            ' and stack trace and can only catch Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after a commit; False means the transaction was rolled back, undoing any
    ''' audit rows written in it too.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Fase_Responsable_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim StrQuery As String = ""
        Try
            Using mimelixConnection As Data.Common.DbConnection = db.CreateConnection()
                mimelixConnection.Open()
                Dim mimelixTransaction As Data.Common.DbTransaction = mimelixConnection.BeginTransaction()
                Try
                    ' An idauditoria of 0 means no audit header exists yet; the new id is written
                    ' back into BE, so the caller's object keeps it even if the insert is later
                    ' rolled back.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("FASE_RESPONSABLE", mimelixTransaction)
                    End If

                    ' A non-positive id from Auditoria_DAO.Nuevo skips the insert and ends in
                    ' rollback.
                    If BE.idauditoria > 0 Then
                        ' Nuevo passes 1 here where Actualiza passes 2; a False result also leads
                        ' to rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, BE.responsable, mimelixTransaction) Then
                            ' The next id is the highest existing one plus one, for example 7
                            ' gives 8. UPDLOCK with HOLDLOCK keeps the lock until commit or
                            ' rollback, so a concurrent Nuevo waits instead of reading the same
                            ' maximum.
                            StrQuery = "SELECT TOP 1 idresponsable FROM FASE_RESPONSABLE WITH (UPDLOCK, HOLDLOCK) ORDER BY idresponsable DESC"
                            Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(StrQuery)
                            Dim opId As Integer
                            dbcom.CommandTimeout = 100000000
                            Using drslt As Data.Common.DbDataReader = db.ExecuteReader(dbcom, mimelixTransaction)
                                If drslt.HasRows Then
                                    While drslt.Read()
                                        ' TOP 1 returns at most one row, so this loop runs once;
                                        ' an empty table takes the Else branch and starts at 1.
                                        opId = drslt.Item("idresponsable") + 1
                                    End While
                                Else
                                    opId = 1
                                End If
                                drslt.Close()
                            End Using
                            StrQuery = ""
                            dbcom.Dispose()

                            ' opId and idauditoria are concatenated as quoted literals that SQL
                            ' Server converts to the column types, while the two text values go in
                            ' as parameters.
                            StrQuery = "INSERT INTO FASE_RESPONSABLE " & _
                             "(idresponsable, responsable,codigo_estado,idauditoria" & _
                             ") VALUES (" & _
                             "'" & opId & "'," & _
                             "@responsable," & _
                             "@codigo_estado,'" & _
                             BE.idauditoria & "')"

                            dbcom = db.GetSqlStringCommand(StrQuery)
                            ' Nothing is replaced by an empty string, so the parameter is never
                            ' sent as NULL.
                            db.AddInParameter(dbcom, "@responsable", DbType.String, If(BE.responsable, ""))
                            db.AddInParameter(dbcom, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            dbcom.CommandTimeout = 100000000
                            ' Any affected count other than 1 falls through to the rollback below.
                            If db.ExecuteNonQuery(dbcom, mimelixTransaction) = 1 Then
                                mimelixTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    mimelixTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back before rethrowing discards the audit rows and releases the id
                    ' lock taken above.
                    mimelixTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no row matches, this returns an entity whose idresponsable is 0 rather than Nothing, so
    ''' callers must test that field.
    ''' </summary>
    Public Shared Function Obtener(ByVal idresponsable As Integer) As Fase_Responsable_BE
        Dim strQuery As String = "SELECT " & _
        "idresponsable,responsable,codigo_estado,idauditoria" & _
        " FROM FASE_RESPONSABLE WHERE idresponsable='" & idresponsable & "' "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(strQuery)
        Dim tDato As New Fase_Responsable_BE
        Try
            dbcom.CommandTimeout = 100000000
            Using drslt As Data.Common.DbDataReader = db.ExecuteReader(dbcom)
                If drslt.HasRows Then
                    While drslt.Read()
                        ' These are the defaults used for NULL columns: responsable becomes "N",
                        ' codigo_estado becomes "01" and idauditoria becomes 0. IIf evaluates both
                        ' of its branches before choosing one.
                        tDato.idresponsable = IIf(IsDBNull(drslt.Item("idresponsable")), "", drslt.Item("idresponsable"))
                        tDato.responsable = IIf(IsDBNull(drslt.Item("responsable")), "N", drslt.Item("responsable"))
                        tDato.codigo_estado = IIf(IsDBNull(drslt.Item("codigo_estado")), "01", drslt.Item("codigo_estado"))
                        tDato.idauditoria = IIf(IsDBNull(drslt.Item("idauditoria")), 0, drslt.Item("idauditoria"))
                    End While
                    Return tDato
                End If
            End Using
            ' Reached only when the reader returned no rows.
            tDato.idresponsable = 0
            Return tDato
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same audit-then-write flow as Nuevo, but updates the row keyed by
    ''' BE.idresponsable. A missing row affects 0 rows, so the method returns False and rolls back
    ''' the audit records.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Fase_Responsable_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim strQuery As String = ""
        Try
            Using mimelixConnection As Data.Common.DbConnection = db.CreateConnection()
                mimelixConnection.Open()
                Dim mimelixTransaction As Data.Common.DbTransaction = mimelixConnection.BeginTransaction()
                Try

                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("FASE_RESPONSABLE", mimelixTransaction)
                    End If

                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, BE.responsable, mimelixTransaction) Then
                            strQuery = "UPDATE FASE_RESPONSABLE SET " & _
                            "responsable=@responsable," & _
                            "codigo_estado=@codigo_estado," & _
                            "idauditoria='" & BE.idauditoria & "'" & _
                             " WHERE idresponsable='" & BE.idresponsable & "' "

                            Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(strQuery)
                            db.AddInParameter(dbcom, "@responsable", DbType.String, If(BE.responsable, ""))
                            db.AddInParameter(dbcom, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            dbcom.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbcom, mimelixTransaction) = 1 Then
                                mimelixTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    mimelixTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    mimelixTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever no exception is raised, whether or not a row was affected; the
    ''' transaction is committed only when exactly one row is affected.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idresponsable As Fase_Responsable_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim strQuery As String
        Try
            Using mimelixConnection As IDbConnection = db.CreateConnection()
                mimelixConnection.Open()
                Dim mimelixTransaction As System.Data.Common.DbTransaction = mimelixConnection.BeginTransaction()
                Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(strQuery)
                dbcom.CommandTimeout = 100000000
                If db.ExecuteNonQuery(dbcom, mimelixTransaction) = 1 Then
                    mimelixTransaction.Commit()
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Lists only active rows for selection lists. A NULL codigo_estado counts as '01', which
    ''' matches the default Obtener applies.
    ''' </summary>
    Public Shared Function Listar_CB() As DataTable
        Dim strQuery As String = "SELECT " & _
            "idresponsable,responsable" & _
            " from FASE_RESPONSABLE WHERE ISNULL(codigo_estado,'01')='01' ORDER BY responsable"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbcom As Data.Common.DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbcom.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
