' Builds a cash-register closing summary for one company and date range, optionally limited to one
' bank and account, and returns it as a DataTable with one row per payment form plus four fixed
' rows. The function runs several SQL queries that share the same five parameters and loads each
' result into its own DataTable. Amounts of form '000' are then offset against '001' vouchers of
' the same transaction, soles first and dollars second, and the '000' rows are dropped. The
' remaining rows are grouped by payment form into soles (imp_s) and dollar (imp_d) totals. Rows
' 996 to 999 are added last, built from the bank-movement and currency-exchange queries.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe

Partial Public Class ConsultasVentasCaja_DAO    
    ''' <summary>
    ''' Returns columns codigo_forma_pagoventa, forma_pagoventa, imp_s and imp_d filled per payment
    ''' form. The other columns of the document query stay in the schema but are left null in the
    ''' result rows.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_OLD(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal IdEmpresa As String, ByVal IdSucursal As String, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        Dim dbSQL As New SqlDatabase(General.Conexion())
        Dim sSQL_1 As String
        Dim sSQL_4 As String
        Dim sSQL_5 As String
        Dim _sSQL_5 As String
        Dim sSQL_6 As String
        Dim sSQL_7 As String
        Dim dbCommand_1 As DbCommand
        Dim dbCommand_4 As DbCommand
        Dim dbCommand_5 As DbCommand
        Dim _dbCommand_5 As DbCommand
        Dim dbCommand_6 As DbCommand
        Dim dbCommand_7 As DbCommand

        'Arreclos al solucionar el bug 181
        'fecha_emision->fecha 

        sSQL_1 = "(SELECT a.idtransaccion,a.codigo_forma_pagoventa,c.forma_pagoventa,a.codigo_moneda,a.tipo_cambio," &
                 "importe_total=CASE " &
                 " WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA<>'006' THEN " &
                 " a.importe_mn " &
                 " when a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA='006' then a.importe_mn * -1 " &
                 " ELSE " &
                 " a.importe_me " &
                 "END, " &
                 " imp_s=CASE " &
                 " WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA<>'006' THEN " &
                 " a.importe_mn " &
                 " WHEN a.codigo_moneda='01' and a.CODIGO_FORMA_PAGOVENTA='006' THEN " &
                 " a.importe_mn * -1 " &
                " ELSE 0.0 END," &
                "imp_d=CASE WHEN a.codigo_moneda='02' THEN " &
                " a.importe_me ELSE 0.0 END " &
                "FROM movimiento_documento a  with (nolock) " &
                "LEFT JOIN cabecera_documento b  with (nolock) ON a.idtransaccion=b.idtransaccion " &
                "LEFT JOIN m_forma_pagoventa c  with (nolock) ON a.codigo_forma_pagoventa=c.codigo_forma_pagoventa " &
                "WHERE  b.codigo_estado<>'05' AND b.idempresa=@IdEmpresa" &
                " AND a.fecha BETWEEN @FechaInicio AND @FechaFin  and a.IMPORTE_MN is not null  "

        ' The query above takes the soles amount for currency '01', negated for payment form
        ' '006', and the foreign amount otherwise. imp_s and imp_d split that amount by currency
        ' '01' and '02', so a row in any other currency gives 0 in both. The bank filter is added
        ' only when both values are non-empty, and since VB compares Nothing as equal to "",
        ' Nothing also skips it.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sSQL_1 = sSQL_1 & "AND b.codigo_banco=@CodigoBanco AND b.cuenta_banco=@CuentaBanco "
        End If
        sSQL_1 = sSQL_1 & " )"

        ' This part filters by bank and account only when both are given, like the part above.
        ' The ORDER BY covers the whole union and puts currency '01'
        ' before '02' within each transaction, which the voucher offset below relies on.
        sSQL_1 = sSQL_1 & " union all " &
                          "(select idtransaccion = 0,b.codigo_forma_pagoventa ,forma_pagoventa=(select forma_pagoventa from m_forma_pagoventa  with (nolock) where codigo_forma_pagoventa=b.codigo_forma_pagoventa),a.codigo_moneda,a.tipo_cambio,importe_total=b.importe_soles,imp_s=CASE WHEN a.codigo_moneda='01' THEN b.importe_soles ELSE 0.0 END," &
                          "imp_d=CASE WHEN a.codigo_moneda='02' THEN b.importe_dolares ELSE 0.0 END from detalle_caja_banco a  with (nolock) " &
                          "left join detalle_caja_banco_item b  with (nolock) on a.cuenta_banco = b.cuenta_banco and a.codigo_banco=b.codigo_banco and a.cheque=b.cheque " &
                          "where a.idempresa = @IdEmpresa and a.fecha BETWEEN @FechaInicio AND @FechaFin and b.fecha_emision BETWEEN @FechaInicio AND @FechaFin and (@CodigoBanco = '' or @CuentaBanco = '' or (a.codigo_banco = @CodigoBanco and a.cuenta_banco = @CuentaBanco))) " &
                          "order by a.codigo_forma_pagoventa , a.IDTRANSACCION , a.codigo_moneda  "

        ' Sums manual ('N') income movements. Grouping by currency gives at most one row per
        ' currency code, and each row fills only the column of its own currency; this feeds row
        ' 996.
        sSQL_4 = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END," &
                 "imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " &
                 "FROM movimiento_cuenta_banco  with (nolock) " &
                 "WHERE ingreso_egreso='I'  and automatico='N' AND idempresa=@IdEmpresa" &
                 " AND fecha BETWEEN @FechaInicio AND @FechaFin "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sSQL_4 = sSQL_4 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If

        sSQL_4 = sSQL_4 & "GROUP BY codigo_moneda"

        ' Same shape for manual egress with concept '06'; this feeds row 997.
        sSQL_5 = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END," &
                 "imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " &
                 "FROM movimiento_cuenta_banco  with (nolock) " &
                 "WHERE  ingreso_egreso='E'  and  automatico='N' " &
                 "AND idempresa=@IdEmpresa AND fecha BETWEEN @FechaInicio AND @FechaFin  AND CODIGO_CONCEPTO_MOVIMIENTO='06'  "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sSQL_5 = sSQL_5 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If
        sSQL_5 = sSQL_5 & "GROUP BY codigo_moneda"

        ' Sums automatic ('S') egress on accounts used by non-cancelled documents with bank code
        ' '000' whose type is '003' or the one under the doc_ticket_notacredito AppSettings key.
        ' The sum is negated. A missing key reads as Nothing and concatenates as an empty code in
        ' the IN list.
        _sSQL_5 = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END," &
                  "imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END " &
                  "FROM movimiento_cuenta_banco  with (nolock) " &
                  "WHERE ingreso_egreso='E'  and  automatico='S' AND cuenta_banco IN (SELECT a.cuenta_banco FROM movimiento_documento a with (nolock) inner join cabecera_documento b with (nolock) on a.idtransaccion = b.idtransaccion WHERE b.idempresa=@IdEmpresa AND b.fecha_documento BETWEEN @FechaInicio AND @FechaFin and b.codigo_estado<>'05' AND b.codigo_documento in ('003','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') AND B.CODIGO_BANCO = '000') AND idempresa=@IdEmpresa AND fecha BETWEEN @FechaInicio AND @FechaFin "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            _sSQL_5 = _sSQL_5 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If
        _sSQL_5 = _sSQL_5 & "GROUP BY codigo_moneda "

        ' The second part adds manual egress with concept '05' as positive amounts; both parts
        ' feed row 998.
        _sSQL_5 = _sSQL_5 & " UNION ALL SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END," &
                  "imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " &
                  "FROM movimiento_cuenta_banco  with (nolock) " &
                  "WHERE  ingreso_egreso='E'  and  automatico='N' " &
                  "AND idempresa=@IdEmpresa AND fecha BETWEEN @FechaInicio AND @FechaFin  AND CODIGO_CONCEPTO_MOVIMIENTO='05'  "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            _sSQL_5 = _sSQL_5 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If
        _sSQL_5 = _sSQL_5 & "GROUP BY codigo_moneda"

        ' Each origin currency gives one row that debits the origin amount and credits the
        ' exchanged amount in the other column. For example, origin '01' with 100 exchanged into
        ' 30 gives imp_s -100 and imp_d +30. The company is matched as '0' prefixed to @IdEmpresa.
        sSQL_6 = "SELECT imp_s=CASE WHEN moneda_origen='01' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END," &
                 "imp_d=CASE WHEN moneda_origen='02' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END " &
                 "FROM cambio_dinero_caja  with (nolock) " &
                 "WHERE codigo_estado<>'05' AND codigo_empresa='0' + @IdEmpresa AND fecha BETWEEN @FechaInicio AND @FechaFin "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sSQL_6 = sSQL_6 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If

        sSQL_6 = sSQL_6 & "GROUP BY moneda_origen"

        sSQL_7 = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END," &
                 "imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END " &
                 "FROM movimiento_cuenta_banco  with (nolock) " &
                 "WHERE  ingreso_egreso='I'  and  automatico='N' " &
                 "AND idempresa=@IdEmpresa AND fecha BETWEEN @FechaInicio AND @FechaFin  AND CODIGO_CONCEPTO_MOVIMIENTO='07'  "

        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sSQL_7 = sSQL_7 & "AND codigo_banco=@CodigoBanco AND cuenta_banco=@CuentaBanco "
        End If

        sSQL_7 = sSQL_7 & "GROUP BY codigo_moneda"

        dbCommand_1 = dbSQL.GetSqlStringCommand(sSQL_1)
        dbCommand_4 = dbSQL.GetSqlStringCommand(sSQL_4)
        dbCommand_5 = dbSQL.GetSqlStringCommand(sSQL_5)
        _dbCommand_5 = dbSQL.GetSqlStringCommand(_sSQL_5)
        dbCommand_6 = dbSQL.GetSqlStringCommand(sSQL_6)
        dbCommand_7 = dbSQL.GetSqlStringCommand(sSQL_7)

        ' Every command gets all five parameters, even those its text does not use. Null bank
        ' values become "" so the union part of the first query can test @CodigoBanco = '' and
        ' @CuentaBanco = ''.
        For Each cmd As DbCommand In New DbCommand() {dbCommand_1, dbCommand_4, dbCommand_5, _dbCommand_5, dbCommand_6, dbCommand_7}
            dbSQL.AddInParameter(cmd, "@IdEmpresa", DbType.AnsiString, If(IdEmpresa, ""))
            ' The start is taken at midnight, dropping any time part of Fecha_Incio.
            dbSQL.AddInParameter(cmd, "@FechaInicio", DbType.AnsiString, TelviZo.BusinessEntities.Definiciones.MiFecha(Fecha_Incio.Date))
            ' The end is 23:59 of Fecha_Fin's date, so that whole day falls inside BETWEEN.
            dbSQL.AddInParameter(cmd, "@FechaFin", DbType.AnsiString, TelviZo.BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
            dbSQL.AddInParameter(cmd, "@CodigoBanco", DbType.AnsiString, If(Codigo_Banco, ""))
            dbSQL.AddInParameter(cmd, "@CuentaBanco", DbType.AnsiString, If(Cuenta_Banco, ""))
        Next

        Dim Dt_CierreCaja As New DataTable
        Dim dt_Documentos As New DataTable
        Dim dt_Movimiento_Banco_Ingreso As New DataTable
        Dim dt_Movimiento_Banco_Egreso_Aut As New DataTable
        Dim dt_Movimiento_Banco_Egreso As New DataTable
        Dim dt_Cambio_Moneda As New DataTable
        Dim dt_Movimiento_Banco_Entrady_Out As New DataTable

        Try
            dbCommand_1.CommandTimeout = 100000000
            ' The queries run one after another. Any failure stops the whole method and goes to
            ' the Catch.
            dt_Documentos = dbSQL.ExecuteDataSet(dbCommand_1).Tables(0)
            ' The copy has the same columns. The '000' rows are read from it while voucher edits
            ' land on dt_Documentos itself, and it is later cleared and reused as the result.
            Dt_CierreCaja = dt_Documentos.Copy

            dbCommand_4.CommandTimeout = 100000000
            dt_Movimiento_Banco_Ingreso = dbSQL.ExecuteDataSet(dbCommand_4).Tables(0)

            dbCommand_5.CommandTimeout = 100000000
            dt_Movimiento_Banco_Egreso = dbSQL.ExecuteDataSet(dbCommand_5).Tables(0)

            _dbCommand_5.CommandTimeout = 100000000
            dt_Movimiento_Banco_Egreso_Aut = dbSQL.ExecuteDataSet(_dbCommand_5).Tables(0)

            dbCommand_6.CommandTimeout = 100000000
            dt_Cambio_Moneda = dbSQL.ExecuteDataSet(dbCommand_6).Tables(0)

            dbCommand_7.CommandTimeout = 100000000
            dt_Movimiento_Banco_Entrady_Out = dbSQL.ExecuteDataSet(dbCommand_7).Tables(0)

            'Al descontar el vale recalculamos el importe, este vale solo se activa cuando es total tal como las notas de creaditos.
            Dim rows() As DataRow = Dt_CierreCaja.Select("codigo_forma_pagoventa='000'")
            ' Vouchers are taken from dt_Documentos so that the amounts rewritten below are the
            ' ones grouped later.
            Dim rowsVales() As DataRow = dt_Documentos.Select("codigo_forma_pagoventa='001'")
            Dim importe_calc As Decimal
            For Each row As DataRow In rows
                ' -1 means no soles voucher of this transaction has been seen yet, 0 means a soles
                ' voucher absorbed the whole '000' amount, and a positive value is the leftover
                ' still to take from a dollar voucher.
                importe_calc = -1
                For Each rowVale As DataRow In rowsVales
                    ' The rows arrive with currency '01' before '02' within a transaction, so the
                    ' soles branch sets importe_calc before the dollar branch reads it.
                    If rowVale("idtransaccion") = row("idtransaccion") And rowVale("codigo_moneda") = "01" Then
                        ' For example, a '000' amount of -30 against a soles voucher of 50 leaves
                        ' the voucher at 20 with importe_calc 0. An amount of -80 against 50 gives
                        ' importe_calc |50 - 80| = 30 and a voucher of 0.
                        If Math.Abs(row("importe_total")) <= rowVale("importe_total") Then
                            importe_calc = 0
                            rowVale("importe_total") = rowVale("importe_total") + row("importe_total")
                        Else
                            importe_calc = Math.Abs(rowVale("importe_total") + row("importe_total"))
                            rowVale("importe_total") = 0.0
                        End If
                        rowVale("imp_s") = rowVale("importe_total")
                    ElseIf rowVale("idtransaccion") = row("idtransaccion") And rowVale("codigo_moneda") = "02" Then
                        ' The soles voucher already took the whole amount, so the dollar voucher
                        ' is left unchanged.
                        If Convert.ToDouble(importe_calc) = 0 Then
                        ElseIf importe_calc = -1 Then
                            ' With no soles voucher, the dollar voucher is converted to soles, the
                            ' '000' amount is added, and the result is converted back. For
                            ' example, 20 at 3.5 with -30 gives (70 - 30) / 3.5 = 11.43.
                            rowVale("importe_total") = Math.Round(((rowVale("importe_total") * rowVale("tipo_cambio")) + row("importe_total")) / rowVale("tipo_cambio"), 2)
                        Else
                            ' The leftover in soles is taken from the dollar voucher. For example,
                            ' 20 at 3.5 with a leftover of 30 gives (70 - 30) / 3.5 = 11.43.
                            rowVale("importe_total") = Math.Round(((rowVale("importe_total") * rowVale("tipo_cambio")) - importe_calc) / rowVale("tipo_cambio"), 2)
                        End If
                        rowVale("imp_d") = rowVale("importe_total")
                    End If
                Next
            Next

            'Una vez modificado anulamos los vales
            dt_Documentos.AcceptChanges()
            ' The '000' rows leave the totals; their effect now lives only in the adjusted voucher
            ' amounts.
            Dim rowsDelete() As DataRow = dt_Documentos.Select("codigo_forma_pagoventa='000'")
            For Each row As DataRow In rowsDelete
                row.Delete()
            Next
            ' Committing removes the deleted rows from Rows. Without it they would stay in the
            ' Deleted state and reading their fields in the grouping loop would throw.
            dt_Documentos.AcceptChanges()

            ' Clear keeps the columns, so the table is refilled with one row per payment form.
            Dt_CierreCaja.Rows.Clear()
            Dim rowN() As DataRow

            ' The first row of a payment form creates the summary row and later rows add their
            ' imp_s and imp_d. importe_total is not carried, so a voucher counts only through the
            ' imp_s or imp_d set above.
            For Each ow As DataRow In dt_Documentos.Rows
                rowN = Dt_CierreCaja.Select("codigo_forma_pagoventa='" & ow("codigo_forma_pagoventa") & "'")
                If rowN.Length = 0 Then
                    Dim drr As DataRow
                    drr = Dt_CierreCaja.NewRow()
                    drr("codigo_forma_pagoventa") = ow("codigo_forma_pagoventa")
                    drr("forma_pagoventa") = ow("forma_pagoventa")
                    drr("imp_s") = ow("imp_s")
                    drr("imp_d") = ow("imp_d")
                    Dt_CierreCaja.Rows.Add(drr)
                Else
                    rowN(0)("imp_s") = rowN(0)("imp_s") + ow("imp_s")
                    rowN(0)("imp_d") = rowN(0)("imp_d") + ow("imp_d")
                End If
            Next

            dt_Documentos.AcceptChanges()

            Dim rowdb As DataRow

            'Incluye los aportes
            rowdb = Dt_CierreCaja.NewRow()
            ' The fixed rows 996 to 999 are always appended after the payment-form rows and in
            ' this order, even when their amounts are zero.
            rowdb("codigo_forma_pagoventa") = "996"
            rowdb("forma_pagoventa") = "INGRESO DE EFECTIVO"
            rowdb("imp_s") = 0.0
            rowdb("imp_d") = 0.0
            ' Values are assigned rather than summed, which is enough because the grouped query
            ' returns at most one row per currency. A row for another currency code is 0 in both
            ' columns and is skipped.
            For Each ow As DataRow In dt_Movimiento_Banco_Ingreso.Rows
                If ow("imp_s") <> 0 Then
                    rowdb("imp_s") = ow("imp_s")
                End If
                If ow("imp_d") <> 0 Then
                    rowdb("imp_d") = ow("imp_d")
                End If
            Next
            Dt_CierreCaja.Rows.Add(rowdb)

            'Incluye las salidas de dinero
            rowdb = Dt_CierreCaja.NewRow()
            rowdb("codigo_forma_pagoventa") = "997"
            rowdb("forma_pagoventa") = "SALIDA DE EFECTIVO"
            rowdb("imp_s") = 0.0
            rowdb("imp_d") = 0.0
            ' Same pattern as row 996, using the concept '06' egress totals.
            For Each ow As DataRow In dt_Movimiento_Banco_Egreso.Rows
                If ow("imp_s") <> 0 Then
                    rowdb("imp_s") = ow("imp_s")
                End If
                If ow("imp_d") <> 0 Then
                    rowdb("imp_d") = ow("imp_d")
                End If
            Next
            Dt_CierreCaja.Rows.Add(rowdb)

            'agregamos las devoluciones en dinero:
            rowdb = Dt_CierreCaja.NewRow()
            rowdb("codigo_forma_pagoventa") = "998"
            rowdb("forma_pagoventa") = "DEVOLUCIONES DE DINERO"
            rowdb("imp_s") = 0.0
            rowdb("imp_d") = 0.0
            ' The refund query returns up to two rows per currency, one negated and one positive.
            ' The values are summed per currency.
            For Each ow As DataRow In dt_Movimiento_Banco_Egreso_Aut.Rows
                If ow("imp_s") <> 0 Then
                    rowdb("imp_s") = rowdb("imp_s") + ow("imp_s")
                End If
                If ow("imp_d") <> 0 Then
                    rowdb("imp_d") = rowdb("imp_d") + ow("imp_d")
                End If
            Next
            Dt_CierreCaja.Rows.Add(rowdb)

            'Incluye los cambios de monera
            rowdb = Dt_CierreCaja.NewRow()
            rowdb("codigo_forma_pagoventa") = "999"
            rowdb("forma_pagoventa") = "CAMBIO DE MONEDA"
            rowdb("imp_s") = 0.0
            rowdb("imp_d") = 0.0
            ' Both origin rows add into both columns. For example, origin '01' (-100, +30) plus
            ' origin '02' (+35, -10) gives imp_s -65 and imp_d +20.
            For Each ow As DataRow In dt_Cambio_Moneda.Rows
                If ow("imp_s") <> 0 Then
                    rowdb("imp_s") = rowdb("imp_s") + ow("imp_s")
                End If
                If ow("imp_d") <> 0 Then
                    rowdb("imp_d") = rowdb("imp_d") + ow("imp_d")
                End If
            Next
            Dt_CierreCaja.Rows.Add(rowdb)

            ' Marks all result rows as unchanged before handing the table back.
            Dt_CierreCaja.AcceptChanges()
            '000 nota de credito
            '001 es vale
            Return Dt_CierreCaja
        Catch ex As Exception
            ' Only the message is kept; the original exception type, stack trace and inner
            ' exception are not passed on.
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
