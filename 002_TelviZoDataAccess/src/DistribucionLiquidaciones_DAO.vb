' Data access for seller settlements: one function reads a seller's open settlements with the
' seller's name, the other builds the next settlement identifier. Both connect through the shared
' connection string and rethrow any error as a new Exception that keeps only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.Common


Public Class DistribucionLiquidaciones_DAO
    Public Shared Function buscaLiquidacionAbierta(ByVal idvendedor As Integer) As DataTable
        ' The left join keeps settlements whose seller has no matching row, leaving vendedor null;
        ' only rows with flag_cerrado 'N' come back.
        Dim strQuery As String = "select idliquidacion,fecha_inicio,b.vendedor,a.idvendedor,flag_cerrado from distribucion_liquidacion a with (nolock) left join clientes_vendedores b with (nolock) on a.idvendedor=b.idvendedor where a.idvendedor=@idvendedor and flag_cerrado='N'"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcommand As DbCommand = db.GetSqlStringCommand(strQuery)
        db.AddInParameter(dbcommand, "@idvendedor", DbType.Int32, idvendedor)
        Try
            dbcommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function nuevaLiquidacion(ByVal idvendedor As Integer) As String
        Dim correlativo As Integer
        Dim strQuery As String = "select idliquidacion from distribucion_liquidacion order by idliquidacion desc"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbcommand As DbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbcommand = db.GetSqlStringCommand(strQuery)
            dbcommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbcommand)
                If dr.HasRows Then
                    Do While dr.Read
                        ' Only the first row of the descending order is used: its last four
                        ' characters are parsed and incremented, so an id ending "0057" gives 58.
                        correlativo = CInt(Val(Right(CStr(dr.Item("idliquidacion")), 4)) + 1)
                        Exit Do
                    Loop
                Else
                    ' An empty table starts the counter at 100.
                    correlativo = 100
                End If
                dr.Close()
            End Using
            ' The first eight characters of MiFecha(Now()) are followed by the counter padded to
            ' four digits, so 58 becomes "0058".
            Return (Left((BusinessEntities.Definiciones.MiFecha(Now())), 8) & Format(correlativo, "0000"))
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try
    End Function

End Class
