' Reads and updates the operations settings in parametros_operaciones, a flag and a maximum count
' of incidents per day, through a SqlDatabase built from General.Conexion. Obtener fills a
' Parametro_Operaciones_BE that a caller can change and pass to Actualiza, which writes both
' values back by IdParametro.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Parametro_Operaciones_DAO


    Public Shared Function Obtener() As Parametro_Operaciones_BE
        Dim db As New SqlDatabase(General.Conexion)
        ' There is no WHERE clause, so every row is read and the loop keeps the values of the last
        ' row returned, or the BE's defaults when the table is empty.
        Dim strCommand As String = "SELECT idparametro, flag_cant_max_inc_dia, cant_max_incidentes_dia " & _
                   " from parametros_operaciones "
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        Dim BE As New Parametro_Operaciones_BE
        Try
            cmd.CommandTimeout = 100000000
            Using reader As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If reader.HasRows Then
                    While (reader.Read)
                        ' NULL columns are replaced by "0" for the id and an empty string for the
                        ' two settings.
                        BE.IdParametro = IIf(IsDBNull(reader("IdParametro")), "0", reader("IdParametro"))
                        BE.Flag_Cant_Max_Inc_Dia = IIf(IsDBNull(reader("flag_cant_max_inc_dia")), "", reader("flag_cant_max_inc_dia"))
                        BE.Cant_Max_Incidentes_Dia = IIf(IsDBNull(reader("cant_max_incidentes_dia")), "", reader("cant_max_incidentes_dia"))
                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Actualiza(ByVal BE As Parametro_Operaciones_BE) As Boolean
        ' IdParametro is written into the SQL text, while both settings are sent as string
        ' parameters, with Nothing sent as an empty string.
        Dim strCommand As String = "UPDATE parametros_operaciones SET  " & _
        " flag_cant_max_inc_dia =@Flag_Cant_Max_Inc_Dia" & _
        " , cant_max_incidentes_dia =@Cant_Max_Incidentes_Dia" & _
        " WHERE IdParametro=" & BE.IdParametro

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        db.AddInParameter(cmd, "@Flag_Cant_Max_Inc_Dia", DbType.String, If(BE.Flag_Cant_Max_Inc_Dia, ""))
        db.AddInParameter(cmd, "@Cant_Max_Incidentes_Dia", DbType.String, If(BE.Cant_Max_Incidentes_Dia, ""))

        Try
            Using Conexion As System.Data.Common.DbConnection = db.CreateConnection
                Conexion.Open()
                Dim Transaccion As System.Data.Common.DbTransaction = Conexion.BeginTransaction()
                Try
                    cmd.CommandTimeout = 100000000
                    ' Commits only when exactly one row was updated; zero rows, such as for an
                    ' unknown IdParametro, lead to rollback and False.
                    Dim Retorno As Boolean = (db.ExecuteNonQuery(cmd, Transaccion) = 1)
                    If Retorno Then
                        cmd.Dispose()
                        db.ExecuteNonQuery(cmd, Transaccion)
                        Transaccion.Commit()

                        Return True
                    End If
                    Transaccion.Rollback()
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function


End Class
