' Maintains port records in m_puerto: inserting, editing, voiding and reading them back. Each
' write opens its own connection and transaction and first gets or reuses an audit id from
' Auditoria_DAO.Nuevo. It then records a movement through Auditoria_DAO.Nuevo_Movimientos with a
' method-specific code (1, 2 or 5) and runs its own SQL on that same transaction. As a result, the
' audit entries and the data change are committed together. Voiding sets codigo_estado to '02'
' instead of deleting, so voided rows still appear in traerTodos.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Runtime.Serialization.Json
Imports System.Web.Script
Imports System
Imports TelviZo.BusinessEntities

''' <summary>
''' The methods are instance members, unlike those of ParametrosCompras_DAO, so callers create an
''' instance even though it holds no state.
''' </summary>
Public Class Puerto_DAO
    ''' <summary>
    ''' Returns True only when both audit steps succeed and exactly one row is inserted. If
    ''' Nuevo_Movimientos returns False, the insert is skipped, nothing is committed and False is
    ''' returned.
    ''' </summary>
    Function nuevo(ByVal BE As Puerto_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dcParams As System.Data.Common.DbCommand
        Dim dr As System.Data.Common.DbDataReader
        Dim usuario As Integer
        Dim _sql As String = ""
        Dim _rpta As Boolean
        Try

            Using oDbConnection As System.Data.Common.DbConnection = db.CreateConnection()
                oDbConnection.Open()
                Dim oDbTransaction As System.Data.Common.DbTransaction = oDbConnection.BeginTransaction()
                Try
                    ' idauditoria is forced to 0 first, so every insert gets a new audit record
                    ' and any id the caller supplied is replaced.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("M_PUERTO", oDbTransaction)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", oDbTransaction) Then
                            _sql = ""
                            ' The generated idpuerto is not read back, so BE.idpuerto is left as
                            ' the caller set it.
                            _sql = "insert into m_puerto (concepto,abreviado,idauditoria,codigo_estado) values(@concepto,@abreviado,@idauditoria,@codigo_estado);"
                            dcParams = db.GetSqlStringCommand(_sql)
                            dcParams.Parameters.Add(New SqlParameter("@concepto", SqlDbType.VarChar))
                            ' A null concepto, abreviado or codigo_estado is stored as an empty
                            ' string rather than NULL.
                            dcParams.Parameters("@concepto").Value = If(BE.concepto, "")
                            dcParams.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                            dcParams.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            dcParams.Parameters.Add(New SqlParameter("@idauditoria", SqlDbType.Int))
                            dcParams.Parameters("@idauditoria").Value = BE.idauditoria
                            dcParams.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            dcParams.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            dcParams.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dcParams, oDbTransaction) = 1 Then
                                oDbTransaction.Commit()
                                _rpta = True
                            Else
                                _rpta = False
                                oDbTransaction.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    _rpta = False
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return _rpta
    End Function

    ''' <summary>
    ''' Reuses the caller's idauditoria when it is nonzero, so repeated edits of one port add code-2
    ''' movements to the same audit record. A zero id gets a new audit record first, and the new id
    ''' is then stored on the row. An unknown idpuerto updates 0 rows, rolls back and returns False.
    ''' </summary>
    Function actualizar(ByVal BE As Puerto_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dcParams As System.Data.Common.DbCommand
        Dim _rpta As Boolean
        Dim _sql As String = ""
        Try

            Using oDbConnection As System.Data.Common.DbConnection = db.CreateConnection()
                oDbConnection.Open()
                Dim oDbTransaction As System.Data.Common.DbTransaction = oDbConnection.BeginTransaction()
                Try
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_puerto", oDbTransaction)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", oDbTransaction) Then
                            ' idauditoria is rewritten on every update so that a newly created
                            ' audit id is linked to the row.
                            _sql = "update m_puerto set concepto=@concepto,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria=@idauditoria where idpuerto=@idpuerto "
                            dcParams = db.GetSqlStringCommand(_sql)
                            dcParams.Parameters.Add(New SqlParameter("@concepto", SqlDbType.VarChar))
                            dcParams.Parameters("@concepto").Value = If(BE.concepto, "")
                            dcParams.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                            dcParams.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            dcParams.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            dcParams.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            dcParams.Parameters.Add(New SqlParameter("@idauditoria", SqlDbType.Int))
                            dcParams.Parameters("@idauditoria").Value = BE.idauditoria
                            dcParams.Parameters.Add(New SqlParameter("@idpuerto", SqlDbType.Int))
                            dcParams.Parameters("@idpuerto").Value = BE.idpuerto
                            dcParams.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dcParams, oDbTransaction) = 1 Then
                                oDbTransaction.Commit()
                                _rpta = True
                            Else
                                oDbTransaction.Rollback()
                                _rpta = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    oDbTransaction.Rollback()
                    _rpta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return _rpta
    End Function

    ''' <summary>
    ''' Returns every port, voided ones included, ordered by idpuerto. with (nolock) reads without
    ''' waiting for locks, so it can include uncommitted rows.
    ''' </summary>
    Function traerTodos() As DataTable
        Dim dcParams As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String

        sql = "select idpuerto,concepto,abreviado,codigo_estado,idauditoria from m_puerto with (nolock) " & _
                          "order by idpuerto asc"

        dcParams = db.GetSqlStringCommand(sql)
        Try
            dcParams.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dcParams).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Nulls are replaced in SQL (concepto and abreviado with an empty string, codigo_estado with
    ''' '01', idauditoria with 0), so Util.llenaEntidad receives no DBNull in those columns.
    ''' </summary>
    Function traerPoriD(ByVal id As Integer) As Puerto_BE
        Dim db As New SqlDatabase(General.Conexion())
        Dim dcParams As System.Data.Common.DbCommand
        Dim dr As System.Data.Common.DbDataReader
        Dim oBE As Puerto_BE
        Dim sql As String

        sql = "select idpuerto,concepto=isnull(concepto,''),abreviado=isnull(abreviado,''),codigo_estado=isnull(codigo_estado,'01'),idauditoria=isnull(idauditoria,0) from m_puerto with(nolock) where idpuerto=" & id
        dcParams = db.GetSqlStringCommand(sql)
        oBE = New Puerto_BE
        Try
            dcParams.CommandTimeout = 100000000
            Util.llenaEntidad(oBE, db.ExecuteDataSet(dcParams).Tables(0))
            Return oBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks a port as voided by setting codigo_estado to '02' and storing the audit id, after
    ''' logging a code-5 movement. Returns True only when exactly one row changes.
    ''' </summary>
    Function anular(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dcParams As System.Data.Common.DbCommand
        Dim sql As String
        Try

            Using oDbConnection As System.Data.Common.DbConnection = db.CreateConnection()
                oDbConnection.Open()
                Dim oDbTransaction As System.Data.Common.DbTransaction = oDbConnection.BeginTransaction()
                Try

                    ' idauditoria is passed ByVal, so a newly created audit id stays local and is
                    ' not returned to the caller.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("m_puerto", oDbTransaction)
                    End If

                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", oDbTransaction) Then

                            sql = "update m_puerto set codigo_estado='02',idauditoria='" & idauditoria & "' where idpuerto=" & id
                            dcParams = db.GetSqlStringCommand(sql)
                            dcParams.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dcParams, oDbTransaction) = 1 Then
                                oDbTransaction.Commit()
                                Return True
                            End If

                        End If
                    End If
                    ' Reached on every path that did not commit, including a failed audit step or
                    ' an idpuerto that matches no row.
                    oDbTransaction.Rollback()
                    Return False

                Catch ex As Exception
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
