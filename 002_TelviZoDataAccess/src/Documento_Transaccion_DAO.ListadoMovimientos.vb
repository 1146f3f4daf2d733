' Reads payment movements from movimiento_documento into a DataTable for display, either by a
' distribution id or by date range and seller. Both methods use the same SELECT, which splits each
' amount into two currency columns and builds a text label "doc" for the movement's source; only
' the WHERE clause and its parameters differ. Each call opens its own SqlDatabase from
' General.Conexion() and keeps no state between calls.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Cobranzas
Imports TelviZo.BusinessEntities.Distribucion
Imports TelviZo.BusinessEntities.Ventas
Imports TelviZo.BusinessEntities.cajabanco
Imports TelviZo.BusinessEntities.Reporting
Partial Public Class Documento_Transaccion_DAO


    Public Shared Function ListaTodosMovimientosPorOD(ByVal iddistribucion As Integer) As DataTable
        Dim dbComand As DbCommand
        Dim dbBase As New SqlDatabase(General.Conexion())
        ' The CASE takes the first branch that matches, so the order decides the label. A row with
        ' idliquidacion=5 and secuencia=0 reads 'LIQUIDACION # 5', not 'RECIBO'. A row with all
        ' three ids at zero and secuencia=3, cheque=123 reads 'CHEQUE # 123 EN ' plus bank,
        ' currency and account. Amounts whose codigo_moneda is neither '01' nor '02' come out as
        ' 0.0 in both columns. The LEFT JOINs keep movements that have no header or bank match.
        ' The account join also needs the header's idempresa. Under SQL Server's default null
        ' handling, a missing bank, currency or account makes the whole bank-based label NULL.
        Dim strSQL As String = "SELECT a.movimiento,a.fecha,a.tipo_cambio,ISNULL(a.idauditoria,0) AS idauditoria,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_mn ELSE 0.0 END,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_me ELSE 0.0 END,doc=CASE WHEN a.idcompensacion>0 THEN 'COMPENSACION # ' + CAST(a.idcompensacion AS VARCHAR) WHEN a.idliquidacion>0 THEN 'LIQUIDACION # ' + CAST(a.idliquidacion AS VARCHAR) WHEN a.idfinanciamiento>0 THEN 'FINACIAMIENTO # ' + CAST(a.idfinanciamiento AS VARCHAR) WHEN a.secuencia IS NULL THEN 'COBRANZA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=0 THEN 'RECIBO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-1 THEN 'CHEQUE DE GERENCIA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-2 THEN 'PAGO MASIVO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-3 THEN 'PAGO DE DETRACCION # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia>0 THEN 'CHEQUE # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) END FROM movimiento_documento a LEFT JOIN cabecera_documento b ON a.idtransaccion=b.idtransaccion LEFT JOIN m_cajabanco d ON a.codigo_banco=d.codigo_banco LEFT JOIN m_cuentabanco e ON b.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco LEFT JOIN m_moneda c ON e.codigo_moneda=c.codigo_moneda WHERE a.iddistribucion=@1"
        dbComand = dbBase.GetSqlStringCommand(strSQL)
        dbComand.CommandTimeout = 100000000

        ' The parameter is typed Int32, so the distribution id is sent as a value and never
        ' spliced into the SQL text.
        dbComand.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.Int32)))
        dbComand.Parameters("@1").Value = iddistribucion


        Try
            ' The query returns a single result set, so Tables(0) holds all matching rows. It is
            ' empty when nothing matches.
            Return dbBase.ExecuteDataSet(dbComand).Tables(0)
        Catch ex As System.Exception
            ' Only the message of the original error is passed on to callers.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function ListaTodosMovimientosPorFechas(ByVal desde As Date, ByVal hasta As Date, ByVal idvendedor As Integer) As DataTable
        Dim dbComand As DbCommand
        Dim dbBase As New SqlDatabase(General.Conexion())
        ' The WHERE tests header columns (b.codigo_forpag, b.idvendedor). A movement without a
        ' cabecera_documento row fails those tests, so this query returns only movements that have
        ' a header. BETWEEN includes both end dates.
        Dim strSQL As String = "SELECT a.movimiento,a.fecha,a.tipo_cambio,ISNULL(a.idauditoria,0) AS idauditoria,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_mn ELSE 0.0 END,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_me ELSE 0.0 END,doc=CASE WHEN a.idcompensacion>0 THEN 'COMPENSACION # ' + CAST(a.idcompensacion AS VARCHAR) WHEN a.idliquidacion>0 THEN 'LIQUIDACION # ' + CAST(a.idliquidacion AS VARCHAR) WHEN a.idfinanciamiento>0 THEN 'FINACIAMIENTO # ' + CAST(a.idfinanciamiento AS VARCHAR) WHEN a.secuencia IS NULL THEN 'COBRANZA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=0 THEN 'RECIBO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-1 THEN 'CHEQUE DE GERENCIA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-2 THEN 'PAGO MASIVO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia=-3 THEN 'PAGO DE DETRACCION # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) WHEN a.secuencia>0 THEN 'CHEQUE # ' + CAST(a.cheque AS VARCHAR) + ' EN ' +  (d.caja_banco + ' ' + c.abreviado + ' ' + e.descripcion) END FROM movimiento_documento a LEFT JOIN cabecera_documento b ON a.idtransaccion=b.idtransaccion LEFT JOIN m_cajabanco d ON a.codigo_banco=d.codigo_banco LEFT JOIN m_cuentabanco e ON b.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco LEFT JOIN m_moneda c ON e.codigo_moneda=c.codigo_moneda WHERE b.codigo_forpag='002' and  a.fecha between @1 and @2 and b.idvendedor=@3 "
        dbComand = dbBase.GetSqlStringCommand(strSQL)
        dbComand.CommandTimeout = 100000000

        dbComand.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.String)))
        ' Only the first eight characters of Definiciones.MiFecha's result are sent. SQL Server
        ' converts that string when it compares it with a.fecha.
        dbComand.Parameters("@1").Value = Definiciones.MiFecha(desde).Substring(0, 8)

        dbComand.Parameters.Add(New SqlClient.SqlParameter("@2", GetType(System.String)))
        dbComand.Parameters("@2").Value = Definiciones.MiFecha(hasta).Substring(0, 8)

        dbComand.Parameters.Add(New SqlClient.SqlParameter("@3", GetType(System.Int32)))
        ' Rows are limited to one seller. There is no option to match all sellers.
        dbComand.Parameters("@3").Value = idvendedor

        Try
            Return dbBase.ExecuteDataSet(dbComand).Tables(0)
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

End Class
