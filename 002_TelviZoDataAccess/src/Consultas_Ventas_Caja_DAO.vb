Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

''' <summary>
''' Every member is Shared and stateless. Each call builds its own SqlDatabase from
''' General.Conexion() and reads the company, branch and warehouse filters from appSettings
''' (codigo_empresa, idempresa, idsucursal, idalmacen) rather than taking them as parameters.
''' </summary>
Public Class Consultas_Ventas_Caja_DAO
    ''' <summary>
    ''' Lists each sale detail line in the range with brand, product, supplier name, signed quantity
    ''' and amount, estimated cost and margin, and a document label. The supplier joined from
    ''' m_auxiliares (type '02') is the product's own codigo_auxiliar_proveedor, or the generic
    ''' product's when that is NULL or 0; the Codigo_Proveedor filter below tests only the
    ''' product-level column. The label puts GC/FT/BV/NC (flag_docmanual 'S') or TG/TF/TB/TN before
    ''' the number for codes '000' to '003'; any other code gives a NULL label under SQL Server's
    ''' default null concatenation.
    ''' </summary>
    Public Shared Function Listar_Consignaciones(ByVal Codigo_Proveedor As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Lines of documents with codigo_documento '003' are multiplied by -1 in cantidad,
        ' importe_total, costo and utilidad, so they offset sales when summed. costo removes tax
        ' by dividing by '1.' followed by the integer igv setting, then takes 75%; utilidad is the
        ' signed amount minus costo. Example with igv 18 and importe_total 118: 118/1.18 = 100,
        ' costo 75, utilidad 43. The WHERE clause tests header columns, so detail lines without a
        ' matching header drop out despite the LEFT JOIN.
        Dim Str_Sql As String = "SELECT f.marca,a.codigo_producto,c.codigo_color,c.codigo_diseno,a.precio_unitario,(a.cantidad * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) AS cantidad,(a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total,(((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) / 1." & CInt(ConfigurationManager.AppSettings("igv")) & ") * .75) AS costo,((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) - (((a.importe_total * CASE WHEN b.codigo_documento='003' THEN -1 ELSE 1 END) / 1." & CInt(ConfigurationManager.AppSettings("igv")) & ") * .75)) AS utilidad,b.fecha,c.producto,e.auxiliar,documento=CASE b.codigo_documento WHEN '000' THEN CASE WHEN b.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN b.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN b.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN b.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  b.documento FROM detalle_documento_caja a LEFT JOIN cabecera_documento_caja b ON a.codigo_movimiento_caja=b.codigo_movimiento_caja AND a.codigo_empresa=b.codigo_empresa LEFT JOIN m_productos c ON a.codigo_producto=c.codigo_producto AND a.codigo_empresa=c.codigo_empresa LEFT JOIN m_generico_productos d ON c.codigo_generico=d.codigo_generico AND a.codigo_empresa=d.codigo_empresa LEFT JOIN m_auxiliares e ON a.codigo_empresa=e.codigo_empresa AND e.tipo_auxiliar='02' AND e.codigo_auxiliar=CASE WHEN ISNULL(c.codigo_auxiliar_proveedor,0)=0 THEN d.codigo_auxiliar_proveedor ELSE c.codigo_auxiliar_proveedor END LEFT JOIN m_marcas f ON c.codigo_marca=f.codigo_marca WHERE b.codigo_estado<>'05' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' A value of 0 or less means no supplier filter. A positive code is embedded as a quoted
        ' literal, which SQL Server converts for the comparison.
        If Codigo_Proveedor > 0 Then
            Str_Sql = Str_Sql & "AND c.codigo_auxiliar_proveedor='" & Codigo_Proveedor & "' "
        End If
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            ' CommandTimeout is in seconds, so this value effectively removes the client-side time
            ' limit on the query.
            comando.CommandTimeout = 100000000
            ' Only the first result table is used, so the query's main result must come first.
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message and drops the original type,
            ' inner exception and stack trace, so callers can only catch Exception and read
            ' Message. Every method here that catches follows this pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists card and cheque receivables for a date range as form name, total, paid part and due
    ''' date. The rows come from two sources joined by UNION ALL, so both halves must keep the same
    ''' four columns in the same order with compatible types.
    ''' </summary>
    Public Shared Function Listar_Tarjetas_Cheques(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' First half: installment rows. The date filter is on the matching payment row, matched by
        ' movement, payment form and equal importe_total. An installment whose total matches no
        ' payment row gets a NULL d.fecha and is excluded; several matching rows repeat it.
        ' Headers in state '05' are excluded, the same state Listar_Cierre_Caja_Documento selects
        ' when Anulado is True.
        Dim Str_Sql As String = "SELECT b.forma_pagoventa,a.importe_total,a.importe AS importe_pago,a.fecha AS fecha_pago FROM movimiento_cajaventa_cuotas a LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa LEFT JOIN cabecera_documento_caja c ON a.codigo_movimiento_caja=c.codigo_movimiento_caja AND a.codigo_empresa=c.codigo_empresa LEFT JOIN movimiento_documento_caja d ON a.codigo_movimiento_caja=d.codigo_movimiento_caja AND a.codigo_empresa=d.codigo_empresa AND a.codigo_forma_pagoventa=d.codigo_forma_pagoventa AND a.importe_total=d.importe_total WHERE c.codigo_estado<>'05' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND d.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' The bank filter is added only when both code and account are non-empty; with either one
        ' blank, every bank is listed. In this half it tests the installment's own bank columns.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql = Str_Sql & "AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco "
        End If
        ' Second half: payment rows whose form has flag_cheque 'S'. importe_total is the sum of
        ' all cheque-flagged payments of the same movement. importe_pago is this row's amount.
        ' fecha_pago adds the form's cheque_dias (0 when NULL) to the payment date. Example:
        ' cheques of 100 and 50 on one movement give two rows, each with importe_total 150; with
        ' cheque_dias 30, fecha_pago falls 30 days after a.fecha.
        Str_Sql = Str_Sql & "UNION ALL SELECT b.forma_pagoventa,(SELECT SUM(d.importe_total) FROM movimiento_documento_caja d LEFT JOIN m_forma_pagoventa e ON d.codigo_forma_pagoventa=e.codigo_forma_pagoventa WHERE a.codigo_empresa=d.codigo_empresa AND a.codigo_movimiento_caja=d.codigo_movimiento_caja AND e.flag_cheque='S') AS importe_total,a.importe_total AS importe_pago,DATEADD(day,ISNULL(b.cheque_dias,0),a.fecha) AS fecha_pago FROM movimiento_documento_caja a LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa LEFT JOIN cabecera_documento_caja c ON a.codigo_empresa=c.codigo_empresa AND a.codigo_movimiento_caja=c.codigo_movimiento_caja WHERE c.codigo_estado<>'05' AND b.flag_cheque='S' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            ' Here the bank filter tests the document header, not the payment row. Both halves use
            ' the same placeholder names, and SQL Server binds the one supplied value to every
            ' occurrence.
            Str_Sql = Str_Sql & "AND c.codigo_banco=@codigo_banco AND c.cuenta_banco=@cuenta_banco "
        End If
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        ' Parameters are added under exactly the condition that appended the placeholders. A
        ' placeholder with no matching parameter makes SQL Server reject the command.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db.AddInParameter(comando, "@codigo_banco", DbType.String, Codigo_Banco)
            db.AddInParameter(comando, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the cash-close summary: one row per payment form with soles (imp_s) and dollar
    ''' (imp_d) totals, followed by fixed rows '996' to '999' for manual cash in, manual cash out,
    ''' credit-note refunds and currency exchange. Five queries run in sequence and their rows are
    ''' merged in memory. The returned table keeps the schema of the first query, with its
    ''' movement-level columns left empty in the summary rows.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Payment rows per movement, excluding forms '004' and '006', credit-note documents
        ' ('003') and state '05'. imp_s takes the amount when the currency is '01' and imp_d when
        ' it is '02'; any other currency gives 0 in both. Form '000' rows pass this filter and are
        ' later netted against cash (form '001') of the same movement.
        Dim Str_Sql1 As String = "SELECT a.codigo_movimiento_caja,a.codigo_forma_pagoventa,c.forma_pagoventa,a.codigo_moneda,a.importe_total,a.tipo_cambio,imp_s=CASE WHEN a.codigo_moneda='01' THEN  a.importe_total ELSE 0.0 END,imp_d=CASE WHEN a.codigo_moneda='02' THEN  a.importe_total ELSE 0.0 END FROM movimiento_documento_caja a LEFT JOIN cabecera_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja LEFT JOIN m_forma_pagoventa c ON a.codigo_forma_pagoventa=c.codigo_forma_pagoventa WHERE a.codigo_forma_pagoventa<>'004' AND a.codigo_forma_pagoventa<>'006' AND b.codigo_documento<>'003' AND b.codigo_estado<>'05' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql1 = Str_Sql1 & "AND b.codigo_banco=@codigo_banco AND b.cuenta_banco=@cuenta_banco "
        End If
        ' Ordering by movement, form and currency puts a movement's '01' cash row before its '02'
        ' cash row. The netting loop relies on meeting the soles row first to know what is left
        ' for the dollar row.
        Str_Sql1 = Str_Sql1 & "ORDER BY a.codigo_movimiento_caja,a.codigo_forma_pagoventa,a.codigo_moneda "
        ' Manual entries (flag_automatico 'N') with indicador '1', summed per currency. Grouping
        ' by codigo_moneda gives at most one row per currency, each with a value in only one of
        ' imp_s and imp_d. Example: 500 soles and 20 dollars give rows (500, 0) and (0, 20).
        Dim Str_Sql2 As String = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0)) ELSE 0.0 END FROM movimiento_cajaventa WHERE flag_automatico='N' AND indicador='1' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql2 = Str_Sql2 & "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
        End If
        Str_Sql2 = Str_Sql2 & "GROUP BY codigo_moneda"
        ' Same shape for manual entries with indicador '-1', negated so outflows show as negative
        ' totals: 80 soles out gives imp_s = -80.
        Dim Str_Sql3 As String = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END FROM movimiento_cajaventa WHERE flag_automatico='N' AND indicador='-1' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql3 = Str_Sql3 & "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
        End If
        Str_Sql3 = Str_Sql3 & "GROUP BY codigo_moneda"
        ' Automatic '-1' entries tied to credit-note documents not in state '05', negated like the
        ' manual outflows; they feed row '998'.
        Dim Str_Sql4 As String = "SELECT imp_s=CASE WHEN codigo_moneda='01' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END,imp_d=CASE WHEN codigo_moneda='02' THEN SUM(ISNULL(importe,0.0))*-1 ELSE 0.0 END FROM movimiento_cajaventa WHERE flag_automatico='S' AND indicador='-1' AND codigo_movimiento_caja IN (SELECT codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_estado<>'05' AND codigo_documento='003') AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql4 = Str_Sql4 & "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
        End If
        Str_Sql4 = Str_Sql4 & "GROUP BY codigo_moneda"
        ' Currency exchanges not in state '05', grouped by origin currency. The given side
        ' (importe_origen) is negated and the received side (importe_cambio) is kept positive in
        ' the other currency's column. Example: 350 soles exchanged into 100 dollars gives imp_s =
        ' -350 and imp_d = +100 in the origin '01' row. Exchanges from dollars fill the origin
        ' '02' row with the opposite signs, so both rows can hold values in both columns.
        Dim Str_Sql5 As String = "SELECT imp_s=CASE WHEN moneda_origen='01' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END,imp_d=CASE WHEN moneda_origen='02' THEN SUM(ISNULL(importe_origen,0.0))*-1 ELSE SUM(ISNULL(importe_cambio,0.0))*1 END FROM cambio_dinero_caja WHERE codigo_estado!='05' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql5 = Str_Sql5 & "AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
        End If
        Str_Sql5 = Str_Sql5 & "GROUP BY moneda_origen"
        ' All five commands run on this one SqlDatabase, one after another. Results are combined
        ' only after all five have loaded.
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando1, comando2, comando3, comando4, comando5 As DbCommand
        comando1 = db.GetSqlStringCommand(Str_Sql1)
        comando2 = db.GetSqlStringCommand(Str_Sql2)
        comando3 = db.GetSqlStringCommand(Str_Sql3)
        comando4 = db.GetSqlStringCommand(Str_Sql4)
        comando5 = db.GetSqlStringCommand(Str_Sql5)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            ' Each DbCommand has its own parameter collection, so the same two values are added to
            ' all five commands, each of which received the placeholders under this same
            ' condition.
            For Each comando_banco As DbCommand In New DbCommand() {comando1, comando2, comando3, comando4, comando5}
                db.AddInParameter(comando_banco, "@codigo_banco", DbType.String, Codigo_Banco)
                db.AddInParameter(comando_banco, "@cuenta_banco", DbType.String, Cuenta_Banco)
            Next
        End If
        ' With As New, VB creates a separate empty DataTable for each name. Those assigned below
        ' are replaced by query results.
        Dim dt, dt_0, dt_996, dt_997, dt_998, dt_999 As New DataTable
        Try
            ' A failure in any of the five queries or in the merging jumps to the Catch, so no
            ' partial table is returned.
            comando1.CommandTimeout = 100000000
            dt_0 = db.ExecuteDataSet(comando1).Tables(0)
            ' dt starts as an independent copy of the payment rows. The '000' rows are read from
            ' this copy while the netting edits the cash rows of dt_0, so the '000' amounts used
            ' stay as fetched. dt is later cleared and reused as the output table with this
            ' schema.
            dt = dt_0.Copy
            comando2.CommandTimeout = 100000000
            dt_996 = db.ExecuteDataSet(comando2).Tables(0)
            comando3.CommandTimeout = 100000000
            dt_997 = db.ExecuteDataSet(comando3).Tables(0)
            comando4.CommandTimeout = 100000000
            dt_998 = db.ExecuteDataSet(comando4).Tables(0)
            comando5.CommandTimeout = 100000000
            dt_999 = db.ExecuteDataSet(comando5).Tables(0)

            ' dr_00000 holds the form '000' amounts to net. dr_0001 holds the cash rows (form
            ' '001') of dt_0, which receive the adjustments.
            Dim dr_00000 As DataRow() = dt.Select("codigo_forma_pagoventa='000'")
            Dim dr_0001 As DataRow() = dt_0.Select("codigo_forma_pagoventa='001'")
            Dim dr1, dr2 As DataRow
            Dim tipo_cambio_x As Decimal
            For Each dr1 In dr_00000
                ' tipo_cambio_x carries state from a movement's soles cash row to its dollar cash
                ' row. -1 means no soles row was seen, 0 means the soles row absorbed the whole
                ' '000' amount, and a positive value is the part the soles row could not absorb.
                tipo_cambio_x = -1
                For Each dr2 In dr_0001
                    If dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_moneda") = "01" Then
                        ' If the '000' amount fits within the soles cash, it is added to it, so a
                        ' negative amount reduces it. Otherwise the soles row is set to 0 and the
                        ' shortfall is kept. Example: '000' = -5 against 20 soles leaves 15 and
                        ' tipo_cambio_x = 0. '000' = -30 against 20 soles sets the row to 0 and
                        ' tipo_cambio_x = |20 - 30| = 10.
                        If Math.Abs(dr1("importe_total")) <= dr2("importe_total") Then
                            tipo_cambio_x = 0.0
                            dr2("importe_total") = dr2("importe_total") + dr1("importe_total")
                        Else
                            tipo_cambio_x = Math.Abs(dr2("importe_total") + dr1("importe_total"))
                            dr2("importe_total") = 0.0
                        End If
                        dr2("imp_s") = dr2("importe_total")
                    ElseIf dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_moneda") = "02" Then
                        ' The dollar row changes only when the soles row did not absorb
                        ' everything. The dollars are converted to soles with the row's
                        ' tipo_cambio, the soles adjustment is applied, and the result is divided
                        ' back. Continuing at rate 3.5 with 10 dollars: (35 - 10)/3.5 ≈ 7.14. With
                        ' no soles row, the whole '000' amount applies instead: (35 - 30)/3.5 ≈
                        ' 1.43.
                        If tipo_cambio_x = 0.0 Then
                        Else
                            If tipo_cambio_x = -1 Then
                                dr2("importe_total") = ((dr2("importe_total") * dr2("tipo_cambio")) + dr1("importe_total")) / dr2("tipo_cambio")
                            Else
                                dr2("importe_total") = ((dr2("importe_total") * dr2("tipo_cambio")) - tipo_cambio_x) / dr2("tipo_cambio")
                            End If

                        End If
                        ' imp_s and imp_d are refreshed from importe_total because the aggregation
                        ' below sums those two columns, not importe_total.
                        dr2("imp_d") = dr2("importe_total")
                    End If
                Next
            Next
            dt_0.AcceptChanges()

            ' The '000' rows are now folded into cash, so they are removed from dt_0 before
            ' aggregation to keep them from being counted twice.
            Dim dr_00000_delete As DataRow() = dt_0.Select("codigo_forma_pagoventa='000'")
            For Each dr3 As DataRow In dr_00000_delete
                dr3.Delete()
            Next
            ' Delete only marks rows as Deleted, and AcceptChanges removes them from Rows. Without
            ' it, the loop below would meet rows whose fields cannot be read.
            dt_0.AcceptChanges()

            Dim dr4 As DataRow()
            ' Clear removes the copied rows but keeps the columns, leaving dt as the empty output
            ' with the query's schema.
            dt.Rows.Clear()
            ' Aggregates dt_0 by payment form: the first row of a form creates an output row, and
            ' later rows add their imp_s and imp_d. Example: cash rows of 100 and 50 soles and 10
            ' dollars give one '001' row with imp_s 150 and imp_d 10. Forms appear in the order
            ' their first row occurs in dt_0.
            For Each dr5 As DataRow In dt_0.Rows
                dr4 = dt.Select("codigo_forma_pagoventa='" & dr5("codigo_forma_pagoventa") & "'")
                If dr4.Length = 0 Then
                    ' A new summary row gets only form code, name and the two currency totals;
                    ' movement, currency, amount and rate stay DBNull.
                    Dim nueva_fila1 As DataRow = dt.NewRow
                    nueva_fila1.Item("codigo_forma_pagoventa") = dr5.Item("codigo_forma_pagoventa")
                    nueva_fila1.Item("forma_pagoventa") = dr5.Item("forma_pagoventa")
                    nueva_fila1.Item("imp_s") = dr5.Item("imp_s")
                    nueva_fila1.Item("imp_d") = dr5.Item("imp_d")
                    dt.Rows.Add(nueva_fila1)
                Else
                    dr4(0)("imp_s") = dr4(0)("imp_s") + dr5.Item("imp_s")
                    dr4(0)("imp_d") = dr4(0)("imp_d") + dr5.Item("imp_d")
                End If
            Next
            dt_0.AcceptChanges()

            Dim filaidx As DataRow
            ' Fixed row '996' for manual cash income. dt_996 has at most one row per currency, and
            ' each column is non-zero in at most one of them, so assigning rather than adding is
            ' enough. Rows for other currencies hold 0 in both columns and are skipped.
            filaidx = dt.NewRow
            filaidx.Item("codigo_forma_pagoventa") = "996"
            filaidx.Item("forma_pagoventa") = "INGRESO DE EFECTIVO"
            filaidx.Item("imp_s") = 0.0
            filaidx.Item("imp_d") = 0.0
            For Each dx As DataRow In dt_996.Rows
                If dx("imp_s") <> 0 Then
                    filaidx.Item("imp_s") = dx("imp_s")
                End If
                If dx("imp_d") <> 0 Then
                    filaidx.Item("imp_d") = dx("imp_d")
                End If
            Next
            dt.Rows.Add(filaidx)

            ' Row '997' for manual cash outflows, filled the same way from totals the query
            ' already negated.
            filaidx = dt.NewRow
            filaidx.Item("codigo_forma_pagoventa") = "997"
            filaidx.Item("forma_pagoventa") = "SALIDA DE EFECTIVO"
            filaidx.Item("imp_s") = 0.0
            filaidx.Item("imp_d") = 0.0
            For Each dx As DataRow In dt_997.Rows
                If dx("imp_s") <> 0 Then
                    filaidx.Item("imp_s") = dx("imp_s")
                End If
                If dx("imp_d") <> 0 Then
                    filaidx.Item("imp_d") = dx("imp_d")
                End If
            Next
            dt.Rows.Add(filaidx)

            ' Row '998' for automatic outflows linked to credit notes, filled the same way.
            filaidx = dt.NewRow
            filaidx.Item("codigo_forma_pagoventa") = "998"
            filaidx.Item("forma_pagoventa") = "DEVOLUCIONES DE DINERO"
            filaidx.Item("imp_s") = 0.0
            filaidx.Item("imp_d") = 0.0
            For Each dx As DataRow In dt_998.Rows
                If dx("imp_s") <> 0 Then
                    filaidx.Item("imp_s") = dx("imp_s")
                End If
                If dx("imp_d") <> 0 Then
                    filaidx.Item("imp_d") = dx("imp_d")
                End If
            Next
            dt.Rows.Add(filaidx)

            ' Row '999' for currency exchange. Both origin rows can carry values in both columns,
            ' so they are added rather than assigned. Example: origin '01' row (-350, +100) and
            ' origin '02' row (+70, -20) give imp_s = -280 and imp_d = +80.
            filaidx = dt.NewRow
            filaidx.Item("codigo_forma_pagoventa") = "999"
            filaidx.Item("forma_pagoventa") = "CAMBIO DE MONEDA"
            filaidx.Item("imp_s") = 0.0
            filaidx.Item("imp_d") = 0.0
            For Each dx As DataRow In dt_999.Rows
                If dx("imp_s") <> 0 Then
                    filaidx.Item("imp_s") = filaidx.Item("imp_s") + dx("imp_s")
                End If
                If dx("imp_d") <> 0 Then
                    filaidx.Item("imp_d") = filaidx.Item("imp_d") + dx("imp_d")
                End If
            Next
            dt.Rows.Add(filaidx)

            ' The output lists the aggregated payment forms first, then '996' to '999'. All rows
            ' are committed as Unchanged.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns sold and returned quantities for the configured branch (idsucursal) in the date
    ''' range. CANT_VEND sums detail quantities of documents whose code is not '003', '026' or
    ''' '069', and CANT_DEV sums those with these codes; both exclude state '05'.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Existencias(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Both totals are scalar subqueries independent of the outer query, which only supplies
        ' rows. Grouping by B.CODIGO_DOCUMENTO yields one row per document code present in the
        ' range, each repeating the same pair of totals, and no row at all when the range has no
        ' documents. A SUM over no rows gives NULL. WITH (NOLOCK) reads without shared locks, so
        ' rows of uncommitted transactions can be counted.
        Dim Str_Sql As String = "SELECT CANT_VEND = " & _
                                    "(SELECT SUM(CANTIDAD) AS 'CANT_VEND' FROM DETALLE_DOCUMENTO WITH (NOLOCK) WHERE IDTRANSACCION IN " & _
                                    "( " & _
                                    "SELECT IDTRANSACCION FROM CABECERA_DOCUMENTO WITH (NOLOCK) " & _
                                    "WHERE CODIGO_ESTADO <> '05' " & _
                                    "AND CODIGO_DOCUMENTO NOT IN ( '003', '026', '069' ) " & _
                                    "AND IDSUCURSAL = " & ConfigurationManager.AppSettings("idsucursal") & _
                                    " AND FECHA_DOCUMENTO BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "'" & _
                                    " AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'" & _
                                    " ) " & _
                                    "), " & _
                                    "CANT_DEV = " & _
                                    "(SELECT SUM(CANTIDAD) AS 'CANT_DEV' FROM DETALLE_DOCUMENTO WITH (NOLOCK) WHERE IDTRANSACCION IN " & _
                                    "( " & _
                                    "SELECT IDTRANSACCION FROM CABECERA_DOCUMENTO WITH (NOLOCK) " & _
                                    "WHERE CODIGO_ESTADO <> '05' " & _
                                    "AND CODIGO_DOCUMENTO IN ( '003', '026', '069' ) " & _
                                    "AND IDSUCURSAL = " & ConfigurationManager.AppSettings("idsucursal") & _
                                    " AND FECHA_DOCUMENTO BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "'" & _
                                    " AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'" & _
                                    " ) " & _
                                    ") " & _
                                    "FROM DETALLE_DOCUMENTO A WITH (NOLOCK) " & _
                                    "INNER JOIN CABECERA_DOCUMENTO B WITH (NOLOCK) ON A.IDTRANSACCION = B.IDTRANSACCION " & _
                                    "WHERE B.CODIGO_ESTADO <> '05' " & _
                                    "AND B.IDSUCURSAL = " & ConfigurationManager.AppSettings("idsucursal") & _
                                    " AND FECHA_DOCUMENTO BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "'" & _
                                    " AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'" & _
                                    " GROUP BY B.CODIGO_DOCUMENTO "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists credit-note refunds paid in cash: headers with codigo_documento '003' joined to their
    ''' form '001' payment rows, with the currency abbreviation and the user who created the
    ''' payment. The range applies to the payment date, not the document date. The WHERE tests
    ''' payment columns, so notes without a cash payment row do not appear.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Devolucion_Dinero(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "SELECT a.documento,a.fecha_creacion,c.abreviado as mon,b.importe_total,b.usuario_creacion FROM cabecera_documento_caja a LEFT JOIN movimiento_documento_caja b on a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja LEFT JOIN m_moneda c on a.codigo_moneda=c.codigo_moneda WHERE a.codigo_documento='003' AND b.codigo_forma_pagoventa='001' AND a.codigo_estado<>05 AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct movement codes for one document type and manual flag. A header whose
    ''' flag_docmanual is NULL is treated as 'N'.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Documento(ByVal Codigo_Documento As String, ByVal Flag_DocManual As String, ByVal Anulado As Boolean, ByVal Otro_Pago As Boolean, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "SELECT a.codigo_movimiento_caja FROM cabecera_documento_caja a LEFT JOIN movimiento_documento_caja b on a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja WHERE a.codigo_documento=@codigo_documento AND ISNULL(a.flag_docmanual,'N')=@flag_docmanual AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND "
        ' With Otro_Pago, the range applies to payment rows whose date differs from the document
        ' date, which selects documents paid on another day. Otherwise it applies to the document
        ' date, and every payment row joins in; the GROUP BY collapses these back to one row per
        ' movement.
        If Otro_Pago Then
            Str_Sql = Str_Sql & "a.fecha<>b.fecha AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Else
            Str_Sql = Str_Sql & "a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Anulado adds only a filter for state '05'. When it is False no state filter applies, so
        ' documents in every state, '05' included, are returned.
        If Anulado Then
            Str_Sql = Str_Sql & "AND a.codigo_estado='05' "
        End If
        Str_Sql = Str_Sql & "GROUP BY a.codigo_movimiento_caja ORDER BY a.codigo_movimiento_caja "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        ' If(x, "") replaces Nothing with an empty string, so each parameter always carries a
        ' string; an empty one matches only empty stored values.
        db.AddInParameter(comando, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(comando, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists detail lines whose charged unit price differs from precio_unitario_real, labelled as
    ''' in Listar_Consignaciones, with the currency abbreviation. No state filter applies, so
    ''' documents in state '05' are listed too. Lines where either price is NULL fail the &lt;&gt;
    ''' test and are left out.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Cambio_Precio(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "SELECT documento=CASE a.codigo_documento WHEN '000' THEN CASE WHEN a.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento,c.abreviado AS mon,b.codigo_producto,b.precio_unitario,b.precio_unitario_real FROM cabecera_documento_caja a LEFT JOIN detalle_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda WHERE b.precio_unitario<>b.precio_unitario_real AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The same listing for lines whose applied discount percentage differs from
    ''' porc_descuento_real; the same NULL and state rules apply.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Cambio_Descuento(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "SELECT documento=CASE a.codigo_documento WHEN '000' THEN CASE WHEN a.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento,c.abreviado AS mon,b.codigo_producto,b.porcentaje_descuento,b.porc_descuento_real FROM cabecera_documento_caja a LEFT JOIN detalle_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda WHERE b.porcentaje_descuento<>b.porc_descuento_real AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            comando.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(comando)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Cierre de Caja Emision"

    ''' <summary>
    ''' Returns the payment rows of one movement with date, document number, form, currency name,
    ''' amount and rate, but only when the movement's header belongs to idCliente; a mismatch yields
    ''' an empty table. Declared without As, so the return type is Object while the value is a
    ''' DataTable.
    ''' </summary>
    Public Shared Function movimientoCuentaCliente(ByVal codigo_mivimiento_caja As Integer, ByVal idCliente As Integer)
        Dim sql As String = "select " & _
                                "mdc.fecha as Fecha," & _
                                "documento as Documento," & _
                                "forma_pagoventa as [Forma Pagp]," & _
                                "moneda as Moneda," & _
                                "mdc.importe_total as Importe," & _
                                "mdc.tipo_cambio as TC " & _
                            "from movimiento_documento_caja mdc " & _
                                "left join m_forma_pagoventa fp on mdc.codigo_forma_pagoventa = fp.codigo_forma_pagoventa " & _
                                "left join cabecera_documento_caja cdc on mdc.codigo_movimiento_caja = cdc.codigo_movimiento_caja " & _
                                "left join m_moneda m on mdc.codigo_moneda = m.codigo_moneda " & _
                            "where  " & _
                                "cdc.codigo_auxiliar = " & idCliente & " and " & _
                                "cdc.codigo_movimiento_caja = " & codigo_mivimiento_caja

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Summarizes documents issued in the range by document code and series, with the total amount
    ''' and the highest and lowest numbers. Series and number come from fixed positions of
    ''' documento, characters 1–3 and 5–11, so '001-0001234' gives series '001' and number
    ''' '0001234'.
    ''' </summary>
    Public Shared Function CierreCaja_DocEmitidos(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Totals exclude state '05' and are negated for credit notes ('003'). The doc label covers
        ' only '001', '002' and '003'; other codes get NULL.
        Dim Str_Sql As String = "select a.codigo_documento,doc=case when a.codigo_documento='001' then 'FT' when a.codigo_documento='002' then 'BV' when a.codigo_documento='003' then 'NC' end,imp=case when a.codigo_documento='003' then sum(a.importe_total)*-1 else sum(a.importe_total) end,substring(a.documento,1,3) as serie from cabecera_documento_caja a " & _
                                "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_estado<>'05' and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & _
                                "group by a.codigo_documento,substring(a.documento,1,3) order by a.codigo_documento"
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Dim dt As New DataTable
        Dim donde As New DataColumn
        Try
            dt = db.ExecuteDataSet(comando).Tables(0)
            'Agregamos 2 columnas nuevas
            'Columna1 campo1. Numeracion Mayor
            donde = New DataColumn
            ' Both added columns are strings, so the numbers keep their leading zeros as text.
            donde.DataType = System.Type.GetType("System.String")
            donde.ColumnName = "numero_mayor"
            dt.Columns.Add(donde)

            'Columna 2 campo 2. Numeracion Menor
            donde = New DataColumn
            donde.DataType = System.Type.GetType("System.String")
            donde.ColumnName = "numero_menor"
            dt.Columns.Add(donde)
            dt.AcceptChanges()

            Dim comando_min, comando_max As DbCommand
            Dim dr_min, dr_max As DbDataReader
            Dim numero_mayor, numero_menor As String
            Dim sql_min, sql_max As String
            sql_min = ""
            sql_max = ""
            ' For each series, two TOP 1 queries fetch the extreme numbers. sql_min sorts
            ' descending, so it returns the highest number, stored in numero_mayor. sql_max sorts
            ' ascending and returns the lowest, stored in numero_menor. The sort is on text, which
            ' matches numeric order only while numbers keep the same zero-padded width.
            For Each fila As DataRow In dt.Rows
                numero_mayor = ""
                numero_menor = ""
                'extraigo la mayor numeracion
                sql_min = "select top 1 substring(a.documento,5,7) as numero from cabecera_documento_caja a " & _
                                                        "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
                                                        "a.codigo_documento=@codigo_documento and " & _
                                                        "substring(a.documento,1,3)=@serie and " & _
                                                        "a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & _
                                                        "order by substring(a.documento,5,7) desc"
                'extraigo la menor numeracion
                sql_max = "select top 1 substring(a.documento,5,7) as numero from cabecera_documento_caja a " & _
                                                "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
                                                "a.codigo_documento=@codigo_documento and " & _
                                                "substring(a.documento,1,3)=@serie and " & _
                                                "a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & _
                                                "order by substring(a.documento,5,7) asc"
                ' Unlike the summary query, these lookups do not exclude state '05', so the range
                ' they report can start or end at a document in that state. The parameters carry
                ' the current row's code and series.
                comando_min = db.GetSqlStringCommand(sql_min)
                comando_max = db.GetSqlStringCommand(sql_max)
                db.AddInParameter(comando_min, "@codigo_documento", DbType.String, fila("codigo_documento").ToString())
                db.AddInParameter(comando_min, "@serie", DbType.String, fila("serie").ToString())
                db.AddInParameter(comando_max, "@codigo_documento", DbType.String, fila("codigo_documento").ToString())
                db.AddInParameter(comando_max, "@serie", DbType.String, fila("serie").ToString())
                ' Each reader is closed in Finally before the next command runs, so a failed read
                ' does not leave it open. Because of TOP 1 the While loop reads at most one row,
                ' and a NULL number is stored as an empty string.
                dr_min = db.ExecuteReader(comando_min)
                Try
                    If dr_min.HasRows Then
                        While dr_min.Read
                            numero_mayor = IIf(IsDBNull(dr_min("numero")), "", dr_min("numero"))
                        End While
                    End If
                Finally
                    dr_min.Close()
                End Try

                dr_max = db.ExecuteReader(comando_max)
                Try
                    If dr_max.HasRows Then
                        While dr_max.Read
                            numero_menor = IIf(IsDBNull(dr_max("numero")), "", dr_max("numero"))
                        End While
                    End If
                Finally
                    dr_max.Close()
                End Try
                ' A series with no row in the lookups keeps empty strings in both columns.
                fila("numero_mayor") = numero_mayor
                fila("numero_menor") = numero_menor
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Summarizes documents of the configured branch from cabecera_documento, grouped by document
    ''' code and numero_serie. For each group it returns the total and, as columns Min and Max, the
    ''' lowest and highest numero_documento computed in SQL. The doc label covers nine codes; any
    ''' other gives NULL.
    ''' </summary>
    Public Shared Function CierreCaja_DocEmitidos_Mejorado(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Both imp branches return the plain sum, so credit-note codes ('003', '026', '069') keep
        ' the sign stored in importe_total, unlike CierreCaja_DocEmitidos, which negates '003'.
        ' The company filter compares idempresa with the codigo_empresa setting.
        Dim Str_Sql As String = "select a.codigo_documento," & _
                                "doc=case " & _
                                        "when a.codigo_documento='001' then 'FT'" & _
                                        "when a.codigo_documento='002' then 'BV'" & _
                                        "when a.codigo_documento='003' then 'NC'" & _
                                        "when a.codigo_documento='024' then 'TF'" & _
                                        "when a.codigo_documento='025' then 'TB'" & _
                                        "when a.codigo_documento='026' then 'TN'" & _
                                        "when a.codigo_documento='067' then 'FE'" & _
                                        "when a.codigo_documento='068' then 'BE'" & _
                                        "when a.codigo_documento='069' then 'NE' " & _
                                    "end," & _
                                "imp=case " & _
                                        "when a.codigo_documento IN ( '003', '026', '069' ) then sum(a.importe_total) " & _
                                        "else sum(a.importe_total) " & _
                                    "end," & _
                                "NUMERO_SERIE as serie, 'Min' = MIN(A.NUMERO_DOCUMENTO), 'Max' = MAX(A.NUMERO_DOCUMENTO) " & _
                                    "from cabecera_documento a With(Nolock) " & _
                                        "where a.idempresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                                        "and a.codigo_estado<>'05' " & _
                                        "and a.idsucursal = " & ConfigurationManager.AppSettings("idsucursal") & _
                                        "and a.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & _
                                        "group by a.codigo_documento,a.numero_serie order by a.codigo_documento"
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Dim dt As New DataTable
        Dim donde As New DataColumn

        Try
            dt = db.ExecuteDataSet(comando).Tables(0)
            'Agregamos 2 columnas nuevas
            'Columna1 campo1. Numeracion Mayor
            donde = New DataColumn
            donde.DataType = System.Type.GetType("System.String")
            donde.ColumnName = "numero_mayor"
            dt.Columns.Add(donde)

            'Columna 2 campo 2. Numeracion Menor
            donde = New DataColumn
            donde.DataType = System.Type.GetType("System.String")
            donde.ColumnName = "numero_menor"
            dt.Columns.Add(donde)
            dt.AcceptChanges()

            Dim sql_min, sql_max As String
            sql_min = ""
            sql_max = ""

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "Cierre de Caja Consultas"

    ''' <summary>
    ''' Builds the cash-close sales grid: one row per document header in the range, plus one Decimal
    ''' column per active payment form holding what the document was paid with, and '001_S' and
    ''' '001_D' splitting cash into soles and dollars. The work runs in three stages: find the
    ''' movement-code range, load headers and payments, then pivot payments into the header rows.
    ''' </summary>
    Public Shared Function ListaVentas(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim codigo_movimiento_caja_ini As Integer
        Dim codigo_movimiento_caja_fin As Integer
        ' The two TOP 1 queries find the lowest and highest movement codes among headers in range,
        ' bank filter included. When no header matches, each defaults to 1.
        Dim Str_Sql1 As String = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql1 = Str_Sql1 & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If
        Str_Sql1 = Str_Sql1 & "order by codigo_movimiento_caja asc"
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim comando1 As DbCommand
        Dim lector1 As DbDataReader
        comando1 = db1.GetSqlStringCommand(Str_Sql1)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db1.AddInParameter(comando1, "@codigo_banco", DbType.String, Codigo_Banco)
            db1.AddInParameter(comando1, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        lector1 = db1.ExecuteReader(comando1)
        If lector1.HasRows Then
            While lector1.Read
                ' The reader returns at most one row, and the loop keeps its value.
                codigo_movimiento_caja_ini = lector1("codigo_movimiento_caja")
            End While
        Else
            codigo_movimiento_caja_ini = 1
        End If
        lector1.Close()
        comando1.Dispose()

        Dim Str_Sql2 As String = ""
        Str_Sql2 = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql2 = Str_Sql2 & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If
        Str_Sql2 = Str_Sql2 & "order by codigo_movimiento_caja desc"
        Dim db2 As New SqlDatabase(General.Conexion())
        Dim comando2 As DbCommand
        Dim lector2 As DbDataReader
        comando2 = db2.GetSqlStringCommand(Str_Sql2)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db2.AddInParameter(comando2, "@codigo_banco", DbType.String, Codigo_Banco)
            db2.AddInParameter(comando2, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        lector2 = db2.ExecuteReader(comando2)
        If lector2.HasRows Then
            While lector2.Read
                codigo_movimiento_caja_fin = lector2("codigo_movimiento_caja")
            End While
        Else
            codigo_movimiento_caja_fin = 1
        End If
        lector2.Close()

        ' Header rows. Annulled documents (state '05') show 0 in the quantity and amount columns,
        ' credit notes ('003') are negated, and NULL amounts become 0. Cant. sums the document's
        ' detail quantities, and Ticket is 'S' unless the document is manual. Total later decides
        ' whether a row is filled with payments.
        Dim Str_Sql3 As String = "select a.codigo_movimiento_caja,a.fecha as Fecha,Documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,b.auxiliar as Auxiliar,a.flag_adelanto,a.codigo_gift,[Cant.]=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja)*-1 else (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja) end,c.abreviado as [Mon.],Total=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_total,0.0)*-1 else isnull(a.importe_total,0.0) end,ACuenta=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_acuenta,0.0)*-1 else isnull(a.importe_acuenta,0.0) end,Afecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_afecto,0.0)*-1 else isnull(a.importe_afecto,0.0) end,Inafecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_inafecto,0.0)*-1 else isnull(a.importe_inafecto,0.0) end,Impuesto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_impuesto,0.0)*-1 else isnull(a.importe_impuesto,0.0) end,d.estado as Estado,f.vendedor as Vendedor,Ticket=case when a.flag_docmanual='S' then 'N' else 'S' end,a.flag_venta_personal as [Vta.Per.],convert(varchar,a.fecha_creacion,108) as Hora,a.usuario_creacion as [Creado por],a.motivo_anulacion as [Motivo Anulacion],a.tipo_cambio as [T.C.] from cabecera_documento_caja a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar = b.codigo_auxiliar left join m_moneda c on a.codigo_moneda=c.codigo_moneda left join m_estados d on a.codigo_estado=d.codigo_estado left join m_vendedores f on a.codigo_empresa=f.codigo_empresa and a.codigo_vendedor_caja=f.codigo_vendedor where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql3 = Str_Sql3 & "and a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco"
        End If

        ' Payments are chosen by movement code between the two bounds, not by date, so movements
        ' outside the range can load; only those matching a header row are used. Amounts are
        ' negated only for credit notes in state '12'.
        Dim Str_Sql4 As String = "select a.codigo_movimiento_caja,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa,a.codigo_moneda,importe_total=case when b.codigo_documento='003' and b.codigo_estado='12' then a.importe_total*-1 else a.importe_total end,a.tipo_cambio from movimiento_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja = b.codigo_movimiento_caja where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_movimiento_caja>='" & codigo_movimiento_caja_ini & "' and  a.codigo_movimiento_caja<='" & codigo_movimiento_caja_fin & "'"

        ' Active payment forms (state '01') other than '000', ordered by code; they define the
        ' pivot columns and their order.
        Dim Str_Sql6 As String = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa with (nolock) where codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando3, comando4, comando5, comando6 As DbCommand
        comando3 = db.GetSqlStringCommand(Str_Sql3)
        comando4 = db.GetSqlStringCommand(Str_Sql4)
        ' The same payment query loads twice. dt2 receives the netting and loses its '000' rows,
        ' while dt3 stays untouched and serves only as the source of '000' amounts.
        comando5 = db.GetSqlStringCommand(Str_Sql4)
        comando6 = db.GetSqlStringCommand(Str_Sql6)
        ' Only the header query takes the bank parameters; the payment query is bounded by
        ' movement codes instead.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db.AddInParameter(comando3, "@codigo_banco", DbType.String, Codigo_Banco)
            db.AddInParameter(comando3, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        Dim dt1, dt2, dt3, dt4 As New DataTable
        Dim donde As New DataColumn
        Try
            dt1 = db.ExecuteDataSet(comando3).Tables(0)
            dt2 = db.ExecuteDataSet(comando4).Tables(0)
            dt3 = db.ExecuteDataSet(comando5).Tables(0)
            dt4 = db.ExecuteDataSet(comando6).Tables(0)

            'Separando registros cabecera con codigo_forma_pago 000
            Dim dr_00000 As DataRow() = dt3.Select("codigo_forma_pagoventa='000'")
            Dim dr1, dr2 As DataRow
            ' Each form '000' amount is applied to the first cash row (form '001') of the same
            ' movement in dt2, added directly for soles and through the row's rate for dollars.
            ' Exit For stops after that row, so only one cash row changes and no amount is split
            ' between currencies. Example: 20 dollars at 3.5 with '000' = -7 becomes (70 - 7)/3.5
            ' = 18.
            For Each dr1 In dr_00000
                For Each dr2 In dt2.Rows
                    If dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_forma_pagoventa") = "001" And dr2("codigo_moneda") = "01" Then
                        dr2("importe_total") = dr2("importe_total") + dr1("importe_total")
                        Exit For
                    End If
                    If dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_forma_pagoventa") = "001" And dr2("codigo_moneda") = "02" Then
                        dr2("importe_total") = ((dr2("importe_total") * dr2("tipo_cambio")) + dr1("importe_total")) / dr2("tipo_cambio")
                        Exit For
                    End If
                Next
            Next
            dt2.AcceptChanges()
            Dim dr3 As DataRow
            ' The '000' rows are removed after netting so they do not also count as payments;
            ' AcceptChanges turns the deletions into real removals.
            Dim dr_00000_delete As DataRow() = dt2.Select("codigo_forma_pagoventa='000'")
            For Each dr3 In dr_00000_delete
                dr3.Delete()
            Next
            dt2.AcceptChanges()

            'Convirtiendo formas de pago de fila a columnas
            For Each dr4_x As DataRow In dt4.Rows
                'Namespace tiene como maximo 20 caracteres
                If dr4_x("codigo_forma_pagoventa") = "001" Then
                    ' Cash gets three columns: '001' for the total in soles, and '001_S' and
                    ' '001_D' for the soles and dollar parts. Column names are form codes, which
                    ' is how payments find their column below.
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr4_x("codigo_forma_pagoventa")
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_S"
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_D"
                    dt1.Columns.Add(donde)
                Else
                    ' Every other form gets one column named by its code. Namespace carries the
                    ' display label: the abbreviation when present, otherwise the full form name.
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr4_x("codigo_forma_pagoventa")
                    If Not IsDBNull(dr4_x("abreviado")) AndAlso dr4_x("abreviado") <> "" Then
                        donde.Namespace = dr4_x("abreviado")
                    Else
                        donde.Namespace = dr4_x("forma_pagoventa")
                    End If
                    dt1.Columns.Add(donde)
                End If
            Next
            dt1.AcceptChanges()


            ' Only rows with a non-zero Total are filled, so annulled documents (Total forced to
            ' 0) and zero-amount ones keep DBNull in every payment column. Each IIf turns DBNull
            ' into 0 before adding.
            For Each dr4 As DataRow In dt1.Rows
                If dr4("Total") <> 0.0 Then
                    For Each dr5_x As DataRow In dt2.Select("codigo_movimiento_caja='" & dr4("codigo_movimiento_caja") & "' ")
                        ' Cash in soles is added to both '001' and '001_S'. Cash in dollars adds
                        ' amount times rate to '001' and the raw dollar amount to '001_D'.
                        ' Example: 50 soles and 10 dollars at 3.5 give '001' = 85, '001_S' = 50,
                        ' '001_D' = 10.
                        If dr5_x("codigo_forma_pagoventa") = "001" And dr5_x("codigo_moneda") = "01" Then

                            dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total")
                            'Aqui debo poner el S
                            dr4("001_S") = IIf(IsDBNull(dr4("001_S")), 0.0, dr4("001_S")) + dr5_x("importe_total")
                        ElseIf dr5_x("codigo_forma_pagoventa") = "001" And dr5_x("codigo_moneda") = "02" Then

                            dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total") * dr5_x("tipo_cambio")
                            'Aqui debo poner el D
                            dr4("001_D") = IIf(IsDBNull(dr4("001_D")), 0.0, dr4("001_D")) + dr5_x("importe_total")
                        Else
                            ' Other forms are added only when a column with their code exists,
                            ' that is, when the form is active; soles are added as is and dollars
                            ' are converted by the row's rate. Payments in any other currency, or
                            ' of forms without a column, are not added anywhere.
                            For Each dr6 As DataColumn In dt1.Columns
                                If dr5_x("codigo_forma_pagoventa") = dr6.ColumnName And dr5_x("codigo_moneda") = "01" Then
                                    dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total")
                                    Exit For
                                ElseIf dr5_x("codigo_forma_pagoventa") = dr6.ColumnName And dr5_x("codigo_moneda") = "02" Then
                                    dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total") * dr5_x("tipo_cambio")
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            dt1.AcceptChanges()
            Return dt1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The same grid as ListaVentas, limited in every query to one client (codigo_auxiliar =
    ''' idcliente), with codigo_auxiliar added as the first column. When filtro is non-empty it is
    ''' appended verbatim to the header query after ' and ', so it must be a valid SQL condition on
    ''' that query's columns.
    ''' </summary>
    Public Shared Function estadoCuentaCliente(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal idcliente As Integer, ByVal filtro As String) As DataTable
        Dim codigo_movimiento_caja_ini As Integer
        Dim codigo_movimiento_caja_fin As Integer
        ' Movement-code bounds for the client's headers in range, defaulting to 1 when there are
        ' none, as in ListaVentas.
        Dim Str_Sql1 As String = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_auxiliar = " & idcliente & " and fecha  between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql1 = Str_Sql1 & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If
        Str_Sql1 = Str_Sql1 & "order by codigo_movimiento_caja asc"
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim comando1 As DbCommand
        Dim lector1 As DbDataReader
        comando1 = db1.GetSqlStringCommand(Str_Sql1)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db1.AddInParameter(comando1, "@codigo_banco", DbType.String, Codigo_Banco)
            db1.AddInParameter(comando1, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        lector1 = db1.ExecuteReader(comando1)
        If lector1.HasRows Then
            While lector1.Read
                codigo_movimiento_caja_ini = lector1("codigo_movimiento_caja")
            End While
        Else
            codigo_movimiento_caja_ini = 1
        End If
        lector1.Close()
        comando1.Dispose()

        Dim Str_Sql2 As String = ""
        Str_Sql2 = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_auxiliar = " & idcliente & " and  fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql2 = Str_Sql2 & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If
        Str_Sql2 = Str_Sql2 & "order by codigo_movimiento_caja desc"
        Dim db2 As New SqlDatabase(General.Conexion())
        Dim comando2 As DbCommand
        Dim lector2 As DbDataReader
        comando2 = db2.GetSqlStringCommand(Str_Sql2)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db2.AddInParameter(comando2, "@codigo_banco", DbType.String, Codigo_Banco)
            db2.AddInParameter(comando2, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        lector2 = db2.ExecuteReader(comando2)
        If lector2.HasRows Then
            While lector2.Read
                codigo_movimiento_caja_fin = lector2("codigo_movimiento_caja")
            End While
        Else
            codigo_movimiento_caja_fin = 1
        End If
        lector2.Close()

        Dim Str_Sql3 As String = "select a.codigo_auxiliar,a.codigo_movimiento_caja,a.fecha as Fecha,Documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,b.auxiliar as Auxiliar,a.flag_adelanto,a.codigo_gift,[Cant.]=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja)*-1 else (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja) end,c.abreviado as [Mon.],Total=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_total,0.0)*-1 else isnull(a.importe_total,0.0) end,ACuenta=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_acuenta,0.0)*-1 else isnull(a.importe_acuenta,0.0) end,Afecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_afecto,0.0)*-1 else isnull(a.importe_afecto,0.0) end,Inafecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_inafecto,0.0)*-1 else isnull(a.importe_inafecto,0.0) end,Impuesto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_impuesto,0.0)*-1 else isnull(a.importe_impuesto,0.0) end,d.estado as Estado,f.vendedor as Vendedor,Ticket=case when a.flag_docmanual='S' then 'N' else 'S' end,a.flag_venta_personal as [Vta.Per.],convert(varchar,a.fecha_creacion,108) as Hora,a.usuario_creacion as [Creado por],a.motivo_anulacion as [Motivo Anulacion],a.tipo_cambio as [T.C.] from cabecera_documento_caja a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar = b.codigo_auxiliar left join m_moneda c on a.codigo_moneda=c.codigo_moneda left join m_estados d on a.codigo_estado=d.codigo_estado left join m_vendedores f on a.codigo_empresa=f.codigo_empresa and a.codigo_vendedor_caja=f.codigo_vendedor where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_auxiliar = " & idcliente & " and  a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            Str_Sql3 = Str_Sql3 & "and a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco"
        End If
        'si se desea filtrar por credito en una consulta de productos vendidos o venta a credito

        If filtro <> "" Then
            ' The condition is joined with AND, so it can only narrow the client's header rows.
            ' The payment query is not filtered by it, but its rows are used only for header rows
            ' that remain.
            Str_Sql3 = Str_Sql3 & " and  " & filtro
        End If



        ' The payment query also filters by the header's client, on top of the movement-code
        ' bounds.
        Dim Str_Sql4 As String = "select a.codigo_movimiento_caja,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa,a.codigo_moneda,importe_total=case when b.codigo_documento='003' and b.codigo_estado='12' then a.importe_total*-1 else a.importe_total end,a.tipo_cambio from movimiento_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja = b.codigo_movimiento_caja where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and b.codigo_auxiliar = " & idcliente & " and  a.codigo_movimiento_caja>='" & codigo_movimiento_caja_ini & "' and  a.codigo_movimiento_caja<='" & codigo_movimiento_caja_fin & "'"

        Dim Str_Sql6 As String = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa with (nolock) where codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando3, comando4, comando5, comando6 As DbCommand
        comando3 = db.GetSqlStringCommand(Str_Sql3)
        comando4 = db.GetSqlStringCommand(Str_Sql4)
        comando5 = db.GetSqlStringCommand(Str_Sql4)
        comando6 = db.GetSqlStringCommand(Str_Sql6)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db.AddInParameter(comando3, "@codigo_banco", DbType.String, Codigo_Banco)
            db.AddInParameter(comando3, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        Dim dt1, dt2, dt3, dt4 As New DataTable
        Dim donde As New DataColumn
        Try
            dt1 = db.ExecuteDataSet(comando3).Tables(0)
            dt2 = db.ExecuteDataSet(comando4).Tables(0)
            dt3 = db.ExecuteDataSet(comando5).Tables(0)
            dt4 = db.ExecuteDataSet(comando6).Tables(0)

            'Separando registros cabecera con codigo_forma_pago 000
            Dim dr_00000 As DataRow() = dt3.Select("codigo_forma_pagoventa='000'")
            Dim dr1, dr2 As DataRow
            ' Netting, column pivot and filling follow ListaVentas: each '000' amount goes to the
            ' first cash row of its movement, then payments are spread into the per-form columns
            ' of rows with a non-zero Total.
            For Each dr1 In dr_00000
                For Each dr2 In dt2.Rows
                    If dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_forma_pagoventa") = "001" And dr2("codigo_moneda") = "01" Then
                        dr2("importe_total") = dr2("importe_total") + dr1("importe_total")
                        Exit For
                    End If
                    If dr2("codigo_movimiento_caja") = dr1("codigo_movimiento_caja") And dr2("codigo_forma_pagoventa") = "001" And dr2("codigo_moneda") = "02" Then
                        dr2("importe_total") = ((dr2("importe_total") * dr2("tipo_cambio")) + dr1("importe_total")) / dr2("tipo_cambio")
                        Exit For
                    End If
                Next
            Next
            dt2.AcceptChanges()
            Dim dr3 As DataRow
            Dim dr_00000_delete As DataRow() = dt2.Select("codigo_forma_pagoventa='000'")
            For Each dr3 In dr_00000_delete
                dr3.Delete()
            Next
            dt2.AcceptChanges()

            'Convirtiendo formas de pago de fila a columnas
            For Each dr4_x As DataRow In dt4.Rows
                'Namespace tiene como maximo 20 caracteres
                If dr4_x("codigo_forma_pagoventa") = "001" Then
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr4_x("codigo_forma_pagoventa")
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_S"
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_D"
                    dt1.Columns.Add(donde)
                Else
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr4_x("codigo_forma_pagoventa")
                    If Not IsDBNull(dr4_x("abreviado")) AndAlso dr4_x("abreviado") <> "" Then
                        donde.Namespace = dr4_x("abreviado")
                    Else
                        donde.Namespace = dr4_x("forma_pagoventa")
                    End If
                    dt1.Columns.Add(donde)
                End If
            Next
            dt1.AcceptChanges()


            For Each dr4 As DataRow In dt1.Rows
                If dr4("Total") <> 0.0 Then
                    For Each dr5_x As DataRow In dt2.Select("codigo_movimiento_caja='" & dr4("codigo_movimiento_caja") & "' ")
                        If dr5_x("codigo_forma_pagoventa") = "001" And dr5_x("codigo_moneda") = "01" Then

                            dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total")
                            'Aqui debo poner el S
                            dr4("001_S") = IIf(IsDBNull(dr4("001_S")), 0.0, dr4("001_S")) + dr5_x("importe_total")
                        ElseIf dr5_x("codigo_forma_pagoventa") = "001" And dr5_x("codigo_moneda") = "02" Then

                            dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total") * dr5_x("tipo_cambio")
                            'Aqui debo poner el D
                            dr4("001_D") = IIf(IsDBNull(dr4("001_D")), 0.0, dr4("001_D")) + dr5_x("importe_total")
                        Else
                            For Each dr6 As DataColumn In dt1.Columns
                                If dr5_x("codigo_forma_pagoventa") = dr6.ColumnName And dr5_x("codigo_moneda") = "01" Then
                                    dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total")
                                    Exit For
                                ElseIf dr5_x("codigo_forma_pagoventa") = dr6.ColumnName And dr5_x("codigo_moneda") = "02" Then
                                    dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")), 0.0, dr4.Item("" & dr5_x("codigo_forma_pagoventa") & "")) + dr5_x("importe_total") * dr5_x("tipo_cambio")
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            dt1.AcceptChanges()
            Return dt1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Reportes"

    ''' <summary>
    ''' Lists non-annulled headers by creation time, not document date. rango and fecha both hold
    ''' the creation datetime for the caller to bucket, and hora is hh:mm:ss (style 108). Amounts
    ''' are as stored, so credit notes are not negated here.
    ''' </summary>
    Public Shared Function VentasHora(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "select a.fecha_creacion as rango,a.fecha_creacion as fecha,convert(varchar,a.fecha_creacion,108) as hora,documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,b.abreviado as mon,a.importe_total,c.auxiliar from cabecera_documento_caja a left join m_moneda b on a.codigo_moneda=b.codigo_moneda left join m_auxiliares c on a.codigo_empresa=c.codigo_empresa and a.tipo_auxiliar=c.tipo_auxiliar and a.codigo_auxiliar=c.codigo_auxiliar where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_estado<>'05' and a.fecha_creacion between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums the quantity sold per product for the configured company, branch and warehouse, with
    ''' stock at date, category, line, brand, season and branch name. Quantities on documents with
    ''' codes '003', '069', '041', '026' or the doc_ticket_notacredito setting are subtracted.
    ''' </summary>
    Public Shared Function ProductosVendidosResumen(ByVal Codigo_Marca As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal HoraIni As String, ByVal HoraFin As String) As DataTable
        ' temporada is a scalar subquery over the product's characteristic 1. It yields '' when
        ' the product has none, and SQL Server raises an error if a product has more than one such
        ' item. stock_fecha comes from vw_stockalafecha for the idalmacen setting and is 0 when
        ' missing.
        Dim Str_Sql As String = "SELECT a.codigo_producto,b.producto,
SUM(CASE WHEN g.codigo_documento in ('003','069','041','026','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') THEN a.cantidad * -1 ELSE a.cantidad END) AS cantidad,
isnull(h.stock_fecha,0) stock_fecha,c.categoria,d.linea,e.marca 
,temporada = isnull( (select ITEM 
 from PRODUCTOS_CARACTERISTICAS pc 
 inner join CARACTERISTICAS_ITEMS ci on ci.IDITEM = pc.IDITEM 
 and ci.IDCARACTERISTICA = 1 
 where pc.CODIGO_PRODUCTO = b.CODIGO_PRODUCTO ),'')
, s.SUCURSAL 
FROM detalle_documento a with(nolock) 
inner JOIN cabecera_documento g  with(nolock) ON a.idtransaccion=g.idtransaccion 
inner JOIN productos b  with(nolock) ON  a.codigo_producto=b.codigo_producto 
LEFT JOIN familia_categorias c  with(nolock) ON b.idcategoria=c.idcategoria 
LEFT JOIN familia_lineas d  with(nolock) ON b.idlinea=d.idlinea AND b.idcategoria=d.idcategoria 
LEFT JOIN m_marcas e  with(nolock) on b.codigo_marca=e.codigo_marca 
LEFT JOIN vw_stockalafecha h  with(nolock) on g.idempresa=h.idempresa and h.idalmacen='" & ConfigurationManager.AppSettings("idalmacen") & "' AND a.codigo_producto=h.codigo_producto 
LEFT JOIN M_SUCURSALES s on s.idsucursal = g.idsucursal 
WHERE g.codigo_estado<>'05' AND 
g.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and g.idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "' AND "

        ' For a String, <> Nothing is True only for a non-empty value, because VB treats Nothing
        ' as "" here, so both Nothing and "" skip the time filter. The time filter compares the
        ' creation time as 'hh:mm:ss' text.
        If HoraIni <> Nothing Then
            Str_Sql = Str_Sql & "
g.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and 
convert(varchar,g.fecha_creacion,108) BETWEEN @hora_ini and "

            ' HoraIni and HoraFin are hour strings completed with ':00:00' and ':59:59'; without
            ' HoraFin the upper bound is '23:59:59'. Example: '09' and '17' select '09:00:00' to
            ' '17:59:59'. The text comparison orders correctly only with two-digit hours: '9'
            ' would give '9:00:00', which sorts after '17:59:59'.
            If HoraFin <> Nothing Then
                Str_Sql = Str_Sql & vbNewLine & " @hora_fin"
            Else
                Str_Sql = Str_Sql & " '23:59:59' "
            End If
        Else
            Str_Sql = Str_Sql & "
g.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' The brand filter applies only to positive codes.
        If Codigo_Marca > 0 Then
            Str_Sql = Str_Sql & vbNewLine & "AND b.codigo_marca='" & Codigo_Marca & "' "
        End If

        ' b.codigo_producto is also grouped because the temporada subquery refers to it.
        Str_Sql = Str_Sql & vbNewLine & " GROUP BY a.codigo_producto,b.producto,h.stock_fecha,c.categoria,d.linea,e.marca,b.codigo_producto, s.SUCURSAL "

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        ' Parameters are added under the same conditions as their placeholders; with HoraFin
        ' empty, the literal '23:59:59' needs none.
        If HoraIni <> Nothing Then
            db.AddInParameter(comando, "@hora_ini", DbType.AnsiString, HoraIni & ":00:00")
            If HoraFin <> Nothing Then
                db.AddInParameter(comando, "@hora_fin", DbType.AnsiString, HoraFin & ":59:59")
            End If
        End If
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists each sold line for the configured company and branch, ordered by document date and
    ''' creation time. Each row has signed quantity, price, discounts, amounts, stock, printable
    ''' document number, classification, season, hour of creation and branch.
    ''' </summary>
    Public Shared Function ProductosVendidosDetallado(ByVal Codigo_Marca As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal HoraIni As String, ByVal HoraFin As String) As DataTable
        ' cantidad is negated when the header's flag_notacredito is 'S', while the discount and
        ' amount columns are negated for code '003' or the doc_ticket_notacredito setting.
        ' importe_total_general uses a stored cantidad column, since a SELECT alias cannot be
        ' referenced in the same SELECT. Example: price 100 with a 10% line discount gives
        ' pre_publico 90, a 5% general discount leaves 85.5, and 2 units give 171. A NULL line
        ' discount makes pre_publico and importe_total_general NULL, since only the signed
        ' discount column uses isnull.
        Dim Str_Sql As String = "select 
j.fecha_documento
,a.codigo_producto,
cantidad=case when (j.flag_notacredito='S') then a.cantidad*-1 else a.cantidad end,
precio_unitario,
porcentaje_descuento=(case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then isnull(a.porc_descuento,0.0)*-1 else isnull(a.porc_descuento,0.0) end),
pre_publico=a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario), 
importe_total=abs(a.importe_total)*case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then -1 else 1 end ,
porcentaje_descuento_general=case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then isnull(j.porc_descuento,0.0)*-1 else isnull(j.porc_descuento,0.0) end,
importe_total_general=Cantidad *( ( a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario) ) - ((isnull(j.porc_descuento,0)/100) * ( a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario)  )  ) ), 
 isnull(h.stock_fecha,0) stock_fecha ,b.producto,
documento=(i.abreviado+' '+dbo.formatnum(j.numero_serie,'000')+'-'+dbo.formatnum(j.numero_documento,'0000000') ),
c.categoria,d.linea,e.marca 
,a.glosa_descuento 
,temporada = isnull( (select ITEM 
 from PRODUCTOS_CARACTERISTICAS pc 
 inner join CARACTERISTICAS_ITEMS ci on ci.IDITEM = pc.IDITEM 
 and ci.IDCARACTERISTICA = 1 
 where pc.CODIGO_PRODUCTO = b.CODIGO_PRODUCTO ),'')
,datepart (HOUR, j.fecha_creacion ) as fecha_hora_creacion  
, s.SUCURSAL 
from detalle_documento a with (nolock)  
inner join cabecera_documento j with (nolock)  on a.idtransaccion=j.idtransaccion 
inner join productos b with (nolock)  on a.codigo_producto=b.codigo_producto 
inner join documentos i with (nolock)  on j.codigo_documento=i.codigo_documento 
left join familia_categorias c with (nolock)  on b.idcategoria=c.idcategoria 
left join familia_lineas d with (nolock)  on b.idlinea=d.idlinea and b.idcategoria=d.idcategoria 
left join m_marcas e with (nolock)  on b.codigo_marca=e.codigo_marca 
left join vw_stockalafecha h with (nolock)  on j.idempresa=h.idempresa and h.idalmacen='" & ConfigurationManager.AppSettings("idalmacen") & "' and a.codigo_producto=h.codigo_producto 
LEFT JOIN M_SUCURSALES s on s.idsucursal = j.idsucursal 
where j.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and j.idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "' and 
j.codigo_estado<>'05' and "
        ' The same hour filter as ProductosVendidosResumen: hour strings completed with ':00:00'
        ' and ':59:59', '23:59:59' when HoraFin is empty, and two-digit hours needed for the text
        ' comparison.
        If HoraIni <> Nothing Then
            Str_Sql = Str_Sql & "
j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and 
convert(varchar,j.fecha_creacion,108) between @hora_ini and "

            If HoraFin <> Nothing Then
                Str_Sql = Str_Sql & " @hora_fin"
            Else
                Str_Sql = Str_Sql & " '23:59:59' "
            End If
        Else
            Str_Sql = Str_Sql & "
j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Any non-zero brand code filters, negative codes included.
        If Codigo_Marca <> 0 Then
            Str_Sql = Str_Sql & vbNewLine & "and b.codigo_marca='" & Codigo_Marca & "' "
        End If
        Str_Sql = Str_Sql & vbNewLine & " order by j.fecha_documento,j.fecha_creacion"

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        If HoraIni <> Nothing Then
            db.AddInParameter(comando, "@hora_ini", DbType.AnsiString, HoraIni & ":00:00")
            If HoraFin <> Nothing Then
                db.AddInParameter(comando, "@hora_fin", DbType.AnsiString, HoraFin & ":59:59")
            End If
        End If
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The same line listing, but with DateTime bounds for the time of day, stock from
    ''' almacenes_saldos, no season or branch name, and no ORDER BY, so row order is not defined.
    ''' </summary>
    Public Shared Function ProductosVendidosDetalladoPorHora(ByVal Codigo_Marca As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal HoraIni As DateTime, ByVal HoraFin As DateTime) As DataTable
        Dim Str_Sql As String = "select 
j.fecha_documento
,datepart (HOUR, j.fecha_creacion ) as fecha_hora_creacion 
,a.codigo_producto,
cantidad=case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then a.cantidad*-1 else a.cantidad end,
precio_unitario,
porcentaje_descuento=(case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then isnull(a.porc_descuento,0.0)*-1 else isnull(a.porc_descuento,0.0) end),
pre_publico=a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario), 
importe_total=abs(a.importe_total)*case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then -1 else 1 end ,
porcentaje_descuento_general=case when (j.codigo_documento='003' or j.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') then isnull(j.porc_descuento,0.0)*-1 else isnull(j.porc_descuento,0.0) end,
importe_total_general=Cantidad *( ( a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario) ) - ((isnull(j.porc_descuento,0)/100) * ( a.precio_unitario - ((a.porc_descuento/100) * a.precio_unitario)  )  ) ), 
h.stock_fecha,b.producto,
documento=(i.abreviado+' '+dbo.formatnum(j.numero_serie,'000')+'-'+dbo.formatnum(j.numero_documento,'0000000') ),
c.categoria,d.linea,e.marca 
,a.glosa_descuento 
from detalle_documento a with (nolock)  
inner join cabecera_documento j with (nolock)  on a.idtransaccion=j.idtransaccion 
inner join productos b with (nolock)  on a.codigo_producto=b.codigo_producto 
inner join documentos i with (nolock)  on j.codigo_documento=i.codigo_documento 
left join familia_categorias c with (nolock)  on b.idcategoria=c.idcategoria 
left join familia_lineas d with (nolock)  on b.idlinea=d.idlinea and b.idcategoria=d.idcategoria 
left join m_marcas e with (nolock)  on b.codigo_marca=e.codigo_marca 
left join almacenes_saldos h with (nolock)  on j.idempresa=h.idempresa and h.idalmacen='" & ConfigurationManager.AppSettings("idalmacen") & "' and a.codigo_producto=h.codigo_producto 
where j.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and j.idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "' and 
j.codigo_estado<>'05' and "
        ' For a DateTime, Nothing is the default value, so the time filter applies whenever
        ' HoraIni is set. Hours, minutes and seconds are formatted into literal 'HH:mm:ss' bounds,
        ' and HoraFin is read whenever HoraIni is set, so callers must give both. In this branch
        ' the date range ends at Fecha_Fin at midnight rather than 23:59.
        If HoraIni <> Nothing Then
            Str_Sql = Str_Sql & "
j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date) & "' and 
convert(varchar,j.fecha_creacion,108)>='" & Format(HoraIni, "HH") & ":" & Format(HoraIni, "mm") & ":" & Format(HoraIni, "ss") & "' and 
convert(varchar,j.fecha_creacion,108)<='" & Format(HoraFin, "HH") & ":" & Format(HoraFin, "mm") & ":" & Format(HoraFin, "ss") & "'  "
        Else
            Str_Sql = Str_Sql & "
j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Brand filter as in ProductosVendidosDetallado.
        If Codigo_Marca <> 0 Then
            Str_Sql = Str_Sql & vbNewLine & "and b.codigo_marca='" & Codigo_Marca & "' "
        End If

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Builds the payment grid for one day's headers, like ListaVentas but without netting. Total
    ''' is 0 for state '05', and credit notes are not negated. The payment query takes every
    ''' non-'000' payment of the company, with no date or movement bounds, and rows are matched in
    ''' memory by movement code.
    ''' </summary>
    Public Shared Function Movimiento_VentasReg(ByVal Fecha As Date) As DataTable
        Dim Str_Sql1 As String = "select a.codigo_movimiento_caja,Documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,Total=case when a.codigo_estado='05' then 0.0 else a.importe_total end,a.tipo_cambio as  [T.C.] from cabecera_documento_caja a where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.fecha between '" & Definiciones.MiFecha(Fecha.Date) & "' and '" & Definiciones.MiFecha(Fecha.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim Str_Sql2 As String = "select a.codigo_movimiento_caja,a.codigo_forma_pagoventa,a.codigo_moneda,a.importe_total,a.tipo_cambio from movimiento_documento_caja a where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_forma_pagoventa<>'000' "
        Dim Str_Sql3 As String = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa with (nolock) where codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando1, comando2, comando3 As DbCommand
        comando1 = db.GetSqlStringCommand(Str_Sql1)
        comando2 = db.GetSqlStringCommand(Str_Sql2)
        comando3 = db.GetSqlStringCommand(Str_Sql3)
        Dim dt1, dt2, dt3 As New DataTable
        Dim donde As New DataColumn

        Try
            dt1 = db.ExecuteDataSet(comando1).Tables(0)
            dt2 = db.ExecuteDataSet(comando2).Tables(0)
            dt3 = db.ExecuteDataSet(comando3).Tables(0)

            ' Columns are created as in ListaVentas: '001', '001_S' and '001_D' for cash, and one
            ' code-named column with a Namespace label for every other active form.
            For Each dr5_x As DataRow In dt3.Rows
                'Namespace tiene como maximo 20 caracteres
                If dr5_x("codigo_forma_pagoventa") = "001" Then
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr5_x("codigo_forma_pagoventa")
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_S"
                    dt1.Columns.Add(donde)

                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = "001_D"
                    dt1.Columns.Add(donde)
                Else
                    donde = New DataColumn
                    donde.DataType = System.Type.GetType("System.Decimal")
                    donde.ColumnName = dr5_x("codigo_forma_pagoventa")
                    If Not IsDBNull(dr5_x("abreviado")) AndAlso dr5_x("abreviado") <> "" Then
                        donde.Namespace = dr5_x("abreviado")
                    Else
                        donde.Namespace = dr5_x("forma_pagoventa")
                    End If
                    dt1.Columns.Add(donde)
                End If
            Next
            dt1.AcceptChanges()

            ' Filling follows ListaVentas. Rows with a non-zero Total get cash soles in '001' and
            ' '001_S', cash dollars converted into '001' and raw into '001_D', and other forms
            ' converted when in dollars. Form '000' rows were excluded in SQL, so they do not
            ' reduce cash here.
            For Each dr6 As DataRow In dt1.Rows
                If dr6("Total") <> 0.0 Then
                    For Each dr7_x As DataRow In dt2.Select("codigo_movimiento_caja='" & dr6("codigo_movimiento_caja") & "' ")
                        If dr7_x("codigo_forma_pagoventa") = "001" And dr7_x("codigo_moneda") = "01" Then

                            dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")), 0.0, dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")) + dr7_x("importe_total")
                            'Aqui debo poner el S
                            dr6("001_S") = IIf(IsDBNull(dr6("001_S")), 0.0, dr6("001_S")) + dr7_x("importe_total")
                        ElseIf dr7_x("codigo_forma_pagoventa") = "001" And dr7_x("codigo_moneda") = "02" Then

                            dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")), 0.0, dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")) + dr7_x("importe_total") * dr7_x("tipo_cambio")
                            'Aqui debo poner el D
                            dr6("001_D") = IIf(IsDBNull(dr6("001_D")), 0.0, dr6("001_D")) + dr7_x("importe_total")
                        Else
                            For Each dr8 As DataColumn In dt1.Columns
                                If dr7_x("codigo_forma_pagoventa") = dr8.ColumnName And dr7_x("codigo_moneda") = "01" Then
                                    dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")), 0.0, dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")) + dr7_x("importe_total")
                                    Exit For
                                ElseIf dr7_x("codigo_forma_pagoventa") = dr8.ColumnName And dr7_x("codigo_moneda") = "02" Then
                                    dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")), 0.0, dr6.Item("" & dr7_x("codigo_forma_pagoventa") & "")) + dr7_x("importe_total") * dr7_x("tipo_cambio")
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            dt1.AcceptChanges()
            Return dt1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists discounted detail lines (porcentaje_descuento not 0) of non-annulled documents with
    ''' date, document label (codes '001' to '003' only), product, client, both discount percentages
    ''' and the discount note. The range is half-open on the line's creation time: from the start
    ''' date at midnight up to, but not including, midnight after the end date, so the whole last
    ''' day is covered.
    ''' </summary>
    Public Shared Function DescuentosReg(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "select b.fecha,Documento=case when b.codigo_documento='001' then 'FT ' + b.documento when b.codigo_documento='002' then 'BV ' + b.documento when b.codigo_documento='003' then 'NC ' + b.documento END,a.codigo_producto, a.porc_descuento_real, a.porcentaje_descuento, c.auxiliar, d.producto,a.glosa_descuento from detalle_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja left join m_auxiliares c on a.codigo_empresa=c.codigo_empresa and b.tipo_auxiliar=c.tipo_auxiliar and b.codigo_auxiliar=c.codigo_auxiliar left join m_productos d on a.codigo_empresa=d.codigo_empresa and a.codigo_producto=d.codigo_producto where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and b.codigo_estado<>'05' and a.porcentaje_descuento<>0.0 and a.fecha_creacion >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha_creacion < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists credit notes ('003') with client, currency, amount (0 for state '05'), the label of
    ''' the document referenced by codigo_movimiento_caja_ref, rate, flags, state and creator.
    ''' </summary>
    Public Shared Function NotasCredito(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Opcion As Integer) As DataTable
        Dim Str_Sql As String = "select a.codigo_movimiento_caja,a.fecha,('NC ' + a.documento) as Documento,b.auxiliar,c.abreviado as [Mon.],importe_total=case when a.codigo_estado='05' then 0.0 else a.importe_total end,(select Documento=case when z.codigo_documento='001' then 'FT ' + z.documento when z.codigo_documento='002' then 'BV ' + z.documento when z.codigo_documento='003' then 'NC ' + z.documento END from cabecera_documento_caja z where a.codigo_empresa=z.codigo_empresa and a.codigo_movimiento_caja_ref=z.codigo_movimiento_caja ) as [Doc.Ref.],a.tipo_cambio, flag_otrolocal, a.flag_docmanual, d.estado, a.usuario_creacion, a.maquina_creacion from cabecera_documento_caja a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar left join m_moneda c on a.codigo_moneda=c.codigo_moneda left join m_estados d on a.codigo_estado=d.codigo_estado where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_documento='003' "
        ' A Date compared with Nothing is compared with its default value, so the range applies
        ' only when both dates are set; otherwise notes of every date are listed.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            Str_Sql = Str_Sql & "and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Opcion 1 excludes state '05', 2 keeps only '01', and 3 keeps '14' or '12'; any other
        ' value adds no state filter.
        If Opcion = 1 Then
            Str_Sql = Str_Sql & "and a.codigo_estado<>'05'"
        ElseIf Opcion = 2 Then
            Str_Sql = Str_Sql & "and a.codigo_estado='01'"
        ElseIf Opcion = 3 Then
            Str_Sql = Str_Sql & "and (a.codigo_estado='14' or a.codigo_estado='12')"
        End If

        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per non-annulled movement created in the half-open range, with the signed
    ''' amount, the signed sum of its detail quantities and the creation datetime. The amount
    ''' expression is grouped so it can be selected next to SUM. Through the LEFT JOIN, a header
    ''' without detail lines gets a NULL quantity. Credit notes ('003') are negated in both values.
    ''' </summary>
    Public Shared Function VentasDia(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "select imp=case when a.codigo_documento='003' then - a.importe_total else a.importe_total end,cantidad=case when a.codigo_documento='003' then - sum(b.cantidad) else sum(b.cantidad) end,a.fecha_creacion as fecha from cabecera_documento_caja a left join detalle_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_estado<>'05' and a.fecha_creacion >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha_creacion < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' group by a.codigo_movimiento_caja,a.fecha_creacion,a.codigo_documento,case when a.codigo_documento='003' then - a.importe_total else a.importe_total end "
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per non-annulled header in the range with the signed amount, the signed
    ''' detail quantity from a correlated subquery (NULL when the header has no lines), the document
    ''' date and the seller name, or 'NO DEFINIDO' when no seller matches.
    ''' </summary>
    Public Shared Function VentasVendedor(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Str_Sql As String = "SELECT imp=CASE WHEN a.codigo_documento='003' THEN a.importe_total* -1  ELSE a.importe_total END,cantidad=(SELECT CASE WHEN a.codigo_documento='003' THEN SUM(c.cantidad* -1) ELSE SUM(c.cantidad) END FROM detalle_documento_caja c WHERE a.codigo_empresa=c.codigo_empresa AND a.codigo_movimiento_caja=c.codigo_movimiento_caja), a.fecha,ISNULL(b.vendedor,'NO DEFINIDO') AS vendedor FROM cabecera_documento_caja a LEFT JOIN m_vendedores b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_vendedor_caja=b.codigo_vendedor WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.codigo_estado<>'05' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'"
        Dim db As New SqlDatabase(General.Conexion())
        Dim comando As DbCommand
        comando = db.GetSqlStringCommand(Str_Sql)
        Try
            Dim dt As DataTable = db.ExecuteDataSet(comando).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
