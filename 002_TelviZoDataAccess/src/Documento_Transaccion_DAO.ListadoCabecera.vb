Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Data.SqlClient
Imports System.Data.Common

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Builds a single SQL Server query over cabecera_documento and its joined lookup tables. It
    ''' runs the query through Enterprise Library and returns the first result table with an added
    ''' Boolean column ok set to False on every row. Each stored amount comes out as a pair of
    ''' columns in two currencies, derived from the row's codigo_moneda and exchange rate, negated
    ''' for document types flagged as credit notes and zeroed for estado '05'. Rows are limited to
    ''' sale document types of the company named in AppSettings, optionally to a date range and to a
    ''' raw SQL predicate from the caller, and are sorted by numero_documento.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable


        ' Text command created from the finished query; it has no parameters, because every value,
        ' including configuration settings and the caller's filter, is concatenated into the text.
        Dim sqlComando As DbCommand
        ' Holds the Boolean ok column that is added to the result table only after the query has
        ' run.
        Dim col As DataColumn
        ' Enterprise Library wrapper over the connection string in General.Conexion; it is only
        ' created once the query text is complete.
        Dim db As SqlDatabase
        ' Query text, assembled in order: select list, FROM and joins, the fixed WHERE, then the
        ' optional date and Filtro conditions and finally ORDER BY. Each optional piece begins
        ' with AND, so it depends on the WHERE already being written. In the select list, doc
        ' compares General.CredencialSistema, written raw into the SQL, with '40' and '84'. On a
        ' match it joins the document abbreviation with numero_establecimiento,
        ' numero_punto_emision and numero_documento; otherwise it joins it with numero_serie and
        ' numero_documento, each passed through dbo.FormatNum.
        Dim strSQL As String

        ' Each importe_*_soles and importe_*_dolares column is 0.0 for estado '05', otherwise ABS
        ' of the amount, negated when flag_notacredito is 'S'. A _soles column keeps it for
        ' codigo_moneda '01' and multiplies by the rate otherwise; a _dolares column keeps it for
        ' '02' and divides otherwise. The rate is a.tipo_cambio, or, when that is 0, the first
        ' movimiento_documento rate of the transaction. For subtotal 100, '02', rate 3.5 and a
        ' credit note: soles -350, dolares -100. subtotal_mas_inafecto adds the _dolares forms of
        ' inafecto and subtotal and takes ABS, so it is never negative.
        strSQL = "SELECT a.idtransaccion" & _
                     ",b.persona" & _
                     ",b.numero_identidad" & _
                     ",a.fecha_documento" & _
                     ",a.fecha_entrega" & _
                     ",a.fecha_vencimiento" & _
                     ",d.abreviado AS mon" & _
                     ",f.estado" & _
                     ",a.codigo_estado" & _
                     ",e.proyecto" & _
                     ",doc=CASE WHEN " & General.CredencialSistema & "='" & 40 & "' OR " & General.CredencialSistema & "='" & 84 & "' THEN (c.abreviado + ' ' + dbo.FormatNum(a.numero_establecimiento,'000') + '-' + dbo.FormatNum(a.numero_punto_emision,'000') + '-' + " & _
                         " dbo.FormatNum(a.numero_documento,'000000'))" & _
                         " ELSE (c.abreviado + ' ' + dbo.FormatNum(a.numero_serie,'000') + '-' + " & _
                         " dbo.FormatNum(a.numero_documento,'000000')) END " & _
                     ",idauditoria=ISNULL(a.idauditoria,0)" & _
                     ",tipo_cambio = " & _
                     "(case a.tipo_cambio " & _
                             "when 0 then " & _
                             "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                             "else a.tipo_cambio end )" & _
                     ",importe_subtotal_soles=" & _
                     "(CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                      "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                              "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                    "END END)," & _
                     "importe_subtotal_dolares=" & _
                     "CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                         "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                                "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_inafecto_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                         "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                           "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end )" & _
                       " END END," & _
                     "importe_inafecto_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                           "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "subtotal_mas_inafecto=ABS((CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 " & _
                     " ELSE " & _
                         "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                           "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_inafecto,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_inafecto,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END) + " & _
                     "(CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END " & _
                         " ELSE " & _
                           "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN  ABS(ISNULL(a.importe_subtotal,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_subtotal,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END))," & _
                     " importe_descuento_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_descuento,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                            "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_descuento,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end )" & _
                       " END END," & _
                       "importe_descuento_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_descuento,0.0)) " & _
                                   "END " & _
                       "ELSE " & _
                            "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_descuento,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_descuento,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_igv_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                           "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_igv_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                            "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_igv,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_igv,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                    "END END," & _
                     "importe_total_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_total,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_total,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_total,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_total,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_total_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_total,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_total,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_total,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_total,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                      "importe_acuenta_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_acuenta,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_acuenta,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_acuenta,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_acuenta,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_acuenta_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_acuenta,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_acuenta,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_acuenta,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_acuenta,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END," & _
                     "importe_icbper_soles=(CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END)," & _
                     "importe_icbper_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='02' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                      "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                   "END / " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END,"
        ' cantidad is the SUM of detalle_documento.cantidad for the transaction, negated when
        ' flag_notacredito is 'S' and 0 for estado '05'. idkardex comes from the first
        ' cabecera_kardex of the transaction when flag_pos is 'S', else from a.idkardex, with 0
        ' when none is found. sucursal reads m_sucursales when idsucursal is above 0, else the
        ' punto_emision matching codigo_punto_emision and codigo_empresa. flag_periodo_cerrado is
        ' the cerrado value for the document's year and month in the book named by AppSettings
        ' codigo_libro_venta, or 'N' when no such row exists.
        strSQL &= "cantidad=(case when a.codigo_estado='05'  " & _
                                    " then 0  " & _
                                    " else (case when c.flag_notacredito='S'" & _
                                                "             then    (SELECT SUM(g.cantidad) FROM detalle_documento g  with(nolock) WHERE a.idtransaccion=g.idtransaccion)*-1" & _
                                                " else   (SELECT SUM(g.cantidad) FROM detalle_documento g  with(nolock) WHERE a.idtransaccion=g.idtransaccion)" & _
                                         "  end)" & _
                                 "  end) ," & _
                     "idvoucher=ISNULL(a.idvoucher,0)," & _
                     "voucher=ISNULL(dbo.FormatNum(g.voucher,'0000'),'0000') ," & _
                     "comprobante=(ISNULL(dbo.FormatNum(g.mes,'00'),'00')+'-'+ISNULL(g.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g.voucher,'0000'),'0000'))," & _
                     "cobranza=(ISNULL(dbo.FormatNum(g2.mes,'00'),'00')+'-'+ISNULL(g2.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g2.voucher,'0000'),'0000'))," & _
                     "idauditoria_vou=ISNULL(g.idauditoria,0)," & _
                     "idkardex= (case when a.flag_pos='S'" & _
                    "     then isnull((select top 1 idkardex from cabecera_kardex with(nolock) where idtransaccion = a.idtransaccion),0) " & _
                    "    else ISNULL(a.idkardex,0)       " & _
                                    "     end) " & _
                    " ,idauditoria_kardex=ISNULL(h.idauditoria,0)" & _
                    " ,numero_identidad=ISNULL(b.numero_identidad,'')" & _
                    " ,glosa=ISNULL(a.glosa,'')" & _
                    " ,tipo_persona=ISNULL(a.tipo_persona,0)" & _
                    " ,idpersona=ISNULL(a.idpersona,0)" & _
                    " ,a.codigo_documento" & _
                    " ,documento=(dbo.FormatNum(a.numero_serie,'000') + '-' + " & _
                      " dbo.FormatNum(a.numero_documento,'0000000'))" & _
                    ",a.codigo_moneda" & _
                    ",flag_notacredito=ISNULL(c.flag_notacredito,'N')" & _
                    ",importe_transporte" & _
                    " ,centro_costo=(select centro_costo from m_sucursales with(nolock)  where idsucursal = a.idsucursal)" & _
                    " ,sucursal=(case when isnull(a.idsucursal,0)>0  " & _
                    " then (select sucursal from m_sucursales  with(nolock) where idsucursal=a.idsucursal) " & _
                    " else (select punto_emision from m_punto_emision with(nolock)  where codigo_punto_emision=a.codigo_punto_emision and codigo_empresa=a.codigo_empresa) end)" & _
                    " ,importe_icbper_soles=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                     "CASE WHEN a.codigo_moneda='01' " & _
                         "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN (ABS(ISNULL(a.importe_icbper,0.0))) * -1 " & _
                                      "ELSE (ABS(ISNULL(a.importe_icbper,0.0))) " & _
                                   "END " & _
                         "ELSE " & _
                         "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                      "THEN (ABS(ISNULL(a.importe_icbper,0.0))) * -1 " & _
                                      "ELSE (ABS(ISNULL(a.importe_icbper,0.0))) " & _
                                   "END * " & _
                                   "(case a.tipo_cambio " & _
                                        "when 0 then " & _
                                        "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                        "else a.tipo_cambio end ) " & _
                       "END END" & _
                        ",importe_icbper_dolares=CASE WHEN ISNULL(a.codigo_estado,'')='05' THEN 0.0 ELSE " & _
                      "CASE WHEN a.codigo_moneda='02' " & _
                          "THEN CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                       "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                       "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                    "END " & _
                          "ELSE " & _
                             "CASE WHEN ISNULL(c.flag_notacredito,'N')='S' " & _
                                       "THEN ABS(ISNULL(a.importe_icbper,0.0)) * -1 " & _
                                       "ELSE ABS(ISNULL(a.importe_icbper,0.0)) " & _
                                    "END / " & _
                                    "(case a.tipo_cambio " & _
                                         "when 0 then " & _
                                         "( select top 1 t1.tipo_cambio from movimiento_documento t1 with (nolock) where t1.idtransaccion = a.idtransaccion) " & _
                                         "else a.tipo_cambio end ) " & _
                        "END END" & _
                   ",importe_percepcion=isnull(a.importe_percepcion,0)" & _
                   " ,flag_precio_imponible=isnull(a.flag_precio_imponible,'')" & _
                   " ,porc_impuesto=isnull(a.porc_impuesto,0)" & _
                   " ,importe_descuento=isnull(a.importe_descuento,0)" & _
                   " ,flag_periodo_cerrado=isnull((select cerrado from libro_contable_cierre_anio with (nolock) where anio=year(a.fecha_documento) " & _
                                                                                        " and mes=month(a.fecha_documento)" & _
                                                                                        " and codigo_libro='" & System.Configuration.ConfigurationManager.AppSettings("codigo_libro_venta") & "'" & _
                                                                                        " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "),'N')" & _
                   " ,flag_pos=isnull(a.flag_pos,'N')" & _
                   " ,idvoucher_cobranza=isnull(idvoucher_cobranza,0)" & _
                   " ,puntos_aplicados=isnull(puntos_aplicados,0)" & _
                   " ,puntos_ganados=isnull(puntos_ganados,0)" & _
                   " ,b.nombre_comercial" & _
                   " ,motivo=(select mdm.motivo_manual from motivo_documento_manual mdm with (nolock) where mdm.idmotivo_manual=a.idmotivo_manual)" & _
                    " FROM cabecera_documento a with(nolock)" & _
                    " LEFT JOIN m_personas b with(nolock) ON a.idpersona=b.idpersona" & _
                    " LEFT JOIN documentos c with(nolock) ON a.codigo_documento=c.codigo_documento" & _
                    " LEFT JOIN m_moneda d with(nolock) ON a.codigo_moneda=d.codigo_moneda" & _
                    " LEFT JOIN proyectos e with(nolock) ON a.idproyecto=e.idproyecto" & _
                    " LEFT JOIN m_estados f with(nolock) ON a.codigo_estado=f.codigo_estado" & _
                    " LEFT JOIN cabecera_voucher g with(nolock) ON a.idvoucher=g.idvoucher" & _
                    " LEFT JOIN cabecera_voucher g2 with(nolock) ON a.IDVOUCHER_COBRANZA=g2.idvoucher" & _
                    " LEFT JOIN cabecera_kardex h with(nolock) ON a.idkardex=h.idkardex" & _
                    " WHERE isnull(C.flag_venta,'S') = 'S' and a.codigo_documento<>'006' and isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "

        ' The fixed WHERE keeps rows whose document type has flag_venta 'S' or has no row in
        ' documentos, since the LEFT JOIN leaves the flag NULL. Rows must also have a
        ' codigo_documento other than '006', FLAG_SALDO_ANTERIOR NULL or 'N', and the idempresa
        ' from AppSettings. A Date left as Nothing equals Date.MinValue, so the range is added
        ' only when both dates were supplied; with either one missing, every date passes.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            ' The start bound is the start day at midnight, while the end bound is moved to 23:59
            ' of the end day instead of that day's midnight. Both bounds are rendered by MiFecha
            ' and placed in quotes as literals.
            strSQL &= "AND a.fecha_documento BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Filtro is inserted after AND as a raw SQL predicate, so it must be valid SQL and may use
        ' any alias of the query. The aliases are a for cabecera_documento, b through f and h for
        ' the lookup joins, g for the voucher joined on idvoucher and g2 for the one joined on
        ' IDVOUCHER_COBRANZA. An empty string or Nothing skips it, since VB compares Nothing equal
        ' to an empty string.
        If Filtro <> "" Then
            ' The trailing space keeps the ORDER BY appended next from running into the caller's
            ' predicate.
            strSQL &= "AND " & Filtro & " "
        End If

        ' Sorting is by numero_documento alone, so rows of different series or document types that
        ' share a number sit next to each other. This must stay the last piece appended, after
        ' every condition.
        strSQL &= "ORDER BY a.numero_documento "

        ' Created on each call from General.Conexion.
        db = New SqlDatabase(General.Conexion)
        ' Wraps the whole assembled text as a plain text command with no parameters.
        sqlComando = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable

        col = New DataColumn

        ' The query and the setup of the ok column share one Try, so a failure in either one
        ' reaches the caller through the same rethrow below.
        Try

            ' CommandTimeout is measured in seconds; this value lets a long-running query continue
            ' far beyond ADO.NET's default of 30 seconds.
            sqlComando.CommandTimeout = 100000000

            ' ExecuteDataSet fills a DataSet from the command and only its first table is kept,
            ' which holds the rows of the single SELECT. The columns carry the aliases from the
            ' select list, such as doc, importe_total_soles or flag_periodo_cerrado.
            dt = db.ExecuteDataSet(sqlComando).Tables(0)

            ' The ok column exists only in memory; it is not part of the query and nothing in this
            ' method writes it back.
            col = New DataColumn
            ' Resolving the type by name gives a plain Boolean column, so each row holds True or
            ' False once the loop has run.
            col.DataType = System.Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            ' Added to a table that is already filled, so existing rows hold DBNull in ok until
            ' the loop below assigns it.
            dt.Columns.Add(col)
            ' Commits the filled rows together with the new column, so every row is Unchanged
            ' before the loop starts.
            dt.AcceptChanges()
            ' Sets ok to False on every row, so consumers never meet DBNull there; with no rows
            ' the loop does nothing and an empty table that still has the ok column is returned.
            For Each row As DataRow In dt.Rows
                row("ok") = False
            Next

            ' Accepts the loop's assignments, so every row is Unchanged again and only edits made
            ' after this call show up as Modified, for example through GetChanges.
            dt.AcceptChanges()

            ' The returned columns are the select-list aliases followed by ok.
            Return dt

        Catch ex As Exception

            ' Any failure, whether a SQL error, a timeout or an error while adding the column,
            ' reaches the caller as a System.Exception carrying the original message text.
            Throw New Exception(ex.Message)

        End Try

    End Function


End Class
