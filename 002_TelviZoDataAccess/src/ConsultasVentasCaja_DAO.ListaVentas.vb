' Builds a per-document sales report for a date range and returns it as a DataTable with one
' column per active payment form. The report can be narrowed to one bank code and account.
' ListaVentas first looks up the lowest and highest transaction id in the range. It then loads
' document headers, payment movements and the active payment forms, all through one SqlDatabase.
' The movement rows are reshaped in memory: some currency '02' cash rows are restated in currency
' '01', rows of form '000' are set aside, and each remaining amount is summed into the matching
' payment column of its header row. Document and company codes from AppSettings are spliced into
' the SQL text, while bank code and account are passed as parameters.
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Configuration

Partial Public Class ConsultasVentasCaja_DAO

    ''' <summary>
    ''' Returns the header rows with payment columns appended. The bank filter applies only when
    ''' both Codigo_Banco and Cuenta_Banco are non-empty, so passing just one of them lists every
    ''' bank and account.
    ''' </summary>
    Public Shared Function ListaVentas(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim sql_primera As String
        ' Lowest transaction id dated inside the range. The upper bound is Fecha_Fin's date moved
        ' to 23:59 before it is formatted by MiFecha.
        sql_primera = "select top 1 idtransaccion from cabecera_documento  with (nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") _
            & "' and fecha_documento between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sql_primera = sql_primera & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If

        sql_primera = sql_primera & "order by idtransaccion asc"

        Dim cmd1 As Common.DbCommand
        ' This one SqlDatabase, built from General.Conexion(), serves every command in the method.
        Dim db_inicial As New SqlDatabase(General.Conexion())
        Dim inicio As Integer

        cmd1 = db_inicial.GetSqlStringCommand(sql_primera)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db_inicial.AddInParameter(cmd1, "@codigo_banco", DbType.String, Codigo_Banco)
            db_inicial.AddInParameter(cmd1, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        Dim reader As Common.DbDataReader
        reader = db_inicial.ExecuteReader(cmd1)
        ' With TOP 1 the loop reads at most one row, and an empty range leaves inicio at 1.
        If reader.HasRows Then
            Do While reader.Read
                inicio = reader("idtransaccion")
            Loop
        Else
            inicio = 1
        End If
        reader.Close()
        cmd1.Dispose()
        sql_primera = ""

        ' Same lookup ordered descending, which gives the highest transaction id in the range, or
        ' 1 when there is none.
        sql_primera = "select top 1 idtransaccion from cabecera_documento  with (nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") _
           & "' and fecha_documento between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sql_primera = sql_primera & "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If

        sql_primera = sql_primera & "order by idtransaccion desc"
        Dim final As Integer

        ' GetSqlStringCommand builds a new command, so the bank parameters have to be added again
        ' for it.
        cmd1 = db_inicial.GetSqlStringCommand(sql_primera)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db_inicial.AddInParameter(cmd1, "@codigo_banco", DbType.String, Codigo_Banco)
            db_inicial.AddInParameter(cmd1, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        reader = db_inicial.ExecuteReader(cmd1)
        If reader.HasRows Then
            Do While reader.Read
                final = reader("idtransaccion")
            Loop
        Else
            final = 1
        End If
        reader.Close()

        Dim sql_cabecera As String
        ' Documento: codes '001', '002', '003', '067', '068' and '069' get fixed prefixes, the
        ' codigo_notaventa code gets 'NV', and the three configured ticket codes use the abreviado
        ' of their documentos row. The series is padded by dbo.formatnum with '000' and the number
        ' with '000000', and any other code yields NULL. Documents in state '05' show zero
        ' quantity and zero amounts. For '003', '069' and doc_ticket_notacredito, the summed
        ' detail quantity is negated. Ticket is 'N' when flag_pos_manual is 'S', otherwise 'S'.
        sql_cabecera = "select a.idtransaccion,a.fecha_documento as Fecha,Documento=case " _
                     & "when a.codigo_documento='001' then 'FT ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='002' then 'BV ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='003' then 'NC ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='067' then 'FE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='068' then 'BE ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='069' then 'NE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='" & ConfigurationManager.AppSettings("codigo_notaventa") & "' then 'NV ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " _
                     & "when a.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_boleta") & "' then g.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')  " _
                     & "when a.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_factura") & "' then g.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')  " _
                     & "when a.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "' then g.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')  " _
                     & "END ,b.persona as Cliente,b.numero_identidad as Identidad,a.flag_adelanto,a.codigo_gift," _
                     & "[Cant.]=case when a.codigo_estado='05' then 0.00 else (case when a.codigo_documento='003'  or a.codigo_documento='069' or a.codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "' then (select sum(e.cantidad) from detalle_documento e with(nolock) where a.idtransaccion=e.idtransaccion)*-1 else (select sum(e.cantidad) from detalle_documento e with(nolock) where a.idtransaccion=e.idtransaccion) end) end, " _
                     & "c.abreviado as [Mon.],Total=case when a.codigo_estado='05' then 0.0 else isnull(a.importe_total,0.0) end,ACuenta=case when a.codigo_estado='05' then 0.0 else isnull(a.importe_acuenta,0.0) end,[Sub Total]=case when a.codigo_estado='05' then 0.0 else isnull(a.importe_subtotal,0.0) end,Inafecto=case when a.codigo_estado='05' then 0.0 else isnull(a.importe_inafecto,0.0) end,Impuesto=case when a.codigo_estado='05' then 0.0 else  isnull(a.importe_igv,0.0) end,d.estado as Estado,f.vendedor as Vendedor,Ticket=case when a.flag_pos_manual='S' then 'N' else 'S' end "

        ' The setting is text that VB converts implicitly to Boolean, so it must hold a
        ' convertible value such as True or False or the conversion throws. The scalar subquery
        ' must find at most one ticket row per transaction, or SQL Server raises an error.
        If (ConfigurationManager.AppSettings("sucursal_concesionario")) Then
            sql_cabecera = sql_cabecera + ",[Núm Trx] = ( SELECT cast ( NRO_TRX as varchar(10) ) FROM TICKET_RECAUDACION_CABECERA WITH (NOLOCK) WHERE IDTRANSACCION = A.IDTRANSACCION  ) "
        End If

        ' T.C. comes from TIPO_CAMBIO's commercial rate for currency '02' on the document date for
        ' codes '003', '026' and '069', and otherwise from movement 1 of the document. Estado Caja
        ' reads the closing row with the same company, branch, bank, account and date: '15' gives
        ' CERRADO, '43' gives POR DEPOSITAR, and anything else, including no row, gives PENDIENTE.
        ' Rows whose flag_saldo_anterior is set to anything but 'N' are excluded, and the date
        ' bounds are the first eight characters of the MiFecha text.
        sql_cabecera = sql_cabecera + ",a.flag_venta_personal as [Vta.Per.],convert(varchar,a.fecha_creacion,108) as Hora,a.usuario_creacion as [Creado por],a.glosa as [Motivo Anulacion],CASE WHEN A.CODIGO_DOCUMENTO IN ( '003', '026', '069' ) THEN (SELECT T1.TIPO_CAMBIO_COMERCIAL FROM TIPO_CAMBIO T1 WITH (NOLOCK) WHERE T1.FECHA = A.FECHA_DOCUMENTO and T1.CODIGO_MONEDA='02' ) ELSE (select x1.tipo_cambio from movimiento_documento x1 with (nolock) where x1.idtransaccion = a.idtransaccion and movimiento=1) END as [T.C.] ,a.idauditoria ,a.codigo_documento,a.codigo_estado ," _
                          & " [Estado Caja] = CASE ( select TOP 1 CODIGO_ESTADO FROM CIERRE_CAJA_CABECERA X WITH (NOLOCK) WHERE A.IDEMPRESA = X.IDEMPRESA AND A.idsucursal = X.IDSUCURSAL AND A.CODIGO_BANCO = X.CODIGO_BANCO AND A.CUENTA_BANCO = X.CUENTA_BANCO AND A.FECHA_DOCUMENTO = X.FECHA_CIERRE ) WHEN '15' THEN 'CERRADO' WHEN '43' THEN 'POR DEPOSITAR' ELSE 'PENDIENTE' END , isnull(idvoucher,0) as idvoucher " _
                          & ",[Tipo NC] = ISNULL ( ( CASE A.TIPO_NOTACREDITO WHEN '1' THEN 'CAMBIO PRENDA' WHEN '2' THEN 'DEVOLUCIÓN DE DINERO' WHEN '3' THEN 'ACREDITACIÓN BANCARIA' WHEN '4' THEN 'TALLA / COLOR' ELSE '' END ) , '')" _
                          & " from cabecera_documento a  with (nolock) left join m_personas b  with (nolock) on a.idpersona = b.idpersona left join m_moneda c  with (nolock) on a.codigo_moneda=c.codigo_moneda " _
                          & "left join m_estados d  with (nolock) on a.codigo_estado=d.codigo_estado left join clientes_vendedores f  with (nolock) on a.idvendedor=f.idvendedor  left join documentos g  with (nolock) on a.codigo_documento=g.codigo_documento " _
                          & "left join auditoria_movimientos h  with (nolock) on a.idauditoria = h.idauditoria and h.secuencia = 1 " _
                          & "where isnull(a.flag_saldo_anterior,'N') = 'N' and a.idempresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.fecha_documento between '" & Left(MiFecha(Fecha_Incio.Date), 8) & "' and '" & Left(MiFecha(Fecha_Fin), 8) & "' "
        ' Uses the same @codigo_banco and @cuenta_banco parameters as the id lookups, and they are
        ' added to cmd_cabecera below.
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            sql_cabecera = sql_cabecera & "and a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco"
        End If

        ' Hora is the creation time rendered as text by convert style 108, so rows sort by
        ' document date and then by time of day.
        sql_cabecera = sql_cabecera & " order by a.fecha_documento, Hora "


        Dim sql_detalle As String

        ' This query has no bank filter and no parameters: it returns movements for the whole
        ' company and range, and the rows are matched to headers later by idtransaccion. The first
        ' part takes payment movements except form '006', cancelled '05' documents and rows
        ' flagged FLAG_DEVOLUCION_DINERO. It negates the amount for credit-note codes in state
        ' '12' or '03', and uses importe_me for currency 2. The second part adds each '003', '026'
        ' or '069' document as a form '006' row, dividing its total by tipo_cambio (1 when null)
        ' for currency 2.
        sql_detalle = "select a.idtransaccion,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa,a.codigo_moneda,importe_total=case when (b.codigo_documento='003' " _
                    & " or b.codigo_documento='069' or codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') and (b.codigo_estado='12'  OR b.codigo_estado='03') then a.importe*-1 " _
                    & "when a.CODIGO_MONEDA=2 then a.importe_me  else a.importe end,a.tipo_cambio " _
                    & "from movimiento_documento a  with (nolock) left join cabecera_documento b   with (nolock) on a.idtransaccion = b.idtransaccion where a.CODIGO_FORMA_PAGOVENTA <> '006' and b.codigo_estado <> '05' and b.idempresa='" & ConfigurationManager.AppSettings("idempresa") _
                    & "' and a.fecha between '" & Left(MiFecha(Fecha_Incio.Date), 8) & "' and '" & Left(MiFecha(Fecha_Fin), 8) & "'  AND ISNULL(A.FLAG_DEVOLUCION_DINERO, 'N') = 'N' union all " _
                    & "select a.idtransaccion,'006' as codigo_forma_pagoventa,a.codigo_moneda,importe_total=case when (a.codigo_documento='003' " _
                    & " or a.codigo_documento='069' or codigo_documento='" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') and (a.codigo_estado='12'  OR a.codigo_estado='03') then a.importe_total *-1 " _
                    & "when a.CODIGO_MONEDA=2 then a.importe_total / isnull(a.tipo_cambio,1)  else a.importe_total end,a.tipo_cambio " _
                    & "from cabecera_documento a  with (nolock) where a.CODIGO_DOCUMENTO IN ( '003', '026', '069' ) and a.codigo_estado <> '05' and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") _
                    & "' and a.fecha_documento between '" & Left(MiFecha(Fecha_Incio.Date), 8) & "' and '" & Left(MiFecha(Fecha_Fin), 8) & "'" _
                    & "  order by 1,2,3"

        Dim sql_formapago As String
        ' Only forms in state '01', excluding '000', ordered by code; this order fixes the order
        ' of the payment columns added to the result.
        sql_formapago = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa  with (nolock) " _
                      & " where  codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "
        Dim cmd_cabecera As Common.DbCommand
        Dim cmd_detalle, cmd_formapagoventa As Common.DbCommand

        cmd_cabecera = db_inicial.GetSqlStringCommand(sql_cabecera)
        If Cuenta_Banco <> "" And Codigo_Banco <> "" Then
            db_inicial.AddInParameter(cmd_cabecera, "@codigo_banco", DbType.String, Codigo_Banco)
            db_inicial.AddInParameter(cmd_cabecera, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If
        cmd_detalle = db_inicial.GetSqlStringCommand(sql_detalle)
        cmd_formapagoventa = db_inicial.GetSqlStringCommand(sql_formapago)

        Dim oData_cabecera As New DataTable
        Dim oData_detalle As New DataTable
        Dim oData_detalle_pagos As New DataTable
        Dim oData_formapagoventa As New DataTable
        Dim colFP As New DataColumn
        Try
            oData_cabecera = db_inicial.ExecuteDataSet(cmd_cabecera).Tables(0)
            oData_detalle = db_inicial.ExecuteDataSet(cmd_detalle).Tables(0)
            ' Each ExecuteDataSet returns a fresh DataSet, so running the detail command twice
            ' yields two independent tables. oData_detalle is edited and pruned below, while
            ' oData_detalle_pagos only drives the next loop.
            oData_detalle_pagos = db_inicial.ExecuteDataSet(cmd_detalle).Tables(0)
            oData_formapagoventa = db_inicial.ExecuteDataSet(cmd_formapagoventa).Tables(0)

            Dim AllMonedaS() As DataRow
            ' For each form '000' row, the loop finds the first form '001' row of the same
            ' transaction in oData_detalle. A currency '01' row ends the search unchanged. A
            ' currency '02' row is multiplied by its tipo_cambio and relabelled '01' only if the
            ' transaction also has a currency '01' form '001' row; for example, 10 at 3.7 becomes
            ' 37.
            AllMonedaS = oData_detalle_pagos.Select("codigo_forma_pagoventa='000'")
            For Each RP As DataRow In AllMonedaS
                For Each rD As DataRow In oData_detalle.Rows
                    If rD("idtransaccion") = RP("idtransaccion") And rD("codigo_forma_pagoventa") = "001" And rD("codigo_moneda") = "01" Then
                        Exit For
                    ElseIf rD("idtransaccion") = RP("idtransaccion") And rD("codigo_forma_pagoventa") = "001" And rD("codigo_moneda") = "02" Then
                        Dim FilasSoles As DataRow()
                        FilasSoles = oData_detalle.Select("idtransaccion='" & rD("idtransaccion") & "' and codigo_moneda = '01' and codigo_forma_pagoventa = '001' ")
                        If FilasSoles.Length > 0 Then
                            rD("importe_total") = rD("importe_total") * rD("tipo_cambio")
                            rD("codigo_moneda") = "01"
                        End If
                        Exit For
                    End If
                Next
            Next

            ' Commits the edited amounts before the snapshot is taken.
            oData_detalle.AcceptChanges()

            Dim oData_detalle_temp As New DataTable
            ' Clone copies only the schema, and Merge then fills it. The result is a copy of every
            ' detail row, including form '000' rows, as they stand after the conversion above.
            oData_detalle_temp = oData_detalle.Clone

            oData_detalle_temp.Merge(oData_detalle)

            Dim AllMoneda() As DataRow
            ' Form '000' rows are removed so they never reach the per-column fill; their amounts
            ' are added to column '001' at the end, using the snapshot.
            AllMoneda = oData_detalle.Select("codigo_forma_pagoventa='000'")
            For Each row As DataRow In AllMoneda
                row.Delete()
            Next
            ' AcceptChanges physically drops the rows marked as deleted from the table.
            oData_detalle.AcceptChanges()


            'COLUMNAS QUE VAN EN LA TABLA ORIGINAL
            For Each R_FP As DataRow In oData_formapagoventa.Rows

                'La primera columna para este caso siempre será de Soles, ya que todas las transacciones debe tener por defecto esa moneda. Despues se va entendiotrs columnas de otros tipos de formas de pagos
                If R_FP("codigo_forma_pagoventa") = "001" Then 'SOLES
                    ' Form '001' gets three decimal columns. '001' holds the combined amount in
                    ' currency '01', '001_S' the currency '01' part, and '001_D' the currency '02'
                    ' part as received. Later steps write to these names, so form '001' must be
                    ' among the active forms returned or those writes throw.
                    colFP = New DataColumn
                    colFP.DataType = System.Type.GetType("System.Decimal")
                    colFP.ColumnName = R_FP("codigo_forma_pagoventa")
                    oData_cabecera.Columns.Add(colFP)

                    colFP = New DataColumn
                    colFP.DataType = System.Type.GetType("System.Decimal")
                    colFP.ColumnName = "001_S"
                    oData_cabecera.Columns.Add(colFP)

                    colFP = New DataColumn
                    colFP.DataType = System.Type.GetType("System.Decimal")
                    colFP.ColumnName = "001_D"
                    oData_cabecera.Columns.Add(colFP)
                Else
                    ' Every other form gets one decimal column named by its code. Its label is
                    ' stored in the column's Namespace: the abreviado, or forma_pagoventa when
                    ' abreviado is null or empty.
                    colFP = New DataColumn
                    colFP.DataType = System.Type.GetType("System.Decimal")
                    colFP.ColumnName = R_FP("codigo_forma_pagoventa")

                    If IIf(IsDBNull(R_FP("abreviado")), "", R_FP("abreviado")) <> "" Then
                        colFP.Namespace = IIf(IsDBNull(R_FP("abreviado")), "", R_FP("abreviado"))
                    Else
                        colFP.Namespace = R_FP("forma_pagoventa")
                    End If


                    oData_cabecera.Columns.Add(colFP)
                End If
            Next
            ' The added columns start as DBNull in every header row, which is why each sum below
            ' checks IsDBNull first.
            oData_cabecera.AcceptChanges()

            'A las columnas Creadas les estoy metiendo sus importes de pago
            For Each R As DataRow In oData_cabecera.Rows
                ' Headers whose Total is 0, including every state '05' document because its Total
                ' is forced to 0, receive no payment amounts here.
                If R("Total") <> 0 Then
                    Dim R_DP As DataRow()
                    R_DP = oData_detalle.Select("idtransaccion='" & R("idtransaccion") & "' ")
                    For Each R_D As DataRow In R_DP
                        ' Cash in currency '01' is added to '001'. '001_S' is assigned rather than
                        ' summed, so it keeps the amount of the last such row.
                        If R_D("codigo_forma_pagoventa") = "001" And R_D("codigo_moneda") = "01" Then
                            R("" & R_D("codigo_forma_pagoventa") & "") = IIf(IsDBNull(R("" & R_D("codigo_forma_pagoventa") & "")), 0.0, R("" & R_D("codigo_forma_pagoventa") & "")) + R_D("importe_total")
                            R("001_S") = R_D("importe_total")

                        ElseIf R_D("codigo_forma_pagoventa") = "001" And R_D("codigo_moneda") = "02" Then
                            ' Cash in currency '02' is converted at its own tipo_cambio for '001'
                            ' and kept unconverted in '001_D'. Example: 50 in currency '01' plus
                            ' 10 in '02' at 3.7 gives '001' = 50 + 37 = 87, '001_S' = 50 and
                            ' '001_D' = 10.
                            R("" & R_D("codigo_forma_pagoventa") & "") = IIf(IsDBNull(R("" & R_D("codigo_forma_pagoventa") & "")), 0.0, R("" & R_D("codigo_forma_pagoventa") & "")) + (R_D("importe_total") * R_D("tipo_cambio"))
                            R("001_D") = IIf(IsDBNull(R("001_D")), 0.0, R("001_D")) + R_D("importe_total")

                        Else
                            ' The column whose name equals the form code receives the amount,
                            ' converted by tipo_cambio when the currency is '02'. A form with no
                            ' column (not active), or a currency other than '01' or '02', adds
                            ' nothing.
                            For Each column As DataColumn In oData_cabecera.Columns
                                If R_D("codigo_forma_pagoventa") = column.ColumnName And R_D("codigo_moneda") = "01" Then
                                    R("" & R_D("codigo_forma_pagoventa") & "") = IIf(IsDBNull(R("" & R_D("codigo_forma_pagoventa") & "")), 0.0, R("" & R_D("codigo_forma_pagoventa") & "")) + R_D("importe_total")
                                    Exit For
                                ElseIf R_D("codigo_forma_pagoventa") = column.ColumnName And R_D("codigo_moneda") = "02" Then
                                    R("" & R_D("codigo_forma_pagoventa") & "") = IIf(IsDBNull(R("" & R_D("codigo_forma_pagoventa") & "")), 0.0, R("" & R_D("codigo_forma_pagoventa") & "")) + (R_D("importe_total") * R_D("tipo_cambio"))
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            oData_cabecera.AcceptChanges()

            Dim arr() As DataRow
            ' Each set-aside form '000' amount is added unconverted to column '001' of the header
            ' with the same transaction. This also reaches headers with Total 0 that the fill
            ' skipped.
            arr = oData_detalle_temp.Select("codigo_forma_pagoventa = '000'")
            For Each rw As DataRow In arr
                For Each rowA As DataRow In oData_cabecera.Rows
                    If rw("idtransaccion") = rowA("idtransaccion") Then
                        ' The comparison scans every header row, so rows for transactions outside
                        ' the bank filter match nothing and are dropped.
                        rowA("001") = IIf(IsDBNull(rowA("001")), 0.0, rowA("001")) + rw("importe_total")
                    End If
                Next
            Next
            oData_cabecera.AcceptChanges()

            Return oData_cabecera

        Catch ex As System.Exception
            ' Errors inside the Try reach the caller as a new System.Exception carrying only the
            ' message, with no inner exception. Errors from the two id lookups before the Try
            ' propagate unchanged.
            Throw New System.Exception(ex.Message)
        End Try
    End Function


End Class
