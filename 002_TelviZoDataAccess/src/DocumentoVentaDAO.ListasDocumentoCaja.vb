' Holds read queries over the cash-register document tables and one transactional batch insert
' into tmp_detalle_documento. Each method builds SQL text limited to the company code from the
' codigo_empresa app setting. It runs that text through a new Enterprise Library SqlDatabase
' opened on General.Conexion and returns the first result table or a scalar. Date-range filters
' pass the start day at midnight and the end day moved to 23:59 through MiFecha.
' ListaMovimiento_Caja also rewrites rows in memory before returning, and NuevoTemporal reports
' success as a Boolean instead of throwing.
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports SPM.Classes


Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Returns document headers with customer, seller and status text. A positive
    ''' Codigo_Movimiento_Caja picks that one movement; otherwise the date range and optional
    ''' Flag_Enviado apply. Serie and number are cast from characters 1–3 and 5–11 of documento, so
    ''' "001-0000123" gives numero_serie 1 and numero_documento 123. Codes other than 001/002/003
    ''' give a null documento column.
    ''' </summary>
    Public Shared Function ListaCabecera(ByVal Codigo_Movimiento_Caja As Integer, ByVal Flag_Enviado As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' The descripcion_auxiliar and identidad_auxiliar columns use the header's own text unless
        ' it is null or empty, then fall back to the m_auxiliares value, then to ''.
        Dim strSQL As String = "select documento=case when a.codigo_documento='001' then 'FT ' + a.documento " & _
"when a.codigo_documento='002' then 'BV ' + a.documento " & _
"when a.codigo_documento='003' then 'NC ' + a.documento END" & _
    ",a.flag_enviado,a.documento as doc,a.codigo_documento,cast(substring(a.documento,1,3) as integer) as numero_serie" & _
    ",cast(substring(a.documento,5,7) as integer) as numero_documento,a.fecha" & _
    ",isnull(a.codigo_transaccion,0) as codigo_transaccion,a.codigo_moneda,a.tipo_auxiliar" & _
    ",isnull(a.codigo_auxiliar,0) as codigo_auxiliar,isnull(a.codigo_vendedor_caja,0) as codigo_vendedor_caja" & _
    ",a.importe_subtotal,a.importe_descuento,a.porcentaje_impuesto,a.importe_impuesto,isnull(a.importe_inafecto,0.0) as importe_inafecto" & _
    ",isnull(a.importe_afecto,0.0) as importe_afecto,a.importe_total,isnull(a.importe_acuenta,0.0) as importe_acuenta,a.codigo_estado" & _
    ",a.tipo_cambio" & _
    ",isnull(case when a.descripcion_auxiliar='' then isnull(b.auxiliar,'') else a.descripcion_auxiliar end,isnull(b.auxiliar,'')) as descripcion_auxiliar" & _
    ",isnull(case when a.identidad_auxiliar='' then isnull(b.numero_identidad,'') else a.identidad_auxiliar end,isnull(b.numero_identidad,'')) as identidad_auxiliar" & _
    ",isnull(a.documento_ref,'') as documento_ref,isnull(b.direccion,'') as direccion" & _
    ",a.usuario_creacion,a.maquina_creacion,a.fecha_creacion" & _
    ",isnull(b.telefono,'') as telefono,isnull(b.email1,'') as email1,a.porcentaje_descuento" & _
    ",a.codigo_movimiento_caja,a.flag_docmanual,a.flag_venta_personal,isnull(a.codigo_movimiento_caja_ref,0) as codigo_movimiento_caja_ref" & _
    ",isnull(a.codigo_transaccion_ref,0) as codigo_transaccion_ref,isnull(b.flag_multiple,'N') as flag_multiple" & _
    ",isnull(c.vendedor,'') as vendedor,isnull(c.documento_identidad,'') as documento_identidad,d.estado " & _
    "from cabecera_documento_caja a " & _
    "left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar " & _
    "left join m_vendedores c on a.codigo_empresa=c.codigo_empresa and a.codigo_vendedor_caja=c.codigo_vendedor " & _
    "left join m_estados d on a.codigo_estado=d.codigo_estado " & _
    "where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' A movement code of zero or less means "no movement filter", so the dates and the flag
        ' are only used in that case.
        If Codigo_Movimiento_Caja > 0 Then
            strSQL += "and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'"
        Else
            ' Moving the end date to 23:59 lets a one-day range (Fecha_Incio = Fecha_Fin) cover
            ' that whole day rather than only its midnight instant.
            strSQL += "and a.fecha between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
            If Flag_Enviado <> "" Then
                strSQL += "and a.flag_enviado=@flag_enviado"
            End If
        End If

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        ' This condition must match the one that wrote @flag_enviado into the SQL. A parameter
        ' referenced but not added, or added but not referenced, would desynchronise the command.
        If Codigo_Movimiento_Caja <= 0 AndAlso Flag_Enviado <> "" Then
            db.AddInParameter(cmd, "@flag_enviado", DbType.String, Flag_Enviado)
        End If
        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive only the message text; the original exception type and stack trace
            ' are not carried over.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists sales headers in the date range that have a detail line for the given product,
    ''' excluding credit notes (003) and status '05'. Because the filter is on the joined detail
    ''' table, a header is returned once per matching detail line.
    ''' </summary>
    Public Shared Function ListaCabecera_Documento(ByVal Codigo_Producto As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim strSQL As String = "select a.documento,doc=case when a.codigo_documento='001' then 'FT ' + a.documento " & _
"when a.codigo_documento='002' then 'BV ' + a.documento " & _
"when a.codigo_documento='003' then 'NC ' + a.documento END" & _
",a.fecha,a.importe_total" & _
    ",d.estado,a.codigo_movimiento_caja,a.codigo_documento,a.flag_docmanual" & _
    ",isnull(case when a.descripcion_auxiliar='' then isnull(b.auxiliar,'') else a.descripcion_auxiliar end,isnull(b.auxiliar,'')) as descripcion_auxiliar" & _
    " from cabecera_documento_caja a " & _
    "left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar " & _
    "left join detalle_documento_caja c on a.codigo_empresa=c.codigo_empresa and a.codigo_movimiento_caja=c.codigo_movimiento_caja " & _
    "left join m_estados d on a.codigo_estado=d.codigo_estado " & _
    "where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
    "and a.codigo_documento<>'003' and a.codigo_estado<>'05' and a.fecha " & _
    "between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and c.codigo_producto=@codigo_producto "

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        ' A Nothing product code becomes '', which matches only detail rows whose product code is
        ' empty.
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns each movement code once (group by), ascending, for movement rows in the date range
    ''' whose header is not status '05'. Movement rows with no matching header drop out, because
    ''' their null codigo_estado fails the &lt;&gt; test.
    ''' </summary>
    Public Shared Function ListaCod_Mov_Caja_Fecha(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim strSQL As String = "select a.codigo_movimiento_caja from movimiento_documento_caja a " & _
"left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja " & _
    "where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
    "and b.codigo_estado<>'05' and a.fecha " & _
    "between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' group by a.codigo_movimiento_caja order by a.codigo_movimiento_caja"

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment lines of one movement within the dates, skipping payment forms flagged
    ''' for personal sales. Form 004 is labelled with the credit-note number instead of form and
    ''' currency names. nc_saldo and gift_saldo are each returned under three names as starting
    ''' values for the caller.
    ''' </summary>
    Public Shared Function ListaMovimiento_Caja(ByVal Codigo_Movimiento_Caja As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim strSQL As String = "select a.codigo_movimiento_caja,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa,a.codigo_moneda" & _
    ",a.secuencia_movimiento,a.fecha" & _
    ",forma_pagoventa=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' +  a.nc_documento else b.forma_pagoventa + ' ' + c.abreviado end" & _
    ",abreviado=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' +  a.nc_documento else b.abreviado + ' ' + c.abreviado end" & _
    ",a.tipo_cambio,a.importe_total" & _
    ",isnull(a.nc_documento,'') as nc_documento,a.nc_fecha,isnull(a.gift_card,'') as gift_card,a.gift_fecha,isnull(a.nc_origen,'') as nc_origen" & _
    ",isnull(a.codigo_movimiento_caja_ref,0) as codigo_movimiento_caja_ref" & _
    ",isnull(a.codigo_transaccion_ref,0) as codigo_transaccion_ref,a.flag_nc_otro_pos" & _
    ",isnull(a.nc_saldo,0.0) as nc_importe_total,isnull(a.nc_saldo,0.0) as nc_saldo,isnull(a.nc_saldo,0.0) as nc_diferencia" & _
    ",isnull(a.gift_saldo,0.0) as gift_importe_total,isnull(a.gift_saldo,0.0) as gift_saldo,isnull(a.gift_saldo,0.0) as gift_diferencia" & _
    " from movimiento_documento_caja a left join  m_forma_pagoventa b on a.codigo_forma_pagoventa=b.codigo_forma_pagoventa " & _
    "left join m_moneda c on a.codigo_moneda=c.codigo_moneda " & _
    "where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
    "and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "' and ISNULL(b.flag_venta_personal,'N')<>'S' " & _
    "and a.fecha between '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Dim Dt As New DataTable
        Dim Dt2 As New DataTable
        Try
            ' The command runs twice. Dt is the table that gets edited and returned, while Dt2 is
            ' an independent copy used only to find the '000' rows. Their amounts therefore stay
            ' unchanged while Dt rows are rewritten.
            Dt = db.ExecuteDataSet(cmd).Tables(0)
            Dt2 = db.ExecuteDataSet(cmd).Tables(0)
            ' Each '000' row is folded into the form '001' rows of the same movement and later
            ' removed. Its absolute amount drives the choice of target, and its signed amount is
            ' what gets added.
            Dim filas As DataRow() = Dt2.Select("codigo_forma_pagoventa='000'")
            For Each Row As DataRow In filas

                ' The query already restricts to one movement, so this selects every form '001'
                ' row of the result.
                Dim filas2 As DataRow() = Dt.Select("codigo_movimiento_caja='" & Row("codigo_movimiento_caja") & "' and codigo_forma_pagoventa='001'")
                Dim importe_soles As Decimal = 0
                Dim importe_dolares As Decimal = 0
                Dim diferencia As Decimal = 0
                diferencia = Math.Abs(Row("importe_total"))

                For Each row2 As DataRow In filas2
                    ' Plain assignment, so with several rows in one currency only the last row's
                    ' amount is used for the comparison. Dollar amounts are converted to soles
                    ' with each row's own tipo_cambio.
                    If row2.Item("codigo_moneda") = "01" Then
                        importe_soles = row2.Item("importe_total")
                    Else
                        If row2.Item("codigo_moneda") = "02" Then
                            importe_dolares = row2.Item("importe_total") * row2.Item("tipo_cambio")
                        End If
                    End If
                Next
                For Each row3 As DataRow In filas2
                    ' Only one case adjusts the dollar row: the difference exceeds the soles
                    ' amount, dollars-in-soles exceed soles, and the difference is below
                    ' dollars-in-soles. Every other path adds to the soles row. Example: soles
                    ' 100, dollars 20 at 3.50 = 70, '000' amount -30; 30 is not above 100, so the
                    ' soles row becomes 70.
                    If diferencia > importe_soles Then
                        If importe_dolares > importe_soles Then
                            If diferencia >= importe_dolares Then
                                If row3.Item("codigo_moneda") = "01" Then
                                    row3.Item("importe_total") = row3.Item("importe_total") + Row("importe_total")
                                End If
                            Else
                                If row3.Item("codigo_moneda") = "02" Then
                                    ' The dollar amount is converted to soles, adjusted, and
                                    ' converted back at the same rate. Example: 50 at 3.50 = 175,
                                    ' with -40 added gives 135, and 135 / 3.50 ≈ 38.57 dollars.
                                    row3.Item("importe_total") = ((row3.Item("importe_total") * row3.Item("tipo_cambio")) + Row("importe_total")) / row3.Item("tipo_cambio")
                                End If
                            End If
                        Else
                            If diferencia > importe_soles Then
                                If row3.Item("codigo_moneda") = "01" Then
                                    row3.Item("importe_total") = row3.Item("importe_total") + Row("importe_total")
                                End If

                            Else

                                If row3.Item("codigo_moneda") = "01" Then
                                    row3.Item("importe_total") = row3.Item("importe_total") + Row("importe_total")
                                End If

                            End If
                        End If
                    Else
                        If row3.Item("codigo_moneda") = "01" Then
                            row3.Item("importe_total") = row3.Item("importe_total") + Row("importe_total")
                        End If
                    End If
                Next

            Next
            ' Committing the edits first means the Delete below followed by AcceptChanges removes
            ' the '000' rows physically. Without it they would remain in the Deleted state, and
            ' every returned row is left Unchanged.
            Dt.AcceptChanges()
            Dim filasVuelto As DataRow() = Dt.Select("codigo_forma_pagoventa='000'")
            For Each Row As DataRow In filasVuelto
                Row.Delete()
            Next

            Dt.AcceptChanges()
            Return Dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Looks up the movement code(s) for a document by type, number and manual flag. The result can
    ''' hold zero or several rows, and Nothing arguments are sent as ''.
    ''' </summary>
    Public Shared Function Listar_CodMovCaja(ByVal Documento As String, ByVal Codigo_Documento As String, ByVal Flag_DocManual As String) As DataTable
        Dim strSQL As String = "select codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & _
        "' and codigo_documento=@codigo_documento" & _
        " and documento=@documento" & _
        " and flag_docmanual=@flag_docmanual "

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(cmd, "@documento", DbType.String, If(Documento, ""))
        db.AddInParameter(cmd, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts headers for a bank, account and document type whose first three documento characters
    ''' equal Serie. COUNT always yields a number, so the cast never receives a null.
    ''' </summary>
    Public Shared Function ContarRegistro_Serie(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Codigo_Documento As String, ByVal Serie As String) As Integer
        Dim strSQL As String = "select count(documento) from cabecera_documento_caja where codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & _
        "' and codigo_banco=@codigo_banco" & _
        " and cuenta_banco=@cuenta_banco" & _
        " and codigo_documento=@codigo_documento" & _
        " and substring(documento,1,3)=@serie"

        Dim cmd As Common.DbCommand
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(cmd, "@serie", DbType.String, If(Serie, ""))
        Try
            Return CType(db.ExecuteScalar(cmd), Integer)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes one tmp_detalle_documento row per detail line as a single batched command inside a
    ''' transaction. It returns True only when the batch reports exactly one affected row per line.
    ''' Any mismatch or exception rolls back where possible and returns False, so this method never
    ''' throws.
    ''' </summary>
    Public Shared Function NuevoTemporal(ByVal BE As DocumentoVenta_BE, ByVal GlosaReserva As String) As Boolean
        Dim db As New Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        Dim strcmd As String
        Dim i As Integer = 0
        Dim parametros As New Dictionary(Of String, String)

        ' Taken once so every row of the batch shares the same hora_reserva, formatted with the
        ' "Medium Time" named format.
        Dim Hora_reserva As String = Format(Now, "Medium Time")

        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    strcmd = ""
                    For Each row As DocumentoVenta_BE.DetalleBE In BE.Detalles
                        ' i numbers the text parameters of each row (@glosa_descuento1,
                        ' @codigo_producto1, …) so they stay distinct within the batch. After the
                        ' loop it equals the number of rows expected to be inserted.
                        i += 1
                        ' The sesion column is the machine name followed by day, month, year,
                        ' hour, minute and second with no separators, read from Now for each row.
                        strcmd &= "INSERT INTO tmp_detalle_documento (codigo_transaccion,secuencia,usuario,maquina,cantidad,precio_unitario,glosa_descuento,codigo_estado,codigo_producto,codigo_empresa,porc_descuento,importe_subtotal," & _
                                    "importe_impuesto,importe_total,cantidad_regalo,precio_unitario_real, porc_descuento_real, sesion,fecha_reserva,glosa_reserva,hora_reserva,idsucursal,idalmacen, costo_unitario, costo_unitariod, costo_movimiento, costo_movimientod,flag_consignacion) VALUES ('0','" & row.Secuencia & "','" &
                                    Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "','" & row.Cantidad & "','" &
                                    row.Precio_Unitario & "',@glosa_descuento" & i & ",'" & "01" & "',@codigo_producto" & i &
                                    ",'" & "0" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & row.Porcentaje_Descuento &
                                    "','" & row.Importe_SubTotal & "','" & row.Importe_Impuesto & "','" & row.Importe_Total & "','" &
                                    row.Cantidad_Regalo & "','" & row.Precio_Unitario_Real & "','" & row.Porc_Descuento_Real & "','" & Definiciones.Maquina() & Now.Day & Now.Month & Now.Year & Now.Hour & Now.Minute & Now.Second & "','" & Definiciones.MiFecha(Now) & "',@glosa_reserva,'" & Hora_reserva & "','" &
                                    Configuration.ConfigurationManager.AppSettings("idsucursal") & "','" & Configuration.ConfigurationManager.AppSettings("idalmacen") & "'," &
                                    row.Costo_Unitario & "," & row.Costo_Unitariod & "," & row.Costo_Movimiento & "," & row.Costo_Movimientod & ",@flag_consignacion" & i & ");"
                        ' Each key carries its row number, so no entry overwrites another, and the
                        ' dictionary ends with three entries per detail line.
                        parametros("@glosa_descuento" & i) = If(row.Glosa_Descuento, "")
                        parametros("@codigo_producto" & i) = If(row.Codigo_Producto, "")
                        parametros("@flag_consignacion" & i) = If(row.flag_consignacion, "")
                    Next
                    cmd = db.GetSqlStringCommand(strcmd)
                    db.AddInParameter(cmd, "@glosa_reserva", DbType.String, If(GlosaReserva, ""))
                    For Each parametro As KeyValuePair(Of String, String) In parametros
                        db.AddInParameter(cmd, parametro.Key, DbType.String, parametro.Value)
                    Next
                    ' For a batch of INSERTs, ExecuteNonQuery reports the summed affected-row
                    ' count, which is compared with the number of detail lines before committing.
                    If db.ExecuteNonQuery(cmd, tr) = i Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Any failure while building or executing the batch undoes the partial inserts
                    ' before reporting False.
                    tr.Rollback()
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ' Reached when the connection cannot be created or opened, or when the rollback itself
            ' fails.
            Return False
        End Try

    End Function

End Class
