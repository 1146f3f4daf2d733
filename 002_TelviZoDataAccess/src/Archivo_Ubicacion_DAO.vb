Imports System.Data.Common

Imports TelviZo.BusinessEntities
Imports SPM = TelviZo.BusinessEntities
''' <summary>
''' Every method is Shared and builds its own SqlDatabase from the connection string given by
''' SPM.General.Conexion(), so no state is kept between calls. Each write method opens one
''' connection, runs inside its own transaction, and commits only when exactly one row is affected.
''' </summary>
Public Class Archivo_Ubicacion_DAO

    ''' <summary>
    ''' Returns the archivo_ubicacion rows matching filtro, which is raw SQL appended after "where
    ''' 1=1". For example, "abreviado = 'A1'" gives "... where 1=1  and  abreviado = 'A1'". An empty
    ''' string, or Nothing (which VB compares equal to ""), returns all rows.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable


        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim sql = "SELECT idubicacion, ubicacion, abreviado FROM archivo_ubicacion where 1=1 "
        If filtro <> "" Then
            sql &= " and  " & filtro
        End If
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the message text, so they cannot
            ' catch by the original exception type.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows with this idubicacion, sent as an Int32 parameter, so a result of 0 means
    ''' the id is absent.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idubicacion As Integer) As Integer
        Dim sql As String = "SELECT COUNT(idubicacion) FROM archivo_ubicacion WHERE idubicacion=@idubicacion"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idubicacion", DbType.Int32, idubicacion)
        Try
            cmd.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a row under the next free id and returns True only when exactly one row is inserted.
    ''' The generated id is not written back into BE.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Archivo_Ubicacion_BE) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())

        Dim cmd As DbCommand
        Dim resultado As Integer
        Dim contador As Integer
        Dim sql As String = ""

        contador = 0

        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends, so a concurrent Nuevo waits here instead of computing the same id. An
                    ' empty table gives isnull(NULL,0)+1 = 1, and a max of 12 gives 13.
                    sql = "select isnull(max(idubicacion),0)+1 from archivo_ubicacion with (updlock, holdlock) "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' Passing the transaction runs the command on the transaction's connection,
                    ' inside the lock taken above.
                    resultado = CInt(db.ExecuteScalar(cmd, transaction))
                    cmd.Dispose()

                    sql = "INSERT INTO archivo_ubicacion ( idubicacion, ubicacion, abreviado) VALUES (" & resultado & ",@ubicacion,@abreviado)"

                    cmd = db.GetSqlStringCommand(sql)
                    ' A Nothing Ubicacion or Abreviado is stored as an empty string rather than
                    ' NULL.
                    db.AddInParameter(cmd, "@ubicacion", DbType.String, If(BE.Ubicacion, ""))
                    db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                    cmd.CommandTimeout = 100000000
                    Dim exito As Boolean = db.ExecuteNonQuery(cmd, transaction) = 1

                    If exito Then
                        transaction.Commit()

                        Return True
                    End If

                    transaction.Rollback()

                    Return False
                Catch ex As Exception
                    transaction.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the matching row. When no row matches, it returns a new Archivo_Ubicacion_BE with
    ''' default values rather than Nothing. The id is inlined as a quoted literal, so 7 gives WHERE
    ''' idubicacion='7'.
    ''' </summary>
    Public Shared Function Obtener(ByVal idubicacion As Integer) As Archivo_Ubicacion_BE
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim sql As String = "SELECT idubicacion, ubicacion, abreviado  FROM archivo_ubicacion WHERE idubicacion='" & idubicacion & "' "

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New Archivo_Ubicacion_BE

        Try
            cmd.CommandTimeout = 100000000
            Using reader As DbDataReader = db.ExecuteReader(cmd)

                If reader.HasRows Then
                    While reader.Read()
                        ' IIf evaluates both branches, and DBNull maps to 0 or "". If several rows
                        ' matched, the last one read would win.
                        BE.IdUbicacion = IIf(IsDBNull(reader("idubicacion")), 0, reader("idubicacion"))
                        BE.Ubicacion = IIf(IsDBNull(reader("ubicacion")), "", reader("ubicacion"))
                        BE.Abreviado = IIf(IsDBNull(reader("abreviado")), "", reader("abreviado"))
                    End While

                    Return BE
                End If

            End Using

            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the row whose id is BE.IdUbicacion. When no row has that id, ExecuteNonQuery returns
    ''' 0, so the transaction is rolled back and False returned.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Archivo_Ubicacion_BE) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand
        Dim sql As String = ""
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try

                    sql = "UPDATE archivo_ubicacion SET ubicacion=@ubicacion, abreviado=@abreviado WHERE idubicacion='" & BE.IdUbicacion & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@ubicacion", DbType.String, If(BE.Ubicacion, ""))
                    db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                    cmd.CommandTimeout = 100000000
                    Dim exito As Boolean = db.ExecuteNonQuery(cmd, transaction) = 1

                    If exito Then
                        transaction.Commit()

                        Return True
                    End If

                    transaction.Rollback()

                    Return False
                Catch ex As Exception
                    transaction.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Eliminar(ByVal idubicacion As Integer) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim resultado As Integer = 0

        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try

                    sql = "delete archivo_ubicacion where idubicacion ='" & idubicacion & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    Dim exito As Boolean = db.ExecuteNonQuery(cmd, transaction) = 1

                    If exito Then
                        transaction.Commit()
                        Return True
                    End If

                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    ' A bare Throw keeps the original SqlException, so the outer When filter can
                    ' read its Number.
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
