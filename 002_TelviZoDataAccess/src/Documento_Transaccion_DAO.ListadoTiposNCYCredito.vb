Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Documento_Transaccion_DAO
  

    ''' <summary>
    ''' Builds and runs two ad hoc SQL Server queries for sales documents and returns each result as
    ''' a DataTable. traerTiposNC returns one row per document header, excluding code '006', with
    ''' amounts signed and converted into both currencies. Listar_Todos_Cabecera_Credito returns
    ''' payment movements recorded after the sale date on POS documents, and adds an unticked
    ''' Boolean "ok" column for selection. Both methods follow the same path: a fixed SELECT, an
    ''' optional date range, an optional caller-supplied predicate, then execution through an
    ''' Enterprise Library SqlDatabase built from General.Conexion. The company id and sales book
    ''' code are read from AppSettings each time a query is built.
    ''' </summary>
    Public Shared Function traerTiposNC(ByVal Fecha_Inicio As Date, _
                                   ByVal Fecha_Fin As Date, _
                                   ByVal Filtro As String) As DataTable
        ' Each *_soles amount keeps the stored value when codigo_moneda is '01' and otherwise
        ' multiplies it by tipo_cambio. Each *_dolares amount keeps the value when codigo_moneda
        ' is '02' and otherwise divides it by tipo_cambio. The absolute value is negated when the
        ' document type has flag_notacredito 'S', and state '05' forces zero. For example, total
        ' 100 in '02' at rate 3.5 gives 350 soles and 100 dollars, or -350 and -100 on a credit
        ' note. subtotal_mas_inafecto wraps its whole dollar sum in ABS, so it is never negative.
        Dim SQLSTR As String = "SELECT a.idtransaccion,b.persona,i.empresa " & _
                           ",b.numero_identidad,a.fecha_documento,a.fecha_entrega,a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado" & _
                           ",doc=CASE WHEN " & CInt(General.CredencialSistema) & "='" & 40 & "' OR " & CInt(General.CredencialSistema) & "='" & 84 & "' THEN (c.abreviado + ' ' + dbo.FormatNum(a.numero_establecimiento,'000') + '-' + dbo.FormatNum(a.numero_punto_emision,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000')) ELSE (c.abreviado + ' ' + dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000')) END " & _
                           ",idauditoria=ISNULL(a.idauditoria,0),a.tipo_cambio,importe_subtotal_soles=(CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                           "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 ELSE ABS(ISNULL(a.importe_subtotal,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 ELSE ABS(ISNULL(a.importe_subtotal,0.0)) END * a.tipo_cambio END END),subtotal_mas_inafecto=ABS((CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 " & _
                           " ELSE CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 ELSE ABS(ISNULL(a.importe_inafecto,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                           "END / a.tipo_cambio END END) + (CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 ELSE ABS(ISNULL(a.importe_subtotal,0.0)) END " & _
                           " ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN  ABS(ISNULL(a.importe_subtotal,0.0)) * -1 ELSE ABS(ISNULL(a.importe_subtotal,0.0)) END / a.tipo_cambio END END)), importe_descuento_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                           "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 ELSE ABS(ISNULL(a.importe_descuento,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 ELSE ABS(ISNULL(a.importe_descuento,0.0)) END * a.tipo_cambio END END,importe_descuento_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' " & _
                           "THEN 0.0 ELSE CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 ELSE ABS(ISNULL(a.importe_descuento,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 ELSE ABS(ISNULL(a.importe_descuento,0.0)) END / a.tipo_cambio END END,importe_igv_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 " & _
                           "ELSE CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 ELSE ABS(ISNULL(a.importe_igv,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                           "END * a.tipo_cambio END END,importe_igv_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                           "END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 ELSE ABS(ISNULL(a.importe_igv,0.0)) END / a.tipo_cambio END END,importe_total_soles=CASE WHEN " & _
                           "ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_total,0.0)) * -1 ELSE ABS(ISNULL(a.importe_total,0.0)) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN ABS(ISNULL(a.importe_total,0.0)) * -1 ELSE ABS(ISNULL(a.importe_total,0.0)) END * a.tipo_cambio END END,importe_saldo_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                           "CASE WHEN a.codigo_moneda='01' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) * -1 ELSE (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) * -1 ELSE (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) " & _
                           "END * a.tipo_cambio END END,importe_saldo_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE CASE WHEN a.codigo_moneda='02' THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) * -1 ELSE (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) " & _
                           "END ELSE CASE WHEN ISNULL(c.flag_notacredito,'N')='S' THEN (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) * -1 ELSE (ABS(ISNULL(a.importe_total,0.0)) - ABS(ISNULL(a.importe_acuenta,0.0))) END / a.tipo_cambio END END" & _
                           ",cantidad=(case when a.codigo_estado='05' " & _
                           "  then 0   else (case when c.flag_notacredito='S' " & _
                           "            then    (SELECT SUM(g.cantidad) FROM detalle_documento g WHERE a.idtransaccion=g.idtransaccion)*-1 else  " & _
                           " (SELECT SUM(g.cantidad) FROM detalle_documento g WHERE a.idtransaccion=g.idtransaccion)  end)  end) " & _
                           ",idvoucher=ISNULL(a.idvoucher,0),voucher=ISNULL(dbo.FormatNum(g.voucher,'0000'),'0000') " & _
                           ",comprobante=(ISNULL(dbo.FormatNum(g.mes,'00'),'00')+'-'+ISNULL(g.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g.voucher,'0000'),'0000')),cobranza=(ISNULL(dbo.FormatNum(g2.mes,'00'),'00')+'-'+ISNULL(g2.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g2.voucher,'0000'),'0000')),idauditoria_vou=ISNULL(g.idauditoria,0),idkardex=ISNULL(a.idkardex,0),idauditoria_kardex=ISNULL(h.idauditoria,0) " & _
                           ",numero_identidad=ISNULL(b.numero_identidad,'') " & _
                           ",glosa=ISNULL(a.glosa,'') " & _
                           ",tipo_persona=ISNULL(a.tipo_persona,0) " & _
                           ",idpersona=ISNULL(a.idpersona,0) " & _
                           ",a.codigo_documento " & _
                           ",documento=(dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000'))" & _
                           ",a.codigo_moneda,flag_notacredito=ISNULL(c.flag_notacredito,'N'),importe_transporte " & _
                           ",centro_costo=(select centro_costo from m_sucursales  with(nolock) where idsucursal = a.idsucursal) " & _
                           ",sucursal=(case when isnull(a.idsucursal,0)>0 " & _
                           "  then (select sucursal from m_sucursales  with(nolock) where idempresa ='" & ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=a.idsucursal) " & _
                           " else (select punto_emision from m_punto_emision  with(nolock) where codigo_punto_emision=a.codigo_punto_emision and codigo_empresa=a.codigo_empresa) end) " & _
                           ",importe_percepcion=isnull(a.importe_percepcion,0) " & _
                           ",flag_precio_imponible=isnull(a.flag_precio_imponible,'') " & _
                           ",porc_impuesto=isnull(a.porc_impuesto,0) " & _
                           ",importe_descuento=isnull(a.importe_descuento,0) " & _
                           ",flag_periodo_cerrado=isnull((select cerrado from libro_contable_cierre_anio where anio=year(a.fecha_documento)  and mes=month(a.fecha_documento) and codigo_libro='" & ConfigurationManager.AppSettings("codigo_libro_venta") & "' and idempresa=" & ConfigurationManager.AppSettings("idempresa") & "),'N') " & _
                           ",flag_pos=isnull(a.flag_pos,'N') " & _
                           ",idvoucher_cobranza=isnull(idvoucher_cobranza,0) " & _
                           ",puntos_aplicados=isnull(puntos_aplicados,0) " & _
                           ",puntos_ganados=isnull(puntos_ganados,0) " & _
                           ",tipo_notacredito=(case when isnull(tipo_notacredito,1)=1 then  'CAMBIO DE PRENDA' " & _
                           "  when isnull(tipo_notacredito,1)=2 then  'DEVOLUCIÖN DE DINERO' " & _
                           "  when isnull(tipo_notacredito,1)=3 then  'ACREDITACIÓN' " & _
                           "  END) " & _
                           "FROM cabecera_documento a with(nolock) LEFT JOIN m_personas b with(nolock) ON a.idpersona=b.idpersona LEFT JOIN documentos c with(nolock) ON " & _
                           "a.codigo_documento=c.codigo_documento LEFT JOIN m_moneda d with(nolock) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN proyectos e with(nolock) ON a.idproyecto=e.idproyecto LEFT JOIN m_estados f with(nolock) ON a.codigo_estado=f.codigo_estado " & _
                           "LEFT JOIN cabecera_voucher g with(nolock) ON a.idvoucher=g.idvoucher " & _
                           "LEFT JOIN cabecera_voucher g2 with(nolock) ON a.IDVOUCHER_COBRANZA=g2.idvoucher " & _
                           "LEFT JOIN cabecera_kardex h with(nolock) ON a.idkardex=h.idkardex " & _
                           "inner join empresas i with(nolock) on a.idempresa = i.idempresa WHERE a.codigo_documento<>'006' "

        ' CDate("00:00:00") is the default Date value, so the range applies only when both dates
        ' were actually supplied. If either date is left at its default, every date is included.
        If Fecha_Inicio <> CDate("00:00:00") And Fecha_Fin <> CDate("00:00:00") Then
            ' The upper bound is the end day at 23:59, so the whole last day is included down to
            ' the minute. Both bounds go through Definiciones.MiFecha before being quoted into the
            ' SQL text.
            SQLSTR = SQLSTR + "AND a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Filtro is appended as raw SQL after AND, so it must be a valid predicate that uses this
        ' query's aliases: a for the header, b for the person, c for the document type, g for the
        ' voucher, and so on.
        If Filtro <> "" Then
            SQLSTR = SQLSTR + "AND " & Filtro & " "
        End If

        ' Rows are ordered by the bare document number, not by series, so documents from different
        ' series are interleaved.
        SQLSTR = SQLSTR + "ORDER BY a.numero_documento "

        ' A new SqlDatabase is created for each call, and the connection comes from
        ' General.Conexion.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQLSTR)
        Dim tabla As DataTable = New DataTable
        Dim col As DataColumn = New DataColumn

        Try
            ' CommandTimeout is in seconds, so this value effectively lets the query run for as
            ' long as the server takes.
            cmd.CommandTimeout = 100000000
            ' ExecuteDataSet fills a DataSet, and only its first table is returned, which is the
            ' single SELECT's result.
            tabla = db.ExecuteDataSet(cmd).Tables(0)
            Return tabla
        Catch ex As Exception
            ' The original exception type and stack trace are lost here, so callers receive a
            ' plain Exception that carries only the message text.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Selects movement rows from movimiento_documento for the configured company. A movement is
    ''' kept only if its date differs from the document date, the header has flag_pos 'S' and the
    ''' state is not '05'. The result therefore lists collections made later than the POS sale.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_Credito(ByVal Fecha_Inicio As Date, _
                                   ByVal Fecha_Fin As Date, _
                                   ByVal Filtro As String) As DataTable
        ' The extra conditions sit in the inner join on m_personas, so they filter rows the same
        ' way a WHERE clause would. The LEFT JOIN to movimiento_documento_voucher gives one row
        ' for each movement-voucher pair, and a movement with no voucher gets a null
        ' idvoucher_cobranza. In that case comprobante_cobranza falls back to '00-000-0000'. mon
        ' shows 'S/.' only for code '01' and 'US$' for any other code. Amounts are copied straight
        ' from importe_mn and importe_me, with no credit-note sign handling.
        Dim SQLSTR As String = "select m.idtransaccion, doc=d.abreviado + ' ' + dbo.FormatNum(c.numero_serie,'000') + '-' +  dbo.FormatNum(c.numero_documento,'0000000'), c.fecha_documento as fecha_venta,m.fecha as fecha_cobranza, mon = case m.codigo_moneda when '01' then 'S/.' else 'US$' end, idvoucher=ISNULL(c.idvoucher,0),documento=(dbo.FormatNum(c.numero_serie,'000') + '-' +  dbo.FormatNum(c.numero_documento,'0000000')),c.flag_pos,importe_total_soles=m.importe_mn, importe_total_dolares=m.importe_me, m.tipo_cambio, c.codigo_estado,m.movimiento, m.codigo_moneda, c.idpersona, p.persona, idvoucher_cobranza = mdv.idvoucher , d.abreviado, p.numero_identidad, c.codigo_documento,comprobante_cobranza=(ISNULL(dbo.FormatNum(g2.mes,'00'),'00')+'-'+ISNULL(g2.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g2.voucher,'0000'),'0000'))from movimiento_documento m with(nolock) inner join cabecera_documento c  with(nolock) on c.idtransaccion=m.idtransaccion inner join documentos d with(nolock) on d.codigo_documento = c.codigo_documento inner join m_personas p with(nolock) on p.idpersona = c.idpersona and m.fecha<>c.fecha_documento and c.flag_pos='S' and c.codigo_estado<>'05' left join movimiento_documento_voucher mdv with(nolock) on mdv.idtransaccion = m.idtransaccion left join cabecera_voucher g2 with(nolock) on g2.idvoucher = mdv.idvoucher " & _
                                    "WHERE m.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' Unlike traerTiposNC, this range filters on the movement date m.fecha rather than the
        ' document date. The same rule about default dates and the 23:59 end-of-day bound applies.
        If Fecha_Inicio <> CDate("00:00:00") And Fecha_Fin <> CDate("00:00:00") Then
            SQLSTR = SQLSTR + "AND m.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        If Filtro <> "" Then
            ' Filtro is appended as raw SQL after AND and must use this query's aliases: m, c, d,
            ' p, mdv and g2.
            SQLSTR = SQLSTR + "AND " & Filtro & " "
        End If

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQLSTR)
        Dim tabla As DataTable = New DataTable
        Dim col As DataColumn = New DataColumn

        Try
            cmd.CommandTimeout = 100000000
            tabla = db.ExecuteDataSet(cmd).Tables(0)
            ' The "ok" column exists only in the returned DataTable, not in the database. It is
            ' added after loading so each row starts unticked.
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            tabla.Columns.Add(col)
            ' This first AcceptChanges commits the freshly loaded rows before "ok" is filled.
            tabla.AcceptChanges()
            Dim row As DataRow
            ' A new Boolean column starts as DBNull, so each row is set to False explicitly. This
            ' gives consumers a definite value instead of DBNull.
            For Each row In tabla.Rows
                row.Item("ok") = False
            Next row
            ' Committing again leaves every row Unchanged with ok = False, so any later change to
            ' "ok" is the only edit that RowState or GetChanges will report.
            tabla.AcceptChanges()
            Return tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
