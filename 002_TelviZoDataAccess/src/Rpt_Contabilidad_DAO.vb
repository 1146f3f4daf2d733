' Builds the DataSets behind the accounting reports: the voucher printout and its summary, the
' trial balance, the general ledger, the analytic ledger and the general journal. The two voucher
' methods run a parameterized inline query. They then patch each returned row in place, filling
' the company name and tax id from app settings and turning the month number into an eMeses name.
' The other four methods first run a SELECT that only defines typed, empty columns. They then call
' a stored procedure and copy each of its rows into that template table, reshaping columns on the
' way. Each method renames its result table to a fixed TB_ name, and any exception raised inside a
' Try block comes back out as a plain Exception that keeps only the message.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Rpt_Contabilidad_DAO
    ''' <summary>
    ''' Returns the detail lines of one voucher. Lines that match on every grouped column are merged
    ''' into one row, with their amounts summed into separate debit and credit columns for soles and
    ''' dollars.
    ''' </summary>
    Public Shared Function Listar_Voucher(ByVal IdVoucher As Integer) As DataSet
        ' empresa and ruc are empty placeholders filled in after the query runs. mes is cast to
        ' VARCHAR so the column can later hold a month name. For accounts starting with 2.1.05,
        ' documento is built from the first retention row linked to the voucher's idprovision;
        ' every other account uses the document abbreviation plus the line's document number. A
        ' null dh counts as D, and a null anulado counts as N. For example, a line with dh H and
        ' importe_soles 150 on a voucher that is not annulled gives debe_soles 0 and haber_soles
        ' 150.
        Dim sSql As String = "SELECT '' AS empresa,'' AS ruc,(c.codigo_libro + ' ' + d.descripcion) AS libro,c.anio,CAST(c.mes AS VARCHAR) AS mes,c.voucher,c.fecha,b.moneda,a.cuenta,analitico ,(case when left(a.cuenta,6)='2.1.05'  " & _
                            "    then (select top 1 'RT '+dbo.FormatNum(x.establecimiento,'000')+'-'+dbo.FormatNum(x.punto_emision,'000')+'-'+dbo.FormatNum(x.numero,'000000') from CABECERA_PROVISION_SRI_RETENCIONES x where x.idprovision=c.idprovision )      else (h.abreviado + ' ' + a.documento)   end)AS documento ,a.glosa, " & _
                            "debe_soles=sum(CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END),haber_soles=sum(CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END)," & _
                            "debe_dolares=sum(CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END),haber_dolares=sum(CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END),a.centro_costo,c.glosa AS glosa_cab," & _
                            "c.tipo_cambio AS tipo_cambio_cab,a.dh,e.descripcion AS cuenta_desc,i.persona AS razon_social,c.idprovision " & _
                            " FROM detalle_voucher a LEFT JOIN cabecera_voucher c ON a.idvoucher=c.idvoucher LEFT JOIN m_moneda b ON ISNULL(c.codigo_moneda,CASE WHEN ISNULL(c.moneda,'S')='S' THEN '01' ELSE '02' END)=b.codigo_moneda LEFT JOIN libro_contable d ON c.codigo_libro=d.codigo_libro" & _
                            " LEFT JOIN plan_contable_empresa_anio z ON z.idempresa=c.idempresa AND c.anio=z.anio" & _
                            " LEFT JOIN plan_contable e ON a.cuenta=e.cuenta AND z.idplancontable=e.idplancontable LEFT JOIN documentos h ON a.codigo_documento=h.codigo_documento LEFT JOIN m_personas i ON a.idpersona=i.idpersona " & _
                            "WHERE a.idvoucher=@P_IDVOUCHER group by c.anulado,a.dh,c.codigo_libro,d.descripcion,c.anio,c.mes,c.voucher,c.fecha,b.moneda,a.cuenta,a.analitico,h.abreviado,a.documento,a.glosa,e.descripcion,i.persona,a.centro_costo,c.glosa,c.tipo_cambio,c.idprovision/*,a.secuencia,a.secuencia_origen,a.centro_costo*/ ORDER BY ISNULL(a.dh,'D')"
        Dim cmd As Common.DbCommand
        ' These lines sit before the Try, so a failure while connecting or adding parameters
        ' reaches the caller without being rewrapped.
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@P_IDVOUCHER", DbType.Int32, IdVoucher)
        Dim dataSet As New DataSet
        Try
            ' CommandTimeout is in seconds, so this value effectively removes the time limit on
            ' the query.
            cmd.CommandTimeout = 100000000
            dataSet = db.ExecuteDataSet(cmd)
            ' The table name identifies the table for whatever consumes the DataSet, so renaming
            ' it breaks that binding.
            dataSet.Tables(0).TableName = "TB_VOUCHER"
            For Each row As DataRow In dataSet.Tables(0).Rows
                row("empresa") = ConfigurationManager.AppSettings("cabecera_reporte_empresa")
                row("ruc") = ConfigurationManager.AppSettings("ruc_empresa")
                ' CInt turns the text month, such as "3", back into a number, and casting it to
                ' eMeses gives the name of the member with that value. If no member has that
                ' value, ToString returns the digits themselves.
                row("mes") = CType(CInt(row("mes")), BusinessEntities.Definiciones.eMeses).ToString()
            Next
            ' Without AcceptChanges, the values patched in above would show as pending
            ' modifications rather than as the table's current state.
            dataSet.Tables(0).AcceptChanges()
            Return dataSet
        Catch ex As Exception
            ' Only the message survives here: the original exception type and stack trace are
            ' dropped.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    'IMPRESION VOUCHER: RESUMEN
    Public Shared Function Listar_Voucher_Resumen(ByVal IdVoucher As Integer) As DataSet
        ' Unlike Listar_Voucher, this query does no grouping and adds no empresa or ruc columns.
        ' It keeps only lines whose secuencia equals secuencia_origen, or lines with secuencia 0
        ' when secuencia_origen is null. A missing account or description comes back as an empty
        ' string instead of null.
        Dim sSql As String = "SELECT (c.codigo_libro + ' ' + d.descripcion) AS libro,c.anio,CAST(c.mes AS VARCHAR) AS mes,c.voucher,ISNULL(a.cuenta,'') AS cuenta,ISNULL(e.descripcion,'') AS cuenta_desc,debe_soles=CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END,haber_soles=CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_soles,0.0) ELSE 0.0 END) END,debe_dolares=CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='D' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END,haber_dolares=CASE WHEN ISNULL(c.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(a.dh,'D')='H' THEN ISNULL(a.importe_dolares,0.0) ELSE 0.0 END) END FROM detalle_voucher a LEFT JOIN cabecera_voucher c ON a.idvoucher=c.idvoucher LEFT JOIN libro_contable d ON c.codigo_libro=d.codigo_libro LEFT JOIN plan_contable_empresa_anio z ON z.idempresa=c.idempresa AND c.anio=z.anio LEFT JOIN plan_contable e ON a.cuenta=e.cuenta AND z.idplancontable=e.idplancontable WHERE a.idvoucher=@P_IDVOUCHER AND a.secuencia=ISNULL(a.secuencia_origen,0) ORDER BY ISNULL(a.dh,'D')"
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@P_IDVOUCHER", DbType.Int32, IdVoucher)
        Dim dataSet As New DataSet
        Try
            cmd.CommandTimeout = 100000000
            dataSet = db.ExecuteDataSet(cmd)
            dataSet.Tables(0).TableName = "TB_VOUCHER_RESUMEN"
            For Each row As DataRow In dataSet.Tables(0).Rows
                row("mes") = CType(CInt(row("mes")), BusinessEntities.Definiciones.eMeses).ToString()
            Next
            dataSet.Tables(0).AcceptChanges()
            Return dataSet
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Trial balance for a range of months in one year. Each account's closing balance goes into
    ''' exactly one of the debe_saldo or haber_saldo columns.
    ''' </summary>
    Public Shared Function Listar_Balance_Comprobacion(ByVal Anio As Integer, ByVal Mes_Inicio As Integer, ByVal Mes_Fin As Integer, ByVal Codigo_Moneda As String, ByVal Nivel As Integer) As DataSet
        ' This SELECT returns one row whose only job is to create a table with the report's column
        ' names and types. The row is discarded right afterwards.
        Dim Sql As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS cuenta,CAST('' AS VARCHAR) AS cuenta_nombre,CAST(0.0 AS DECIMAL) AS debe_anterior,CAST(0.0 AS DECIMAL) AS haber_anterior,CAST(0.0 AS DECIMAL) AS debe_mes,CAST(0.0 AS DECIMAL) AS haber_mes,CAST(0.0 AS DECIMAL) AS debe_saldo,CAST(0.0 AS DECIMAL) AS haber_saldo,CAST('' AS VARCHAR) AS corte,CAST('' AS VARCHAR) AS corte_desc,CAST('' AS VARCHAR) AS grupo,CAST('' AS VARCHAR) AS grupo_desc"
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(Sql)
        Dim dataset As New DataSet
        Dim dt As New DataTable
        Dim row_new As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dataset = db.ExecuteDataSet(cmd)
            ' This removes the single placeholder row so the table starts empty before the stored
            ' procedure rows are copied in.
            dataset.Tables(0).Rows.Clear()
            dataset.Tables(0).AcceptChanges()
            ' The template command is disposed before the variable is reused for the stored
            ' procedure call.
            cmd.Dispose()

            cmd = db.GetStoredProcCommand("USP_CONTABILIDAD_REPORTE_BALANCE_COMPROBACION_V_ECUADOR")
            cmd.CommandTimeout = 100000000
            ' The company id is read as text from app settings and sent as an Int32 parameter.
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES_INICIO", DbType.Int32, Mes_Inicio)
            db.AddInParameter(cmd, "@P_MES_FIN", DbType.Int32, Mes_Fin)
            db.AddInParameter(cmd, "@P_CODIGO_MONEDA", DbType.String, Codigo_Moneda)
            ' Nivel goes to @P_LENCUENTA, which controls the account-length level of the balance.
            db.AddInParameter(cmd, "@P_LENCUENTA", DbType.Int32, Nivel)
            db.AddInParameter(cmd, "@P_USUARIO", DbType.String, ConfigurationManager.AppSettings("usuario_id"))
            db.AddInParameter(cmd, "@P_MAQUINA", DbType.String, BusinessEntities.Definiciones.Maquina())
            dt = db.ExecuteDataSet(cmd).Tables(0)
            For Each row As DataRow In dt.Rows
                row_new = dataset.Tables(0).NewRow()
                row_new("empresa") = ConfigurationManager.AppSettings("cabecera_reporte_empresa")
                row_new("ruc") = ConfigurationManager.AppSettings("ruc_empresa")
                row_new("cuenta") = row("CUENTA")
                row_new("cuenta_nombre") = row("DESCRIPCION")
                row_new("debe_anterior") = row("DEBE_ANTERIOR")
                row_new("haber_anterior") = row("HABER_ANTERIOR")
                row_new("debe_mes") = row("DEBE_MENSUAL")
                row_new("haber_mes") = row("HABER_MENSUAL")
                ' The net balance is computed as (previous debit + period debit) minus (previous
                ' credit + period credit). A zero or positive result goes to debe_saldo; a
                ' negative result goes to haber_saldo as its absolute value. For example, 100 + 50
                ' - (30 + 200) = -80 gives debe_saldo 0 and haber_saldo 80.
                If (row("DEBE_ANTERIOR") + row("DEBE_MENSUAL") - (row("HABER_ANTERIOR") + row("HABER_MENSUAL"))) >= 0 Then
                    row_new("debe_saldo") = row("DEBE_ANTERIOR") + row("DEBE_MENSUAL") - (row("HABER_ANTERIOR") + row("HABER_MENSUAL"))
                    row_new("haber_saldo") = 0.0
                Else
                    row_new("debe_saldo") = 0.0
                    row_new("haber_saldo") = Math.Abs(row("DEBE_ANTERIOR") + row("DEBE_MENSUAL") - (row("HABER_ANTERIOR") + row("HABER_MENSUAL")))
                End If
                row_new("corte") = row("CORTE")
                ' A CORTE value of A labels the row as balance-sheet; any other value labels it as
                ' results.
                row_new("corte_desc") = IIf(row("CORTE") = "A", "ACTIVO Y PASIVO", "CUENTA RESULTADO")
                row_new("grupo") = row("GRUPO")
                ' grupo_desc receives the same GRUPO value as grupo, not a separate description.
                row_new("grupo_desc") = row("GRUPO")
                dataset.Tables(0).Rows.Add(row_new)
            Next
            dataset.Tables(0).AcceptChanges()
            dataset.Tables(0).TableName = "TB_BALANCE_COMPROBACION"
            Return dataset
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Mayor_General(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Codigo_Moneda As String, ByVal Cuenta_Inicio As String, ByVal Cuenta_Fin As String) As DataSet
        ' The template columns define the report layout. Each one is filled by a direct copy in
        ' the loop below.
        Dim Sql As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS cuenta,CAST('' AS VARCHAR) AS cuenta_nombre,CAST(0.0 AS DECIMAL) AS saldo_anterior,CAST(0.0 AS DECIMAL) AS saldo_final," & _
                            "CAST(0.0 AS DECIMAL) AS debe_mes,CAST(0.0 AS DECIMAL) AS haber_mes,CAST('' AS VARCHAR) AS grupo1,CAST('' AS VARCHAR) AS grupo2"
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(Sql)
        Dim dataset As New DataSet
        Dim dt As New DataTable
        Dim row_new As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dataset = db.ExecuteDataSet(cmd)
            dataset.Tables(0).Rows.Clear()
            dataset.Tables(0).AcceptChanges()
            cmd.Dispose()

            cmd = db.GetStoredProcCommand("USP_CONTABILIDAD_REPORTES_MAYOR_GENERAL")
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES_FIN", DbType.Int32, Mes)
            ' This procedure takes the currency under @P_MONEDA, while the trial balance uses
            ' @P_CODIGO_MONEDA.
            db.AddInParameter(cmd, "@P_MONEDA", DbType.String, Codigo_Moneda)
            db.AddInParameter(cmd, "@P_CUENTA_DESDE", DbType.String, Cuenta_Inicio)
            db.AddInParameter(cmd, "@P_CUENTA_HASTA", DbType.String, Cuenta_Fin)
            dt = db.ExecuteDataSet(cmd).Tables(0)
            For Each row As DataRow In dt.Rows
                row_new = dataset.Tables(0).NewRow()
                row_new("empresa") = ConfigurationManager.AppSettings("cabecera_reporte_empresa")
                row_new("ruc") = ConfigurationManager.AppSettings("ruc_empresa")
                row_new("cuenta") = row("CUENTA")
                row_new("cuenta_nombre") = row("DESCRIPCION")
                row_new("saldo_anterior") = row("SALDO_ANTERIOR")
                row_new("saldo_final") = row("SALDO_FINAL")
                row_new("debe_mes") = row("DEBE_MES")
                row_new("haber_mes") = row("HABER_MES")
                ' The two grouping levels come straight from the procedure's nombre_grupo and
                ' nombre_grupo2 columns.
                row_new("grupo1") = row("nombre_grupo")
                row_new("grupo2") = row("nombre_grupo2")
                dataset.Tables(0).Rows.Add(row_new)
            Next
            dataset.Tables(0).AcceptChanges()
            dataset.Tables(0).TableName = "TB_MAYOR_GENERAL"
            Return dataset
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Analytic ledger listing individual movements for a month range and an account range.
    ''' Generico is passed through unchanged to the procedure.
    ''' </summary>
    Public Shared Function Listar_Mayor_Analitico(ByVal Anio As Integer, ByVal Mes_Ini As Integer, ByVal Mes_Fin As Integer, ByVal Codigo_Moneda As String, ByVal Generico As String, ByVal Cuenta_Inicio As String, ByVal Cuenta_Fin As String) As DataSet
        ' GETDATE() is used only to give the fecha column a date type. Like the other placeholder
        ' values, it is thrown away with the template row.
        Dim Sql As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS grupo1,CAST('' AS VARCHAR) AS grupo2,CAST('' AS VARCHAR) AS grupo3,CAST('' AS VARCHAR) AS voucher_contable,GETDATE() AS fecha," & _
                            "CAST('' AS VARCHAR) AS analitico,CAST('' AS VARCHAR) AS documento,CAST('' AS VARCHAR) AS centro_costo,CAST('' AS VARCHAR) AS concepto," & _
                            "CAST(0.0 AS DECIMAL) AS debe,CAST(0.0 AS DECIMAL) AS haber, CAST('' AS VARCHAR) AS cliente "
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(Sql)
        Dim dataset As New DataSet
        Dim dt As New DataTable
        Dim row_new As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dataset = db.ExecuteDataSet(cmd)
            dataset.Tables(0).Rows.Clear()
            dataset.Tables(0).AcceptChanges()
            cmd.Dispose()

            cmd = db.GetStoredProcCommand("USP_CONTABILIDAD_REPORTES_MAYOR_ANALITICO_ecuador")
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES_INICIO", DbType.Int32, Mes_Ini)
            db.AddInParameter(cmd, "@P_MES_FIN", DbType.Int32, Mes_Fin)
            db.AddInParameter(cmd, "@P_MONEDA", DbType.String, Codigo_Moneda)
            db.AddInParameter(cmd, "@P_GENERICO", DbType.String, Generico)
            db.AddInParameter(cmd, "@P_CUENTA_DESDE", DbType.String, Cuenta_Inicio)
            db.AddInParameter(cmd, "@P_CUENTA_HASTA", DbType.String, Cuenta_Fin)
            dt = db.ExecuteDataSet(cmd).Tables(0)
            For Each row As DataRow In dt.Rows
                row_new = dataset.Tables(0).NewRow()
                row_new("empresa") = ConfigurationManager.AppSettings("cabecera_reporte_empresa")
                row_new("ruc") = ConfigurationManager.AppSettings("ruc_empresa")
                ' All three group headers start with the same account code, each followed by a
                ' different description level. For example, account 1.1.01 could give "1.1.01
                ' ACTIVO", "1.1.01 CAJA" and so on.
                row_new("grupo1") = row("CUENTA") & " " & row("DESCRIPCION_CUENTA_1")
                row_new("grupo2") = row("CUENTA") & " " & row("DESCRIPCION_CUENTA_2")
                row_new("grupo3") = row("CUENTA") & " " & row("DESCRIPCION_CUENTA_3")
                row_new("voucher_contable") = row("VOUCHER_CONTABLE")
                row_new("fecha") = row("FECHA")
                row_new("analitico") = row("ANALITICO")
                ' A null document code or number becomes an empty string before joining. So a code
                ' of FAC with a null number gives "FAC ", and both null give a single space.
                row_new("documento") = IIf(IsDBNull(row("CODIGO_DOCUMENTO")), "", row("CODIGO_DOCUMENTO")) & " " & IIf(IsDBNull(row("DOCUMENTO")), "", row("DOCUMENTO"))
                ' The source column name contains a space. This differs from CENTRO_COSTO in the
                ' general journal.
                row_new("centro_costo") = IIf(IsDBNull(row("CENTRO COSTO")), "", row("CENTRO COSTO"))
                row_new("concepto") = row("GLOSA")
                row_new("cliente") = row("cliente")
                ' IMPORTE is signed, and its sign decides the column. For example, -250 becomes
                ' haber 250 and debe 0, while 0 or any positive amount goes to debe.
                If row("IMPORTE") < 0 Then
                    row_new("debe") = 0.0
                    row_new("haber") = Math.Abs(row("IMPORTE"))
                Else
                    row_new("debe") = Math.Abs(row("IMPORTE"))
                    row_new("haber") = 0.0
                End If
                dataset.Tables(0).Rows.Add(row_new)
            Next
            dataset.Tables(0).AcceptChanges()
            dataset.Tables(0).TableName = "TB_MAYOR_ANALITICO"
            Return dataset
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' General journal for one month, filtered by currency and accounting book. The procedure
    ''' already returns separate DEBE and HABER columns, so no sign handling is needed here.
    ''' </summary>
    Public Shared Function Listar_Diario_General(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Codigo_Moneda As String, ByVal Codigo_Libro As String) As DataSet
        ' voucher is cast to INT, so the template column expects a number rather than text.
        Dim Sql As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS libro,CAST(0 AS INT) AS voucher,GETDATE() AS fecha," & _
                            "CAST('' AS VARCHAR) AS glosa,CAST(0.0 AS DECIMAL) AS tipo_cambio,CAST('' AS VARCHAR) AS cuenta,CAST('' AS VARCHAR) AS glosa_det," & _
                            "CAST('' AS VARCHAR) AS centro_costo,CAST(0.0 AS DECIMAL) AS debe,CAST(0.0 AS DECIMAL) AS haber"
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(Sql)
        Dim dataset As New DataSet
        Dim dt As New DataTable
        Dim row_new As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dataset = db.ExecuteDataSet(cmd)
            dataset.Tables(0).Rows.Clear()
            dataset.Tables(0).AcceptChanges()
            cmd.Dispose()

            cmd = db.GetStoredProcCommand("USP_CONTABILIDAD_REPORTES_DIARIO_GENERAL")
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES", DbType.Int32, Mes)
            db.AddInParameter(cmd, "@P_MONEDA", DbType.String, Codigo_Moneda)
            db.AddInParameter(cmd, "@P_CODIGO_LIBRO", DbType.String, Codigo_Libro)
            dt = db.ExecuteDataSet(cmd).Tables(0)
            For Each row As DataRow In dt.Rows
                row_new = dataset.Tables(0).NewRow()
                row_new("empresa") = ConfigurationManager.AppSettings("cabecera_reporte_empresa")
                row_new("ruc") = ConfigurationManager.AppSettings("ruc_empresa")
                row_new("libro") = row("LIBRO_CONTABLE")
                row_new("voucher") = row("VOUCHER")
                row_new("fecha") = row("FECHA")
                row_new("glosa") = row("GLOSA")
                row_new("tipo_cambio") = row("TIPO_CAMBIO")
                row_new("cuenta") = row("CUENTA")
                row_new("glosa_det") = row("GLOSA_DET")
                ' A null cost centre becomes an empty string, while the other copied columns keep
                ' whatever the procedure returns, DBNull included.
                row_new("centro_costo") = IIf(IsDBNull(row("CENTRO_COSTO")), "", row("CENTRO_COSTO"))
                row_new("debe") = row("DEBE")
                row_new("haber") = row("HABER")
                dataset.Tables(0).Rows.Add(row_new)
            Next
            dataset.Tables(0).AcceptChanges()
            ' TB_DIARIO_GENERAL is the name consumers use to find this table in the returned
            ' DataSet.
            dataset.Tables(0).TableName = "TB_DIARIO_GENERAL"
            Return dataset
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

End Class
