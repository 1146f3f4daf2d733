' Returns one row per distinct reservation gloss and hour recorded in tmp_detalle_documento for
' the configured company and branch on the current day.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class Documento_Caja_DAO
    
    Public Shared Function ListaTemporalGlosa() As DataTable
        Dim cmd As DbCommand
        Dim dataB As SqlDatabase
        Dim sql As String

        ' The GROUP BY has no aggregates, so it only removes duplicate hora_reserva and
        ' glosa_reserva pairs.
        sql = "select glosa_reserva,hora_reserva from tmp_detalle_documento where codigo_empresa=@codigo_empresa " & _
              "and year(fecha_reserva)=@anio and month(fecha_reserva)=@mes and day(fecha_reserva)=@dia " & _
              "and idsucursal=@idsucursal group by hora_reserva,glosa_reserva "
        dataB = New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = dataB.GetSqlStringCommand(sql)
        ' The company code is the configured idempresa with a leading "0", so "5" becomes "05".
        dataB.AddInParameter(cmd, "@codigo_empresa", DbType.String, "0" & ConfigurationManager.AppSettings("idempresa"))
        ' Now is read once so the year, month and day all come from the same instant, even at
        ' midnight.
        Dim hoy As DateTime = Now
        dataB.AddInParameter(cmd, "@anio", DbType.Int32, hoy.Year)
        dataB.AddInParameter(cmd, "@mes", DbType.Int32, hoy.Month)
        dataB.AddInParameter(cmd, "@dia", DbType.Int32, hoy.Day)
        ' If idsucursal is not configured, only rows with an empty branch match.
        dataB.AddInParameter(cmd, "@idsucursal", DbType.String, If(ConfigurationManager.AppSettings("idsucursal"), ""))
        Try
            Return dataB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message())
        End Try
    End Function
End Class
