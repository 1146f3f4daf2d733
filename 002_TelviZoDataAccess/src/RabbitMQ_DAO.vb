Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Shared data-access methods that each build their own SqlDatabase from General.ConexionMQ,
''' covering the RabbitMQ_SEND log, the QUEUE_MQ queue and the single control row of QUEUE_ACCESO_BD
''' (secuencia 1).
''' </summary>
Public Class RabbitMQ_DAO

    ''' <summary>
    ''' Returns RabbitMQ_SEND rows with the highest secuencia first.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable

        Dim db As New SqlDatabase(General.ConexionMQ) 'conexion al servidor SQL 
        Dim cmd As DbCommand
        Dim query As String = "SELECT * " & _
                              " FROM RabbitMQ_SEND with (nolock)  " & _
                              " where 1=1 "
        ' filtro is appended as raw SQL after "where 1=1 ", so it must start with "and" and end
        ' with a space; for example " and estado='P' " gives "... where 1=1  and estado='P' order
        ' by secuencia desc ". An empty filtro returns all rows.
        If filtro <> "" Then query = query + filtro
        query += "order by secuencia desc "
        cmd = db.GetSqlStringCommand(query)

        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            ' Only the message is carried into the new exception; the original exception type is
            ' not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Claims the control row: the update only matches while ESTADO is 'N', so a caller that finds
    ''' it already 'S' changes 0 rows and gets False, unless the current machine name equals the
    ''' fixed name on the next lines. On success it calls CambiarEjecucionColas("S"), which stamps
    ''' the machine and time and loads the session values into General.
    ''' </summary>
    Public Shared Function EstadoEjecucionColas() As Boolean
        Dim db As New SqlDatabase(General.ConexionMQ) 'conexion al servidor SQL 
        Dim cmd As DbCommand
        ' NUEVA_SESSION becomes now plus HORA_RENOVACION hours; for example, with 3 and a current
        ' time of 10:00 it becomes 13:00.
        Dim query As String = "update QUEUE_ACCESO_BD set ESTADO='S', NUEVA_SESSION=DATEADD(HOUR, HORA_RENOVACION, GETDATE()) where secuencia =1 and ESTADO='N' "
        cmd = db.GetSqlStringCommand(query)

        Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Dim oTran As DbTransaction
            oTran = conn.BeginTransaction
            Try
                cmd.CommandTimeout = 100000000
                Dim resp As Boolean
                resp = db.ExecuteNonQuery(cmd, oTran) = 1 Or Definiciones.Maquina() = "PC-EJEMPLO01"
                ' The claim is committed before CambiarEjecucionColas runs on its own connection
                ' and transaction.
                oTran.Commit()
                If resp Then
                    CambiarEjecucionColas("S")
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes estado, the machine name and the current time to row 1 whatever its current state,
    ''' and recomputes NUEVA_SESSION from that row's HORA_RENOVACION through a subquery.
    ''' </summary>
    Public Shared Function CambiarEjecucionColas(ByVal estado As String) As Boolean

        Dim db As New SqlDatabase(General.ConexionMQ) 'conexion al servidor SQL 
        Dim cmd As DbCommand
        Dim query As String = "update QUEUE_ACCESO_BD set ESTADO=@estado, MAQUINA=@maquina, FECHA=GETDATE(), NUEVA_SESSION=DATEADD(HOUR, (select HORA_RENOVACION from QUEUE_ACCESO_BD where secuencia=1 ), GETDATE()) where secuencia =1 "
        cmd = db.GetSqlStringCommand(query)
        ' Null arguments are sent as empty strings.
        db.AddInParameter(cmd, "@estado", DbType.String, If(estado, ""))
        db.AddInParameter(cmd, "@maquina", DbType.String, If(Definiciones.Maquina(), ""))

        Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Dim oTran As DbTransaction
            oTran = conn.BeginTransaction
            Try
                cmd.CommandTimeout = 100000000
                Dim resp As Boolean
                resp = db.ExecuteNonQuery(cmd, oTran) = 1
                If resp Then
                    ' TraerHoraNuevaSession opens a separate connection, and its read uses nolock.
                    General.Session_RabbitMQ = TraerHoraNuevaSession("S")
                    query = "select ACTIVAR_SESSION from QUEUE_ACCESO_BD with (nolock) where  secuencia =1 "
                    cmd = db.GetSqlStringCommand(query)
                    cmd.CommandTimeout = 100000000
                    ' This read runs on the same connection and transaction, so it sees this
                    ' transaction's update before the commit.
                    General.Activar_Session_RabbitMQ = db.ExecuteScalar(cmd, oTran)
                    oTran.Commit()
                    Return True
                End If
                ' If the update did not change exactly one row, it is rolled back and the General
                ' session values are left as they were.
                oTran.Rollback()
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns NUEVA_SESSION from a row whose ESTADO equals valor; if several rows match,
    ''' ExecuteScalar takes the first one.
    ''' </summary>
    Public Shared Function TraerHoraNuevaSession(ByVal valor As String) As Date
        Dim db As New SqlDatabase(General.ConexionMQ) 'conexion al servidor SQL 
        Dim cmd As DbCommand
        Dim query As String = "select NUEVA_SESSION from QUEUE_ACCESO_BD with (nolock)  where ESTADO=@valor "
        cmd = db.GetSqlStringCommand(query)
        db.AddInParameter(cmd, "@valor", DbType.String, If(valor, ""))

        Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Dim oTran As DbTransaction
            oTran = conn.BeginTransaction
            Try
                cmd.CommandTimeout = 100000000
                Dim resp As Date
                resp = db.ExecuteScalar(cmd, oTran)
                Return resp
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the QUEUE_MQ rows for one idqueue in the given estado, ordered by ascending
    ''' secuencial; null arguments match only empty strings.
    ''' </summary>
    Public Shared Function ListarReenvios(ByVal IdQueue As String, Estado As String) As DataTable

        Dim db As New SqlDatabase(General.ConexionMQ) 'conexion al servidor SQL 
        Dim cmd As DbCommand
        Dim query As String = ""
        query = "select * from QUEUE_MQ with (nolock) where estado=@estado and idqueue=@idqueue "

        query += "order by secuencial asc "
        cmd = db.GetSqlStringCommand(query)
        db.AddInParameter(cmd, "@estado", DbType.String, If(Estado, ""))
        db.AddInParameter(cmd, "@idqueue", DbType.String, If(IdQueue, ""))

        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
