Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class DocumentoVentaDAO
#Region "Ventas"

    ''' <summary>
    ''' Rewrites a sale inside one transaction, in a fixed order. It updates the header, replaces
    ''' its detail rows, deletes and rebuilds its payment movements and their counterpart cash rows,
    ''' and adds kardex and gift card rows. It then adjusts service order headers and replaces the
    ''' bank account movement. It returns True only after a commit. It returns False after a
    ''' rollback when the header matches no row or an affected-row check falls short. Any exception
    ''' rolls everything back and is rethrown with its message only.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As DocumentoVenta_BE, ByVal BE_Mov_CuentaBanco As Movimiento_Cuenta_Banco_BE, ByVal BE_Back As Documento_Caja_Historial_BE, _
                                     ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal BEKardex As Kardex_BE, ByVal BEGiftCard As Gift_Card_Sede_Central_BE) As Boolean
        Dim DatabaseMast As New SqlDatabase(General.Conexion)
        ' n_movs counts every entry of BE.Movimientos. It serves both as the parameter-name suffix
        ' of the movement batch and as the minimum row count required at the check before the cash
        ' rows run.
        Dim n_movs As Integer = 0
        Dim n_movs_cta As Integer = 0
        ' n_movs_caja counts only the movements that carry a Codigo_Movimiento_Caja_Ref above 0,
        ' and n_movs_cta holds the movimiento number computed for each of those counterpart rows.
        Dim n_movs_caja As Integer = 0
        Dim sec As Integer = 0
        Dim strSql As String
        Dim strSql_Mov As String
        Dim strSql_Mov_CajaVenta As String
        Try
            Using cn As DbConnection = DatabaseMast.CreateConnection()
                Dim cmd As DbCommand
                cn.Open()
                ' Every command below runs on objTrans. The only commits are in the bank-movement
                ' step near the end, so each early exit undoes the deletes and inserts already
                ' made.
                Dim objTrans As DbTransaction = cn.BeginTransaction()
                Try
                    Dim inserto As Boolean
                    ' Text values are inlined with single quotes doubled, and amounts are inlined
                    ' as quoted strings for SQL Server to convert. An Idvendedor of 0 becomes
                    ' NULL. The row is located by the idempresa app setting plus BE.Idtransaccion.
                    strSql = "UPDATE cabecera_documento SET idpersona=@idpersona," & _
                        "nombre='" & Replace(BE.Nombre, "'", "''") & "'," & _
                        "identidad='" & Replace(BE.Identidad, "'", "''") & "'," & _
                        "importe_subtotal='" & BE.Importe_SubTotal & "'," &
                        "importe_igv='" & BE.Importe_Impuesto & "'," & _
                        "importe_total='" & BE.Importe_Total & "'," & _
                        "fecha_documento='" & MiFecha(BE.Fecha.Date) & "'," & _
                        "idvendedor=" & IIf(BE.Idvendedor = 0, "NULL", "'" & BE.Idvendedor & "'") & "," & _
                        "fecha_actualiza= getdate()," & _
                        "usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                        "maquina_actualiza='" & Maquina() & "' " & _
                        ",importe_descuento='" & (BE.Importe_Descuento) & "' " & _
                         "WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND " & _
                         "idtransaccion='" & BE.Idtransaccion & "'"

                    cmd = DatabaseMast.GetSqlStringCommand(strSql)
                    cmd.CommandTimeout = 100000000
                    ' Idpersona is the only parameterised value in the header update, and it is
                    ' sent as an ANSI string.
                    DatabaseMast.AddInParameter(cmd, "@idpersona", DbType.AnsiString, Convert.ToString(BE.Idpersona))

                    ' When no header row matches, the whole detail and movement block is skipped
                    ' and control reaches the rollback that returns False.
                    inserto = (DatabaseMast.ExecuteNonQuery(cmd, objTrans) >= 1)

                    If inserto Then
                        cmd.Dispose()
                        strSql = "delete from detalle_documento where idtransaccion = " & BE.Idtransaccion

                        cmd = DatabaseMast.GetSqlStringCommand(strSql)
                        cmd.CommandTimeout = 100000000

                        ' The delete is run through ExecuteScalar and its result is ignored. All
                        ' previous detail rows of the transaction are removed before the new set
                        ' is inserted.
                        DatabaseMast.ExecuteScalar(cmd, objTrans)
                        Dim rDet As New DocumentoVenta_BE.DetalleBE
                        Dim sec_det As Integer = 0
                        Dim strSql_Det As String = ""
                        Dim paramsDet As New List(Of KeyValuePair(Of String, Object))

                        For Each rDet In BE.Detalles

                            ' sec_det starts at 1 and is used both as the stored secuencia and as
                            ' the parameter suffix. For example, the third detail is written with
                            ' secuencia '3' and @codigo_producto3.
                            sec_det += 1
                            paramsDet.Add(New KeyValuePair(Of String, Object)("@codigo_producto" & sec_det, rDet.Codigo_Producto))
                            ' In Visual Basic a String compared with Nothing is also equal when
                            ' empty, so both an empty and a missing flag are stored as "N".
                            paramsDet.Add(New KeyValuePair(Of String, Object)("@flag_inafecto" & sec_det, IIf(rDet.flag_inafecto = Nothing, "N", rDet.flag_inafecto)))
                            paramsDet.Add(New KeyValuePair(Of String, Object)("@flag_dscto_preferencial" & sec_det, IIf(rDet.flag_dscto_preferencial = Nothing, "N", rDet.flag_dscto_preferencial)))

                            ' codigo_empresa is a '0' prefixed to the idempresa setting, so a
                            ' setting of "1" is stored as "01". codigo_transaccion takes
                            ' BE.Codigo_Movimiento_Caja. A Codigo_Vendedor or idliquidacion of 0
                            ' becomes NULL.
                            strSql_Det = strSql_Det & "INSERT INTO detalle_documento (" & _
                                "codigo_empresa" & ",codigo_transaccion," & _
                                "idtransaccion" & ",secuencia," & _
                                "codigo_producto" & ",cantidad," & _
                                "precio_unitario" & ",porc_descuento," & _
                                "importe_subtotal" & ",importe_impuesto," & _
                                "importe_total" & ",cantidad_regalo," & _
                                "fecha_creacion" & ",usuario_creacion" & ",maquina_creacion," & _
                                "precio_unitario_real" & ",porc_descuento_real," & _
                                "glosa_descuento," & _
                                "codigo_vendedor," & _
                                "flag_inafecto" & ",flag_dscto_preferencial" & ",idliquidacion" & ") " & _
                                "VALUES ('0" & ConfigurationManager.AppSettings("idempresa") & "','" & BE.Codigo_Movimiento_Caja & "'," & _
                                "'" & BE.Idtransaccion & "','" & sec_det & "'," & _
                                "@codigo_producto" & sec_det & ",'" & rDet.Cantidad & "'," & _
                                "'" & rDet.Precio_Unitario & "','" & rDet.Porcentaje_Descuento & "'," & _
                                "'" & rDet.Importe_SubTotal & "','" & rDet.Importe_Impuesto & "'," & _
                                "'" & rDet.Importe_Total & "','" & rDet.Cantidad_Regalo & "'," & _
                                "GETDATE(),'" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                                "'" & rDet.Precio_Unitario_Real & "','" & rDet.Porc_Descuento_Real & "'," & _
                                "'" & Replace(rDet.Glosa_Descuento, "'", "''") & "'," & _
                                "" & IIf(rDet.Codigo_Vendedor = 0, "NULL", "'" & rDet.Codigo_Vendedor & "'") & ",@flag_inafecto" & sec_det & ",@flag_dscto_preferencial" & sec_det & "," & IIf(rDet.idliquidacion = 0, "NULL", "'" & rDet.idliquidacion & "'") & _
                                "" & "); "

                        Next
                        cmd = DatabaseMast.GetSqlStringCommand(strSql_Det)
                        cmd.CommandTimeout = 100000000
                        AgregaParametrosTexto(DatabaseMast, cmd, paramsDet)
                        ' All detail inserts run as one batch, and SQL Server reports their
                        ' combined row count. This check only decides the console message below,
                        ' and the method continues either way.
                        inserto = (DatabaseMast.ExecuteNonQuery(cmd, objTrans) >= sec_det)

                        If inserto Then
                            Console.WriteLine("OK")
                        End If

                        ' Elimina movimientos
                        strSql_Mov = "DELETE FROM movimiento_documento WHERE idtransaccion='" & BE.Idtransaccion & "'"
                        ' Every existing movement of this sale is deleted so the list in
                        ' BE.Movimientos can be written afresh.
                        cmd = DatabaseMast.GetSqlStringCommand(strSql_Mov)
                        DatabaseMast.ExecuteNonQuery(cmd, objTrans)
                        cmd.Dispose()


                        strSql_Mov = ""
                        ' For each historial movement with a reference, the '006' counterpart row
                        ' that links it back to BE_Back.Codigo_Movimiento_Caja is deleted. These
                        ' match the counterpart rows that the cash batch below inserts.
                        For Each r As Documento_Caja_Historial_BE.MovimientoHistorialBE In BE_Back.Movimientos_Historial
                            If r.Codigo_Movimiento_Caja_Ref > 0 Then
                                strSql_Mov = strSql_Mov & "DELETE FROM movimiento_documento WHERE " & _
                                    "idempresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' AND " & _
                                    "codigo_movimiento_caja='" & r.Codigo_Movimiento_Caja_Ref & "' AND " & _
                                    "codigo_movimiento_caja_ref='" & BE_Back.Codigo_Movimiento_Caja & "' AND " & _
                                    "codigo_forma_pagoventa='006'; "


                            End If
                        Next

                        ' The batch runs only when at least one historial movement had a
                        ' reference. Without one, strSql_Mov stays empty.
                        If strSql_Mov <> "" Then
                            cmd = DatabaseMast.GetSqlStringCommand(strSql_Mov)
                            cmd.CommandTimeout = 100000000
                            DatabaseMast.ExecuteNonQuery(cmd, objTrans)
                            cmd.Dispose()
                            strSql_Mov = ""
                        End If

                        strSql_Mov = ""


                        strSql_Mov_CajaVenta = ""
                        Dim strSql_Mov_Back As String = ""
                        ' The two lists are filled for two separate batches. The cash list uses a
                        ' cv_ prefix and its own counter, so its names follow n_movs_caja rather
                        ' than n_movs.
                        Dim paramsMov As New List(Of KeyValuePair(Of String, Object))
                        Dim paramsCajaVenta As New List(Of KeyValuePair(Of String, Object))

                        For Each r As DocumentoVenta_BE.MovimientoBE In BE.Movimientos

                            n_movs = n_movs + 1
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@flag_nc_otro_pos" & n_movs, r.Flag_NC_Otro_Pos))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@gift_card" & n_movs, r.Gift_Card))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@nc_documento" & n_movs, r.NC_Documento))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@nc_origen" & n_movs, r.NC_Origen))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@codigo_ap" & n_movs, r.Codigo_AP))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@codigo_forma_pagoventa" & n_movs, r.Codigo_Forma_PagoVenta))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@codigo_moneda" & n_movs, r.Codigo_Moneda))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@cuenta_banco" & n_movs, r.Cuenta_banco))
                            paramsMov.Add(New KeyValuePair(Of String, Object)("@codigo_banco" & n_movs, r.Codigo_banco))

                            ' Zero amounts, zero references, empty texts and unset dates become a
                            ' literal NULL. Their parameters are still added even when the text
                            ' does not use them. Both company columns get the codigo_empresa
                            ' setting, and both transaction columns get BE.Idtransaccion.
                            ' fecha_creacion comes from the client clock via MiFecha(Now).
                            strSql_Mov = strSql_Mov & "INSERT INTO movimiento_documento (" & _
                                "idempresa,codigo_empresa," & _
                                "idtransaccion,codigo_transaccion,movimiento," & _
                                "fecha,tipo_cambio," & _
                                "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                "codigo_movimiento_caja_ref," & _
                                "codigo_transaccion_ref," & _
                                "flag_nc_otro_pos," & _
                                "gift_card," & _
                                "gift_saldo," & _
                                "gift_fecha," & _
                                "nc_saldo," & _
                                "nc_documento," & _
                                "nc_fecha," & _
                                "nc_origen," & _
                                "tarjeta_cuotas," & _
                                "Codigo_AP," & _
                                "codigo_forma_pagoventa,codigo_moneda,importe,importe_mn,importe_me,cuenta_banco,codigo_banco) " & _
                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                                "'" & BE.Idtransaccion & "','" & BE.Idtransaccion & "','" & r.Secuencia_Movimiento & "'," & _
                                "'" & MiFecha(r.Fecha.Date) & "','" & r.Tipo_Cambio & "'," & _
                                "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                                "" & IIf(r.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & r.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                "" & IIf(r.Codigo_Transaccion_Ref = 0, "NULL", "'" & r.Codigo_Transaccion_Ref & "'") & "," & _
                                "@flag_nc_otro_pos" & n_movs & "," & _
                                "" & IIf(r.Gift_Card = "", "NULL", "@gift_card" & n_movs) & "," & _
                                "" & IIf(r.Gift_Saldo = 0, "NULL", "'" & r.Gift_Saldo & "'") & "," & _
                                "" & IIf(r.Gift_Fecha = Nothing, "NULL", "'" & MiFecha(r.Gift_Fecha) & "'") & "," & _
                                "" & IIf(r.NC_Saldo = 0, "NULL", "'" & r.NC_Saldo & "'") & "," & _
                                "" & IIf(r.NC_Documento = "", "NULL", "@nc_documento" & n_movs) & "," & _
                                "" & IIf(r.NC_Fecha = Nothing, "NULL", "'" & MiFecha(r.NC_Fecha) & "'") & "," & _
                                "" & IIf(r.NC_Origen = "", "NULL", "@nc_origen" & n_movs) & "," & _
                                "" & IIf(r.Tarjeta_Cuotas = 0, "NULL", "'" & r.Tarjeta_Cuotas & "'") & "," & _
                                "" & IIf(r.Codigo_AP = "", "NULL", "@codigo_ap" & n_movs) & "," & _
                                "@codigo_forma_pagoventa" & n_movs & ",@codigo_moneda" & n_movs & ",'"

                            ' Under currency code "02", importe and importe_mn are converted while
                            ' importe_me keeps the original amount. For example, 100 at a rate of
                            ' 3.75 is written as 375, 375 and 100. Any other code writes
                            ' Importe_Total into all three.
                            If r.Codigo_Moneda = "02" Then
                                strSql_Mov = strSql_Mov & (r.Importe_Total * r.Tipo_Cambio) & "','" & (r.Importe_Total * r.Tipo_Cambio) & "','" & (r.Importe_Total) & "', "
                            Else
                                strSql_Mov = strSql_Mov & (r.Importe_Total) & "','" & (r.Importe_Total) & "','" & (r.Importe_Total) & "', "
                            End If
                            strSql_Mov = strSql_Mov & "@cuenta_banco" & n_movs & ",@codigo_banco" & n_movs & " ); "
                        Next
                        ' n_movs_aux counts the earlier lookups that found rows. The cash inserts
                        ' are only batched here and not yet executed, so this offset keeps numbers
                        ' distinct when two movements read the same highest value.
                        Dim n_movs_aux = 0
                        For Each r As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                            strSql_Mov_Back = ""
                            If r.Codigo_Movimiento_Caja_Ref > 0 Then
                                n_movs_caja = n_movs_caja + 1
                                paramsCajaVenta.Add(New KeyValuePair(Of String, Object)("@cv_flag_nc_otro_pos" & n_movs_caja, r.Flag_NC_Otro_Pos))
                                paramsCajaVenta.Add(New KeyValuePair(Of String, Object)("@cv_codigo_moneda" & n_movs_caja, r.Codigo_Moneda))

                                '' Recupera movimiento de caja
                                strSql_Mov_Back = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & r.Codigo_Movimiento_Caja_Ref & "' " & _
                                    " ORDER BY movimiento DESC"

                                cmd = DatabaseMast.GetSqlStringCommand(strSql_Mov_Back)
                                cmd.CommandTimeout = 100000000
                                Using reader As DbDataReader = DatabaseMast.ExecuteReader(cmd, objTrans)
                                    If reader.HasRows Then
                                        While (reader.Read())
                                            ' For example, a highest movimiento of 4 gives 5 for
                                            ' the first referenced movement. A second movement on
                                            ' the same reference then gives 4 + 1 + 1 = 6. The
                                            ' offset also applies when the reference differs, so a
                                            ' second reference with a highest value of 7 gives 9.
                                            n_movs_cta = reader("movimiento") + 1 + n_movs_aux
                                            n_movs_aux = n_movs_aux + 1
                                        End While

                                    Else
                                        ' A reference with no existing movements starts at 1, and
                                        ' n_movs_aux is not increased in that case.
                                        n_movs_cta = 1
                                    End If
                                    reader.Close()
                                End Using
                                cmd.Dispose()

                                ' The counterpart row goes under the referenced cash movement,
                                ' with codigo_movimiento_caja set to the reference and
                                ' codigo_movimiento_caja_ref set to this sale's
                                ' Codigo_Movimiento_Caja, which is NULL when 0. It is written as
                                ' payment form '006' with flag_enviado 'N'. Importe_Total is
                                ' stored without any currency conversion.
                                strSql_Mov_CajaVenta = strSql_Mov_CajaVenta & "INSERT INTO movimiento_documento (" & _
                                "idempresa," & _
                                "codigo_movimiento_caja,movimiento," & _
                                "fecha,tipo_cambio," & _
                                "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                "codigo_movimiento_caja_ref," & _
                                "flag_nc_otro_pos,flag_enviado,codigo_forma_pagoventa," & _
                                "codigo_moneda,importe,idtransaccion) " & _
                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                                "'" & r.Codigo_Movimiento_Caja_Ref & "','" & n_movs_cta & "'," & _
                                "'" & MiFecha(r.Fecha.Date) & "','" & r.Tipo_Cambio & "'," & _
                                "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                                "" & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & "," & _
                                "@cv_flag_nc_otro_pos" & n_movs_caja & ",'N','006'," & _
                                "@cv_codigo_moneda" & n_movs_caja & ",'" & r.Importe_Total & "','" & r.Codigo_Movimiento_Caja_Ref & "'); "

                            End If


                        Next


                        ' Actualiza Kardex
                        If BE.idkardex = 0 Then
                            ' A kardex row is created only when the sale has no idkardex yet.
                            ' objTrans is passed to it, and its result does not change the flow
                            ' that follows.
                            inserto = (Kardex_DAO.Nuevo(BEKardex, BE.Idtransaccion, objTrans) = -1)
                            If inserto Then

                            End If
                        End If
                        ' Actualiza el gift_card si es necesario
                        If Not IsNothing(BEGiftCard) Then
                            ' Each gift card detail is first stamped with this sale's transaction
                            ' id and date, and then saved through Nuevo_Detalle with objTrans
                            ' passed.
                            If BEGiftCard.Detalles.Count > 0 Then
                                For Each rd As Gift_Card_Sede_Central_BE.DetalleBE In BEGiftCard.Detalles
                                    rd.idtransaccion = BE.Idtransaccion
                                    rd.Fecha = BE.Fecha
                                Next
                                inserto = (Gift_Card_Sede_Central_DAO.Nuevo_Detalle(BEGiftCard, True, objTrans))
                                If inserto Then

                                End If
                            End If
                        End If
                        ' cant_movs_ins stays 0 when there are no movements. The check against
                        ' n_movs then compares 0 with 0 and passes.
                        Dim cant_movs_ins As Integer = 0

                        If strSql_Mov <> "" Then
                            cmd = DatabaseMast.GetSqlStringCommand(strSql_Mov)

                            cmd.CommandTimeout = 100000000
                            AgregaParametrosTexto(DatabaseMast, cmd, paramsMov)
                            cant_movs_ins = DatabaseMast.ExecuteNonQuery(cmd, objTrans)


                            ' Actualiza la orden de servicio
                            '----------------------------------------------------------
                            Dim strSql_os As String = ""
                            For Each r As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                ' Actualiza avance orden servicio

                                If r.Codigo_Forma_PagoVenta = "004" Then
                                    ' The sum reads movimiento_documento for this sale inside the
                                    ' same transaction, so it includes the movements inserted just
                                    ' above. ISNULL makes the query return 0 rather than NULL when
                                    ' there are none.
                                    strSql = "SELECT ISNULL(sum(IMPORTE),0) AS IMPORTE_ACUENTA FROM MOVIMIENTO_DOCUMENTO WITH(NOLOCK) WHERE IDTRANSACCION = " & BE.Idtransaccion
                                    cmd = DatabaseMast.GetSqlStringCommand(strSql)
                                    cmd.CommandTimeout = 100000000
                                    Dim dt_det_pago_os As DataTable
                                    dt_det_pago_os = DatabaseMast.ExecuteDataSet(cmd, objTrans).Tables(0)
                                    strSql = ""
                                    cmd.Dispose()

                                    Dim importe_a_cuenta As Decimal
                                    Dim estado_os As String

                                    importe_a_cuenta = Convert.ToDecimal(dt_det_pago_os.Rows(0)("IMPORTE_ACUENTA").ToString)
                                    ' The service order state is "03" unless the sum reaches the
                                    ' sale total, in which case it is "12". For example, with a
                                    ' total of 500, a sum of 300 keeps "03", while a sum of 500
                                    ' sets "12".
                                    estado_os = "03"

                                    ' Verifica si ya esta cancelada si el importe es igual 

                                    If importe_a_cuenta >= BE.Importe_Total Then
                                        estado_os = "12"
                                    End If

                                    ' The header updated is the one whose idtransaccion equals the
                                    ' movement's reference, while the amount written comes from
                                    ' this sale's own movements. Every "004" movement repeats the
                                    ' same query.
                                    strSql_os = strSql_os & " UPDATE CABECERA_DOCUMENTO SET " & _
                                                " IMPORTE_ACUENTA= " & importe_a_cuenta & ", " & _
                                                " CODIGO_ESTADO = '" & estado_os & "', " & _
                                                " FECHA_CANCELACION=GETDATE() " & _
                                                " WHERE  idtransaccion='" & r.Codigo_Movimiento_Caja_Ref & "' "


                                End If

                            Next

                            ' Actualiza
                            If strSql_os.Length > 0 Then
                                cmd = DatabaseMast.GetSqlStringCommand(strSql_os)
                                cmd.CommandTimeout = 100000000
                                Dim cant_movs_os_ins As Integer = DatabaseMast.ExecuteNonQuery(cmd, objTrans)

                                cmd.Dispose()

                            End If
                        End If

                        ' The cash batch and the bank step run only when the movement batch
                        ' reported at least one row per movement. Otherwise control falls through
                        ' to the rollback that returns False.
                        If cant_movs_ins >= n_movs Then

                            Dim cant_movs_caja_ins As Integer = 0
                            If strSql_Mov_CajaVenta <> "" Then
                                cmd = DatabaseMast.GetSqlStringCommand(strSql_Mov_CajaVenta)
                                cmd.CommandTimeout = 100000000
                                AgregaParametrosTexto(DatabaseMast, cmd, paramsCajaVenta)
                                cant_movs_caja_ins = DatabaseMast.ExecuteNonQuery(cmd, objTrans)
                            End If


                            ' With no referenced movements, both sides are 0 and the check passes.
                            If cant_movs_caja_ins >= n_movs_caja Then

                                'INSERTA MOVIMIENTOS DE CAJA A CUENTA
                                Movimiento_Cuenta_Banco_DAO.Elimina(BE.Idtransaccion, BE.Codigo_Banco, BE.Cuenta_Banco, objTrans)
                                BE_Mov_CuentaBanco.Idtransaccion = BE.Idtransaccion

                                ' A new bank movement is written only for a positive amount. Both
                                ' branches commit and return True, so a zero or negative amount
                                ' simply leaves the bank movements deleted.
                                If BE_Mov_CuentaBanco.Importe > 0 Then
                                    Movimiento_Cuenta_Banco_DAO.Nuevo(BE_Mov_CuentaBanco, objTrans)

                                    objTrans.Commit()
                                    Return (True)
                                Else
                                    objTrans.Commit()
                                    Return (True)
                                End If
                            End If

                        End If
                    End If

                    ' Reached when the header update matched nothing or one of the row-count
                    ' checks failed. The rollback undoes every delete and insert made so far.
                    objTrans.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any exception after BeginTransaction rolls back all work, and only the
                    ' message is carried to the caller.
                    objTrans.Rollback()
                    Throw New Exception(ex.Message)

                End Try
            End Using
        Catch ex As Exception

            ' This outer handler also covers failures in opening the connection and wraps the
            ' message once more.
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Each value is converted with Convert.ToString and sent as an ANSI string. A Nothing value
    ''' therefore becomes an empty string rather than a null parameter. The detail, movement and
    ''' cash batches all bind their suffixed names through here.
    ''' </summary>
    Private Shared Sub AgregaParametrosTexto(ByVal db As Database, ByVal cmd As DbCommand, ByVal valores As List(Of KeyValuePair(Of String, Object)))
        For Each p As KeyValuePair(Of String, Object) In valores
            db.AddInParameter(cmd, p.Key, DbType.AnsiString, Convert.ToString(p.Value))
        Next
    End Sub

#End Region


End Class
