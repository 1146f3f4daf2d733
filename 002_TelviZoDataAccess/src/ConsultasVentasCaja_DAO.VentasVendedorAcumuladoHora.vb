Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.SqlCe
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities


Partial Public Class ConsultasVentasCaja_DAO

    ''' <summary>
    ''' Builds one row per store and seller for the whole range. It first computes per-day
    ''' values; the outer query sums the amounts, tickets and units and divides those totals for
    ''' the average ticket and the units per ticket.
    ''' </summary>
    Public Shared Function VentasVendedorDetalleAcumulado(ByVal Fecha_Incio As Date,
                                                          ByVal Fecha_Fin As Date,
                                                          ByVal miTienda As String) As DataTable
        ' The inner query groups headers by store, seller and document date, then joins three
        ' per-day subtotals on that key. XX counts ticket headers, leaving out state '05',
        ' previous-balance documents and codes '003', '026' and '069'. YY sums totals over all
        ' codes. ZZ adds the units of counted documents and subtracts the units of the listed
        ' codes. The outer query never reads the inner TicketPromedio or Und/Ticket, and the *1.0
        ' forces decimal division: 45 units over 30 tickets gives 1.50, not 1.
        Dim sql As String = "select Sucursal,Asesor,CodigoAsesor,sum(ImporteSubtotal) ImporteSubtotal " & vbCrLf &
", sum(ImporteTotal) ImporteTotal, sum(Tickets) as Tickets, case when sum(Tickets)=0 then 0 else ROUND(CAST((sum(ImporteTotal) / sum(Tickets)) AS decimal (10,2)),2) end TicketPromedio " & vbCrLf &
", sum(UnidadesVendidas) as UnidadesVendidas, ROUND(CAST((sum(UnidadesVendidas) * 1.0 / (case when sum(Tickets) = 0 then 1 else sum(Tickets) end)) AS decimal (10,2)),2) as [Und/Ticket] " & vbCrLf &
" from (" & vbCrLf &
"SELECT " & vbCrLf &
"Sucursal=(select sucursal from m_sucursales with(nolock) where idempresa ='" & ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(a.idsucursal,1) ), " & vbCrLf &
"Asesor = ISNULL(b.vendedor,'NO DEFINIDO'), " & vbCrLf &
"'CodigoAsesor' = b.idvendedor, " & vbCrLf &
"'FechaDocumento'=A.FECHA_DOCUMENTO,  " & vbCrLf &
"'ImporteSubtotal' = SUM(a.importe_subtotal), " & vbCrLf &
"'ImporteTotal'=SUM(a.importe_total), " & vbCrLf &
"isnull(xx.cant,0) as 'Tickets', " & vbCrLf &
"CASE WHEN yy.IMPORTE_TOTAL= 0 THEN 0 ELSE CASE WHEN isnull(xx.cant,0)=0 THEN 0 ELSE ROUND(CAST (( yy.IMPORTE_TOTAL / (case when isnull(xx.cant,0) = 0 then 1 else xx.cant end)) AS decimal (10,2)),2) END END as 'TicketPromedio', " & vbCrLf &
"CAST (ZZ.CANTIDAD AS int) as 'UnidadesVendidas', " & vbCrLf &
" ROUND(CAST ((zz.cantidad/(case when isnull(xx.cant,0) = 0 then 1 else xx.cant end) ) AS decimal (10,2)),2) as  'Und/Ticket'  " & vbCrLf &
"FROM cabecera_documento a with(nolock) " & vbCrLf &
"Left Join " & vbCrLf &
"(select fecha_documento,idsucursal,IDVENDEDOR,sum(cant) as cant from ( " & vbCrLf &
"select fecha_documento,idsucursal,idvendedor, SUM(1) cant from cabecera_documento with(nolock) where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento,idvendedor,idsucursal " & vbCrLf &
") x " & vbCrLf &
"group by fecha_documento,IDVENDEDOR,idsucursal) XX on a.IDVENDEDOR=xx.IDVENDEDOR and a.idsucursal=xx.idsucursal  and a.fecha_documento = xx.fecha_documento " & vbCrLf &
"Left Join " & vbCrLf &
"(select fecha_documento,idsucursal,IDVENDEDOR,sum(IMPORTE_TOTAL) IMPORTE_TOTAL from cabecera_documento with(nolock) where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' group by fecha_documento,idsucursal,IDVENDEDOR) YY on a.idsucursal=yy.idsucursal and a.IDVENDEDOR=yy.IDVENDEDOR and a.fecha_documento = yy.fecha_documento " & vbCrLf &
"Left Join " & vbCrLf &
"(select fecha_documento,idsucursal,IDVENDEDOR,sum(CANTIDAD) as CANTIDAD from ( " & vbCrLf &
"select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD),0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock) inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION" & _
" where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and x2.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento, idsucursal,IDVENDEDOR " & vbCrLf &
" union all " & vbCrLf &
" 	select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD)*-1,0) CANTIDAD " & vbCrLf &
" 	from DETALLE_DOCUMENTO x1 with(nolock) " & vbCrLf &
" 	inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf &
" 	where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and x2.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' " & vbCrLf &
" 	AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069') " & vbCrLf &
" 	group by fecha_documento,idsucursal,IDVENDEDOR " & vbCrLf &
") Y " & vbCrLf &
"group by fecha_documento,idsucursal,IDVENDEDOR) ZZ on a.idsucursal=zz.idsucursal and a.IDVENDEDOR=zz.IDVENDEDOR " & _
" and a.fecha_documento = zz.fecha_documento  " & vbCrLf &
"LEFT JOIN clientes_vendedores b  with(nolock) on a.idvendedor=b.idvendedor " & vbCrLf &
"WHERE " & vbCrLf &
"a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & vbCrLf &
"a.codigo_estado<>'05' AND " & vbCrLf &
"isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and " & vbCrLf &
"a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' "N" covers every store whose brand matches the configured store's brand. Any other
        ' value, including empty, limits the report to the configured store.
        If miTienda = "N" Then
            ' The inner subquery finds the brand of the store named by the idsucursal app setting,
            ' and the IN list then takes every store with that brand. If the setting names no
            ' existing store, the list is empty and the report has no rows.
            sql = sql & vbCrLf & " and a.idsucursal in ( select s1.idsucursal from m_sucursales s1 with (nolock) where s1.codigo_marca in ( select s2.codigo_marca from m_sucursales s2 with (nolock) where s2.idsucursal = '" & ConfigurationManager.AppSettings("idsucursal") & "' ) ) "
        Else
            ' A missing idsucursal setting concatenates as an empty string in VB, so the filter
            ' compares against '' and returns no rows.
            sql = sql & vbCrLf & " and a.idsucursal = '" & ConfigurationManager.AppSettings("idsucursal") & "' "
        End If
        ' TicketPromedio and Und/Ticket are period averages: two tickets of 50.00 on one day
        ' and one of 80.00 on the next give 60.00, not the sum of the daily averages.
        sql = sql & vbCrLf &
                "GROUP BY B.DOCUMENTO_IDENTIDAD, A.FECHA_DOCUMENTO, B.VENDEDOR, A.idsucursal, XX.cant, YY.IMPORTE_TOTAL, ZZ.CANTIDAD, B.IDVENDEDOR  ) tt " &
        " group by Sucursal,Asesor,CodigoAsesor" &
        " ORDER BY 1, 2 "
        ' A new database wrapper is created on every call from the connection string returned by
        ' General.Conexion; nothing is cached between reports.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        ' No parameters are added because every value, including the dates and both app settings,
        ' is already written into the SQL text.
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)
        ' CommandTimeout is in seconds. 100000000 seconds is over three years, so the query
        ' practically never times out.
        cmd.CommandTimeout = 100000000
        ' The empty table is what would be returned if the assignment below never ran, but any
        ' failure rethrows, so callers get either the query result or an exception.
        Dim DtDatos As New DataTable
        Try
            ' ExecuteDataSet opens and closes the connection itself. The single SELECT yields
            ' exactly one result set, so Tables(0) is the whole report.
            DtDatos = db.ExecuteDataSet(cmd).Tables(0)
            ' Marks every row Unchanged, so the table reports no pending changes.
            DtDatos.AcceptChanges()
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message text, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
        ' Rows come back ordered by store name and then seller name. Documents with no seller get
        ' zero Tickets, because the XX join on IDVENDEDOR never matches NULL, yet their amounts
        ' still count under 'NO DEFINIDO'.
        Return DtDatos
    End Function

    ''' <summary>
    ''' Builds one row per store, seller, document date and creation hour. The hour comes from
    ''' fecha_creacion, while the date range filters fecha_documento.
    ''' </summary>
    Public Shared Function VentasVendedorDetalleXhora(ByVal Fecha_Incio As Date,
                                                      ByVal Fecha_Fin As Date,
                                                      ByVal miTienda As String,
                                                      ByVal horaIni As String,
                                                      ByVal horaFin As String) As DataTable
        ' The hour filter is built separately for each subquery, which is why the query text
        ' is assembled in pieces.
        Dim sql As String = "SELECT " & vbCrLf &
"Sucursal=(select sucursal from m_sucursales with(nolock) where idempresa ='" & ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(a.idsucursal,1) ), " & vbCrLf &
"Asesor = ISNULL(b.vendedor,'NO DEFINIDO'), " & vbCrLf &
"'CodigoAsesor' = b.idvendedor, " & vbCrLf &
"'FechaDocumento'=A.FECHA_DOCUMENTO,  " & vbCrLf &
"'ImporteSubtotal' = SUM(a.importe_subtotal), " & vbCrLf &
"'ImporteTotal'=SUM(a.importe_total), " & vbCrLf &
"isnull(xx.cant,0) as 'Tickets', " & vbCrLf &
"CASE WHEN yy.IMPORTE_TOTAL= 0 THEN 0 ELSE CASE WHEN isnull(xx.cant,0)=0 THEN 0 ELSE ROUND(CAST (( yy.IMPORTE_TOTAL / (case when isnull(xx.cant,0) = 0 then 1 else xx.cant end)) AS decimal (10,2)),2) END END as 'TicketPromedio', " & vbCrLf &
"CAST (ZZ.CANTIDAD AS int) as 'UnidadesVendidas', " & vbCrLf &
" ROUND(CAST ((zz.cantidad/(case when isnull(xx.cant,0) = 0 then 1 else xx.cant end) ) AS decimal (10,2)),2) as  'Und/Ticket'  " & vbCrLf &
" ,  datepart (HOUR, a.fecha_creacion ) as fecha_hora_creacion   " & vbCrLf &
"FROM cabecera_documento a with(nolock) " & vbCrLf &
"Left Join " & vbCrLf &
"(select fecha_documento,idsucursal,IDVENDEDOR,sum(cant) as cant , fecha_creacion " & vbCrLf &
"      from ( " & vbCrLf &
"              select fecha_documento,idsucursal,idvendedor, SUM(1) cant , datepart (HOUR, fecha_creacion ) as fecha_creacion " & vbCrLf &
"              from cabecera_documento with(nolock) "
        ' Nothing also equals "" here, so a missing horaIni means no hour filter at all.
        If horaIni <> "" Then
            ' The hour filter compares hh:mi:ss text, so hours must be two digits. For
            ' example, "08" and "14" keep 08:00:00 through 14:59:59, while "9" would sort
            ' after "10". With an hour range the date bound ends at Fecha_Fin.Date itself;
            ' without one it ends at 23:59 of Fecha_Fin.
            sql = sql & " where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and  convert(varchar, fecha_creacion,108)>=@horaIni + ':00:00' and "
            ' For strings VB treats Nothing and "" as equal, so an empty or missing horaFin
            ' runs the range to 23:59:59.
            If horaFin <> Nothing Then
                ' @horaFin is the caller's hour text; for example "14" becomes '14:59:59', so the
                ' whole fourteenth hour is kept.
                sql = sql & " convert(varchar,fecha_creacion,108)<=@horaFin + ':59:59'"
            Else
                ' With no end hour the upper bound is the last second of the day, so only the
                ' start hour limits the rows.
                sql = sql & " convert(varchar,fecha_creacion,108)<='23:59:59' "
            End If
        Else
            ' Without an hour range this is the same date window as the period report, ending at
            ' 23:59 of Fecha_Fin.
            sql = sql & " where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Every derived table and the outer WHERE repeat the same date, hour and status
        ' filters. The joins match on day, store, seller and hour, so a filter changed in one
        ' place must be changed in all five.
        sql = sql & vbCrLf &
"              and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069') " & vbCrLf &
"              group by fecha_documento,idvendedor,idsucursal ,datepart (HOUR, fecha_creacion ) " & vbCrLf &
") x " & vbCrLf &
"group by fecha_documento,IDVENDEDOR,idsucursal, fecha_creacion " & vbCrLf &
") XX on a.IDVENDEDOR=xx.IDVENDEDOR and a.idsucursal=xx.idsucursal  and a.fecha_documento = xx.fecha_documento  and datepart (HOUR, a.fecha_creacion )=  xx.fecha_creacion " & vbCrLf &
"Left Join " & vbCrLf &
"( select fecha_documento,idsucursal,IDVENDEDOR,sum(IMPORTE_TOTAL) IMPORTE_TOTAL, datepart (HOUR, fecha_creacion ) as fecha_creacion " & vbCrLf &
"  from cabecera_documento with(nolock) "

        ' YY gets the same date and hour window as XX, so the hourly totals it joins cover exactly
        ' the headers counted there.
        If horaIni <> "" Then
            ' The hour window applies to each day in the range separately: "08" to "14" over three
            ' days keeps the 08:00 to 14:59 slice of each day, not one span from the first morning
            ' to the last afternoon.
            sql = sql & " where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and  convert(varchar, fecha_creacion,108)>=@horaIni + ':00:00' and "
            If horaFin <> Nothing Then
                sql = sql & " convert(varchar,fecha_creacion,108)<=@horaFin + ':59:59'"
            Else
                sql = sql & " convert(varchar,fecha_creacion,108)<='23:59:59' "
            End If
        Else
            ' No-hour branch for YY; it must match the XX branch, or the two subtotals would
            ' describe different sets of documents.
            sql = sql & " where fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Unlike XX, YY has no document-code condition, so its hourly totals include the '003',
        ' '026' and '069' documents.
        sql = sql & " and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' " & vbCrLf &
"  AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' " & vbCrLf &
"  group by fecha_documento,idsucursal,IDVENDEDOR ,datepart (HOUR, fecha_creacion ) " & vbCrLf &
") YY on a.idsucursal=yy.idsucursal and a.IDVENDEDOR=yy.IDVENDEDOR and a.fecha_documento = yy.fecha_documento  and datepart (HOUR, a.fecha_creacion )=  yy.fecha_creacion " & vbCrLf &
"Left Join " & vbCrLf &
"(select fecha_documento,idsucursal,IDVENDEDOR,sum(CANTIDAD) as CANTIDAD ,fecha_creacion " & vbCrLf &
" from ( " & vbCrLf &
"      select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD),0) CANTIDAD , datepart (HOUR, x2.fecha_creacion)  as fecha_creacion " & vbCrLf &
"      from DETALLE_DOCUMENTO x1 with(nolock) " & vbCrLf &
"      inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION "
        ' This first half of ZZ sums units from detail lines of counted documents, grouped by the
        ' creation hour of their header.
        If horaIni <> "" Then
            ' The hour test reads x2, the header, because fecha_creacion belongs to the document,
            ' not to the detail line.
            sql = sql & " where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and  convert(varchar,x2.fecha_creacion,108)>=@horaIni + ':00:00' and "
            If horaFin <> Nothing Then
                sql = sql & " convert(varchar,x2.fecha_creacion,108)<=@horaFin + ':59:59'"
            Else
                sql = sql & " convert(varchar,x2.fecha_creacion,108)<='23:59:59' "
            End If
        Else
            ' No-hour branch for the positive half of ZZ.
            sql = sql & " where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' These filters close the positive half and must mirror XX, so units and tickets come from
        ' the same documents.
        sql = sql & " and x2.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' " & vbCrLf &
"      AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') " & vbCrLf &
"      group by fecha_documento, idsucursal,IDVENDEDOR , datepart (HOUR, x2.fecha_creacion)  " & vbCrLf &
" union all " & vbCrLf &
" 	    select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD)*-1,0) CANTIDAD , datepart (HOUR, x2.fecha_creacion)  as fecha_creacion " & vbCrLf &
" 	    from DETALLE_DOCUMENTO x1 with(nolock) " & vbCrLf &
" 	    inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION "
        ' The second half of ZZ takes the listed codes and negates their units, so the union nets
        ' them against the first half.
        If horaIni <> "" Then
            ' Same hour window as the positive half; otherwise an hour's returns could be netted
            ' against another hour's sales.
            sql = sql & " where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and  convert(varchar,x2.fecha_creacion,108)>=@horaIni + ':00:00' and "
            If horaFin <> Nothing Then
                sql = sql & " convert(varchar,x2.fecha_creacion,108)<=@horaFin + ':59:59'"
            Else
                sql = sql & " convert(varchar,x2.fecha_creacion,108)<='23:59:59' "
            End If
        Else
            ' No-hour branch for the negative half of ZZ.
            sql = sql & " where x2.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Only codes '003', '026' and '069' pass here, the exact complement of the code filter in
        ' the positive half.
        sql = sql & " 	     and x2.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' " & vbCrLf &
" 	    AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069') " & vbCrLf &
" 	    group by fecha_documento,idsucursal,IDVENDEDOR ,IDVENDEDOR ,datepart (HOUR, x2.fecha_creacion)  " & vbCrLf &
") Y " & vbCrLf &
"group by fecha_documento,idsucursal,IDVENDEDOR,fecha_creacion " & vbCrLf &
") ZZ on a.idsucursal=zz.idsucursal and a.IDVENDEDOR=zz.IDVENDEDOR  and a.fecha_documento = zz.fecha_documento and datepart (HOUR, a.fecha_creacion )=  zz.fecha_creacion " & vbCrLf &
"LEFT JOIN clientes_vendedores b  with(nolock) on a.idvendedor=b.idvendedor " & vbCrLf &
"WHERE " & vbCrLf &
"a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & vbCrLf &
"a.codigo_estado<>'05' AND " & vbCrLf &
"isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and "

        ' The outer filter decides which header rows appear. Each joined subtotal is then picked
        ' by matching date, store, seller and datepart(HOUR) of a.fecha_creacion.
        If horaIni <> "" Then
            ' Uses @horaIni like the subqueries, so the parameter must be added whenever this
            ' branch is built.
            sql = sql & " a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and  convert(varchar,a.fecha_creacion,108)>=@horaIni + ':00:00' and "
            If horaFin <> Nothing Then
                sql = sql & " convert(varchar,a.fecha_creacion,108)<=@horaFin + ':59:59'"
            Else
                sql = sql & " convert(varchar,a.fecha_creacion,108)<='23:59:59' "
            End If
        Else
            ' Without an hour range the outer query keeps every creation hour, and each row still
            ' carries its own hour.
            sql = sql & "  a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Same store scope rule as the period report: "N" selects the whole brand, anything
        ' else selects only the configured store.
        If miTienda = "N" Then
            ' The brand is looked up from the configured store, not from an argument; the caller
            ' only picks brand scope or single-store scope.
            sql = sql & vbCrLf & " and a.idsucursal in ( select s1.idsucursal from m_sucursales s1 with (nolock) where s1.codigo_marca in ( select s2.codigo_marca from m_sucursales s2 with (nolock) where s2.idsucursal = '" & ConfigurationManager.AppSettings("idsucursal") & "' ) ) "
        Else
            ' A missing idsucursal setting becomes '' and yields no rows.
            sql = sql & vbCrLf & " and a.idsucursal = '" & ConfigurationManager.AppSettings("idsucursal") & "'"
        End If
        ' Grouping adds the creation hour, so one seller with sales at 10 and 11 on one day gets
        ' two rows. ORDER BY 4,11,1,2 sorts by FechaDocumento, fecha_hora_creacion, Sucursal and
        ' then Asesor. For an hour whose YY total is 300 with 4 tickets, TicketPromedio is 75.00.
        sql = sql & vbCrLf &
                "GROUP BY B.DOCUMENTO_IDENTIDAD, A.FECHA_DOCUMENTO, B.VENDEDOR, A.idsucursal, XX.cant, YY.IMPORTE_TOTAL, ZZ.CANTIDAD, B.IDVENDEDOR ,  datepart (HOUR, a.fecha_creacion )" &
        " ORDER BY 4,11,1, 2  "
        ' As in the period report, the wrapper is built fresh from General.Conexion on every call.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        ' The command text already holds the @horaIni and @horaFin placeholders when hours are
        ' given; their values are bound below.
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)
        ' This must test the same conditions as the query text. @horaIni and @horaFin are
        ' declared only when the SQL uses them, and horaFin is ignored when horaIni is empty.
        If horaIni <> "" Then
            ' The hour is sent as a string so that SQL concatenation such as @horaIni + ':00:00'
            ' yields text like '08:00:00' for comparison with style-108 times.
            db.AddInParameter(cmd, "@horaIni", DbType.String, horaIni)
            If horaFin <> Nothing Then
                ' Bound only when horaFin is non-empty, the same test that chose '<=@horaFin' over
                ' the fixed '23:59:59' bound.
                db.AddInParameter(cmd, "@horaFin", DbType.String, horaFin)
            End If
        End If
        ' Same timeout as the period report, in seconds, so long hourly scans over wide ranges are
        ' not cut off.
        cmd.CommandTimeout = 100000000
        Dim DtDatos As New DataTable
        Try
            ' The single SELECT returns one result set; Tables(0) is the hourly report.
            DtDatos = db.ExecuteDataSet(cmd).Tables(0)
            DtDatos.AcceptChanges()
        Catch ex As Exception
            ' As in the period report, only the message text reaches the caller.
            Throw New Exception(ex.Message)
        End Try
        ' Each row has the period report's columns plus FechaDocumento and fecha_hora_creacion,
        ' the creation hour from 0 to 23.
        Return DtDatos
    End Function

End Class
