' Stores time-range rows in m_rango_horas_venta, each a numeric rango key with a desde text value,
' through stateless shared methods that each build a new SqlDatabase from General.Conexion.
' Obetener and Elimina work by key, and Actualiza changes only desde. Nuevo picks the next key
' itself inside a transaction. ListarTodos splits desde into hour and minute columns. Every method
' turns a database error into a plain Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Public Class Rango_Horas_Venta_DAO
    ''' <summary>
    ''' Reads the row for Rango, and if several rows came back the loop would keep the last one. A
    ''' missing row is signalled by Rango = 0 in the returned entity rather than by Nothing, so
    ''' callers have to test that field.
    ''' </summary>
    Public Shared Function Obetener(ByVal Rango As Integer) As Rango_Horas_Venta_BE
        Dim sql As String = "select rango,desde from m_rango_horas_venta where rango=@rango"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@rango", DbType.Int32, Rango)
        Dim BE As New Rango_Horas_Venta_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(cmd)
            If dr.HasRows Then
                While dr.Read
                    ' NULL columns fall back to 0 for rango and to an empty string for desde.
                    BE.Rango = IIf(IsDBNull(dr("rango")), 0, dr("rango"))
                    BE.Desde = IIf(IsDBNull(dr("desde")), "", dr("desde"))
                End While
                Return BE
            Else
                BE.Rango = 0
                Return BE
            End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates desde on the row whose key is BE.Rango. It returns True only when exactly one row
    ''' changed, so an unknown key gives False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Rango_Horas_Venta_BE) As Boolean
        Dim sql As String = "UPDATE m_rango_horas_venta SET " + _
                        "desde=@desde " + _
                        "where rango=@rango"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@desde", DbType.String, BE.Desde)
        db.AddInParameter(cmd, "@rango", DbType.Int32, BE.Rango)
        Try
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' BE.Rango is ignored. The new key is the highest existing rango plus one, so 5 becomes 6 and
    ''' an empty table gives 1. That key is not copied back into BE.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Rango_Horas_Venta_BE) As Boolean
        ' UPDLOCK with HOLDLOCK inside the transaction keeps the read range locked until commit. A
        ' concurrent Nuevo therefore waits instead of reading the same maximum and inserting the
        ' same key.
        Dim sql As String = "select top 1 rango from m_rango_horas_venta with (updlock, holdlock) order by rango desc"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim correlativo As Integer = 0
        Try
            Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Using tran As DbTransaction = conn.BeginTransaction()
            Using dr As DbDataReader = db.ExecuteReader(cmd, tran)
            If dr.HasRows Then
                While dr.Read
                    correlativo = dr("rango") + 1
                End While
            Else
                correlativo = 1
            End If
            End Using
            ' The reader has been closed by now, so the insert can run on the same connection. It
            ' is passed tran, which keeps it under the lock taken by the select.
            sql = ""
            cmd.Dispose()
            sql = "insert into m_rango_horas_venta" & _
                "(rango,desde) " & _
                "values " & _
                "(@rango," & _
                "@desde)"
            cmd = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@rango", DbType.Int32, correlativo)
            db.AddInParameter(cmd, "@desde", DbType.String, BE.Desde)
            ' The transaction is committed only when exactly one row was inserted. Otherwise
            ' leaving the Using disposes the uncommitted transaction, and that rolls it back.
            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                tran.Commit()
                Return True
            Else
                Return False
            End If
            End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Elimina(ByVal Rango As Integer) As Boolean
        Dim sql As String = "DELETE FROM m_rango_horas_venta where rango=@rango"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@rango", DbType.Int32, Rango)
        Try
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' For a desde of "08:30" the row gives hora "08" and minuto "30". Rows are ordered by the
    ''' desde text, which matches time order only when values are zero-padded. NOLOCK lets this read
    ''' see rows that are not yet committed.
    ''' </summary>
    Public Shared Function ListarTodos() As DataTable
        Dim sql As String = "select substring(desde,1,2) as hora, substring(desde,4,2) as minuto from m_rango_horas_venta with (nolock) order by desde asc"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
