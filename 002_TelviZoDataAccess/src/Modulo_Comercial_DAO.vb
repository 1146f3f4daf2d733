Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System
Imports System.Data


''' <summary>
''' Stores, reads and deletes PLANIFICACION_MODULO rows, each identified by IDMODULO and tied to a
''' zone and an area. Every shared method builds its own SqlDatabase from General.Conexion and runs
''' a SQL text command. Nuevo, Actualiza and Eliminar open a connection, run inside one transaction,
''' and commit only when exactly one row is affected; otherwise they roll back and return False.
''' Failures are rethrown as a plain Exception that keeps only the message. The exception is
''' Eliminar, which turns SQL error 547 into a fixed "in use" message.
''' </summary>
Public Class Modulo_Comercial_DAO

#Region "Listar Todos"
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim objCommand As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sql As String
        ' The area join matches on both zone and area ids, so an area is found only under the
        ' module's own zone; "where 1=1" lets an optional condition always be appended with "and".
        Sql = "select A.IDZONA, A.IDAREA, A.IDMODULO, A.MODULO, AREA, ZONA " & _
              "FROM PLANIFICACION_MODULO A " & _
              " inner join PLANIFICACION_ZONA B ON B.IDZONA =A.IDZONA " & _
              " inner join PLANIFICACION_AREA C ON C.IDZONA = B.IDZONA AND A.IDAREA =C.IDAREA " & _
              "where 1=1 "
        ' An empty or Nothing filter returns every module. Any other filter is inserted as raw SQL
        ' after "and", so it must be a complete boolean expression over the A, B or C columns.
        If filtro <> "" Then
            Sql = Sql + " and  " + filtro
        End If
        objCommand = db.GetSqlStringCommand(Sql)
        Try
            objCommand.CommandTimeout = 100000000
            ' The query yields a single result set, so only the first table is returned.
            Return db.ExecuteDataSet(objCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "ContarRegistro"
    Shared Function Contar_Registro() As Integer
        Dim sql As String = "SELECT COUNT(IDMODULO) FROM PLANIFICACION_MODULO "
        Dim db As New SqlDatabase(General.Conexion)
        Dim objCommand As DbCommand = db.GetSqlStringCommand(sql)
        Try
            objCommand.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object that is converted implicitly to Integer; COUNT skips
            ' rows whose IDMODULO is null.
            Return db.ExecuteScalar(objCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Nuevo"
    Public Shared Function Nuevo(ByVal BE As Modulo_Comercial_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim objCommand As DbCommand
        Dim codigo As Integer = 0
        Try
            Using objConnection As DbConnection = db.CreateConnection
                objConnection.Open()
                Dim trx As DbTransaction = objConnection.BeginTransaction
                Try
                    ' The new id is max plus one, for example 7 gives 8, and an empty table gives
                    ' 1. The updlock and holdlock hints keep the read range locked until the
                    ' transaction ends, so a concurrent Nuevo waits instead of reading the same
                    ' max.
                    sql = "select isnull(max(IDMODULO),0)+1 from PLANIFICACION_MODULO with (updlock, holdlock) "
                    objCommand = db.GetSqlStringCommand(sql)
                    objCommand.CommandTimeout = 100000000
                    ' The id read runs on trx so its locks belong to the same transaction as the
                    ' insert.
                    codigo = db.ExecuteScalar(objCommand, trx)
                    objCommand.Dispose()

                    ' The zone, area and computed id are concatenated as numbers; only the module
                    ' name is sent as a parameter.
                    sql = "INSERT INTO PLANIFICACION_MODULO ( IDZONA, IDAREA, IDMODULO, MODULO) VALUES (" & _
                                                               BE.IdZona & "," & _
                                                               BE.IdArea & "," & _
                                                               codigo & ",@modulo)"
                    objCommand = db.GetSqlStringCommand(sql)
                    ' A Nothing name is stored as an empty string.
                    db.AddInParameter(objCommand, "@modulo", DbType.String, If(BE.Modulo, ""))
                    objCommand.CommandTimeout = 100000000
                    Dim rows As Boolean = db.ExecuteNonQuery(objCommand, trx) = 1
                    If rows Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Any failure after BeginTransaction undoes both the id read and the insert
                    ' before rethrowing.
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "Obtener"
    ''' <summary>
    ''' When no row matches, a fresh Modulo_Comercial_BE is returned with that type's defaults. If
    ''' several rows matched, the last one read would win.
    ''' </summary>
    Public Shared Function Obtener(idModulo As Integer) As Modulo_Comercial_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT IDZONA, IDAREA, IDMODULO, MODULO " & _
                            " FROM PLANIFICACION_MODULO " & _
                            "WHERE IDMODULO=" & idModulo
        Dim objCommand As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New Modulo_Comercial_BE
        Dim dr As SqlDataReader
        Try
            objCommand.CommandTimeout = 100000000
            dr = db.ExecuteReader(objCommand)
            If dr.HasRows Then
                While dr.Read()
                    ' DBNull columns become 0 for ids and "" for the name.
                    BE.IdZona = IIf(IsDBNull(dr("IDZONA")), 0, dr("IDZONA"))
                    BE.IdArea = IIf(IsDBNull(dr("IDAREA")), 0, dr("IDAREA"))
                    BE.IdModulo = IIf(IsDBNull(dr("IDMODULO")), 0, dr("IDMODULO"))
                    BE.Modulo = IIf(IsDBNull(dr("MODULO")), "", dr("MODULO"))
                End While
            Else
                Return BE
            End If
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The reader is released in Finally so its connection is freed on both success and
            ' error.
            If Not dr Is Nothing Then dr.Dispose()
        End Try
    End Function
#End Region

#Region "Actualiza"
    Public Shared Function Actualiza(ByVal BE As Modulo_Comercial_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim objCommand As DbCommand
        Try
            Using objConnection As DbConnection = db.CreateConnection
                objConnection.Open()
                Dim trx As DbTransaction = objConnection.BeginTransaction
                Try
                    ' Only the name changes. Because zone and area are also in the WHERE clause, a
                    ' BE whose zone or area differs from the stored row matches nothing and the
                    ' method returns False.
                    sql = "UPDATE PLANIFICACION_MODULO SET MODULO=@modulo " & _
                            "WHERE IDMODULO=" & BE.IdModulo & " and IDZONA=" & BE.IdZona & " and IDAREA=" & BE.IdArea
                    objCommand = db.GetSqlStringCommand(sql)
                    db.AddInParameter(objCommand, "@modulo", DbType.String, If(BE.Modulo, ""))
                    objCommand.CommandTimeout = 100000000
                    Dim rows As Boolean = db.ExecuteNonQuery(objCommand, trx) = 1
                    If rows Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Eliminar"
    Public Shared Function Eliminar(idModulo As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim objCommand As DbCommand
        Dim codigo As Integer = 0
        Try
            Using objConnection As DbConnection = db.CreateConnection
                objConnection.Open()
                Dim trx As DbTransaction = objConnection.BeginTransaction
                Try
                    ' Deletion matches on the id alone.
                    sql = "delete from PLANIFICACION_MODULO where idModulo  =" & idModulo

                    objCommand = db.GetSqlStringCommand(sql)
                    objCommand.CommandTimeout = 100000000
                    Dim rows As Boolean = db.ExecuteNonQuery(objCommand, trx) = 1
                    If rows Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    ' A bare Throw keeps the original SqlException, so the outer handler can still
                    ' test its Number.
                    Throw
                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

End Class
