' Reads, counts and fully replaces the ruc and razon_social rows of the agentes_percepcion table
' through the Enterprise Library SqlDatabase wrapper. Each shared method builds its own
' SqlDatabase from BusinessEntities.General.Conexion, so calls share no state. Listar_Todos
' returns the whole table, Contar_Registro counts the rows for one ruc, and Nuevo deletes every
' row and inserts the given list inside one transaction. Errors are rethrown as a new Exception
' that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Math

Public Class Agente_Percepcion_DAO


#Region "Metodos Publicos"

    Public Shared Function Listar_Todos() As DataTable

        'Definiendo objetos de acceso a datos
        Dim sqlComm As DbCommand
        Dim SQLQuery As String

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

        SQLQuery = "SELECT ruc,razon_social FROM agentes_percepcion"

        'Sql Command
        sqlComm = db.GetSqlStringCommand(SQLQuery)
        Try
            sqlComm.CommandTimeout = 100000000
            ' The single SELECT yields one result set, read as the first table of the DataSet.
            Return db.ExecuteDataSet(sqlComm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function


    Public Shared Function Contar_Registro(ByVal RUC As String) As Integer

        'Definiendo objetos de acceso a datos
        Dim sqlComm As DbCommand
        Dim SQLQuery As String

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

        SQLQuery = "SELECT COUNT(ruc) FROM agentes_percepcion WHERE ruc=@ruc "

        'Sql Command
        sqlComm = db.GetSqlStringCommand(SQLQuery)
        ' A Nothing RUC is bound as an empty string, so the count is then of rows whose ruc is
        ' empty.
        db.AddInParameter(sqlComm, "@ruc", DbType.String, If(RUC, ""))
        Try
            sqlComm.CommandTimeout = 100000000
            ' ExecuteScalar returns the COUNT as an Object, which is converted implicitly to the
            ' Integer result.
            Return db.ExecuteScalar(sqlComm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As List(Of BusinessEntities.Agente_Percepcion_BE)) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlComm As DbCommand
        Dim SQLQuery As String = ""
        Dim registros As Integer = 0
        Dim afectados As Integer = 0

        Try
            Using DB_Conexion As DbConnection = db.CreateConnection()
                DB_Conexion.Open()
                ' Every command given this transaction runs on this connection, so the delete and
                ' the inserts commit or roll back together.
                Dim DB_Transaccion As DbTransaction = DB_Conexion.BeginTransaction

                Try

                    SQLQuery = "DELETE FROM agentes_percepcion"
                    sqlComm = db.GetSqlStringCommand(SQLQuery)
                    sqlComm.CommandTimeout = 100000000

                    ' Clearing the table first means that, after a commit, it holds exactly the
                    ' list passed in.
                    db.ExecuteNonQuery(sqlComm, DB_Transaccion)

                    sqlComm.Dispose()

                    SQLQuery = "INSERT INTO agentes_percepcion " & _
                     "(ruc,razon_social) " & _
                     "VALUES (@ruc,@razon_social)"

                    If Not IsNothing(BE) Then
                        For Each MED As BusinessEntities.Agente_Percepcion_BE In BE
                            registros = registros + 1
                            sqlComm = db.GetSqlStringCommand(SQLQuery)
                            sqlComm.CommandTimeout = 100000000
                            db.AddInParameter(sqlComm, "@ruc", DbType.String, If(MED.RUC, ""))
                            db.AddInParameter(sqlComm, "@razon_social", DbType.String, If(MED.Razon_Social, ""))
                            ' Each insert reports its affected rows; for three items, both
                            ' counters end at 3.
                            afectados = afectados + db.ExecuteNonQuery(sqlComm, DB_Transaccion)
                            sqlComm.Dispose()
                        Next
                    End If

                    ' A Nothing or empty list commits the delete alone, leaving the table empty.
                    If registros = 0 Then
                        DB_Transaccion.Commit()
                        Return True
                    End If

                    If afectados = registros Then
                        DB_Transaccion.Commit()
                        Return True
                    Else
                        ' The rollback also undoes the delete, so the previous rows stay in place.
                        DB_Transaccion.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    DB_Transaccion.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try


    End Function

#End Region

End Class
