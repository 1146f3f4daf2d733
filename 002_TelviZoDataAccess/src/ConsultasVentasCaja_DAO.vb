' Builds two SQL Server reports over cash-register sales documents and returns each as a
' DataTable, limited to the company code read from app settings. Each method assembles a SELECT
' string, appends optional filters, binds the company code as a parameter, and runs it through a
' SqlDatabase opened on General.Conexion(). The first lists sold product lines with signed
' quantities, cost and margin. The second lists card and cheque payments by joining two SELECTs
' with UNION ALL. Both read from the start day's midnight through 23:59 of the end day.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common

Partial Public Class ConsultasVentasCaja_DAO
    ''' <summary>
    ''' Document code '003' negates quantity and amounts, so those lines subtract from totals. Cost
    ''' is the signed total divided by "1." followed by the igv setting, times 0.75. For example, a
    ''' setting of 18 and a total of 118 gives 118/1.18 = 100, so cost is 75 and utilidad is 43.
    ''' </summary>
    Public Shared Function Listar_Consignaciones(ByVal Codigo_Proveedor As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim consulta As DbCommand
        ' The documento label takes a two-letter prefix from the document code and flag_docmanual
        ' ('001' with 'S' gives "FT "), followed by b.documento. Other codes leave the CASE NULL,
        ' which makes the whole label NULL under SQL Server's default null concatenation. The
        ' supplier join uses the product's own supplier unless that is NULL or 0, then falls back
        ' to the generic product's supplier.
        Dim sql As String = "SELECT f.marca,a.codigo_producto,c.codigo_color,c.codigo_diseno,a.precio_unitario,(a.cantidad * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) AS cantidad,(a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total,(((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) / 1." & CInt(Configuration.ConfigurationManager.AppSettings("igv")) & ") * .75) AS costo,((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) - (((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) / 1." & CInt(Configuration.ConfigurationManager.AppSettings("igv")) & ") * .75)) AS utilidad,b.fecha,c.producto,e.auxiliar,documento=CASE b.codigo_documento WHEN '000' THEN CASE WHEN b.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN b.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN b.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN b.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  b.documento " & _
                            "FROM detalle_documento_caja a " & _
                            "LEFT JOIN cabecera_documento_caja b ON a.codigo_movimiento_caja=b.codigo_movimiento_caja AND a.codigo_empresa=b.codigo_empresa " & _
                            "LEFT JOIN m_productos c ON a.codigo_producto=c.codigo_producto AND a.codigo_empresa=c.codigo_empresa " & _
                            "LEFT JOIN m_generico_productos d ON c.codigo_generico=d.codigo_generico AND a.codigo_empresa=d.codigo_empresa " & _
                            "LEFT JOIN m_auxiliares e ON a.codigo_empresa=e.codigo_empresa AND e.tipo_auxiliar='02' AND e.codigo_auxiliar=CASE WHEN ISNULL(c.codigo_auxiliar_proveedor,0)=0 THEN d.codigo_auxiliar_proveedor ELSE c.codigo_auxiliar_proveedor END " & _
                            "LEFT JOIN m_marcas f ON c.codigo_marca=f.codigo_marca " & _
                            "WHERE b.codigo_estado<>'05' AND a.codigo_empresa=@codigo_empresa AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' This filters only the product's own supplier column, not the generic fallback used in
        ' the join; zero or negative values list every supplier.
        If Codigo_Proveedor > 0 Then
            sql += "AND c.codigo_auxiliar_proveedor='" & Codigo_Proveedor & "' "
        End If

        Dim oDB As New SqlDatabase(General.Conexion())
        consulta = oDB.GetSqlStringCommand(sql)
        ' A missing codigo_empresa setting binds an empty string, which normally matches no rows.
        oDB.AddInParameter(consulta, "@codigo_empresa", DbType.String, If(Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))

        Try
            consulta.CommandTimeout = 100000000
            Return oDB.ExecuteDataSet(consulta).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into the new exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The first SELECT reads instalment rows, dated by the movimiento_documento_caja row that has
    ''' the same movement, payment form and total. The second reads cheque payments, where
    ''' importe_total is the sum of all cheque payments in that movement. Its fecha_pago is the
    ''' payment date plus the form's cheque_dias, so 30 days after 1 March gives 31 March.
    ''' </summary>
    Public Shared Function Listar_Tarjetas_Cheques(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim consulta As DbCommand
        Dim sql As String = "SELECT b.forma_pagoventa,a.importe_total,a.importe AS importe_pago,a.fecha AS fecha_pago " & _
                            "FROM movimiento_cajaventa_cuotas a " & _
                            "LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa " & _
                            "LEFT JOIN cabecera_documento_caja c ON a.codigo_movimiento_caja=c.codigo_movimiento_caja AND a.codigo_empresa=c.codigo_empresa " & _
                            "LEFT JOIN movimiento_documento_caja d ON a.codigo_movimiento_caja=d.codigo_movimiento_caja AND a.codigo_empresa=d.codigo_empresa AND a.codigo_forma_pagoventa=d.codigo_forma_pagoventa AND a.importe_total=d.importe_total " & _
                            "WHERE c.codigo_estado<>'05' AND a.codigo_empresa=@codigo_empresa AND d.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' The bank filter applies only when both bank code and account are given; this branch
        ' checks the instalment's own bank columns.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then sql += "AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco "
        sql += "UNION ALL " & _
            "SELECT b.forma_pagoventa,(SELECT SUM(d.importe_total) FROM movimiento_documento_caja d LEFT JOIN m_forma_pagoventa e ON d.codigo_forma_pagoventa=e.codigo_forma_pagoventa WHERE a.codigo_empresa=d.codigo_empresa AND a.codigo_movimiento_caja=d.codigo_movimiento_caja AND e.flag_cheque='S') AS importe_total,a.importe_total AS importe_pago,DATEADD(day,ISNULL(b.cheque_dias,0),a.fecha) AS fecha_pago " & _
                            "FROM movimiento_documento_caja a " & _
                            "LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa " & _
                            "LEFT JOIN cabecera_documento_caja c ON a.codigo_empresa=c.codigo_empresa AND a.codigo_movimiento_caja=c.codigo_movimiento_caja " & _
                            "WHERE c.codigo_estado<>'05' AND b.flag_cheque='S' AND a.codigo_empresa=@codigo_empresa AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' This branch checks the bank on the document header instead of the payment row.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then sql += "AND c.codigo_banco=@codigo_banco AND c.cuenta_banco=@cuenta_banco "

        Dim oDB As New SqlDatabase(General.Conexion())
        consulta = oDB.GetSqlStringCommand(sql)
        oDB.AddInParameter(consulta, "@codigo_empresa", DbType.String, If(Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        ' Parameters are added under the same condition as the two filters, so every placeholder
        ' in the SQL is bound.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            oDB.AddInParameter(consulta, "@codigo_banco", DbType.String, Codigo_Banco)
            oDB.AddInParameter(consulta, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        Try
            ' CommandTimeout is in seconds.
            consulta.CommandTimeout = 100000000
            Return oDB.ExecuteDataSet(consulta).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
