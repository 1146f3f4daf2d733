Imports System.Windows.Forms
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Configuration
Imports Newtonsoft.Json

Partial Public Class DocumentoVentaDAO
    ''' <summary>
    ''' Records one sale inside a single database transaction and returns the new idtransaccion of
    ''' its cabecera_documento row. Steps run in this order: pick the series and number, insert the
    ''' header, read its identity, insert the survey answer, insert the detail lines and the
    ''' discounts, post the kardex and gift-card details for quick sales, create vouchers, points
    ''' and cross promotions, insert the payment movements and amortizations, then write the bank
    ''' movement, the numbering update and the electronic invoice. Every step joins the same
    ''' transaction. Any failed count check falls through to a rollback.
    ''' </summary>
    Public Shared Function NuevoComercial(ByVal BE As DocumentoVenta_BE, ByVal BE_Kardex As Kardex_BE, ByVal BE_Mov_CuentaBanco As Movimiento_Cuenta_Banco_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal BE_GiftPos As Gift_Pos_BE, ByVal BE_GiftCard As Gift_Card_Sede_Central_BE, ByVal Amortizacion_Sep As Boolean, ByVal BEVale As ValesConsumo_BE, ByVal BEChic As Puntos_Chic_BE, ByVal IdEncuesta As Integer, ByVal IdPregunta As Integer, ByVal IdPersona As Integer, ByVal Respuesta As String, ByVal IdtransaccionT As Integer, ByVal idticket As Integer, ByVal nro_trx As Integer, ByVal nro_caja As Integer) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd, cmd1, cmd2, cmd4, cmd5, cmd6, cmd7 As DbCommand
        Dim trans As DbTransaction

        ' secuencia numbers the detail rows and secuencia_mov numbers the payment movements. Both
        ' are later compared with rows-affected counts. secuencia_nc counts amortization inserts.
        ' secuencia_detalle is never incremented here, so the amortization rows always get NULL in
        ' codigo_movimiento_caja_ref.
        Dim secuencia As Integer = 0, secuencia_detalle As Integer = 0, secuencia_nc As Integer = 0, secuencia_mov As Integer = 0
        Dim Sql, Sqlm, Sqli, Sqlupdate, Sql_Encuesta, SqlM_Amortizacion As String
        Dim numero_serie As Integer
        Dim numero_documento As Integer
        Dim nro_fila As Integer
        Dim conx As DbConnection
        Dim MyArray() As String
        Dim dr As DbDataReader
        Dim DA_Consumo As ValesConsumo_DAO
        Dim BE_Detalle As DocumentoVenta_BE.ValesConsumidosBE
        Dim cont_Vale As Integer
        Dim BE_Kardex_Detalle As Kardex_BE.DetalleBE
        Dim BE_Kardex_Det_Consumo As List(Of Kardex_BE.DetalleBE)
        Dim Sqlc As String
        Dim IdOperacion As Integer
        Dim Idtransaccion_Venta As Integer
        Dim BECabeceraDescuento As DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento
        Dim sqlDescuentos As String
        Dim dtValor As DataTable
        Dim Sql_Costo As String
        Dim BE_GiftDetalle As Gift_Card_Sede_Central_BE.DetalleBE
        Dim NumeroNota As String
        Dim DB_Puntos As Puntos_DAO
        Dim DA_PromocionCruzadas As PromocionesCruzadas_DAO
        Dim dt_importe_Acuenta As DataTable
        Dim Importe_acuenta_Separar As Decimal
        Dim Estado_importeacuenta As String
        Dim numerofilas_cuentabanco As Integer
        Dim da_ticket As TicketRecaudacion_DAO
        ' Named parameters are collected while the multi-row SQL text is built. Each value pairs
        ' with the placeholder written for its row, for example @cp2 and @gd2 for the second
        ' detail line. They are attached to the command only when it is created.
        Dim parametros_detalle As New List(Of KeyValuePair(Of String, Object))
        Dim parametros_movimiento As New List(Of KeyValuePair(Of String, Object))
        Dim parametros_descuento As New List(Of KeyValuePair(Of String, Object))
        Dim secuencia_descuento As Integer = 0

        ' This outer handler rethrows with only the message of the inner exception. That message
        ' already carries the transaction id and the stack trace.
        Try
            conx = db.CreateConnection
            Using conx
                conx.Open()
                ' Every command below passes this transaction. It is committed only at the two
                ' success exits near the end. All other paths roll it back.
                trans = conx.BeginTransaction
                Try


                    ' The header's idauditoria column is written from this value, so it is always
                    ' 0 for a new sale.
                    BE.IdAuditoria = 0

                    '*******************************************************
                    '****************OBTENER NUMERO DE DOCUEMNTO************
                    '*******************************************************
                    If ConfigurationManager.AppSettings("flag_numerador_caja") = "S" And BE.Flag_pos_manual = "N" Then

                        ' With electronic invoicing, the query unions two results: the highest
                        ' existing number + 1 per series in cabecera_documento, and numero_actual
                        ' + 1 from DOCUMENTOS_SERIES. Only the first row returned is used. For
                        ' example, if series 5 already holds number 120, the first branch yields
                        ' 121.
                        If ConfigurationManager.AppSettings("IsFacElectronica") = "1" Then




                            Sql = "SELECT (MAX(IsNull(NUMERO_DOCUMENTO,0)) + 1) AS numero_actual,NUMERO_SERIE AS serie FROM CABECERA_DOCUMENTO With(NoLock) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND  codigo_banco='" & BE.Codigo_Banco & "' AND cuenta_banco='" & BE.Cuenta_Banco & "' AND CODIGO_DOCUMENTO='" & BE.Codigo_Documento & "' GROUP BY NUMERO_SERIE UNION ALL SELECT numero_actual + 1 as numero_actual, NUMERO_SERIE AS serie FROM DOCUMENTOS_SERIES with(nolock) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND  codigo_banco='" & BE.Codigo_Banco & "' AND cuenta_banco='" & BE.Cuenta_Banco & "'   AND CODIGO_DOCUMENTO='" & BE.Codigo_Documento & "' "

                        Else
                            ' Without electronic invoicing, the stored numero_actual is used as
                            ' the number of this document. The UPDATE below then advances the
                            ' counter. For example, a stored 45 gives document 45 and leaves 46 in
                            ' m_cuentabanco.
                            Sql = "SELECT serie_documento AS serie,numero_actual FROM m_cuentabanco with(nolock) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND flag_pos='S' AND codigo_banco='" & BE.Codigo_Banco & "' AND cuenta_banco='" & BE.Cuenta_Banco & "' "
                        End If



                        Dim CTB_Numero As DbCommand
                        CTB_Numero = db.GetSqlStringCommand(Sql)

                        CTB_Numero.CommandTimeout = 100000000

                        Dim dt_consulta As DataTable = db.ExecuteDataSet(CTB_Numero, trans).Tables(0)

                        ' If no numbering row is found, the method returns 0 before any row is
                        ' written.
                        If dt_consulta.Rows.Count > 0 Then
                            ' The values are converted through their string form. A NULL or
                            ' non-numeric column makes Convert.ToInt32 or CInt raise, which sends
                            ' control to the rollback in the catch.
                            BE.Numero_Documento = Convert.ToInt32(dt_consulta.Rows(0).Item("numero_actual").ToString())
                            BE.Numero_Serie = CInt(dt_consulta.Rows(0).Item("serie").ToString())
                            numero_serie = BE.Numero_Serie
                            numero_documento = BE.Numero_Documento

                        Else
                            Return 0
                        End If

                        CTB_Numero.Dispose()

                        Sql = ""

                        Sqlupdate = ""
                        ' This repeats the enclosing condition, so it always holds here. Only the
                        ' non-electronic branch builds a counter update.
                        If ConfigurationManager.AppSettings("flag_numerador_caja") = "S" And BE.Flag_pos_manual = "N" Then
                            If ConfigurationManager.AppSettings("IsFacElectronica") = "1" Then

                            Else
                                Sqlupdate = "UPDATE m_cuentabanco set "
                                Sqlupdate &= " numero_actual = numero_actual + 1 "
                                Sqlupdate &= " WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND  codigo_banco='" & BE.Codigo_Banco & "' AND cuenta_banco='" & BE.Cuenta_Banco & "' "
                            End If
                        End If

                        If Sqlupdate <> "" Then
                            Dim ACTUALIZA_CTB_Numero As DbCommand
                            ACTUALIZA_CTB_Numero = db.GetSqlStringCommand(Sqlupdate)
                            ACTUALIZA_CTB_Numero.CommandTimeout = 100000000
                            ' The counter increment runs inside the transaction, so a later
                            ' rollback also undoes it.
                            Dim existe_actualizacion As Integer = db.ExecuteNonQuery(ACTUALIZA_CTB_Numero, trans)
                        End If

                    Else
                        ' Series-table path. Lista_CB is called without the transaction and
                        ' returns the series of this branch office, as set by the idsucursal
                        ' setting. It also overwrites the bank code and account on BE.
                        Dim dt_facturacion_numero_actual As New DataTable
                        dt_facturacion_numero_actual = Nothing

                        dt_facturacion_numero_actual = Documento_Serie_DAO.Lista_CB(BE.Codigo_Documento, "a.idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "'", 0)
                        If dt_facturacion_numero_actual.Rows.Count > 0 Then
                            numero_serie = dt_facturacion_numero_actual.Rows(0).Item("numero_serie")
                            BE.Cuenta_Banco = dt_facturacion_numero_actual.Rows(0).Item("cuenta_banco")
                            BE.Codigo_Banco = dt_facturacion_numero_actual.Rows(0).Item("codigo_banco")
                            ' The next number is the series' numero_actual + 1. A preset
                            ' BE.Documento in "serie-numero" form overrides this, so "3-1500" sets
                            ' BE.Numero_Serie to 3 and the number to 1500. The local numero_serie
                            ' is not taken from that text, so the header insert still uses the
                            ' table's series. With no series row, both locals stay 0.
                            numero_documento = dt_facturacion_numero_actual.Rows(0).Item("numero_actual") + 1
                            If BE.Documento <> "" Then
                                MyArray = BE.Documento.Split("-"c)
                                BE.Numero_Serie = CInt(MyArray(0))
                                BE.Numero_Documento = CInt(MyArray(1))
                                numero_documento = MyArray(1)
                            Else
                                BE.Numero_Documento = numero_documento
                                BE.Numero_Serie = numero_serie
                            End If

                        End If

                    End If




                    '*******************************************************
                    '*****************************INSERTAR CABECERA*********
                    '*******************************************************
                    If ConfigurationManager.AppSettings("flag_tiene_ticket") = "S" Then

                    End If
                    ' The header is built as literal text. Only Nombre, Identidad, Motivo_Sunat
                    ' and Referencia travel as parameters. Decimals use their default string
                    ' formatting, unlike the discount insert further down. Empty fields become
                    ' NULL or defaults: estado "03" when unset, points of 0 become NULL, and
                    ' fecha_cancelacion is NULL for credit notes. idtransaccion_referencia and
                    ' idtransaccion_origen both take Idtransaccion_Referencia, and idtipoventa is
                    ' fixed at 1.
                    Sql = "INSERT INTO cabecera_documento (idempresa,fecha_documento,codigo_documento,numero_documento,numero_serie,tipo_auxiliar,idpersona,nombre,identidad,codigo_moneda,porc_impuesto,importe_subtotal,importe_igv,importe_descuento,importe_total,codigo_estado,codigo_banco,cuenta_banco,tipo_cambio,porc_descuento,flag_pos_manual,importe_inafecto,idvendedor,idtransaccion_referencia,idtransaccion_origen,idauditoria,flag_notacredito,idsucursal,flag_pos,codigo_documento_pos,puntos_aplicados ,puntos_ganados ,flag_precio_imponible,tipo_notacredito,fecha_creacion,usuario_creacion,maquina_creacion ,importe_acuenta ,fecha_cancelacion ,idtipoventa ,idcanal ,idmotivo_manual ,motivo_sunat ,IDPROMOCION ,IMPORTE_ICBPER ,Referencia ) VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "','" & BE.Codigo_Documento & "','" & numero_documento & "','" & numero_serie & "','01'" & ",'" & BE.Idpersona & "',@Nombre,@Identidad,'" & BE.Codigo_Moneda & "','" & BE.Porc_impuesto & "'," & "'" & BE.Importe_SubTotal & "'" & ",'" & BE.Importe_Impuesto & "'" & ",'" & BE.Importe_Descuento & "'" & ",'" & BE.Importe_Total & "'" & ",'" & IIf(BE.Codigo_Estado = Nothing, "03", BE.Codigo_Estado) & "'" & ",'" & BE.Codigo_Banco & "'" & ",'" & BE.Cuenta_Banco & "'" & ",'" & BE.Tipo_Cambio_Venta & "'" & ",'" & BE.Porcentaje_Descuento & "'" & ",'" & BE.Flag_pos_manual & "'" & ",'" & BE.Total_InAfecto & "'" & "," & IIf(BE.Idvendedor = Nothing, "NULL", "'" & BE.Idvendedor & "'") & "" & "," & IIf(BE.Idtransaccion_Referencia = Nothing, "NULL", "'" & BE.Idtransaccion_Referencia & "'") & "" & "," & IIf(BE.Idtransaccion_Referencia = Nothing, "NULL", "'" & BE.Idtransaccion_Referencia & "'") & "" & ",'" & BE.IdAuditoria & "'" & ",'" & BE.Flag_notacredito & "'" & ",'" & ConfigurationManager.AppSettings("idsucursal") & "'" & ",'" & BE.Flag_pos & "'" & ",'" & BE.Codigo_documento_pos & "'" & "," & IIf(BE.PuntosAplicados = 0, "NULL", "'" & BE.PuntosAplicados & "'") & "" & "," & IIf(BE.Puntos_ganados = 0, "NULL", "'" & BE.Puntos_ganados & "'") & "" & "," & IIf(BE.flag_precio_imponible = Nothing, "'N'", "'" & BE.flag_precio_imponible & "'") & "" & "," & IIf(BE.tipo_notacredito = Nothing, "NULL", "'" & BE.tipo_notacredito & "'") & "" & ", getdate()" & ",'" & ConfigurationManager.AppSettings("usuario_id") & "'" & ",'" & Definiciones.Maquina & "'" & ", " & BE.Importe_ACuenta & "," & IIf(BE.Flag_notacredito = "S", "NULL", "'" & Definiciones.MiFecha(BE.Fecha_Cancelacion) & "'") & "" & ", 1" & ",'" & BE.idcanal & "'" & "," & IIf(BE.IdMotivo_Manual = Nothing, "NULL", BE.IdMotivo_Manual) & "" & "," & IIf(BE.Motivo_Sunat = "", "NULL", "@Motivo_Sunat") & "" & "," & IIf(BE.IDPROMOCION = 0, "NULL", BE.IDPROMOCION) & "" & "," & IIf(BE.IMPORTE_ICBPER = 0, "NULL", BE.IMPORTE_ICBPER) & "" & "," & IIf(BE.Referencia = "", "NULL", "@Referencia") & "" & ")"

                    Sqlm = ""
                    Sqli = ""
                    Sqlupdate = ""
                    SqlM_Amortizacion = ""

                    cmd = db.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000
                    ' All four parameters are always added, even when the SQL text wrote NULL
                    ' instead of @Motivo_Sunat or @Referencia.
                    db.AddInParameter(cmd, "@Nombre", DbType.String, If(BE.Nombre, ""))
                    db.AddInParameter(cmd, "@Identidad", DbType.String, If(BE.Identidad, ""))
                    db.AddInParameter(cmd, "@Motivo_Sunat", DbType.String, If(BE.Motivo_Sunat, ""))
                    db.AddInParameter(cmd, "@Referencia", DbType.String, If(BE.Referencia, ""))


                    ' The rest of the work runs only if the header insert reports at least one
                    ' row. Otherwise control reaches the rollback at the end.
                    If db.ExecuteNonQuery(cmd, trans) >= 1 Then

                        cmd.Dispose()
                        Sql = ""

                        ' The value read here becomes Idtransaccion_Venta. It is the key of every
                        ' row written below and the method's return value.
                        Sql = "SELECT SCOPE_IDENTITY()"
                        cmd = db.GetSqlStringCommand(Sql)
                        cmd.CommandTimeout = 100000000


                        Idtransaccion_Venta = db.ExecuteScalar(cmd, trans)

                        Sql_Encuesta = ""
                        ' A survey answer is stored only when both IdEncuesta and IdPregunta are
                        ' non-zero. The free-text answer is passed as a parameter.
                        If Not IdEncuesta = 0 And Not IdPregunta = 0 Then
                            Sql_Encuesta = " INSERT INTO ENCUESTA_RESPUESTA ([IDENCUESTA] ,[IDPREGUNTA] ,[IDPERSONA] ,[RESPUESTA],[Fecha],[idtransaccion]) VALUES (" & IdEncuesta & "," & IdPregunta & "," & IdPersona & ",@Respuesta,getdate()," & Idtransaccion_Venta & ") "
                            cmd = db.GetSqlStringCommand(Sql_Encuesta)
                            cmd.CommandTimeout = 100000000
                            db.AddInParameter(cmd, "@Respuesta", DbType.String, If(Respuesta, ""))
                            db.ExecuteNonQuery(cmd, trans)
                            Sql = ""
                        End If
                        Sqlm = ""
                        '*****************************INSERTAR DETALLE DOCUMENTO*********
                        Sqlm += "INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,porc_descuento,importe_subtotal,importe_impuesto,importe_total,cantidad_regalo,precio_unitario_real,porc_descuento_real,glosa_descuento,flag_inafecto,flag_dscto_preferencial,idliquidacion,porc_descuento1,porc_descuento2,IDMOTOR1,IDMOTOR2,IMPORTE_ICBPER) VALUES "

                        For Each reg As DocumentoVenta_BE.DetalleBE In BE.Detalles
                            secuencia = secuencia + 1
                            ' Product code and discount text are parameters named after the line
                            ' number, @cpN and @gdN. The other values are literals. Unset flags
                            ' default to 'N', while an unset idliquidacion and a zero
                            ' IMPORTE_ICBPER become NULL.
                            Sqlm += "('" & Idtransaccion_Venta & "','" & secuencia & "'," & "@cp" & secuencia & ",'" & reg.Cantidad & "'," & "'" & reg.Precio_Unitario & "','" & reg.Porcentaje_Descuento & "','" & reg.Importe_SubTotal & "','" & reg.Importe_Impuesto & "','" & reg.Importe_Total & "','" & reg.Cantidad_Regalo & "','" & reg.Precio_Unitario_Real & "','" & reg.Porc_Descuento_Real & "',@gd" & secuencia & ",'" & IIf(reg.flag_inafecto = Nothing, "N", reg.flag_inafecto) & "','" & IIf(reg.flag_dscto_preferencial = Nothing, "N", reg.flag_dscto_preferencial) & "'," & IIf(reg.idliquidacion = Nothing, "NULL", "'" & reg.idliquidacion & "'") & " " & ",'" & reg.Porcentaje_Descuento1 & "','" & reg.Porcentaje_Descuento2 & "','" & reg.IdMotor & "','" & reg.IdMotor2 & "'," & IIf(reg.IMPORTE_ICBPER = 0, "NULL", reg.IMPORTE_ICBPER) & "" & "),"
                            parametros_detalle.Add(New KeyValuePair(Of String, Object)("@cp" & secuencia, reg.Codigo_Producto))
                            parametros_detalle.Add(New KeyValuePair(Of String, Object)("@gd" & secuencia, reg.Glosa_Descuento))
                        Next

                        Sqlm = Sqlm.Substring(0, Sqlm.Length - 1)

                        ' Payment movements are handled only when the list exists. An existing but
                        ' empty list leaves Sqli cleared by the check below.
                        If Not IsNothing(BE.Movimientos) Then

                            '*****************************INSERTAR MOVIMIENTO DOCUMENTO*********
                            Sqli += "INSERT INTO movimiento_documento (idtransaccion,movimiento,fecha,tipo_cambio,codigo_movimiento_caja_ref,codigo_transaccion_ref,flag_nc_otro_pos,gift_card,gift_saldo,gift_fecha,nc_saldo,nc_documento,nc_fecha,nc_origen,tarjeta_cuotas,codigo_forma_pagoventa,codigo_moneda,importe,importe_mn,importe_me,codigo_Ap,cuenta_banco,codigo_banco,idvale) VALUES "

                            For Each regM As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                secuencia_mov = secuencia_mov + 1
                                ' The optional columns become NULL when their value is Nothing.
                                ' Gift card, note document, note origin and AP code use the
                                ' placeholders @gcN, @ndN, @noN and @apN only when present.
                                ' Account and bank always use @cbN and @bcN.
                                Sqli += "('" & Idtransaccion_Venta & "','" & secuencia_mov & "'," & "'" & Definiciones.MiFecha(regM.Fecha.Date) & "','" & regM.Tipo_Cambio & "'," & "" & IIf(regM.Codigo_Movimiento_Caja_Ref = Nothing, "NULL", "'" & regM.Codigo_Movimiento_Caja_Ref & "'") & "" & "," & IIf(regM.Codigo_Transaccion_Ref = Nothing, "NULL", "'" & regM.Codigo_Transaccion_Ref & "'") & "" & ",'" & regM.Flag_NC_Otro_Pos & "'," & "" & IIf(regM.Gift_Card = Nothing, "NULL", "@gc" & secuencia_mov) & "" & "," & IIf(regM.Gift_Saldo = Nothing, "NULL", "'" & regM.Gift_Saldo & "'") & "" & "," & IIf(regM.Gift_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(regM.Gift_Fecha) & "'") & "" & "," & IIf(regM.NC_Saldo = Nothing, "NULL", "'" & regM.NC_Saldo & "'") & "" & "," & IIf(regM.NC_Documento = Nothing, "NULL", "@nd" & secuencia_mov) & "" & "," & IIf(regM.NC_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(regM.NC_Fecha) & "'") & "" & "," & IIf(regM.NC_Origen = Nothing, "NULL", "@no" & secuencia_mov) & "" & "," & IIf(regM.Tarjeta_Cuotas = Nothing, "NULL", "'" & regM.Tarjeta_Cuotas & "'") & "" & ",'" & regM.Codigo_Forma_PagoVenta & "','" & regM.Codigo_Moneda & "','" & regM.Importe_Total & "','" & regM.importe_mn & "','" & regM.importe_me & "'," & IIf(regM.Codigo_AP = Nothing, "NULL", "@ap" & secuencia_mov) & "" & ",@cb" & secuencia_mov & ",@bc" & secuencia_mov & "," & IIf(regM.idvale = Nothing, "NULL", "'" & regM.idvale & "'") & "" & "),"
                                ' All six parameters are added for every movement, whether or not
                                ' the row text references them.
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@gc" & secuencia_mov, regM.Gift_Card))
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@nd" & secuencia_mov, regM.NC_Documento))
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@no" & secuencia_mov, regM.NC_Origen))
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@ap" & secuencia_mov, regM.Codigo_AP))
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@cb" & secuencia_mov, regM.Cuenta_banco))
                                parametros_movimiento.Add(New KeyValuePair(Of String, Object)("@bc" & secuencia_mov, regM.Codigo_banco))

                            Next

                            Sqli = Sqli.Substring(0, Sqli.Length - 1)

                            ' For an empty list, Substring has only removed the trailing space
                            ' after VALUES. Clearing the text keeps the incomplete insert from
                            ' running.
                            If BE.Movimientos.Count = 0 Then
                                Sqli = ""
                            End If

                            '*****Obetener Numero de Id**********************
                            For Each regM As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                Sqlc = ""
                                If regM.Codigo_Movimiento_Caja_Ref > 0 Then
                                    secuencia_nc = secuencia_nc + 1

                                    Sqlc = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & regM.Codigo_Movimiento_Caja_Ref & "' order by movimiento desc "
                                    cmd5 = db.GetSqlStringCommand(Sqlc)
                                    cmd5.CommandTimeout = 100000000
                                    dr = db.ExecuteReader(cmd5, trans)
                                    Using dr
                                        If dr.HasRows Then
                                            While dr.Read
                                                ' TOP 1 ordered descending yields the highest
                                                ' movement number. For example, if the referenced
                                                ' document's last movement is 2, the amortization
                                                ' row becomes movement 3. With no rows it starts at
                                                ' 1.
                                                nro_fila = dr.Item("movimiento") + 1
                                            End While
                                        Else : nro_fila = 1
                                        End If
                                        dr.Close()
                                    End Using
                                    cmd5.Dispose()

                                    SqlM_Amortizacion += "INSERT INTO movimiento_documento (" & _
                                               "idtransaccion,movimiento," & _
                                               "fecha,tipo_cambio," & _
                                               "codigo_movimiento_caja_ref," & _
                                               "flag_nc_otro_pos,codigo_forma_pagoventa," & _
                                               "codigo_moneda,importe,importe_mn,importe_me" & _
                                               ") " & _
                                               "VALUES (" & _
                                               "'" & regM.Codigo_Movimiento_Caja_Ref & "','" & nro_fila & "'," & _
                                               "" & "'" & Definiciones.MiFecha(regM.Fecha.Date) & "','" & regM.Tipo_Cambio & "'," & "" & IIf(secuencia_detalle = 0, "NULL", "'" & secuencia_detalle & "'") & "" & "," & "" & "'" & regM.Flag_NC_Otro_Pos & "','006'," & "" & "'" & regM.Codigo_Moneda & "','" & regM.Importe_Total & "','" & regM.importe_mn & "','" & regM.importe_me & "'" & "); "
                                End If
                            Next

                            ' Sql_Encuesta is reused as a buffer. Every movement paid with a
                            ' voucher (idvale > 0) marks that voucher applied to this sale. The
                            ' updates are appended to the movement batch, so their affected rows
                            ' add to the count checked later.
                            Sql_Encuesta = ""
                            For Each reg As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                If reg.idvale > 0 Then
                                    Sql_Encuesta += "update vales_consumo set flag_aplicado='S', idtransaccion_aplicacion='" & Idtransaccion_Venta & "'  where idvale='" & reg.idvale & "';"
                                End If
                            Next

                            Sqli += Sql_Encuesta
                        End If

                        '****************PROCESO DE INGRESO DE DETALLE********************
                        cmd1 = db.GetSqlStringCommand(Sqlm)
                        cmd1.CommandTimeout = 100000000
                        For Each parametro As KeyValuePair(Of String, Object) In parametros_detalle
                            db.AddInParameter(cmd1, parametro.Key, DbType.String, parametro.Value)
                        Next
                        ' The detail insert must report at least one row per line, that is
                        ' secuencia rows. Otherwise nothing else is written and the transaction is
                        ' rolled back.
                        If db.ExecuteNonQuery(cmd1, trans) >= secuencia Then
                            '****************PROCESO DE ACTUALIZAR VALES A DESCONTAR**********
                            Sqlm = ""
                            BE_Detalle = New DocumentoVenta_BE.ValesConsumidosBE
                            ' Each consumed voucher is marked applied, with the applied amount and
                            ' this sale's id. All updates run as one batch.
                            If Not IsNothing(BE.valesconsumidos) Then
                                For Each BE_Detalle In BE.valesconsumidos
                                    Sqlm += "update vales_consumo set flag_aplicado = 'S', importe_aplicado=" & BE_Detalle.valesaplicados & ", idtransaccion_aplicacion='" & Idtransaccion_Venta & "' where idvale = '" & BE_Detalle.idvale & "';"
                                Next
                                If Not Sqlm = "" Then
                                    cmd1.Dispose()
                                    cmd1 = db.GetSqlStringCommand(Sqlm)
                                    cmd1.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd1, trans)
                                End If
                            End If

                            If IsNothing(BE.Descuentos) Then
                                'no tiene
                            Else
                                ' Each discount becomes its own INSERT statement, with the product
                                ' code passed as @dcpN. Amounts and percentages are formatted with
                                ' InvariantCulture so the decimal separator is always a dot.
                                ' PROCENTAJE2 is concatenated with default formatting.
                                If BE.Descuentos.Count > 0 Then
                                    cmd1.Dispose()

                                    BECabeceraDescuento = New DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento
                                    sqlDescuentos = ""

                                    For Each BECabeceraDescuento In BE.Descuentos
                                        secuencia_descuento = secuencia_descuento + 1
                                        sqlDescuentos = sqlDescuentos & "insert into cabecera_documento_detalle_descuento (idtransaccion,idcampania,importe_descuento, codigo_producto, idmotor, cantidad, idmotor2,PROCENTAJE1,PROCENTAJE2,IMPORTE_DESCUENTO1,IMPORTE_DESCUENTO2) values(" & Idtransaccion_Venta & "," & BECabeceraDescuento.idcampania & "," & Convert.ToString(BECabeceraDescuento.importe_descuento, System.Globalization.CultureInfo.InvariantCulture) & ", @dcp" & secuencia_descuento & ", " & BECabeceraDescuento.idmotor & ", " & Convert.ToString(BECabeceraDescuento.cantidad, System.Globalization.CultureInfo.InvariantCulture) & ", " & BECabeceraDescuento.idmotor2 & ", " & Convert.ToString(BECabeceraDescuento.PROCENTAJE1, System.Globalization.CultureInfo.InvariantCulture) & ", " & BECabeceraDescuento.PROCENTAJE2 & ", " & Convert.ToString(BECabeceraDescuento.importe_descuento1, System.Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(BECabeceraDescuento.importe_descuento2, System.Globalization.CultureInfo.InvariantCulture) & " );"
                                        parametros_descuento.Add(New KeyValuePair(Of String, Object)("@dcp" & secuencia_descuento, BECabeceraDescuento.codigo_producto))
                                    Next

                                    cmd1 = db.GetSqlStringCommand(sqlDescuentos)
                                    cmd1.CommandTimeout = 100000000
                                    For Each parametro As KeyValuePair(Of String, Object) In parametros_descuento
                                        db.AddInParameter(cmd1, parametro.Key, DbType.String, parametro.Value)
                                    Next
                                    db.ExecuteNonQuery(cmd1, trans)
                                End If

                            End If

                            '****************PROCESO DE ACTUALIZAR MOVIMIENTO CAJA Y GIFT POS**************
                            BE_Kardex_Det_Consumo = New List(Of Kardex_BE.DetalleBE)

                            Dim IdPersona_kardex As Integer = BE.Idpersona
                            Dim IdAlmacen_Persona_Kardex As Integer = 0
                            Dim Codigo_moneda_kardex As String = BE.Codigo_Moneda
                            Dim comentario As String = " | " & BE.Abreviado_documento & " " & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("000000")
                            Dim BE_Kardex_Nuevo As Kardex_BE

                            BE_Kardex_Nuevo = BE_Kardex
                            ' The kardex gloss gets the document reference with zero padding. For
                            ' example, abbreviation "FAC", series 3 and number 1500 give " | FAC
                            ' 003-001500 | " followed by flagNoKardexDesc.
                            BE_Kardex_Nuevo.Glosa = BE_Kardex.Glosa & " | " & BE.Abreviado_documento & " " & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("000000") & " | " & BE_Kardex.flagNoKardexDesc
                            comentario = " | " & BE.Abreviado_documento & " " & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("000000") & " | " & BE_Kardex.flagNoKardexDesc
                            ' Stock movements are posted only for quick sales (flag_ventaRapida
                            ' "S"). Other sales skip the kardex and gift-card details and leave
                            ' IdOperacion at 0.
                            If BE.flag_ventaRapida = "S" Then
                                BE_Kardex_Nuevo.Idtransaccion = Idtransaccion_Venta
                                BE_Kardex_Nuevo.Tipo_Persona = 1
                                BE_Kardex_Nuevo.Idalmacen_destino = 0
                                BE_Kardex_Nuevo.IdPersona = BE.Idpersona
                                ' Sale document codes are mapped to the kardex document and
                                ' movement type. 001, 002, 067 and 068 map to 008 with movement 3,
                                ' and 003 and 069 map to 007 with movement 18. Any other code
                                ' keeps the values already in BE_Kardex.
                                If BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "067" Or BE.Codigo_Documento = "068" Then
                                    BE_Kardex_Nuevo.Codigo_Documento = "008"
                                    BE_Kardex_Nuevo.IdMovimiento = 3
                                End If
                                If BE.Codigo_Documento = "003" Or BE.Codigo_Documento = "069" Then
                                    BE_Kardex_Nuevo.Codigo_Documento = "007"
                                    BE_Kardex_Nuevo.IdMovimiento = 18
                                End If

                                ' For each kardex line, OBTIENECOSTOFECHA gives the product's cost
                                ' in the line's warehouse at the current date, times the quantity.
                                ' That total is then divided by the sale exchange rate. For
                                ' example, cost 10, quantity 3 and rate 3.5 give 30 in local
                                ' currency and about 8.57 in foreign currency.
                                For Each BE_Kardex_Detalle In BE_Kardex_Nuevo.Detalles
                                    BE_Kardex_Detalle.Valor_manual = "N"
                                    Sql_Costo = " Select IsNull" & _
                                    "(dbo.OBTIENECOSTOFECHA(1," & BE_Kardex_Nuevo.IdAlmacen & ",GETDATE(),@Codigo_Producto,'01'),0) * " & BE_Kardex_Detalle.Cantidad & " As Costo_unitarioMN," & _
                                    " (IsNull(dbo.OBTIENECOSTOFECHA(1," & BE_Kardex_Nuevo.IdAlmacen & ",GETDATE(),@Codigo_Producto,'01'),0) * " & BE_Kardex_Detalle.Cantidad & ") / " & _
                                    "dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) As Costo_unitarioME  "

                                    cmd2 = db.GetSqlStringCommand(Sql_Costo)
                                    cmd2.CommandTimeout = 100000000
                                    db.AddInParameter(cmd2, "@Codigo_Producto", DbType.String, BE_Kardex_Detalle.Codigo_Producto)
                                    dtValor = New DataTable
                                    dtValor = db.ExecuteDataSet(cmd2, trans).Tables(0)
                                    If dtValor.Rows.Count > 0 And Not dtValor Is Nothing Then
                                        BE_Kardex_Detalle.Costo_Movimiento = Convert.ToDecimal(dtValor.Rows(0).Item("Costo_unitarioMN").ToString())
                                        BE_Kardex_Detalle.Costo_MovimientoD = Convert.ToDecimal(dtValor.Rows(0).Item("Costo_unitarioME").ToString())
                                    Else
                                        BE_Kardex_Detalle.Costo_Movimiento = 0
                                        BE_Kardex_Detalle.Costo_MovimientoD = 0
                                    End If

                                Next

                                ' The kardex is written with the sale id and the same transaction,
                                ' so its rows are rolled back together with the sale.
                                IdOperacion = Kardex_DAO.Nuevo_POS(BE_Kardex_Nuevo, Idtransaccion_Venta, trans)

                                '******************INSERTAR DETALLADO*******************************************
                                If Not IsNothing(BE_GiftCard) Then
                                    If BE_GiftCard.Detalles.Count > 0 Then
                                        For Each BE_GiftDetalle In BE_GiftCard.Detalles
                                            BE_GiftDetalle.idtransaccion = Idtransaccion_Venta
                                        Next
                                        If Gift_Card_Sede_Central_DAO.Nuevo_Detalle(BE_GiftCard, True, trans) Then
                                        End If

                                    End If
                                End If

                            Else
                                IdOperacion = 0
                            End If


                            '****************GENERAR VALES DE CONSUMO*************************************
                            NumeroNota = ""
                            ' The generated voucher numbers are shared through the in-memory
                            ' AppSettings entry numero_vales. It is cleared first, so a sale
                            ' without vouchers leaves it empty.
                            ConfigurationManager.AppSettings.Set("numero_vales", "")
                            DA_Consumo = New ValesConsumo_DAO
                            If Not IsNothing(BEVale) Then
                                If Not BEVale.cantidad_vales <= 0 Then

                                    ' ValesConsumo_DAO.nuevo is called once per requested voucher,
                                    ' and each returned number is appended with a trailing comma.
                                    ' For example, two vouchers give "n1,n2,".
                                    For cont_Vale = 1 To BEVale.cantidad_vales
                                        BEVale.idtransaccion = Idtransaccion_Venta
                                        NumeroNota = NumeroNota & ValesConsumo_DAO.nuevo(BEVale, trans) & ","
                                    Next
                                    ConfigurationManager.AppSettings.Set("numero_vales", NumeroNota)
                                End If

                            End If

                            ' Two point movements are written, first with sign 1 and then with
                            ' sign -1. Puntos_consumidos is set between the calls, so only the
                            ' second call sees the consumed points from BEChic.
                            If Not IsNothing(BEChic) Then
                                DB_Puntos = New Puntos_DAO
                                BE.Idtransaccion = Idtransaccion_Venta
                                DB_Puntos.nuevoMovimiento(BE, 1, BEChic.porcentaje, trans)

                                BE.Puntos_consumidos = BEChic.puntos_consumidos

                                DB_Puntos.nuevoMovimiento(BE, -1, BEChic.porcentaje, trans)
                            End If

                            ' A cross-promotion entry, when present, is linked to this sale and
                            ' saved in the same transaction.
                            If Not IsNothing(BE.PromocionCruzadaBE) Then
                                DA_PromocionCruzadas = New PromocionesCruzadas_DAO

                                BE.PromocionCruzadaBE.idTransaccion = Idtransaccion_Venta
                                DA_PromocionCruzadas.nuevoCliente(BE.PromocionCruzadaBE, trans)

                            End If

                            ' A single extra voucher carried on BE itself is created for this
                            ' sale, apart from the BEVale quantity loop.
                            If Not IsNothing(BE.ValesConsumoBE) Then
                                BE.ValesConsumoBE.idtransaccion = Idtransaccion_Venta
                                ValesConsumo_DAO.nuevo(BE.ValesConsumoBE, trans)
                            End If

                            Dim NroMovs_impactados_B As Integer = 0

                            ' The movement inserts and any appended voucher updates run as one
                            ' batch. The returned count covers the rows of both.
                            If Not Sqli = "" Then
                                cmd6 = db.GetSqlStringCommand(Sqli)
                                cmd6.CommandTimeout = 100000000
                                For Each parametro As KeyValuePair(Of String, Object) In parametros_movimiento
                                    db.AddInParameter(cmd6, parametro.Key, DbType.String, parametro.Value)
                                Next
                                NroMovs_impactados_B = db.ExecuteNonQuery(cmd6, trans)
                            End If

                            ' The batch must affect at least one row per movement. With no
                            ' movements both sides are 0 and the check passes.
                            If NroMovs_impactados_B >= secuencia_mov Then
                                Dim NroMovs_impactados_C As Integer = 0
                                ' Amortization rows exist only when some movement referenced
                                ' another transaction. When they do, the referenced document's
                                ' total paid is recalculated below.
                                If Not SqlM_Amortizacion = "" Then


                                    cmd5 = db.GetSqlStringCommand(SqlM_Amortizacion)
                                    cmd5.CommandTimeout = 100000000
                                    NroMovs_impactados_C = db.ExecuteNonQuery(cmd5, trans)

                                    Estado_importeacuenta = ""
                                    For Each reg As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                        ' For each movement with payment form "004", the
                                        ' referenced document's movement amounts are summed. Its
                                        ' state becomes "12" when the sum reaches this sale's
                                        ' Importe_Total, else "03". For example, paid 300 against
                                        ' a total of 250 gives "12". The variable is then replaced
                                        ' by the UPDATE text, so only the last such movement's
                                        ' update is run.
                                        If reg.Codigo_Forma_PagoVenta = "004" Then
                                            Sql = "SELECT ISNULL(sum(IMPORTE),0) AS IMPORTE_ACUENTA FROM MOVIMIENTO_DOCUMENTO WITH(NOLOCK) WHERE IDTRANSACCION = " & reg.Codigo_Movimiento_Caja_Ref

                                            cmd7 = db.GetSqlStringCommand(Sql)
                                            cmd7.CommandTimeout = 100000000
                                            dt_importe_Acuenta = db.ExecuteDataSet(cmd7, trans).Tables(0)
                                            Sql = ""
                                            cmd7.Dispose()
                                            Importe_acuenta_Separar = Convert.ToDecimal(dt_importe_Acuenta.Rows(0).Item("IMPORTE_ACUENTA").ToString())
                                            Estado_importeacuenta = "03"
                                            If Importe_acuenta_Separar >= BE.Importe_Total Then
                                                Estado_importeacuenta = "12"
                                            End If
                                            Estado_importeacuenta = " UPDATE CABECERA_DOCUMENTO SET  IMPORTE_ACUENTA= " & Importe_acuenta_Separar & "," & " CODIGO_ESTADO = '" & Estado_importeacuenta & "'," & " FECHA_CANCELACION=GETDATE() " & " WHERE  idtransaccion='" & reg.Codigo_Movimiento_Caja_Ref & "' "
                                        End If
                                    Next

                                    If Estado_importeacuenta.Length > 0 Then
                                        cmd4 = db.GetSqlStringCommand(Estado_importeacuenta)
                                        cmd4.CommandTimeout = 100000000
                                        Dim NroMovs_impactados_impa As Integer = db.ExecuteNonQuery(cmd4, trans)
                                        cmd4.Dispose()
                                    End If
                                End If

                                ' Each queued amortization insert adds one row, so the count must
                                ' reach secuencia_nc, the number of referencing movements.
                                If NroMovs_impactados_C >= secuencia_nc Then
                                    'SI SON TARJETAS
                                    BE_Mov_CuentaBanco.Idtransaccion = Idtransaccion_Venta
                                    ' A bank or card movement is written only for sales that are
                                    ' not credit notes and only with a positive amount. Its
                                    ' description gets the number with seven-digit padding, for
                                    ' example "003-0001500".
                                    If BE.Flag_notacredito = "N" Then
                                        If BE_Mov_CuentaBanco.Importe > 0 Then
                                            BE_Mov_CuentaBanco.Descripcion = BE_Mov_CuentaBanco.Descripcion & " - " & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("0000000")
                                            numerofilas_cuentabanco = Movimiento_Cuenta_Banco_DAO.Nuevo(BE_Mov_CuentaBanco, trans)
                                        End If
                                    End If

                                    BE.Idtransaccion = Idtransaccion_Venta

                                    ' The commit happens only when every step here succeeds. On
                                    ' the numerator path only the electronic invoice must succeed.
                                    ' On the series path the series counter update must also
                                    ' succeed first. The ticket update runs before the commit and
                                    ' is not given the transaction.
                                    If ConfigurationManager.AppSettings("flag_numerador_caja") = "S" And BE.Flag_pos_manual = "N" Then
                                        If NuevoFacturaElectronica(BE, db, trans) Then
                                            If idticket > 0 Then
                                                da_ticket = New TicketRecaudacion_DAO
                                                da_ticket.actualizar(idticket, nro_trx, nro_caja, Idtransaccion_Venta)
                                            End If
                                            trans.Commit()
                                            Return Idtransaccion_Venta
                                        End If
                                    Else
                                        If Documento_Serie_DAO.Actualiza_Numero_Actual(numero_serie, BE.Codigo_Documento, numero_documento, trans, 0, "", ConfigurationManager.AppSettings("idsucursal")) Then
                                            If NuevoFacturaElectronica(BE, db, trans) Then
                                                If idticket > 0 Then
                                                    da_ticket = New TicketRecaudacion_DAO
                                                    da_ticket.actualizar(idticket, nro_trx, nro_caja, Idtransaccion_Venta)
                                                End If
                                                trans.Commit()
                                                Return Idtransaccion_Venta
                                            End If
                                        End If
                                    End If
                                End If
                            End If


                        End If

                    End If

                    ' Every unmet count or result check ends here, undoing all rows written in the
                    ' transaction, including the number counter.
                    trans.Rollback()
                    Return ""
                Catch ex As Exception
                    BE.IdAuditoria = 0
                    trans.Rollback()
                    Throw New Exception("idtran:" & Idtransaccion_Venta & "-" & ex.StackTrace)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
End Class
