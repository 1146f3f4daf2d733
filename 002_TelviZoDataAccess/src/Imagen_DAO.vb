' Reads and writes rows of the imagenes table, each keyed by an image type and an index number.
' Nuevo adds a row without image bytes inside the caller's transaction. Obtener lists the rows for
' a type and index. Actualiza stores bytes for one idimagen, such as one Obtener returned. Each
' method builds its own SqlDatabase from the shared connection string and rethrows failures as a
' plain Exception carrying only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class Imagen_DAO
    Public Shared Function Nuevo(Tipo As eTipoImagen, IDIndice As Integer, transaction As DbTransaction) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Sql As String = "INSERT INTO imagenes(idtipo,idindice) " & _
                            "VALUES (@idtipo,@idindice)"

        Dim cmdSql As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            cmdSql.CommandTimeout = 100000000
            ' CByte throws OverflowException for an enum value outside 0 to 255, and that error
            ' surfaces here as the rethrown Exception.
            db.AddInParameter(cmdSql, "@idtipo", DbType.Byte, CByte(Tipo))
            db.AddInParameter(cmdSql, "@idindice", DbType.Int32, IDIndice)
            ' Runs inside the caller's transaction, so the row is committed or rolled back with
            ' the caller's other work, and the method returns True only when exactly one row was
            ' inserted.
            Return db.ExecuteNonQuery(cmdSql, transaction) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener(Tipo As eTipoImagen, IDIndice As Integer) As DataTable
        Dim dbManager As New SqlDatabase(BusinessEntities.General.Conexion)

        ' A NULL imagen comes back as an empty value rather than DBNull, while obs keeps its
        ' NULLs.
        Dim sqlCommand As String = "SELECT idimagen,ISNULL(imagen,'') AS imagen,obs " & _
                                    "FROM imagenes WHERE idtipo=@idtipo AND idindice=@idindice"

        Dim cmd As DbCommand = dbManager.GetSqlStringCommand(sqlCommand)
        Try
            cmd.CommandTimeout = 100000000
            dbManager.AddInParameter(cmd, "@idtipo", DbType.Byte, CByte(Tipo))
            dbManager.AddInParameter(cmd, "@idindice", DbType.Int32, IDIndice)
            ' Runs outside any transaction and returns an empty table when nothing matches.
            Return dbManager.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(IDImagen As Integer, Imagen() As Byte) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetStoredProcCommand("carga_foto")

        Try
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@idimagen", DbType.Int32, IDImagen)
            db.AddInParameter(cmd, "@imagen", DbType.Binary, Imagen)
            ' Any nonzero count is success, including the -1 that ADO.NET reports when the
            ' procedure suppresses row counts.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try
    End Function
End Class
