Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities


''' <summary>
''' Data access for the criterios_exterior table through Enterprise Library's SqlDatabase. Each
''' method builds its own database object from General.Conexion. Insert, update and cancel run
''' inside one transaction together with an audit header and movement from Auditoria_DAO. Every
''' caught error is rethrown as a plain Exception that carries only the original message.
''' </summary>
Public Class CriteriosExterior_DAO

    ''' <summary>
    ''' Inserts a criterion and its audit trail in one transaction, then returns True only after the
    ''' insert commits. flag starts False, so a failed audit header or movement step skips the
    ''' insert and returns False.
    ''' </summary>
    Public Function nuevo(ByVal BE As CriteriosExterior_BE) As Boolean
        Dim cmd As DbCommand
        Dim bd As New SqlDatabase(General.Conexion)
        Dim flag As Boolean
        Dim strSQL As String = ""

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim T As DbTransaction = cn.BeginTransaction
                Try

                    ' Reset to 0 so the following check always creates a new audit header for an
                    ' insert, whatever the caller supplied.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("criterios_exterior", T)
                    End If

                    If BE.idauditoria > 0 Then
                        ' Movement code 1 is used for inserts. actualizar uses 2 and Anula uses 5
                        ' on the same audit header.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", T) = True Then


                            ' UPDLOCK and HOLDLOCK keep the range locked until the transaction
                            ' ends, so a concurrent nuevo waits instead of reading the same
                            ' maximum. For example, existing ids 3 and 7 give 8, and an empty
                            ' table gives isnull(NULL,0)+1 = 1.
                            strSQL = "SELECT isnull(max(idcriterio),0)+1 FROM criterios_exterior WITH (UPDLOCK, HOLDLOCK) "
                            cmd = bd.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            Dim NR As Integer = CInt(bd.ExecuteScalar(cmd, T))
                            cmd.Dispose()

                            strSQL = "insert into criterios_exterior (idcriterio,criterio,observacion_default,flag_impresion,codigo_estado,idauditoria) values( @1, @2, @3, @4, @5, @6);"
                            cmd = bd.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            ' SqlClient binds these parameters by name, so adding @6 before @2 has
                            ' no effect on which value fills which column.
                            bd.AddInParameter(cmd, "@1", DbType.Int32, NR)
                            bd.AddInParameter(cmd, "@6", DbType.Int32, BE.idauditoria)
                            ' Null strings on the entity are stored as empty strings rather than
                            ' database NULLs. The same applies to @3, @4 and @5.
                            bd.AddInParameter(cmd, "@2", DbType.AnsiString, If(BE.criterio, ""))
                            bd.AddInParameter(cmd, "@3", DbType.AnsiString, If(BE.observacion_default, ""))
                            bd.AddInParameter(cmd, "@4", DbType.AnsiString, If(BE.flag_impresion, ""))
                            bd.AddInParameter(cmd, "@5", DbType.AnsiString, If(BE.codigo_estado, ""))

                            ' The commit happens only when exactly one row was inserted, so the
                            ' audit rows and the criterion are kept or discarded together.
                            If bd.ExecuteNonQuery(cmd, T) = 1 Then
                                T.Commit()
                                flag = True
                            Else
                                flag = False
                                T.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    flag = False
                    T.Rollback()
                    ' The transaction is rolled back before rethrowing, and the outer Catch wraps
                    ' the message once more.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return flag
    End Function

    ''' <summary>
    ''' Updates the row keyed by BE.idcriterio. An existing audit header is reused when idauditoria
    ''' is non-zero; otherwise a new one is created. The idauditoria column itself is not written by
    ''' this statement.
    ''' </summary>
    Public Function actualizar(ByVal BE As CriteriosExterior_BE) As Boolean
        Dim cmd As DbCommand
        Dim bd As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim T As DbTransaction = cn.BeginTransaction
                Try

                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("criterios_exterior", T)
                    End If

                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", T) = True Then

                            strSQL = "UPDATE criterios_exterior SET idcriterio=@1,criterio=@2,observacion_default=@3,flag_impresion=@4,codigo_estado=@5 WHERE idcriterio=@1"
                            cmd = bd.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            bd.AddInParameter(cmd, "@1", DbType.Int32, BE.idcriterio)
                            bd.AddInParameter(cmd, "@2", DbType.AnsiString, If(BE.criterio, ""))
                            bd.AddInParameter(cmd, "@3", DbType.AnsiString, If(BE.observacion_default, ""))
                            bd.AddInParameter(cmd, "@4", DbType.AnsiString, If(BE.flag_impresion, ""))
                            bd.AddInParameter(cmd, "@5", DbType.AnsiString, If(BE.codigo_estado, ""))

                            ' True means exactly one row matched and the transaction committed.
                            ' Any other count rolls back the audit rows and returns False.
                            If bd.ExecuteNonQuery(cmd, T) = 1 Then
                                T.Commit()
                                Return True
                            Else
                                T.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the audit header or the movement step did not succeed.
        Return False
    End Function

    ''' <summary>
    ''' Physically deletes one row without creating any audit records. It returns True only when
    ''' exactly one row was removed.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim cmd As DbCommand
        Dim bd As New SqlDatabase(General.Conexion)
        Dim strSQL As String

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim T As DbTransaction = cn.BeginTransaction
                Try

                    strSQL = "DELETE FROM criterios_exterior WHERE idcriterio=@1"
                    cmd = bd.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000

                    ' SqlDatabase produces SqlCommand objects, so a SqlParameter can be added
                    ' directly to this command.
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))

                    cmd.Parameters("@1").Value = id
                    If bd.ExecuteNonQuery(cmd, T) = 1 Then
                        T.Commit()
                        Return True
                    Else
                        T.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Logical cancel: the row stays in the table with codigo_estado '02' and is stamped with the
    ''' audit header. That header is created when IdAuditoria is 0.
    ''' </summary>
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim cmd As DbCommand
        Dim bd As New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim dt As New DataTable
        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim T As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("criterios_exterior", T)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", T) = True Then

                            strSQL = "UPDATE criterios_exterior SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idcriterio='" & Id & "'"
                            cmd = bd.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000

                            ' Unlike the update and delete methods, any positive row count counts
                            ' as success here.
                            If bd.ExecuteNonQuery(cmd, T) >= 1 Then
                                T.Commit()
                                Return True
                            End If
                        End If


                    End If

                    ' Returned when the audit step failed or no row matched the id.
                    Return False


                Catch ex As Exception
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fetches one row by id into a result table, then passes it to Util.llenaEntidad together with
    ''' a new entity and returns the entity that call produces.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As CriteriosExterior_BE
        Dim BE As New CriteriosExterior_BE
        Dim cmd As DbCommand
        Dim bd As SqlDatabase
        Dim strSQL As String
        Dim dt As New DataTable
        strSQL = "select idcriterio,criterio,observacion_default,flag_impresion,codigo_estado,idauditoria from criterios_exterior  where idcriterio=@1"

        bd = New SqlDatabase(General.Conexion)

        cmd = bd.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            dt = bd.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, dt)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every column for all rows, narrowed by filtro when one is given.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String) As DataTable

        Dim bd As New SqlDatabase(General.Conexion)
        ' "where 1=1" lets an optional condition always be appended with " and ".
        Dim strSQL As String = "SELECT idcriterio,criterio,observacion_default,flag_impresion,codigo_estado,idauditoria FROM criterios_exterior where 1=1 "

        ' In VB, comparing a String with Nothing treats Nothing as "", so both null and empty
        ' filters skip this. For example, filtro "codigo_estado='01'" yields "... where 1=1  and
        ' codigo_estado='01'".
        If filtro <> Nothing Then
            ' filtro is appended as raw SQL text, so it must be a complete, valid condition on
            ' criterios_exterior columns.
            strSQL += " and " + filtro
        End If

        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Exports only rows in state '01', which excludes rows cancelled by Anula (state '02'). It
    ''' adds a constant idorden column of 0 and returns observacion_default under the name
    ''' observacion.
    ''' </summary>
    Public Function exportarCriterios() As DataTable
        Dim bd As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "SELECT idorden=0,idcriterio,observacion=observacion_default,flag_impresion,criterio FROM criterios_exterior where codigo_estado='01' "
        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
