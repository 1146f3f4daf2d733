Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Creates, updates, deletes, voids and reads rows of the vales_motivos table through Enterprise
''' Library's SqlDatabase, opening a fresh connection per call. The write methods nuevo, actualizar
''' and Anula work inside one transaction. Each first obtains an audit id from Auditoria_DAO and
''' logs a movement under it, and only then changes vales_motivos, so the audit rows and the table
''' change commit or roll back together. Failures are rethrown as a new Exception carrying only the
''' original message.
''' </summary>
Public Class ValesMotivo_DAO
Public Function nuevo(ByVal BE As ValesMotivo_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""
        Dim cmd As DbCommand
        Dim cantidad_rows As Integer
        Dim resultado As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' The audit id is cleared before the check, so every call of nuevo creates a
                    ' new audit header and writes its id back into the caller's BE.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("vales_motivos", trans)
                    End If
                    ' A non-positive id from Auditoria_DAO.Nuevo, or a failed movement log, skips
                    ' the insert and leaves resultado at its default False.
                    If BE.idauditoria > 0 Then
                        Dim resultadoAuditoria As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", trans)
                        If resultadoAuditoria Then
                            ' The next id is the current maximum plus one, or 1 on an empty table
                            ' because isnull turns the NULL max into 0; for a max of 7 the new row
                            ' gets 8. UPDLOCK with HOLDLOCK keeps the range locked until this
                            ' transaction ends, so a concurrent nuevo blocks instead of reading
                            ' the same maximum.
                            sql = "SELECT isnull(max(idmotivo),0)+1 FROM vales_motivos WITH (UPDLOCK, HOLDLOCK) "
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cantidad_rows = CInt(db.ExecuteScalar(cmd, trans))
                            cmd.Dispose()
                            sql = "insert into vales_motivos (idmotivo,motivo,codigo_estado,idauditoria) values(@1,@2,@3,@4);"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@1").Value = cantidad_rows
                            ' Null text fields are stored as empty strings rather than database
                            ' NULL.
                            cmd.Parameters("@2").Value = If(BE.motivo, "")
                            cmd.Parameters("@3").Value = If(BE.codigo_estado, "")
                            cmd.Parameters("@4").Value = BE.idauditoria
                            ' Exactly one inserted row counts as success; any other count rolls
                            ' back the audit header and movement written above as well.
                            resultadoAuditoria = db.ExecuteNonQuery(cmd, trans) = 1
                            If resultadoAuditoria Then
                                trans.Commit()
                                resultado = True
                            Else
                                resultado = False
                                trans.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    resultado = False
                    trans.Rollback()
                    ' The rollback undoes the audit rows together with the insert, then the error
                    ' surfaces as a plain Exception with only the message.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

''' <summary>
''' Rewrites motivo, codigo_estado and idauditoria of the row whose idmotivo matches BE.idmotivo,
''' logging audit movement code 2 in the same transaction. Unlike nuevo, an existing BE.idauditoria
''' is reused, and a fresh audit header is created only when it is 0.
''' </summary>
Public Function actualizar(ByVal BE As ValesMotivo_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""
        Dim cmd As DbCommand
        Dim resultado As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("vales_motivos", trans)
                    End If
                    If BE.idauditoria > 0 Then
                        Dim resultadoAuditoria As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", trans)
                        If resultadoAuditoria Then
                            ' idmotivo is set to the same @1 value it is matched on, so the key
                            ' never changes.
                            sql = "UPDATE vales_motivos SET idmotivo=@1,motivo=@2,codigo_estado=@3,idauditoria=@4 WHERE idmotivo=@1"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = BE.idmotivo
                            cmd.Parameters("@2").Value = If(BE.motivo, "")
                            cmd.Parameters("@3").Value = If(BE.codigo_estado, "")
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@4").Value = BE.idauditoria
                            ' Zero rows, meaning no such idmotivo, returns False after rolling
                            ' back, which also discards the audit movement.
                            resultadoAuditoria = db.ExecuteNonQuery(cmd, trans) = 1
                            If resultadoAuditoria Then
                                trans.Commit()
                                resultado = True
                            Else
                                trans.Rollback()
                                resultado = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    resultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Deletes the motivo by id in its own transaction with no audit record; returns True only when
    ''' exactly one row was removed, otherwise rolls back and returns False.
    ''' </summary>
    Public Function eliminar(ByVal id As Int32) As Boolean
        Dim db As New SqlDatabase(General.Conexion())

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    Dim sql As String
                    sql = "DELETE FROM vales_motivos WHERE idmotivo=@1"

                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))

                    cmd.Parameters("@1").Value = id

                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        Return True
                    Else
                        trans.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Voids a motivo by setting codigo_estado to '02' and stamping the audit id, after logging
    ''' audit movement code 5; a zero IdAuditoria gets a new audit header first. IdAuditoria is
    ''' ByVal, so a newly created audit id is not passed back to the caller.
    ''' </summary>
    Public Function Anula(ByVal Id As Int32, ByVal IdAuditoria As Int32) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String
        Dim dt As New DataTable
        Dim cmd As DbCommand

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("vales_motivos", trans)
                    End If
                    If IdAuditoria > 0 Then
                        Dim resultado_auditoria = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", trans)
                        If resultado_auditoria Then
                            sql = "UPDATE vales_motivos SET idauditoria=@1,codigo_estado='02' WHERE idmotivo=@2"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                            cmd.Parameters("@1").Value = IdAuditoria
                            cmd.Parameters("@2").Value = Id
                            ' Success here is one or more updated rows, unlike the exact-one
                            ' checks in the other write methods.
                            resultado_auditoria = db.ExecuteNonQuery(cmd, trans) >= 1
                            If resultado_auditoria Then
                                trans.Commit()
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                    ' Reached when no positive audit id was obtained or the movement log failed.
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Reads the motivo with the given id into a DataTable and passes it with a fresh
    ''' ValesMotivo_BE to Util.llenaEntidad, returning what that call produces; ExecuteDataSet
    ''' without a transaction opens and closes its own connection.
    ''' </summary>
    Public Function traerPorID(ByVal id As Int32) As ValesMotivo_BE
        Dim BE As New ValesMotivo_BE
        Dim sql As String
        Dim dt As New DataTable
        sql = "select idmotivo,motivo,codigo_estado from vales_motivos  where idmotivo=@1"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            dt = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, dt)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function
    ''' <summary>
    ''' Returns idmotivo, motivo and codigo_estado for every row of vales_motivos as the first table
    ''' of the result set.
    ''' </summary>
    Public Function traerTodos(ByVal desde As DateTime, ByVal hasta As DateTime) As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "SELECT idmotivo,motivo,codigo_estado FROM vales_motivos"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
