Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Provision_DAO

    ''' <summary>
    ''' The detail lines of the provision (detalle_provision) in sequence, each with the date,
    ''' exchange rate and currency of its header, as the voucher builders read them.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdProvision As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' Every detail column is wrapped in ISNULL, so callers get '' or 0 rather than DBNull.
        ' This is the reverse of Nuevo, which writes empty strings and zero ids as NULL. The
        ' header columns fecha, tipo_cambio and codigo_moneda come back exactly as stored. The
        ' inner join drops any detail whose header row is missing, and the nolock hints let the
        ' read see uncommitted rows.
        Dim sql As String = "SELECT d.secuencia,ISNULL(d.dh,'') AS dh,ISNULL(d.glosa,'') AS glosa,ISNULL(d.cuenta,'') AS cuenta," &
                            "ISNULL(d.partida,'') AS partida,ISNULL(d.codigo_concepto,0) AS codigo_concepto,ISNULL(d.idanexo,0) AS idanexo," &
                            "ISNULL(d.tipo_persona,0) AS tipo_persona,ISNULL(d.idpersona,0) AS idpersona,ISNULL(d.codigo_documento,'') AS codigo_documento," &
                            "ISNULL(d.documento,'') AS documento,ISNULL(d.centro_costo,'') AS centro_costo,ISNULL(d.analitico_contable,'') AS analitico_contable," &
                            "ISNULL(d.importe_soles,0) AS importe_soles,ISNULL(d.importe_dolares,0) AS importe_dolares," &
                            "c.fecha,c.tipo_cambio,c.codigo_moneda " &
                            "FROM detalle_provision d WITH (nolock) INNER JOIN cabecera_provision c WITH (nolock) ON d.idprovision=c.idprovision " &
                            "WHERE d.idprovision=@idprovision ORDER BY d.secuencia"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        ' The id goes in as a typed parameter, so it is never spliced into the SQL text.
        db.AddInParameter(cmd, "@idprovision", DbType.Int32, IdProvision)
        Try
            cmd.CommandTimeout = 100000000
            ' The first table of the data set holds the result. An id with no details gives an
            ' empty table that still has all its columns.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message is passed on, and the original exception type and stack trace are
            ' lost.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
