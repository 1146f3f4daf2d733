Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class Provision_DAO
    ''' <summary>
    ''' Builds one large T-SQL SELECT over cabecera_provision as a string, runs it against
    ''' General.Conexion() and returns the resulting table. Anio and Mes narrow the accounting
    ''' period when above zero, and Filtro is appended verbatim as an extra predicate. Saldo_FG,
    ''' Saldo_T and Saldo_D each add a pair of date-bounded balance columns plus zero placeholder
    ''' "a_cuenta" columns, and Lote adds a lote column. Fecha, when not the default Date, caps the
    ''' movement sums and drives overdue days and row pruning. Ok adds a Boolean "ok" column and
    ''' runs the per-row pass that fills the placeholders and prunes rows.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Anio As Integer, _
                                              ByVal Mes As Integer, ByVal Filtro As String, _
                                              ByVal Saldo_FG As Boolean, ByVal Saldo_T As Boolean, _
                                              ByVal Saldo_D As Boolean, ByVal Ok As Boolean, _
                                              ByVal Lote As Boolean, Fecha As Date) As DataTable


        Dim cmd As DbCommand
        Dim _db As SqlDatabase
        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim column As DataColumn

        ' Base columns come straight from the header (a) and its joined document type (b), person
        ' (c), project (d), state (e) and currency (f). doc joins the document type's abbreviation
        ' with the document number.
        strSQL = "SELECT a.idprovision, a.fecha, a.vencimiento, a.recepcion, e.estado, a.programacion, a.anio_contable,a.mes_contable,ISNULL(a.glosa,'') AS glosa,(b.abreviado + ' ' +a.documento) AS doc,c.persona,f.abreviado AS mon,a.cancelado,a.programado,a.anulado,a.referencia,"
        strSQL += "ISNULL(b.flag_arendir_adelanto,'N') AS flag_arendir_adelanto,ISNULL(a.idproyecto,0) AS idproyecto,ISNULL(d.proyecto,'') AS proyecto,ISNULL(a.comprobante_detraccion,'') AS comprobante_detraccion,tipo_cambio=a.tipo_cambio,ISNULL(a.renovacion_aceptada,'N') AS renovacion_aceptada, "
        ' When the stored code is null, codigo_estado is derived from the flags, checked in order
        ' anulado, cancelado, programado. For example anulado='N' and cancelado='S' give '12' even
        ' if programado is also 'S', and no flag set gives '09'. The same expression is repeated
        ' in the JOIN to m_estados and in the WHERE filter, so all three must change together.
        strSQL += "ISNULL(b.flag_notacredito,'N') AS flag_notacredito,ISNULL(a.idauditoria,0) AS idauditoria, ISNULL(a.codigo_estado,CASE WHEN ISNULL(a.anulado,'N')='S' THEN '05' ELSE CASE WHEN ISNULL(a.cancelado,'N')='S' THEN '12' ELSE CASE WHEN ISNULL(a.programado,'N')='S' THEN '14' ELSE '09' END END END) AS codigo_estado,"
        ' codigo_moneda also falls back to the moneda flag: 'S' or null maps to '01', and any
        ' other value maps to '02'. The same derivation is reused for the currency join and for
        ' the cuenta, igv and total columns.
        strSQL += "ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda,a.tipo_persona,a.idpersona,a.codigo_documento,b.abreviado AS tipo_doc, a.documento, a.glosa, ISNULL(a.tiene_detraccion,'N') AS tiene_detraccion,"
        strSQL += "ISNULL(c.numero_identidad,'') AS numero_identidad, "
        ' Every signed amount column follows one pattern. A voided document (anulado='S') gives 0,
        ' a document whose type has flag_notacredito or flag_arendir_adelanto set gives the
        ' negated absolute value, and any other gives the absolute value. For example a stored 118
        ' or -118 comes out as -118 on a credit note and 118 on an ordinary invoice, so the column
        ' can be summed directly.
        strSQL += "retencion_igv_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.retencion_igv_soles,0.0)) * -1 ELSE ABS(ISNULL(a.retencion_igv_soles,0.0)) END END,"
        strSQL += "retencion_igv_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.retencion_igv_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.retencion_igv_dolares,0.0)) END END,"
        ' Totals, guarantee fund, detraccion, payments on account, sale value, income tax, IGV and
        ' perception below all reuse this void-then-sign rule; changing the rule means editing
        ' each column in both currencies.
        strSQL += "total_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END END,"
        strSQL += "total_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END END,"
        strSQL += "fondo_garantia_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_soles,0.0))) END) END,"
        strSQL += "fondo_garantia_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.fondo_garantia_dolares,0.0))) END) END,"
        strSQL += "detraccion_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.detraccion_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.detraccion_soles,0.0))) END) END,"
        strSQL += "detraccion_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.detraccion_dolares,0.0))) * -1 ELSE  (ABS(ISNULL(a.detraccion_dolares,0.0))) END) END,"
        ' neto_pagar subtracts the guarantee fund from the total, and also the detraccion unless
        ' flag_autodetraccion is 'S', then applies the sign rule. Example: total 1180, fondo 50
        ' and detraccion 120 give 1010. With autodetraccion the same figures give 1130, and on a
        ' credit note 1010 becomes -1010.
        strSQL += "neto_pagar_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_soles,0.0)) END) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_soles,0.0)) END) END) END,"
        strSQL += "neto_pagar_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_dolares,0.0)) END) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_dolares,0.0)) END) END) END,"
        strSQL += "a_cuenta_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.a_cuenta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.a_cuenta_soles,0.0))) END) END,"
        strSQL += "a_cuenta_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.a_cuenta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.a_cuenta_dolares,0.0))) END) END,"
        ' saldo is the stored total minus the stored a_cuenta and does not depend on Fecha. The
        ' date-bounded balances are the optional saldo_* columns added further down.
        strSQL += "saldo_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.a_cuenta_soles,0.0))) END) END,"
        strSQL += "saldo_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.a_cuenta_dolares,0.0))) END) END,"
        strSQL += "valor_venta_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0))) END) END,"
        strSQL += "valor_venta_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.valor_venta_dolares,0.0))) END) END,"
        strSQL += "imp_renta_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.imp_renta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.imp_renta_soles,0.0))) END) END,"
        strSQL += "imp_renta_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.imp_renta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.imp_renta_dolares,0.0))) END) END,"
        ' neto is the absolute valor_venta minus the absolute imp_renta, before the sign rule.
        strSQL += "neto_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0)) - ABS(ISNULL(a.imp_renta_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0)) - ABS(ISNULL(a.imp_renta_soles,0.0))) END) END,"
        strSQL += "neto_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ABS(ISNULL(a.imp_renta_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ABS(ISNULL(a.imp_renta_dolares,0.0))) END) END,"
        ' afecto takes the absolute valor_venta but subtracts no_afecto exactly as stored, without
        ' ABS. Example: valor_venta 1000 and no_afecto 200 give afecto 800, while inafecto below
        ' returns the 200 with only the sign rule applied.
        strSQL += "afecto_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) END) END,"
        strSQL += "afecto_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) END) END,"
        strSQL += "inafecto_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ISNULL(a.no_afecto_soles,0.0)) * -1 ELSE (ISNULL(a.no_afecto_soles,0.0)) END) END,"
        strSQL += "inafecto_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ISNULL(a.no_afecto_dolares,0.0)) * -1 ELSE (ISNULL(a.no_afecto_dolares,0.0)) END) END,"
        strSQL += "igv_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_soles,0.0))) END) END,"
        strSQL += "igv_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_dolares,0.0))) END) END,"
        ' The _18 and _19 columns split IGV and taxable base by porcentaje_igv, compared as the
        ' text '18' or '19'. They count only documents without flag_prorrata='S'; any other rate,
        ' or prorrata, gives 0 in all of them. The _prorrata columns further down take the
        ' prorrata documents instead, so a non-voided soles IGV lands in at most one of these
        ' columns.
        strSQL += "igv_soles_18=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='18' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_soles,0.0))) END) ELSE 0.0 END END,"
        strSQL += "igv_soles_19=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='19' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_soles,0.0))) END) ELSE 0.0 END END,"
        strSQL += "igv_dolares_18=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='18' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_dolares,0.0))) END) ELSE 0.0 END END,"
        strSQL += "igv_dolares_19=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='19' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_dolares,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_dolares,0.0))) END) ELSE 0.0 END END,"
        strSQL += "afecto_soles_18=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='18' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) END) ELSE 0.0 END END,"
        strSQL += "afecto_soles_19=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='19' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) END) ELSE 0.0 END END,"
        strSQL += "afecto_dolares_18=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='18' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) END) ELSE 0.0 END END,"
        strSQL += "afecto_dolares_19=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='19' AND ISNULL(a.flag_prorrata,'N')<>'S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_dolares,0.0)) - ISNULL(a.no_afecto_dolares,0.0)) END) ELSE 0.0 END END,"
        strSQL += "percepcion_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.percepcion_soles,0.0)) * -1 ELSE ABS(ISNULL(a.percepcion_soles,0.0)) END END,"
        strSQL += "percepcion_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.percepcion_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.percepcion_dolares,0.0)) END END,"
        ' voucher is the linked voucher number zero-padded through dbo.FormatNum. comprobante
        ' joins month, book code and voucher with dashes, and headers without a voucher get the
        ' '00', '000' and '00000' defaults.
        strSQL += "ISNULL(a.idvoucher,0) AS idvoucher,ISNULL(dbo.FormatNum(g.voucher,'00000'),'00000') AS voucher,(ISNULL(dbo.FormatNum(g.mes,'00'),'00')+'-'+ISNULL(g.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(g.voucher,'00000'),'00000')) AS comprobante,ISNULL(g.idauditoria,0) AS idauditoria_vou,"
        ' The AppSettings flag is spliced into the SQL as a quoted literal, so its comparison with
        ' 'S' is decided once per query, not per row. When the setting is anything else, concepto,
        ' cuenta_partida and cuenta_partida_desc are empty strings and
        ' dbo.obtiene_detalle_provision is not used for them.
        strSQL += "ISNULL(c.numero_identidad,'') AS numero_identidad, concepto=CASE WHEN '" & System.Configuration.ConfigurationManager.AppSettings("flag_top_cuenta_partida_concepto_compra") & "'='S' THEN dbo.obtiene_detalle_provision(2,a.idprovision) ELSE '' END,"
        ' CInt(General.CredencialSistema) is written into the SQL as a number compared with the
        ' quoted literal '15'. For credential 15 the text reads 15='15', which SQL Server's
        ' implicit conversion makes true, and the columns use detail codes 4 and 5. Other
        ' credentials fall to the second branch, which uses codes 6 and 7.
        strSQL += "cuenta_partida=CASE WHEN '" & System.Configuration.ConfigurationManager.AppSettings("flag_top_cuenta_partida_concepto_compra") & "'='S' AND " & CInt(General.CredencialSistema) & "='" & 15 & "' THEN dbo.obtiene_detalle_provision(4, a.idprovision) " & _
            " WHEN '" & System.Configuration.ConfigurationManager.AppSettings("flag_top_cuenta_partida_concepto_compra") & "'='S'THEN dbo.obtiene_detalle_provision(6,a.idprovision) ELSE '' END,"
        strSQL += "cuenta_partida_desc=CASE WHEN '" & System.Configuration.ConfigurationManager.AppSettings("flag_top_cuenta_partida_concepto_compra") & "'='S' AND " & CInt(General.CredencialSistema) & "='" & 15 & "' THEN dbo.obtiene_detalle_provision(5, a.idprovision)" & _
            "WHEN '" & System.Configuration.ConfigurationManager.AppSettings("flag_top_cuenta_partida_concepto_compra") & "'='S' THEN dbo.obtiene_detalle_provision(7,a.idprovision) ELSE '' END,"
        ' iva and retencion are constant 0.0 columns in every row.
        strSQL += "0.0 AS iva,0.0 AS retencion,"

        ' Each optional block appends columns ending in a comma, and the fixed column list that
        ' follows keeps the SELECT well-formed whichever flags are set.
        If Saldo_FG = True Then
            ' saldo_fondo_garantia is the guarantee fund minus the absolute sum of this
            ' provision's movimiento_provision rows flagged flag_fondo_garantia, with the sign
            ' rule applied. Example: fondo 50 and guarantee payments of 30 give 20. With no such
            ' movements, ISNULL turns the sum into 0 and the balance is the full 50.
            strSQL += "saldo_fondo_garantia_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                      "(ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles)FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            ' Comparing Fecha with Nothing tests against the default Date value, so an unset date
            ' means no cutoff. Otherwise only movements dated on or before Fecha's date count,
            ' giving the balance as of that day. The same check repeats inside every subquery of
            ' every balance column.
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.flag_fondo_garantia,'N')='S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.fondo_garantia_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.flag_fondo_garantia,'N')='S'),0.0))) END) END,"
            ' The dolares balance repeats the soles logic on importe_dolares, so both halves must
            ' be edited together.
            strSQL += "saldo_fondo_garantia_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                       "(ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.flag_fondo_garantia,'N')='S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.flag_fondo_garantia,'N')='S'),0.0))) END) END,"
            ' These zero placeholders reserve the columns that the Ok pass later fills with
            ' fondo_garantia minus saldo_fondo_garantia. Without Ok they stay 0.
            strSQL += "0.0 AS a_cuenta_fondo_garantia_soles,0.0 AS a_cuenta_fondo_garantia_dolares,"
        End If
        If Saldo_T = True Then
            ' saldo_total starts from the same net-to-pay figure as neto_pagar. It then subtracts
            ' payments that are neither detraccion nor guarantee-fund movements, so those two
            ' kinds of payment affect only their own balances. Example: neto 1010 and ordinary
            ' payments of 400 leave 610.
            strSQL += "saldo_total_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                      "(ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_soles,0.0)) END - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')<>'S' AND ISNULL(y.flag_fondo_garantia,'N')<>'S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.total_soles,0.0)) - ABS(ISNULL(a.fondo_garantia_soles,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_soles,0.0)) END - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')<>'S' AND ISNULL(y.flag_fondo_garantia,'N')<>'S'),0.0))) END) END,"
            ' The dolares balance mirrors the soles one on importe_dolares, with the same movement
            ' filters.
            strSQL += "saldo_total_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                      "(ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_dolares,0.0)) END - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')<>'S' AND ISNULL(y.flag_fondo_garantia,'N')<>'S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.total_dolares,0.0)) - ABS(ISNULL(a.fondo_garantia_dolares,0.0)) - CASE WHEN ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE ABS(ISNULL(a.detraccion_dolares,0.0)) END - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')<>'S' AND ISNULL(y.flag_fondo_garantia,'N')<>'S'),0.0))) END) END,"
            ' Placeholders later filled in the Ok pass as neto_pagar minus saldo_total.
            strSQL += "0.0 AS a_cuenta_total_soles,0.0 AS a_cuenta_total_dolares,"
        End If
        If Saldo_D = True Then
            ' The detraccion balance is forced to 0 for self-withheld documents
            ' (flag_autodetraccion='S') as well as voided ones, in line with neto_pagar, which
            ' does not deduct detraccion in that case. Otherwise it is the detraccion minus the
            ' sum of detraccion-flagged movements.
            strSQL += "saldo_detraccion_soles=CASE WHEN ISNULL(a.anulado,'N')='S' OR ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                      "(ABS(ISNULL(a.detraccion_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')='S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.detraccion_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')='S'),0.0))) END) END,"
            ' Same rule in dolares; keep both halves in step.
            strSQL += "saldo_detraccion_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' OR ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                       "(ABS(ISNULL(a.detraccion_dolares,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')='S'),0.0))) * -1 ELSE "
            strSQL += "(ABS(ISNULL(a.detraccion_dolares,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_dolares) FROM movimiento_provision y WHERE y.idprovision=a.idprovision "
            If Fecha <> Nothing Then
                strSQL += "AND y.fecha<='" & MiFecha(Fecha.Date) & "' "
            End If
            strSQL += "AND ISNULL(y.es_detraccion,'N')='S'),0.0))) END) END,"
            ' Placeholders later filled in the Ok pass as detraccion minus saldo_detraccion.
            strSQL += "0.0 AS a_cuenta_detraccion_soles,0.0 AS a_cuenta_detraccion_dolares,"
        End If
        If Lote = True Then
            ' lote reads one lote from detalle_chequera through a cheque item of this provision
            ' that is flagged es_detraccion, is not a guarantee-fund item and has
            ' no_registrado='N'. Provisions without such an item get null.
            strSQL += "lote=(SELECT TOP 1 x.lote FROM movimiento_provision y WITH (NOLOCK) LEFT JOIN detalle_chequera_item z WITH (NOLOCK) ON a.idempresa=z.idempresa AND " & _
                      "y.codigo_banco=z.codigo_banco AND y.cuenta_banco=z.cuenta_banco AND y.secuencia=z.secuencia And y.cheque=z.cheque LEFT JOIN detalle_chequera x WITH (NOLOCK) " & _
                      "ON a.idempresa=x.idempresa AND z.codigo_banco=x.codigo_banco AND z.cuenta_banco=x.cuenta_banco AND z.secuencia=x.secuencia And z.cheque=x.cheque " & _
                      "WHERE y.idprovision=a.idprovision AND z.idprovision=a.idprovision AND z.es_detraccion='S' AND ISNULL(z.flag_fondo_garantia,'N')='N' " & _
                      "AND z.no_registrado='N'),"
        End If
        ' cuenta picks a payable account code from AppSettings. It splits first on the derived
        ' currency ('01' versus any other code), then takes the first matching case in order: DUA
        ' document type, foreign person listed in m_personas_vinculadas, foreign person, listed
        ' local person, otherwise the default. A foreign linked supplier gets the same
        ' linked-exterior setting in both currencies. The settings are embedded as literals, so
        ' changing their values needs no SQL edit.
        strSQL += "cuenta=CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='01' THEN CASE WHEN ISNULL(b.flag_dua,'N')='S' THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_dua_mn") & "' " & _
            "WHEN ISNULL(c.flag_extranjero,'N')='S' AND (SELECT COUNT(y.idpersona) FROM m_personas_vinculadas y WITH (NOLOCK) WHERE a.idempresa=y.idempresa AND a.idpersona=y.idpersona)>0 THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_exterior") & "' " & _
            "WHEN ISNULL(c.flag_extranjero,'N')='S' THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_exterior") & "' " & _
            "WHEN (SELECT COUNT(y.idpersona) FROM m_personas_vinculadas y WITH (NOLOCK) WHERE a.idempresa=y.idempresa AND a.idpersona=y.idpersona)>0 THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_mn") & "' " & _
            "ELSE '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_mn") & "' END " & _
              "ELSE CASE WHEN ISNULL(b.flag_dua,'N')='S' THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_dua_me") & "' " & _
              "WHEN ISNULL(c.flag_extranjero,'N')='S' AND (SELECT COUNT(y.idpersona) FROM m_personas_vinculadas y WITH (NOLOCK) WHERE a.idempresa=y.idempresa AND a.idpersona=y.idpersona)>0 THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_exterior") & "' " & _
              "WHEN ISNULL(c.flag_extranjero,'N')='S' THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_exterior") & "' " & _
              "WHEN (SELECT COUNT(y.idpersona) FROM m_personas_vinculadas y WITH (NOLOCK) WHERE a.idempresa=y.idempresa AND a.idpersona=y.idpersona)>0 THEN '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_me") & "' " & _
              "ELSE '" & System.Configuration.ConfigurationManager.AppSettings("cuenta_ft_x_pagar_me") & "' END END,a.programacion,"
        ' fecha_cancelacion_detraccion takes the date of a detraccion movement of the provision,
        ' and is null when the provision has none.
        strSQL += "fecha_cancelacion_detraccion=(SELECT TOP 1 y.fecha FROM movimiento_provision y WITH (NOLOCK) WHERE y.idprovision=a.idprovision AND ISNULL(y.es_detraccion,'N')='S'),"
        ' neto_pagar_soles_detraccion repeats the soles detraccion balance but sums all detraccion
        ' movements, ignoring both Fecha and Saldo_D, so this column is always present.
        strSQL += "neto_pagar_soles_detraccion=CASE WHEN ISNULL(a.anulado,'N')='S' OR ISNULL(a.flag_autodetraccion,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN " & _
                  "(ABS(ISNULL(a.detraccion_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision AND ISNULL(y.es_detraccion,'N')='S'),0.0))) * -1 ELSE " & _
                  "(ABS(ISNULL(a.detraccion_soles,0.0)) - ABS(ISNULL((SELECT SUM(y.importe_soles) FROM movimiento_provision y WHERE y.idprovision=a.idprovision AND ISNULL(y.es_detraccion,'N')='S'),0.0))) END) END,"
        ' isc applies the void and sign rules to the stored value without ABS. A negative stored
        ' ISC on a credit note therefore comes out positive.
        strSQL += "isc_soles=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ISNULL(a.isc_soles,0.0)) * -1 ELSE (ISNULL(a.isc_soles,0.0)) END) END,"
        strSQL += "isc_dolares=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ISNULL(a.isc_dolares,0.0)) * -1 ELSE (ISNULL(a.isc_dolares,0.0)) END) END,"
        ' igv returns the raw IGV of the document's own currency ('02' uses dolares, any other
        ' code uses soles), with none of the void or sign handling of igv_soles and igv_dolares.
        strSQL += "igv=CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN ISNULL(a.igv_dolares,0.0) ELSE ISNULL(a.igv_soles,0.0) END,a.usuario_creacion,a.maquina_creacion,a.fecha_creacion,"
        ' total is the void-aware, signed total in the document's own currency, chosen the same
        ' way as igv.
        strSQL += "total=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)='02' THEN CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.total_dolares,0.0)) * -1 ELSE ABS(ISNULL(a.total_dolares,0.0)) END ELSE CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN ABS(ISNULL(a.total_soles,0.0)) * -1 ELSE ABS(ISNULL(a.total_soles,0.0)) END END END,"
        ' cta_detraccion and cta_bco are computed only for credential 38, through the same literal
        ' comparison as above, and are '' otherwise. cta_detraccion is 'S' only when the person
        ' has exactly one bank account flagged for detraccion, so zero or two such accounts both
        ' give 'N'. cta_bco is 'S' when at least one account without that flag exists.
        strSQL += "cta_detraccion=CASE WHEN " & CInt(General.CredencialSistema) & "='" & 38 & "' THEN CASE WHEN (SELECT COUNT(y.idpersona) FROM m_personas_cuenta_banco y WITH (NOLOCK) WHERE a.idpersona=y.idpersona AND ISNULL(y.flag_detraccion,'N')='S')<>1 THEN 'N' ELSE 'S' END ELSE '' END,"
        strSQL += "cta_bco=CASE WHEN " & CInt(General.CredencialSistema) & "='" & 38 & "' THEN CASE WHEN (SELECT COUNT(y.idpersona) FROM m_personas_cuenta_banco y WITH (NOLOCK) WHERE a.idpersona=y.idpersona AND ISNULL(y.flag_detraccion,'N')<>'S')=0 THEN 'N' ELSE 'S' END ELSE '' END,"
        strSQL += "ISNULL(a.flag_prorrata,'N') AS flag_prorrata,"
        ' The prorrata IGV and base columns are the complement of the _18 and _19 ones: they count
        ' only documents with flag_prorrata='S'. afecto_soles_prorrata ignores the rate.
        strSQL += "igv_soles_18_prorrata=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='18' AND ISNULL(a.flag_prorrata,'N')='S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_soles,0.0))) END) ELSE 0.0 END END,"
        strSQL += "igv_soles_19_prorrata=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN a.porcentaje_igv='19' AND ISNULL(a.flag_prorrata,'N')='S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.igv_soles,0.0))) * -1 ELSE (ABS(ISNULL(a.igv_soles,0.0))) END) ELSE 0.0 END END,"
        strSQL += "afecto_soles_prorrata=CASE WHEN ISNULL(a.anulado,'N')='S' THEN 0.0 ELSE CASE WHEN ISNULL(a.flag_prorrata,'N')='S' THEN (CASE WHEN ISNULL(b.flag_notacredito,'N')='S' OR ISNULL(b.flag_arendir_adelanto,'N')='S' THEN (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) * -1 ELSE (ABS(ISNULL(a.valor_venta_soles,0.0)) - ISNULL(a.no_afecto_soles,0.0)) END) ELSE 0.0 END END,"
        strSQL += "ISNULL(c.flag_extranjero,'N') AS flag_extranjero,ISNULL(a.flag_por_aprobar,'N') AS flag_por_aprobar, ISNULL(a.flag_enviar_por_aprobar,'N') AS flag_enviar_por_aprobar,ISNULL(a.usuario_por_aprobar,'') AS usuario_por_aprobar,"
        strSQL += "ISNULL(a.flag_igv_no_domiciliado,'N') AS flag_igv_no_domiciliado,ruc_persona=ISNULL(c.persona,'') + ' - ' + ISNULL(c.numero_identidad,''),"
        strSQL += "ISNULL(a.flag_bloqueo_pago,'N') AS flag_bloqueo_pago, a.fecha_bloqueo_pago, a.referencia, "
        ' dias_morosidad counts the days from vencimiento (or fecha when vencimiento is null) up
        ' to Fecha. It is 0 when that date is on or after Fecha. Example: vencimiento on the 10th
        ' and Fecha on the 25th of the same month give 15.
        If Fecha <> Nothing Then
            strSQL += "dias_morosidad=CASE WHEN ISNULL(a.vencimiento,a.fecha)>='" & MiFecha(Fecha.Date) & "' THEN 0 ELSE " & _
                      "DATEDIFF(DAY,ISNULL(a.vencimiento,a.fecha),'" & MiFecha(Fecha.Date) & "') END,"
        Else
            ' Without a cutoff date every row gets 0 overdue days.
            strSQL += "dias_morosidad=0,"
        End If
        strSQL += "ISNULL(a.codigo_unico_banco,'') AS codigo_unico_banco,LTRIM(RTRIM(ISNULL(a.banco_letra,''))) AS banco_letra,ISNULL(a.idsituacion,0) AS idsituacion,ISNULL(l.situacion,'') AS situacion,"
        ' doc_origen labels where the provision came from, taking the first match: compensation,
        ' liquidation, financing, a linked arendir provision, then bank data. The bank cases
        ' depend on secuencia: null gives COBRANZA, 0 gives RECIBO, a positive value with no
        ' cabecera_chequera row gives CHEQUE DE GERENCIA, -2 gives PAGO MASIVO, -3 gives PAGO DE
        ' DETRACCION, and any other positive value gives CHEQUE. The missing-chequera test must
        ' stay ahead of the plain positive case. With no match the CASE has no ELSE and yields
        ' null.
        strSQL += "doc_origen=CASE WHEN a.idcompensacion>0 THEN 'COMPENSACION # ' + CAST(ISNULL((SELECT ISNULL(dbo.FormatNum(y.mes,'00'),'00')+'-'+ISNULL(y.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(y.voucher,'00000'),'00000')" & _
                       "FROM cabecera_compensaciones x LEFT JOIN cabecera_voucher y ON x.idvoucher=y.idvoucher WHERE a.idcompensacion=x.idcompensacion),'00-000-00000') AS VARCHAR) " & _
                   "WHEN a.idliquidacion>0 THEN 'LIQUIDACION # ' + CAST(ISNULL((SELECT ISNULL(dbo.FormatNum(y.mes,'00'),'00')+'-'+ISNULL(y.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(y.voucher,'00000'),'00000')" & _
                       "FROM liquidaciones_cabecera x LEFT JOIN cabecera_voucher y ON x.idvoucher=y.idvoucher WHERE a.idliquidacion=x.idliquidacion AND a.idempresa=x.idempresa),'00-000-00000') AS VARCHAR) " & _
                   "WHEN a.idfinanciamiento>0 THEN 'LETRA POR PAGAR # ' + CAST(ISNULL((SELECT ISNULL(dbo.FormatNum(y.mes,'00'),'00')+'-'+ISNULL(y.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(y.voucher,'00000'),'00000')" & _
                       "FROM financiamiento_cabecera x LEFT JOIN cabecera_voucher y ON x.idvoucher=y.idvoucher WHERE a.idfinanciamiento=x.idfinanciamiento),'00-000-00000') AS VARCHAR) " & _
                   "WHEN a.idprovision_arendir>0 THEN (SELECT ISNULL(y.abreviado,'') + ' ' + ISNULL(x.documento,'') FROM cabecera_provision x WITH (NOLOCK) LEFT JOIN documentos y WITH (NOLOCK) ON " & _
                       "x.codigo_documento=y.codigo_documento WHERE a.idprovision_arendir=x.idprovision) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia IS NULL THEN 'COBRANZA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + (n.caja_banco + ' ' + p.abreviado + ' ' + o.descripcion) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia=0 THEN 'RECIBO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + (n.caja_banco + ' ' +p.abreviado + ' ' + o.descripcion) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia>0 AND (SELECT COUNT(w.secuencia) FROM cabecera_chequera w WHERE a.idempresa=w.idempresa AND a.codigo_banco=w.codigo_banco AND a.cuenta_banco=w.cuenta_banco AND a.secuencia=w.secuencia)=0 THEN 'CHEQUE DE GERENCIA # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + " & _
                       "(n.caja_banco + ' ' + p.abreviado + ' ' + o.descripcion) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia=-2 THEN 'PAGO MASIVO # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + (n.caja_banco + ' ' +p.abreviado + ' ' + o.descripcion) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia=-3 THEN 'PAGO DE DETRACCION # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + " & _
                       "(n.caja_banco +' ' + p.abreviado + ' ' + o.descripcion) " & _
                   "WHEN a.codigo_banco<>'' AND a.cuenta_banco<>'' AND a.cheque>0 AND a.secuencia>0 THEN 'CHEQUE # ' + CAST(a.cheque AS VARCHAR) + ' EN ' + (n.caja_banco + ' ' +p.abreviado + ' ' + o.descripcion) END,"
        ' doc_nc_ref is filled only for credit notes. It holds the referenced provision's document
        ' abbreviation, number and date, formatted by CONVERT style 103 (dd/mm/yyyy).
        strSQL += "doc_nc_ref=CASE WHEN ISNULL(b.flag_notacredito,'N')='S' THEN (SELECT (w.abreviado + ' ' + y.documento + ' ' + CAST(CONVERT(char(10),y.fecha,103) AS VARCHAR)) FROM cabecera_provision y LEFT JOIN documentos W " & _
                        "ON y.codigo_documento=w.codigo_documento WHERE a.idprovision_ref=y.idprovision) ELSE '' END,"
        ' The IGV reversal voucher and the annulment voucher are joined as q and r, so their
        ' auditing ids come back as 0 when no voucher is linked.
        strSQL += "ISNULL(a.flag_igv_extorno,'N') AS flag_igv_extorno,ISNULL(a.idvoucher_igv_extorno,0) AS idvoucher_igv_extorno,"
        strSQL += "ISNULL(q.idauditoria,0) AS idauditoria_vou_igv_extorno,"
        strSQL += "ISNULL(a.idvoucher_anulado,0) AS idvoucher_anulado,"
        strSQL += "ISNULL(r.idauditoria,0) AS idauditoria_anulado "
        ' Every join is a LEFT JOIN with NOLOCK, so a header keeps its row when a lookup is
        ' missing, and the read does not wait on writers. The m_estados and m_moneda joins use the
        ' same derived codes as the codigo_estado and codigo_moneda columns. The company filter
        ' takes idempresa from AppSettings.
        strSQL += "FROM cabecera_provision a WITH (NOLOCK) LEFT JOIN documentos b WITH (NOLOCK) ON a.codigo_documento=b.codigo_documento LEFT JOIN m_personas c WITH (NOLOCK) " & _
                  "ON a.idpersona=c.idpersona LEFT JOIN proyectos d WITH (NOLOCK) ON a.idproyecto=d.idproyecto LEFT JOIN m_estados e WITH (NOLOCK) " & _
                  "ON ISNULL(a.codigo_estado,CASE WHEN ISNULL(a.anulado,'N')='S' THEN '05' ELSE CASE WHEN ISNULL(a.cancelado,'N')='S' THEN '12' ELSE " & _
                  "CASE WHEN ISNULL(a.programado,'N')='S' THEN '14' ELSE '09' END END END)=e.codigo_estado LEFT JOIN m_moneda f WITH (NOLOCK) ON ISNULL(a.codigo_moneda,CASE WHEN ISNULL(a.moneda,'S')='S' THEN '01' ELSE '02' END)=f.codigo_moneda " & _
                  "LEFT JOIN cabecera_voucher g WITH (NOLOCK) ON a.idvoucher=g.idvoucher LEFT JOIN letras_situacion l WITH (NOLOCK) ON a.idsituacion=l.idsituacion LEFT JOIN m_cajabanco n WITH (NOLOCK) ON a.codigo_banco=n.codigo_banco " & _
                  "LEFT JOIN m_cuentabanco o WITH (NOLOCK) ON a.idempresa=o.idempresa AND a.codigo_banco=o.codigo_banco AND a.cuenta_banco=o.cuenta_banco " & _
                  "LEFT JOIN m_moneda p WITH (NOLOCK) ON o.codigo_moneda=p.codigo_moneda LEFT JOIN cabecera_voucher q WITH (NOLOCK) ON a.idvoucher_igv_extorno=q.idvoucher " & _
                  "LEFT JOIN cabecera_voucher r WITH (NOLOCK) ON a.idvoucher_anulado=r.idvoucher " & _
                  "WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' Voided documents (derived state '05') are excluded for every credential except 38.
        If CInt(General.CredencialSistema) <> 38 Then
            strSQL += " AND ISNULL(a.codigo_estado,CASE WHEN ISNULL(a.anulado,'N')='S' THEN '05' ELSE CASE WHEN ISNULL(a.cancelado,'N')='S' THEN '12' ELSE " & _
                  "CASE WHEN ISNULL(a.programado,'N')='S' THEN '14' ELSE '09' END END END)<>'05' "
        End If
        ' A zero or negative Anio or Mes means no filter on that part of the period. A null
        ' anio_contable or mes_contable counts as 0 and so never matches a positive filter.
        If Anio > 0 Then
            strSQL += "AND ISNULL(a.anio_contable,0)='" & Anio & "' "
        End If
        If Mes > 0 Then
            strSQL += "AND ISNULL(a.mes_contable,0)='" & Mes & "' "
        End If
        ' Filtro is inserted as raw SQL after AND, so callers must pass a complete boolean
        ' expression written against the query's aliases (a, b, c and so on). An empty string adds
        ' nothing.
        If Filtro <> "" Then
            strSQL += "AND " & Filtro & " "
        End If

        ' Rows are ordered by the zero-padded voucher text, so 00009 sorts before 00010, and
        ' headers without a voucher sort first as 00000.
        strSQL += "ORDER BY ISNULL(dbo.FormatNum(g.voucher,'00000'),'00000')"

        ' The whole query runs as one text command on the connection from General.Conexion().
        _db = New SqlDatabase(General.Conexion())
        cmd = _db.GetSqlStringCommand(strSQL)
        dt = New DataTable
        column = New System.Data.DataColumn

        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used.
            dt = _db.ExecuteDataSet(cmd).Tables(0)
            ' Without Ok the table comes back as read: every a_cuenta placeholder stays 0 and no
            ' row is removed, even when Fecha is set.
            If Ok = True Then
                column = New System.Data.DataColumn()
                column.DataType = Type.GetType("System.Boolean")
                column.ColumnName = "ok"
                dt.Columns.Add(column)
                ' AcceptChanges leaves every row Unchanged. A later Delete then only marks a row
                ' as deleted instead of removing it from dt.Rows while the For Each is still
                ' walking that collection.
                dt.AcceptChanges()

                For Each dr In dt.Rows
                    dr.Item("ok") = False
                    ' Each a_cuenta value is the amount already applied, that is, the original
                    ' minus the remaining balance. Example: fondo_garantia 50 with saldo 20 gives
                    ' 30. These lines read columns that exist only because the same flag added
                    ' them to the SELECT.
                    If Saldo_FG = True Then
                        dr.Item("a_cuenta_fondo_garantia_soles") = dr.Item("fondo_garantia_soles") - dr.Item("saldo_fondo_garantia_soles")
                        dr.Item("a_cuenta_fondo_garantia_dolares") = dr.Item("fondo_garantia_dolares") - dr.Item("saldo_fondo_garantia_dolares")
                    End If
                    If Saldo_T = True Then
                        dr.Item("a_cuenta_total_soles") = dr.Item("neto_pagar_soles") - dr.Item("saldo_total_soles")
                        dr.Item("a_cuenta_total_dolares") = dr.Item("neto_pagar_dolares") - dr.Item("saldo_total_dolares")
                    End If
                    If Saldo_D = True Then
                        dr.Item("a_cuenta_detraccion_soles") = dr.Item("detraccion_soles") - dr.Item("saldo_detraccion_soles")
                        dr.Item("a_cuenta_detraccion_dolares") = dr.Item("detraccion_dolares") - dr.Item("saldo_detraccion_dolares")
                    End If
                    ' With Fecha set, a row is deleted when any requested balance is 0 in either
                    ' currency. For example saldo_total_soles 0 with saldo_total_dolares 15 still
                    ' removes the row.
                    If Fecha <> Nothing Then
                        If Saldo_FG = True Then
                            If dr.Item("saldo_fondo_garantia_soles") = 0.0 Or dr.Item("saldo_fondo_garantia_dolares") = 0.0 Then
                                dr.Delete()
                            End If
                        End If
                        ' The RowState check skips rows already deleted by an earlier test,
                        ' because reading values from a Deleted row throws.
                        If Saldo_T = True AndAlso dr.RowState <> DataRowState.Deleted Then
                            If dr.Item("saldo_total_soles") = 0.0 Or dr.Item("saldo_total_dolares") = 0.0 Then
                                dr.Delete()
                            End If
                        End If
                        If Saldo_D = True AndAlso dr.RowState <> DataRowState.Deleted Then
                            If dr.Item("saldo_detraccion_soles") = 0.0 Or dr.Item("saldo_detraccion_dolares") = 0.0 Then
                                dr.Delete()
                            End If
                        End If
                    End If
                Next

                ' This final AcceptChanges removes the rows marked as deleted, so callers see only
                ' the remaining ones.
                dt.AcceptChanges()
            End If
            Listar_Todos_Cabecera = dt
        Catch ex As Exception
            ' Callers receive a new plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
