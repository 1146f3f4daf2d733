' Builds a cash-register closing summary for one company and date range. One large SQL union
' collects three things: per-document payment lines, document totals with exchange adjustment, and
' bank deposit items. Five smaller grouped queries total manual cash entries and exits by concept,
' automatic refund exits and currency exchanges. All six commands receive the same @IdEmpresa,
' @Codigo_Banco and @Cuenta_Banco parameters, and each query narrows to one bank and account only
' when both values are non-empty. The '000' payment lines are then netted into the '001' lines of
' the same transaction, detail rows are summed per payment code, and four fixed rows coded 996 to
' 999 are appended.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

Partial Public Class ConsultasVentasCaja_DAO
    ''' <summary>
    ''' Returns one row per payment code with only codigo_forma_pagoventa, forma_pagoventa, imp_s
    ''' and imp_d filled, followed by the four summary rows. Every date range runs from midnight of
    ''' Fecha_Incio to 23:59 of Fecha_Fin, because the time part of both arguments is dropped by
    ''' .Date. Bank arguments passed as Nothing behave like "", since Visual Basic string comparison
    ''' treats Nothing as empty.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal IdEmpresa As String, ByVal IdSucursal As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql_Detalle_Documento As String
        Dim cmd_Detalle_Documento As DbCommand
        Dim cmd_Salida_Efectivo As DbCommand
        Dim cmd_Salida_Efectivo_DJR As DbCommand
        Dim cmd_Ingreso_Efectivo As DbCommand
        Dim Sql_Ingreso_Efectivo As String
        Dim Sql_Salida_Efectivo As String
        Dim Sql_Salida_Efectivo_DJR As String
        Dim Sql_Cambio_Moneda_Caja As String
        Dim cmd_Cambio_Moneda_Caja As DbCommand
        Dim sql_total_ingreso_efectivo As String
        Dim cmd_total_ingreso_efectivo As DbCommand
        Dim dt_Ingreso_Efectivo As DataTable
        Dim db As SqlDatabase


        Dim dt_Detalle_Documento As DataTable
        Dim dt_Detalle_Documento_anulados As DataTable

        Dim dt_Salida_Efectivo As DataTable
        Dim dt_Salida_Efectivo_djh As DataTable
        Dim dt_Cambio_Moneda_Caja As DataTable
        Dim dt_total_ingreso_efectivo As DataTable

        Dim filas() As DataRow
        Dim filas2() As DataRow
        Dim fila As DataRow
        Dim row As DataRow
        Dim Imp_Aux As Decimal

        'DETALLE DE DOCUMENTOS EMITIDOS DESDE EL PUNTO DE VENTA ( tablas cabecera_documento y movimiento_documento)

        Sql_Detalle_Documento = "(SELECT a.idtransaccion,a.codigo_forma_pagoventa,c.forma_pagoventa,a.codigo_moneda,a.tipo_cambio," & _
           "importe_total=CASE " & _
            " WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA<>'006' THEN " & _
            " a.importe_mn  when a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA='006' then a.importe_mn * -1 " & _
            " ELSE " & _
            " a.importe_me END, " & _
            " imp_s=CASE " & _
            " WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA<>'006' THEN " & _
            " a.importe_mn  WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA='006' THEN " & _
            " a.importe_mn * -1 " & _
            " ELSE " & _
            "0.0 END," & _
            "imp_d=CASE " & _
            "WHEN a.codigo_moneda='02' THEN " & _
            " a.importe_me " & _
            "ELSE " & _
            "0.0 " & _
            "END, C.ORDEN " & _
            "FROM movimiento_documento a  with (nolock) " & _
            "LEFT JOIN cabecera_documento b  with (nolock) ON a.idtransaccion=b.idtransaccion " & _
            "LEFT JOIN m_forma_pagoventa c  with (nolock) ON a.codigo_forma_pagoventa=c.codigo_forma_pagoventa " & _
            "WHERE  isnull(b.flag_saldo_anterior,'N')='N' and b.codigo_estado<>'05' AND b.idempresa=@IdEmpresa AND a.fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  and a.IMPORTE_MN is not null  " & _
            " AND ISNULL(A.FLAG_DEVOLUCION_DINERO,'N') = 'N' "
        ' With a bank and account given, payment lines coded '006' are excluded here, so in that
        ' mode '006' amounts can only come from the second branch of the union.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Detalle_Documento = Sql_Detalle_Documento & "AND b.codigo_banco=@Codigo_Banco AND b.cuenta_banco=@Cuenta_Banco and a.CODIGO_FORMA_PAGOVENTA<>'006' "
        End If
        Sql_Detalle_Documento = Sql_Detalle_Documento & " )"

        'CANJE DE DOCUMENTOS EMITIDOS DESDE EL PUNTO DE VENTA ( tabla cabecera_documento)

        Sql_Detalle_Documento = Sql_Detalle_Documento + " union all (SELECT a.idtransaccion,'006' as codigo_forma_pagoventa,'CANJE DE DOCUMENTOS' as forma_pagoventa,"
        Sql_Detalle_Documento = Sql_Detalle_Documento + "a.codigo_moneda,"
        ' The rate is the tipo_cambio_comercial for currency '02' on the document's
        ' fecha_documento. Used as a scalar value, this subquery must yield at most one row, or
        ' SQL Server raises an error for the whole union.
        Sql_Detalle_Documento = Sql_Detalle_Documento + "tipo_cambio = ( select tipo_cambio_comercial from tipo_cambio with (nolock) where CODIGO_MONEDA = '02' and fecha in ( select fecha_documento from cabecera_documento with (nolock) where idtransaccion = a.idtransaccion ) ) ,"
        Sql_Detalle_Documento = Sql_Detalle_Documento + "importe_total=CASE "
        Sql_Detalle_Documento = Sql_Detalle_Documento + " WHEN a.codigo_moneda='01' THEN "
        Sql_Detalle_Documento = Sql_Detalle_Documento + " a.importe_total ELSE "
        ' Documents in currency '01' keep importe_total; any other currency is divided by that
        ' day's rate. For example, 350.00 at a rate of 3.50 gives 100.00.
        Sql_Detalle_Documento = Sql_Detalle_Documento + " a.importe_total / ( select tipo_cambio_comercial from tipo_cambio with (nolock) where CODIGO_MONEDA = '02' and fecha in ( select fecha_documento from cabecera_documento with (nolock) where idtransaccion = a.idtransaccion ) ) END "
        ' Subtracts the amount of a movimiento_documento line dated 19000101 for the same
        ' transaction, or 0 when none exists; this also has to be a single row. imp_s and imp_d
        ' below subtract the same value.
        Sql_Detalle_Documento = Sql_Detalle_Documento + "- isnull((select importe from movimiento_documento with (nolock) where fecha = '19000101' and idtransaccion = a.idtransaccion),0), "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "imp_s=CASE "
        Sql_Detalle_Documento = Sql_Detalle_Documento + " WHEN a.codigo_moneda='01' THEN "
        Sql_Detalle_Documento = Sql_Detalle_Documento + " a.importe_total - isnull((select importe from movimiento_documento with (nolock) where fecha = '19000101' and idtransaccion = a.idtransaccion),0) ELSE "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "0.0 END, "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "imp_d=CASE "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "WHEN a.codigo_moneda='02' THEN "
        Sql_Detalle_Documento = Sql_Detalle_Documento + " a.importe_total - isnull((select importe from movimiento_documento with (nolock) where fecha = '19000101' and idtransaccion = a.idtransaccion),0) ELSE "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "0.0 END, "
        ' These rows get a fixed ORDEN of 7 instead of a lookup, so they sort among the payment
        ' codes whose ORDEN in m_forma_pagoventa is 7.
        Sql_Detalle_Documento = Sql_Detalle_Documento + "ORDEN = 7 "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "FROM cabecera_documento a  with (nolock) "
        Sql_Detalle_Documento = Sql_Detalle_Documento + "WHERE  isnull(a.flag_saldo_anterior,'N')='N' and a.codigo_estado<>'05' AND a.idempresa=@IdEmpresa AND a.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  and a.IMPORTE_TOTAL is not null  "
        ' A document is skipped entirely once any of its payment lines uses code '020'.
        Sql_Detalle_Documento = Sql_Detalle_Documento + " AND A.IDTRANSACCION NOT IN ( SELECT IDTRANSACCION FROM MOVIMIENTO_DOCUMENTO WITH (NOLOCK) WHERE CODIGO_FORMA_PAGOVENTA = '020' ) "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            ' In bank-filtered mode, only document codes '003', '026' and '069' contribute to this
            ' branch.
            Sql_Detalle_Documento = Sql_Detalle_Documento + "AND a.codigo_banco=@Codigo_Banco AND a.cuenta_banco=@Cuenta_Banco and a.codigo_documento in ( '003', '026', '069'  ) "
        End If
        Sql_Detalle_Documento = Sql_Detalle_Documento + " )"

        'detalle_caja_banco 

        Sql_Detalle_Documento = Sql_Detalle_Documento & " union all (select idtransaccion = 0,"
        Sql_Detalle_Documento = Sql_Detalle_Documento & "b.codigo_forma_pagoventa ,"
        Sql_Detalle_Documento = Sql_Detalle_Documento & "forma_pagoventa=(select forma_pagoventa from m_forma_pagoventa  with (nolock) where codigo_forma_pagoventa=b.codigo_forma_pagoventa),"
        Sql_Detalle_Documento = Sql_Detalle_Documento & "a.codigo_moneda,a.tipo_cambio,"
        ' importe_total always takes importe_soles, whatever the header currency, while imp_d
        ' takes importe_dolares only for currency '02'.
        Sql_Detalle_Documento = Sql_Detalle_Documento & "importe_total=b.importe_soles,"
        Sql_Detalle_Documento = Sql_Detalle_Documento & "imp_s=CASE WHEN a.codigo_moneda='01' THEN b.importe_soles ELSE 0.0 END,"
        Sql_Detalle_Documento = Sql_Detalle_Documento & "imp_d=CASE WHEN a.codigo_moneda='02' THEN b.importe_dolares ELSE 0.0 END, "
        Sql_Detalle_Documento = Sql_Detalle_Documento & "ORDEN = ( SELECT ORDEN FROM M_FORMA_PAGOVENTA WITH (NOLOCK) WHERE codigo_forma_pagoventa = b.codigo_forma_pagoventa ) "
        Sql_Detalle_Documento = Sql_Detalle_Documento & "from detalle_caja_banco a  with (nolock) "
        ' Although this is a left join, the fecha_emision range below rejects headers without an
        ' item, because a NULL date fails BETWEEN.
        Sql_Detalle_Documento = Sql_Detalle_Documento & "left join detalle_caja_banco_item b  with (nolock) on a.cuenta_banco = b.cuenta_banco and a.codigo_banco=b.codigo_banco and a.cheque=b.cheque "
        Sql_Detalle_Documento = Sql_Detalle_Documento & "where a.idempresa = @IdEmpresa "
        Sql_Detalle_Documento = Sql_Detalle_Documento & "and a.fecha BETWEEN '" + MiFecha(Fecha_Incio.Date) + "' AND '" + MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Sql_Detalle_Documento = Sql_Detalle_Documento & "and b.fecha_emision BETWEEN '" + MiFecha(Fecha_Incio.Date) + "' AND '" + MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' This part filters by bank and account only when both are given, like the parts above.
        Sql_Detalle_Documento = Sql_Detalle_Documento & "and (@Codigo_Banco = '' or @Cuenta_Banco = '' or (a.codigo_banco = @Codigo_Banco and a.cuenta_banco = @Cuenta_Banco))) "
        ' Column 9 is ORDEN, so the whole union sorts by ORDEN, then transaction, then currency.
        ' The grouping loop later keeps this first-appearance order for the payment codes. Within
        ' one transaction, the '01' row comes before the '02' row, and the netting loop depends on
        ' that.
        Sql_Detalle_Documento = Sql_Detalle_Documento & "order by 9 , a.IDTRANSACCION , a.codigo_moneda  "

        'INGRESO DE EFECTIVO (tabla movimiento cuenta banco con automatco 'N' = MANUAL)
        Sql_Ingreso_Efectivo = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " & _
            "FROM movimiento_cuenta_banco  with (nolock) " & _
            "WHERE ingreso_egreso='I'  and automatico='N' AND idempresa=@IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Ingreso_Efectivo = Sql_Ingreso_Efectivo & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        Sql_Ingreso_Efectivo = Sql_Ingreso_Efectivo & "GROUP BY codigo_moneda"

        'SALIDA DE EFECTIVO
        Sql_Salida_Efectivo = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " & _
         "FROM movimiento_cuenta_banco  with (nolock) " & _
         "WHERE  ingreso_egreso='E'  and  automatico='N' AND idempresa=@IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  AND CODIGO_CONCEPTO_MOVIMIENTO='06'  "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Salida_Efectivo = Sql_Salida_Efectivo & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        Sql_Salida_Efectivo = Sql_Salida_Efectivo & "GROUP BY codigo_moneda"

        'SALIDA DE EFECTIVO POR DEVOLUCION DE DINERO (tabla movimiento cuenta banco  con automatco 'S' = SISTEMA)

        Sql_Salida_Efectivo_DJR = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END " & _
         "FROM movimiento_cuenta_banco  with (nolock) " & _
        "WHERE ingreso_egreso='E'  and  automatico='S' AND cuenta_banco IN " & _
        "(SELECT a.cuenta_banco " & _
        "FROM movimiento_documento a with (nolock) inner join cabecera_documento b with (nolock) on a.idtransaccion = b.idtransaccion " & _
         "WHERE isnull(b.flag_saldo_anterior,'N')='N' and b.idempresa=@IdEmpresa AND b.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and b.codigo_estado<>'05' " & _
         "AND b.codigo_documento in ('003','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') AND B.CODIGO_BANCO = '000') " & _
      "AND idempresa=@IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Salida_Efectivo_DJR = Sql_Salida_Efectivo_DJR & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        Sql_Salida_Efectivo_DJR = Sql_Salida_Efectivo_DJR & "GROUP BY codigo_moneda "


        ' The second half of the union adds manual concept '05' exits without negation, so this
        ' command can return up to four rows: two per currency.
        Sql_Salida_Efectivo_DJR = Sql_Salida_Efectivo_DJR & " UNION ALL SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " & _
        "FROM movimiento_cuenta_banco  with (nolock) " & _
        "WHERE  ingreso_egreso='E'  and  automatico='N' AND idempresa=@IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  AND CODIGO_CONCEPTO_MOVIMIENTO='05'  "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Salida_Efectivo_DJR = Sql_Salida_Efectivo_DJR & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        Sql_Salida_Efectivo_DJR = Sql_Salida_Efectivo_DJR & "GROUP BY codigo_moneda"


        'obtiene el importe en el campo imp_s y imp_d 


        'CAMBIO DE MONEDA (tabla cambio_dinero_caja)
        'OJO COMPRA_VENTA='C' SI ES DE LA CAJA SE RESTA AQUI EN CONSULTAS NO MAS VENTA_COMPRA='C' SII ES DE LA CAJA SE SUMA
        Sql_Cambio_Moneda_Caja = "SELECT imp_s=CASE WHEN moneda_origen='01' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END,imp_d=CASE WHEN moneda_origen='02' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END " & _
         "FROM cambio_dinero_caja  with (nolock) " & _
         "WHERE codigo_estado<>'05' AND codigo_empresa='0' + @IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Sql_Cambio_Moneda_Caja = Sql_Cambio_Moneda_Caja & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        Sql_Cambio_Moneda_Caja = Sql_Cambio_Moneda_Caja & "GROUP BY moneda_origen"

        'DEVOLUCIONES DE DINERO (tabla movimiento cuenta banco con automatco 'N' = MANUAL) deberia se en la venta del dia siguiente
        sql_total_ingreso_efectivo = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " & _
         "FROM movimiento_cuenta_banco  with (nolock) " & _
         "WHERE  ingreso_egreso='I'  and  automatico='N' AND idempresa=@IdEmpresa AND fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  AND CODIGO_CONCEPTO_MOVIMIENTO='07'  "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sql_total_ingreso_efectivo = sql_total_ingreso_efectivo & "AND codigo_banco=@Codigo_Banco AND cuenta_banco=@Cuenta_Banco "
        End If
        sql_total_ingreso_efectivo = sql_total_ingreso_efectivo & "GROUP BY codigo_moneda"


        ' Every command is created on this one SqlDatabase, built from the connection string in
        ' General.Conexion.
        db = New SqlDatabase(General.Conexion)
        cmd_Detalle_Documento = db.GetSqlStringCommand(Sql_Detalle_Documento)
        cmd_Ingreso_Efectivo = db.GetSqlStringCommand(Sql_Ingreso_Efectivo)
        cmd_Salida_Efectivo = db.GetSqlStringCommand(Sql_Salida_Efectivo)
        cmd_Salida_Efectivo_DJR = db.GetSqlStringCommand(Sql_Salida_Efectivo_DJR)
        cmd_Cambio_Moneda_Caja = db.GetSqlStringCommand(Sql_Cambio_Moneda_Caja)
        cmd_total_ingreso_efectivo = db.GetSqlStringCommand(sql_total_ingreso_efectivo)

        ' All three parameters go to every command, even to queries that never mention the bank
        ' ones. Nothing is sent as "", which the third union branch reads as "no bank filter".
        For Each cmd_Parametros As DbCommand In {cmd_Detalle_Documento, cmd_Ingreso_Efectivo, cmd_Salida_Efectivo, cmd_Salida_Efectivo_DJR, cmd_Cambio_Moneda_Caja, cmd_total_ingreso_efectivo}
            db.AddInParameter(cmd_Parametros, "@IdEmpresa", DbType.String, If(IdEmpresa, ""))
            db.AddInParameter(cmd_Parametros, "@Codigo_Banco", DbType.String, If(Codigo_Banco, ""))
            db.AddInParameter(cmd_Parametros, "@Cuenta_Banco", DbType.String, If(Cuenta_Banco, ""))
        Next

        dt_Detalle_Documento = New DataTable
        dt_Detalle_Documento_anulados = New DataTable
        dt_Ingreso_Efectivo = New DataTable
        dt_Salida_Efectivo = New DataTable
        dt_Salida_Efectivo_djh = New DataTable
        dt_Cambio_Moneda_Caja = New DataTable
        dt_total_ingreso_efectivo = New DataTable

        Try
            ' CommandTimeout is in seconds; this value leaves the long union effectively without a
            ' client-side limit.
            cmd_Detalle_Documento.CommandTimeout = 100000000
            ' The result is kept twice. The copy keeps the original '000' amounts for lookup,
            ' while the netting loop edits the '001' rows of the other table in place.
            dt_Detalle_Documento_anulados = db.ExecuteDataSet(cmd_Detalle_Documento).Tables(0)
            dt_Detalle_Documento = dt_Detalle_Documento_anulados.Copy()
            cmd_Ingreso_Efectivo.CommandTimeout = 100000000
            dt_Ingreso_Efectivo = db.ExecuteDataSet(cmd_Ingreso_Efectivo).Tables(0)
            cmd_Salida_Efectivo.CommandTimeout = 100000000
            dt_Salida_Efectivo = db.ExecuteDataSet(cmd_Salida_Efectivo).Tables(0)
            cmd_Salida_Efectivo_DJR.CommandTimeout = 100000000
            dt_Salida_Efectivo_djh = db.ExecuteDataSet(cmd_Salida_Efectivo_DJR).Tables(0)
            cmd_Cambio_Moneda_Caja.CommandTimeout = 100000000
            dt_Cambio_Moneda_Caja = db.ExecuteDataSet(cmd_Cambio_Moneda_Caja).Tables(0)
            cmd_total_ingreso_efectivo.CommandTimeout = 100000000
            dt_total_ingreso_efectivo = db.ExecuteDataSet(cmd_total_ingreso_efectivo).Tables(0)
            'manipulacion de datos 

            filas = dt_Detalle_Documento.Select("codigo_forma_pagoventa='000'")
            ' Select returns an array snapshot, so edits and later deletions do not change which
            ' rows each array holds.
            filas2 = dt_Detalle_Documento_anulados.Select("codigo_forma_pagoventa='001'")

            ' Each '000' line is folded into the '001' lines of the same transaction. Imp_Aux
            ' starts at -1 for every '000' line, meaning no '01' line has been seen yet; 0 means
            ' the '01' line absorbed everything; any other value is the leftover to take from the
            ' '02' line. The comparisons are late-bound on Object values.
            For Each fila In filas
                Imp_Aux = -1
                For Each fila2 As DataRow In filas2
                    If fila2("idtransaccion") = fila("idtransaccion") And fila2("codigo_moneda") = "01" Then 'caso que pago 100 o 50 y 50 dolares 50 directo y 50 con tarjeta en efectivo puede ser al contado 
                        ' For example, a '000' amount of -30 against a '01' line of 100 leaves 70
                        ' and Imp_Aux 0. A '000' amount of -150 against 100 sets the '01' line to
                        ' 0 and carries a leftover of 50.
                        If Math.Abs(fila("importe_total")) <= fila2("importe_total") Then
                            Imp_Aux = 0
                            fila2("importe_total") = fila2("importe_total") + fila("importe_total")
                        Else
                            Imp_Aux = Math.Abs(fila2("importe_total") + fila("importe_total"))
                            fila2("importe_total") = 0.0
                        End If
                        ' imp_s is synced because the grouping step below sums imp_s and imp_d,
                        ' not importe_total.
                        fila2("imp_s") = fila2("importe_total")
                    ElseIf fila2("idtransaccion") = fila("idtransaccion") And fila2("codigo_moneda") = "02" Then
                        If Imp_Aux = 0.0 Then
                            'no hace nada
                        ElseIf Imp_Aux = -1 Then
                            ' When no '01' line preceded, the '000' amount is applied to the '02'
                            ' line through the '01' currency and converted back. For example, 40
                            ' at a rate of 3.50 is 140; adding -35 gives 105, and 105 / 3.50 is
                            ' 30.00.
                            fila2("importe_total") = Math.Round(((fila2("importe_total") * fila2("tipo_cambio")) + fila("importe_total")) / fila2("tipo_cambio"), 2)
                        Else
                            ' The leftover is taken in '01' terms. For example, 40 at 3.50 is 140;
                            ' minus 50 gives 90, and 90 / 3.50 rounds to 25.71.
                            fila2("importe_total") = Math.Round(((fila2("importe_total") * fila2("tipo_cambio")) - Imp_Aux) / fila2("tipo_cambio"), 2)
                        End If
                        fila2("imp_d") = fila2("importe_total")
                    End If
                Next
            Next
            ' Commits the netting edits so the later Delete calls remove the rows instead of
            ' leaving edited rows pending.
            dt_Detalle_Documento_anulados.AcceptChanges()

            ' With their amounts folded into '001' lines, '000' lines are removed so they are not
            ' counted twice when grouping.
            filas = dt_Detalle_Documento_anulados.Select("codigo_forma_pagoventa='000'")
            For Each fila In filas
                fila.Delete()
            Next
            ' Without this AcceptChanges, the deleted rows would stay in Rows, and the grouping
            ' loop would fail when reading their values.
            dt_Detalle_Documento_anulados.AcceptChanges()

            'SUMAMOS TODOS LOS DOCUMENTOS DEL MISMO TIPO EN LOS PAGOS
            dt_Detalle_Documento.Rows.Clear()
            ' Clear kept the schema, so these grouped rows reuse the query's columns. The first
            ' row of a code creates its group, and later rows add to imp_s and imp_d. The filter
            ' string embeds the code as text, which works for the plain numeric codes used here.
            For Each fila In dt_Detalle_Documento_anulados.Rows
                filas = dt_Detalle_Documento.Select("codigo_forma_pagoventa='" & fila("codigo_forma_pagoventa") & "'")
                If filas.Length = 0 Then
                    row = dt_Detalle_Documento.NewRow()
                    row("codigo_forma_pagoventa") = fila("codigo_forma_pagoventa")
                    row("forma_pagoventa") = fila("forma_pagoventa")
                    row("imp_s") = fila("imp_s")
                    row("imp_d") = fila("imp_d")
                    dt_Detalle_Documento.Rows.Add(row)
                Else
                    filas(0)("imp_s") = filas(0)("imp_s") + fila("imp_s")
                    filas(0)("imp_d") = filas(0)("imp_d") + fila("imp_d")
                End If
            Next

            ' Nothing in this table changed since the last AcceptChanges, so this call leaves its
            ' rows as they are.
            dt_Detalle_Documento_anulados.AcceptChanges()

            'INGRESO EFECTIVO
            row = dt_Detalle_Documento.NewRow()
            ' The summary rows are appended after the grouped payment codes and keep both columns
            ' at 0.0 when their query returns nothing.
            row("codigo_forma_pagoventa") = "996"
            row("forma_pagoventa") = "INGRESO DE EFECTIVO"
            row("imp_s") = 0.0
            row("imp_d") = 0.0
            ' Assignment suffices here because each grouped row carries a non-zero value in only
            ' its own currency column. Rows (500, 0) and (0, 120) therefore give (500, 120).
            For Each MiRow As DataRow In dt_Ingreso_Efectivo.Rows
                If MiRow("imp_s") <> 0 Then
                    row("imp_s") = MiRow("imp_s")
                End If
                If MiRow("imp_d") <> 0 Then
                    row("imp_d") = MiRow("imp_d")
                End If
            Next
            dt_Detalle_Documento.Rows.Add(row)
            'SALIDA EFECTIVO
            row = dt_Detalle_Documento.NewRow()
            row("codigo_forma_pagoventa") = "997"
            row("forma_pagoventa") = "SALIDA DE EFECTIVO"
            row("imp_s") = 0.0
            row("imp_d") = 0.0
            ' Same pattern as the entries: the query returns at most one row per currency, each
            ' with a single non-zero column.
            For Each MiRow As DataRow In dt_Salida_Efectivo.Rows
                If MiRow("imp_s") <> 0 Then
                    row("imp_s") = MiRow("imp_s")
                End If
                If MiRow("imp_d") <> 0 Then
                    row("imp_d") = MiRow("imp_d")
                End If
            Next

            dt_Detalle_Documento.Rows.Add(row)
            'SALIDA EFECTIVO DEVOLUCION DE DINERO
            row = dt_Detalle_Documento.NewRow()
            row("codigo_forma_pagoventa") = "998"
            row("forma_pagoventa") = "DEVOLUCIONES DE DINERO"
            row("imp_s") = 0.0
            row("imp_d") = 0.0
            ' Values are accumulated because negated automatic exits and manual '05' exits can
            ' both arrive for the same currency. For example, -80 and +20 in imp_s give -60.
            For Each MiRow As DataRow In dt_Salida_Efectivo_djh.Rows
                If MiRow("imp_s") <> 0 Then
                    row("imp_s") = row("imp_s") + MiRow("imp_s")
                End If
                If MiRow("imp_d") <> 0 Then
                    row("imp_d") = row("imp_d") + MiRow("imp_d")
                End If
            Next

            dt_Detalle_Documento.Rows.Add(row)

            'CAMBIO DE MONEDA
            row = dt_Detalle_Documento.NewRow()
            row("codigo_forma_pagoventa") = "999"
            row("forma_pagoventa") = "CAMBIO DE MONEDA"
            row("imp_s") = 0.0
            row("imp_d") = 0.0
            ' Both origin groups feed both columns. For example, origin '01' (-350, 100) plus
            ' origin '02' (60, -15) gives (-290, 85).
            For Each MiRow As DataRow In dt_Cambio_Moneda_Caja.Rows
                If MiRow("imp_s") <> 0 Then
                    row("imp_s") = row("imp_s") + MiRow("imp_s")
                End If
                If MiRow("imp_d") <> 0 Then
                    row("imp_d") = row("imp_d") + MiRow("imp_d")
                End If
            Next

            dt_Detalle_Documento.Rows.Add(row)
            ' Marks every returned row Unchanged, so callers see no pending additions.
            dt_Detalle_Documento.AcceptChanges()

            Listar_Cierre_Caja = dt_Detalle_Documento
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the message, so the original
            ' exception type and stack trace are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
