Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

''' <summary>
''' Reads payables data for the company set in the idempresa app setting. One query lists
''' cheque-book items flagged as unregistered advances, taken only from cheques that were issued,
''' are not voided and have a non-zero amount. A stored procedure lists the expense budget lines of
''' a project. Both methods build a SqlDatabase from General.Conexion() on each call and return the
''' first table of the result. Any failure is thrown again as a plain Exception. The advance listing
''' adds a Boolean "ok" column, set to False on every row, before it returns the table.
''' </summary>
Public Class Con_Cuenta_Por_Pagar_DAO
    Public Shared Function Listar_Egresos_Rendir(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        ' Each item's code comes in priority order: a non-empty partida wins (tipo PARTIDA), then
        ' a non-zero codigo_concepto (CONCEPTO), then cuenta (CUENTA). doc_cheque takes its label
        ' from secuencia: '0' RECIBO, '-1' CHEQUE DE GERENCIA, '-2' PAGO MASIVO, '-3' PAGO DE
        ' DETRACCION, and anything else CHEQUE. importe goes to importe_soles for currency '01'
        ' and to importe_dolares for '02', with 0.0 in the other column. The plan_contable join
        ' uses the chart assigned to the company for the year of e.fecha_emision.
        Dim Sql As String = "SELECT a.codigo_banco,a.cuenta_banco," & _
        "a.secuencia,a.cheque,a.item,(b.caja_banco + ' ' + d.abreviado + ' ' + c.descripcion) AS cuenta_banco_desc," & _
        "doc_cheque=CASE WHEN a.secuencia='0' THEN 'RECIBO # ' + CAST(a.cheque AS VARCHAR)" & _
        " WHEN  a.secuencia='-1' THEN 'CHEQUE DE GERENCIA # ' + CAST(a.cheque AS VARCHAR)" & _
        " WHEN  a.secuencia='-2' THEN 'PAGO MASIVO # ' + CAST(a.cheque AS VARCHAR)" & _
        " WHEN  a.secuencia='-3' THEN 'PAGO DE DETRACCION # ' + CAST(a.cheque AS VARCHAR) ELSE 'CHEQUE # ' + CAST(a.cheque AS VARCHAR) END," & _
        "codigo=CASE WHEN ISNULL(a.partida,'')='' THEN " & _
        "CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN ISNULL(a.cuenta,'') ELSE CAST(a.codigo_concepto AS VARCHAR) END ELSE a.partida END," & _
        "descripcion=CASE WHEN ISNULL(a.partida,'')='' THEN " & _
        "CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN ISNULL(h.descripcion,'') ELSE g.descripcion END ELSE f.partida_nombre END," & _
        "tipo=CASE WHEN ISNULL(a.partida,'')='' THEN " & _
        "CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN 'CUENTA' ELSE 'CONCEPTO' END ELSE 'PARTIDA' END," & _
        " importe_soles=CASE WHEN c.codigo_moneda='01' THEN a.importe ELSE 0.0 END," & _
        "importe_dolares=CASE WHEN c.codigo_moneda='02' THEN a.importe ELSE 0.0 END," & _
        "a.dh,e.fecha_emision,i.persona,a.tipo_cambio," & _
        "j.proyecto,a.item,ISNULL(e.idauditoria,0) AS idauditoria,k.estado,e.codigo_estado," & _
        "ISNULL(a.cuenta,'') AS cuenta,ISNULL(a.partida,'') AS partida,ISNULL(a.dtc,0.0) AS dtc," & _
        "ISNULL(a.codigo_concepto,0) AS codigo_concepto,a.glosa,a.importe,a.tipo_persona,a.idpersona,a.analitico_contable,ISNULL(a.codigo_documento,'') AS codigo_documento,ISNULL(a.documento,'') AS documento," & _
        "a.codigo_moneda,ISNULL(a.centro_costo,'') AS centro_costo,ISNULL(a.adelanto,'N') AS adelanto," & _
        "ISNULL((l.abreviado + ' ' + a.documento),'') AS doc," & _
        "compensado=CASE WHEN ISNULL(a.idcompensacion,0)>0 or ISNULL(a.idliquidacion,0)>0 THEN 'S' ELSE 'N' END," & _
        "ISNULL(dbo.FormatNum(m.voucher,'0000'),'0000') AS voucher,(ISNULL(dbo.FormatNum(m.mes,'00'),'00')+'-'+ISNULL(m.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(m.voucher,'0000'),'0000')) AS comprobante," & _
        "ISNULL(a.idanexo,0) AS idanexo,ISNULL(n.anexo,'') AS anexo " & _
        "FROM detalle_chequera_item a " & _
        "LEFT JOIN m_cajabanco b ON a.codigo_banco=b.codigo_banco " & _
        "LEFT JOIN m_cuentabanco c ON a.idempresa=c.idempresa AND a.codigo_banco=c.codigo_banco AND a.cuenta_banco=c.cuenta_banco " & _
        "LEFT JOIN m_moneda d ON c.codigo_moneda=d.codigo_moneda " & _
        "LEFT JOIN detalle_chequera e ON a.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco AND a.secuencia=e.secuencia AND a.cheque=e.cheque " & _
        "LEFT JOIN m_partidas f ON a.partida=f.partida " & _
        "LEFT JOIN concepto_contable g ON a.codigo_concepto=g.codigo_concepto " & _
        "LEFT JOIN plan_contable_empresa_anio z ON a.idempresa=z.idempresa AND YEAR(e.fecha_emision)=z.anio " & _
        "LEFT JOIN plan_contable h ON a.cuenta=h.cuenta AND z.idplancontable=h.idplancontable " & _
        "LEFT JOIN m_personas i ON a.idpersona=i.idpersona " & _
        "LEFT JOIN proyectos j ON e.idproyecto=j.idproyecto " & _
        "LEFT JOIN m_estados k ON e.codigo_estado=k.codigo_estado " & _
        "LEFT JOIN documentos l ON a.codigo_documento=l.codigo_documento " & _
        "LEFT JOIN cabecera_voucher m ON e.idvoucher=m.idvoucher " & _
        "LEFT JOIN plan_contable_anexo n ON a.idanexo=n.idanexo " & _
        "WHERE a.no_registrado='S' AND ISNULL(a.adelanto,'N')='S' AND a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND ISNULL(e.flag_emitido,'N')='S' AND ISNULL(e.flag_anulado,'N')<>'S' AND ISNULL(e.importe,0.0)<>0.0 "
        ' A Date equals Nothing when it holds its default value, so the range applies only when
        ' both dates were set. The upper bound is Fecha_Fin at 23:59, so the last day is included
        ' up to that minute.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            Sql &= "AND e.fecha_emision BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is appended as written after AND. It must be a complete SQL condition that uses
        ' this query's aliases, such as a or e.
        If Filtro <> "" Then
            Sql &= "AND " & Filtro
        End If
        Dim ObjetoDatos As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = ObjetoDatos.GetSqlStringCommand(Sql)
        Dim Dt As New DataTable
        Dim dcc As New DataColumn
        Try
            ' CommandTimeout counts seconds, so this value lets long queries run essentially
            ' without a limit.
            cmd.CommandTimeout = 100000000
            Dt = ObjetoDatos.ExecuteDataSet(cmd).Tables(0)
            ' The "ok" column is added and filled with False on every row. AcceptChanges is called
            ' again so the rows start as Unchanged and only later edits show as modifications.
            dcc = New DataColumn
            dcc.DataType = Type.GetType("System.Boolean")
            dcc.ColumnName = "ok"
            Dt.Columns.Add(dcc)
            Dt.AcceptChanges()
            Dim dr As DataRow
            For Each dr In Dt.Rows
                dr("ok") = False
            Next
            Dt.AcceptChanges()
            Return Dt
        Catch ex As Exception
            ' Only the message is carried over; the original exception type and stack trace are
            ' not passed to the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs sp_visor_partidas_gasto for the configured company and the given project, then returns
    ''' its first result table as it is, with no "ok" column added.
    ''' </summary>
    Public Shared Function Listar_Partidas_Gasto(ByVal IdProyecto As Integer) As DataTable
        Dim ObjetoDatos As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = ObjetoDatos.GetStoredProcCommand("sp_visor_partidas_gasto")
        Try
            cmd.CommandTimeout = 100000000
            ' The app setting is a string sent as DbType.Int32, so it must hold an integer for the
            ' call to succeed.
            ObjetoDatos.AddInParameter(cmd, "@idempresa", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            ObjetoDatos.AddInParameter(cmd, "@idproyecto", DbType.Int32, IdProyecto)
            Return ObjetoDatos.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
