Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

''' <summary>
''' Data access for rows of PLANIFICACION_AREA, each identified by the pair IDZONA and IDAREA. Every
''' method builds its own SqlDatabase from General.Conexion. Failures are rethrown as a plain
''' Exception; in most cases it carries only the original message.
''' </summary>
Public Class Area_Comercial_DAO
    ''' <summary>
    ''' Returns each area joined to its zone's ZONA name. The filtro text is appended verbatim after
    ''' "where 1=1 and", so it must be a complete SQL condition such as "A.IDZONA = 3". An empty
    ''' string returns every area.
    ''' </summary>
    Public Shared Function Listar_Todos(filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim sql As String = "SELECT A.IDZONA, IDAREA, AREA , ZONA FROM PLANIFICACION_AREA A inner join PLANIFICACION_ZONA B ON A.IDZONA = B.IDZONA where 1=1 "
        If filtro <> "" Then sql = sql & " and  " & filtro

        Dim oCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            oCmd.CommandTimeout = 100000000
            ' The query yields a single result set, so only the first table of the DataSet is
            ' returned.
            Return (db.ExecuteDataSet(oCmd).Tables(0))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Contar_Registro() As Integer
        Dim sql As String

        ' Counts areas across all zones. COUNT(IDAREA) skips rows whose IDAREA is NULL.
        sql = "SELECT COUNT(IDAREA) FROM PLANIFICACION_AREA "
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            oCmd.CommandTimeout = 100000000
            ' COUNT returns 0 on an empty table, so CInt always receives a number here.
            Return CInt(db.ExecuteScalar(oCmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Inserts an area under BE.IdZona with a freshly computed IDAREA, ignoring any IdArea already
    ''' set on BE. The transaction is committed and True returned only when exactly one row was
    ''' inserted. Otherwise it is rolled back and False returned.
    ''' </summary>
    Public Shared Function Nuevo(BE As Mantenimiento_BE.AreaBE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand
        Dim sql As String = ""
        Dim id As Integer = 0
        Try

            Using cn As DbConnection = db.CreateConnection
                ' Abre la Conexión
                cn.Open()
                ' Inicializamos la transacción
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    'tomar el correlativo de la tabla x
                    sql = "select isnull(max(IDAREA),0)+1 from PLANIFICACION_AREA "
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    ' The new id is one above the largest IDAREA in the whole table, not within
                    ' the zone. For example, a maximum of 7 gives 8, and an empty table gives 1
                    ' through isnull. The read runs on the same transaction as the insert that
                    ' follows.
                    id = CInt(db.ExecuteScalar(oCmd, tx))
                    oCmd.Dispose()
                    'registro 1
                    sql = "INSERT INTO PLANIFICACION_AREA ( IDZONA, IDAREA, AREA) VALUES (" & BE.IdZona & "," & id & ",@AREA)"
                    oCmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(oCmd, "@AREA", DbType.String, BE.Area)
                    oCmd.CommandTimeout = 100000000
                    ' Passing tx makes the insert run on the transaction's connection instead of a
                    ' new one.
                    Dim flag As Boolean = db.ExecuteNonQuery(oCmd, tx) = 1

                    If flag Then
                        tx.Commit() ' Commit Transaction
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback comes before the rethrow, so the pending insert is undone
                    ' before the Using block closes the connection.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Looks up the area matching both keys. If no row matches, the result is still a new AreaBE
    ''' whose properties were never set, not Nothing.
    ''' </summary>
    Public Shared Function Obtener(idZona As Integer, idArea As Integer) As Mantenimiento_BE.AreaBE
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        sql = "SELECT IDZONA, IDAREA, AREA  FROM PLANIFICACION_AREA WHERE IDAREA='" & idArea & "' AND IDZONA =" & idZona

        Dim oCmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New Mantenimiento_BE.AreaBE
        Try
            oCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = CType(db.ExecuteReader(oCmd), DbDataReader)
                If dr.HasRows Then
                    ' If several rows matched, each overwrites the previous one, leaving the
                    ' values of the last row read.
                    While dr.Read
                        ' NULL columns become 0 or an empty string instead of raising a conversion
                        ' error.
                        BE.IdArea = CInt(IIf(IsDBNull(dr.Item("IDAREA")), 0, dr.Item("IDAREA")))
                        BE.Area = CStr(IIf(IsDBNull(dr.Item("AREA")), "", dr.Item("AREA")))
                        BE.IdZona = CInt(IIf(IsDBNull(dr.Item("IDZONA")), 0, dr.Item("IDZONA")))
                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(BE As Mantenimiento_BE.AreaBE) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand
        Try

            Using cn As DbConnection = db.CreateConnection
                ' Abre la Conexión
                cn.Open()
                ' Inicializamos la transacción
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    'registro 1
                    sql = "UPDATE PLANIFICACION_AREA SET AREA=@AREA WHERE IDAREA='" & BE.IdArea & "' and IDZONA=" & BE.IdZona
                    oCmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(oCmd, "@AREA", DbType.String, BE.Area)
                    oCmd.CommandTimeout = 100000000
                    ' When no row matches, or more than one does, the count differs from 1, so the
                    ' update is rolled back and False returned.
                    Dim flag As Boolean = db.ExecuteNonQuery(oCmd, tx) = 1
                    If flag Then
                        tx.Commit() ' Commit Transaction
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the area identified by both keys, committing only when exactly one row was removed.
    ''' </summary>
    Public Shared Function Eliminar(idZona As Integer, idArea As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand
        Dim sql As String = ""
        Dim id As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                ' Abre la Conexión
                cn.Open()
                ' Inicializamos la transacción
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    sql = "delete from PLANIFICACION_AREA where IDAREA ='" & idArea & "' and IDZONA =" & idZona
                    oCmd = db.GetSqlStringCommand(sql)
                    oCmd.CommandTimeout = 100000000
                    Dim flag As Boolean = db.ExecuteNonQuery(oCmd, tx) = 1
                    If flag Then
                        tx.Commit() ' Commit Transaction
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    ' The bare Throw keeps the original exception type, so the outer handler can
                    ' still inspect the SqlException number.
                    Throw
                End Try
            End Using
        Catch ex As SqlClient.SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
