Imports System.Data.Common

Imports TelviZo.BusinessEntities
Imports SPM = TelviZo.BusinessEntities

''' <summary>
''' Every method is Shared and creates a fresh SqlDatabase from SPM.General.Conexion(), so calls
''' share no connection. Nuevo, Actualiza and Eliminar each wrap a single statement in their own
''' transaction and commit only when exactly one row changes.
''' </summary>
Public Class Archivo_Ubicacion_Fila_DAO

    ''' <summary>
    ''' Lists archivo_ubicacion_fila rows. A non-empty filtro is pasted verbatim as an extra
    ''' condition, so "ubicacion_fila like 'B%'" becomes "where 1=1  and  ubicacion_fila like 'B%'".
    ''' An empty string or Nothing lists every row.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable


        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim sql = "SELECT idubicacion_fila, ubicacion_fila, abreviado FROM archivo_ubicacion_fila where 1=1 "
        If filtro <> "" Then
            sql &= " and  " & filtro
        End If
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            ' The single SELECT yields one result table, so Tables(0) is returned even when it is
            ' empty.
            Return ds.Tables(0)
        Catch ex As Exception
            ' Only ex.Message survives this rethrow; the original exception type and stack trace
            ' are not passed on.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of rows whose idubicacion_fila equals the parameter; 0 means the id does
    ''' not exist.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idubicacion_fila As Integer) As Integer
        Dim sql As String = "SELECT COUNT(idubicacion_fila) FROM archivo_ubicacion_fila WHERE idubicacion_fila=@idubicacion_fila"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idubicacion_fila", DbType.Int32, idubicacion_fila)
        Try
            cmd.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a row with the next id and returns True only on a single-row insert.
    ''' BE.IdUbicacion_Fila is left unchanged.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Archivo_Ubicacion_Fila_BE) As Boolean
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
                    ' The update and hold locks last until commit or rollback, so two concurrent
                    ' inserts cannot both read the same max. With no rows, max is NULL and the id
                    ' becomes 1; with a max of 4 it becomes 5.
                    sql = "select isnull(max(idubicacion_fila),0)+1 from archivo_ubicacion_fila with (updlock, holdlock) "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' The read must run inside the transaction, or the locks above would not be
                    ' held until the INSERT runs.
                    resultado = CInt(db.ExecuteScalar(cmd, transaction))
                    cmd.Dispose()

                    sql = "INSERT INTO archivo_ubicacion_fila ( idubicacion_fila, ubicacion_fila, abreviado) VALUES (" & resultado & ",@ubicacion_fila,@abreviado)"

                    cmd = db.GetSqlStringCommand(sql)
                    ' Nothing values become empty strings before being sent as String parameters.
                    db.AddInParameter(cmd, "@ubicacion_fila", DbType.String, If(BE.Ubicacion_Fila, ""))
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
                    ' Rolling back on any error in either statement releases the locks before the
                    ' exception leaves the Using block.
                    transaction.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Reads one row by idubicacion_fila, compared against a quoted literal such as '3'. With no
    ''' match, it returns a new Archivo_Ubicacion_Fila_BE holding only default values, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal idubicacion_fila As Integer) As Archivo_Ubicacion_Fila_BE
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim sql As String = "SELECT idubicacion_fila, ubicacion_fila, abreviado  FROM archivo_ubicacion_fila WHERE idubicacion_fila='" & idubicacion_fila & "' "

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New Archivo_Ubicacion_Fila_BE

        Try
            cmd.CommandTimeout = 100000000
            Using reader As DbDataReader = db.ExecuteReader(cmd)

                If reader.HasRows Then
                    While reader.Read()
                        ' DBNull columns become 0 or "". The loop keeps the values of the last row
                        ' read.
                        BE.IdUbicacion_Fila = IIf(IsDBNull(reader("idubicacion_fila")), 0, reader("idubicacion_fila"))
                        BE.Ubicacion_Fila = IIf(IsDBNull(reader("ubicacion_fila")), "", reader("ubicacion_fila"))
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
    ''' Changes ubicacion_fila and abreviado for BE.IdUbicacion_Fila. When no row has that id, 0
    ''' rows are affected, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Archivo_Ubicacion_Fila_BE) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand
        Dim sql As String = ""
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try

                    sql = "UPDATE archivo_ubicacion_fila SET ubicacion_fila=@ubicacion_fila, abreviado=@abreviado WHERE idubicacion_fila='" & BE.IdUbicacion_Fila & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@ubicacion_fila", DbType.String, If(BE.Ubicacion_Fila, ""))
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
    ''' Deletes by id and returns False, after rolling back, when no row matched.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idubicacion_fila As Integer) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(SPM.General.Conexion())
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim resultado As Integer = 0

        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try

                    sql = "delete archivo_ubicacion_fila where idubicacion_fila ='" & idubicacion_fila & "'"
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
                    ' Throw without an argument preserves the SqlException so the outer filter on
                    ' Number can still match it.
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
