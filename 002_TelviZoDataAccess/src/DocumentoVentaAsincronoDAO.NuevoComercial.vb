Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities


Partial Public Class DocumentoVentaAsincronoDAO

#Region "COMERCIAL_ASINCRONO"
    ''' <summary>
    ''' This records a point-of-sale sale in the central database within a single transaction and
    ''' returns its new idtransaccion. The order is header, lines, vouchers, discounts, stock
    ''' postings, gift cards, payments, bank movements, numbering and the electronic invoice; then
    ''' commit, then accounting vouchers.
    ''' </summary>
    Public Function NuevoComercialAsincrono(ByVal BE As DocumentoVentaAsincrono_BE) As Integer

        ' All commands in this method are created from this SqlDatabase. The same object is handed
        ' to NuevoFacturaElectronica, so the invoice step builds its commands against the same
        ' central connection string. Passing tr to each Execute call makes the Enterprise Library
        ' run the command on the transaction's connection instead of opening another one.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion("CENTRAL"))
        ' cmd is reused for every statement. Each GetSqlStringCommand call replaces it with a
        ' fresh command whose parameter collection starts empty, so parameters bound for one
        ' statement never carry over into the next.
        Dim cmd As System.Data.Common.DbCommand
        ' vnumreg first holds the person id returned by NuevoPersona. Further down it is reset to
        ' 0 and then holds the number of rows the payment-movement batch affected. The two uses
        ' never overlap in time.
        Dim vnumreg As Integer = 0

        ' vnumreg2 holds the movimiento number computed for the current mirror payment row. It is
        ' overwritten for each referenced payment just before that payment's row is queued.
        Dim vnumreg2 As Integer = 0
        Dim vnumreg3 As Integer = 0
        ' vnumreg4 receives the identifier returned by each Kardex_DAO.Nuevo_POS_Asincrono call.
        ' Only the values captured right after the consignment entry and right after the return
        ' posting are copied into vlistidKardexCab. Every other value is simply overwritten by the
        ' next posting.
        Dim vnumreg4 As Integer = 0
        ' vcont counts the mirror rows queued into sql_caja2, one for each payment whose
        ' Codigo_Movimiento_Caja_Ref is positive. It is later compared with the number of rows
        ' that batch actually inserted, to decide whether bank movements and numbering go ahead.
        Dim vcont As Integer = 0
        Dim vcont2 As Integer = 0
        ' vsql holds the header insert and then the identity query. vsql2 accumulates the
        ' multi-row movement insert plus the payment-voucher updates, and is reused afterwards for
        ' the '004' balance query. vsql4 first holds the detail insert prefix and then the
        ' used-voucher updates.
        Dim vsql As String = ""
        Dim vsql2 As String = ""
        Dim vsql3 As String = ""
        Dim vsql4 As String = ""
        ' vidtransaccion keeps its default of 0 until the identity is read. An exception message
        ' starting with "idtran:0-" therefore means the failure happened at or before the identity
        ' read.
        Dim vidtransaccion As Integer
        ' vIdAlmacen is taken from the first kardex header. It serves as the sale warehouse for
        ' the entry, sale-exit and paper postings, and it is concatenated into their cost queries.
        ' It stays 0 when there are no kardex headers, and in that case no stock block runs.
        Dim vIdAlmacen As Integer = 0
        ' vk ends up holding the consignor person id of the last kardex line that matched exactly
        ' one consignment row. The entry, return and consignment re-entry headers are all posted
        ' under it.
        Dim vk As Integer = 0
        ' Each list collects the @pN values for exactly one statement: vparamsCab for the header
        ' insert, vparamsMov for the whole movement batch, and vparamsCaja for the whole
        ' mirror-row batch. A list must be bound only to the SQL text built alongside it, because
        ' every placeholder name comes from the list's count at the moment it was added.
        Dim vparamsCab As New List(Of KeyValuePair(Of String, Object))
        Dim vparamsMov As New List(Of KeyValuePair(Of String, Object))
        Dim vparamsCaja As New List(Of KeyValuePair(Of String, Object))
        ' The outer Try only rewraps exceptions, including the one built by the inner Catch. A
        ' failure while opening the connection also arrives here, and no rollback is needed for it
        ' because no transaction exists yet.
        Try

            ' The Using block closes the connection on every exit path. That includes the early
            ' Returns after a commit and the rethrow from the inner Catch.
            Using cn As System.Data.Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As System.Data.Common.DbTransaction
                ' Every write below is given this tr, including the writes made through the other
                ' DAOs. They therefore commit or roll back as one unit. The accounting vouchers,
                ' which are called without tr after Commit, are the exception.
                tr = cn.BeginTransaction

                ' This is set before the check at 993 reads it. As a result, that check takes the
                ' electronic-invoice branch whenever numbering by cash register is on and the sale
                ' is not manual.
                System.Configuration.ConfigurationManager.AppSettings.Set("IsFacElectronica", "1")
                ' The inner Try makes sure that any exception raised while the transaction is open
                ' is followed by a rollback before the error is wrapped and passed to the outer
                ' handler.
                Try

                    ' The customer is resolved before the header SQL is built, because the
                    ' header's idpersona placeholder reads BE.Idpersona. The same value is copied
                    ' into vk2 later and restored for the customer-side stock postings.
                    vnumreg = NuevoPersona(BE, 1)
                    BE.Idpersona = vnumreg
                    ' IdAuditoria is forced to 0 and written that way into the header's
                    ' idauditoria column. The Catch sets it to 0 again on failure.
                    BE.IdAuditoria = 0
                    ' Because this is always "S", the stock branch at 306 depends only on whether
                    ' CabeceraKardex has entries.
                    BE.flag_ventaRapida = "S"

                    ' The VALUES list must keep the same order as the column list. Placeholders
                    ' are numbered in call order, and the literals '01' (tipo_auxiliar) and 1
                    ' (idtipoventa) sit between them. Zero or empty optional values become NULL,
                    ' and the reference id fills both the reference and origin columns.
                    vsql = "INSERT INTO cabecera_documento (idempresa,fecha_documento,codigo_documento,numero_documento,numero_serie,tipo_auxiliar,idpersona,nombre,identidad,codigo_moneda,porc_impuesto,importe_subtotal,importe_igv,importe_descuento,importe_total,codigo_estado,codigo_banco,cuenta_banco,tipo_cambio,porc_descuento,flag_pos_manual,importe_inafecto,idvendedor,idtransaccion_referencia,idtransaccion_origen,idauditoria,flag_notacredito,idsucursal,flag_pos,codigo_documento_pos,puntos_aplicados ,puntos_ganados ,flag_precio_imponible,tipo_notacredito,fecha_creacion,usuario_creacion,maquina_creacion ,importe_acuenta ,fecha_cancelacion ,idtipoventa ,idcanal ,idmotivo_manual ,motivo_sunat ,IDPROMOCION ,importe_residuo ,importe_ICBPER ,codigo_gift ) VALUES (" &
              AgregarParametroVenta(vparamsCab, BE.idEmpresa) & "," &
              AgregarParametroVenta(vparamsCab, Definiciones.MiFecha(BE.Fecha.Date)) & "," &
              AgregarParametroVenta(vparamsCab, BE.Codigo_Documento) & "," &
              AgregarParametroVenta(vparamsCab, BE.Numero_Documento) & "," &
              AgregarParametroVenta(vparamsCab, BE.Numero_Serie) & ",'01'," &
              AgregarParametroVenta(vparamsCab, BE.Idpersona) & "," &
              AgregarParametroVenta(vparamsCab, BE.Nombre) & "," &
              AgregarParametroVenta(vparamsCab, BE.Identidad) & "," &
              AgregarParametroVenta(vparamsCab, BE.Codigo_Moneda) & "," &
              AgregarParametroVenta(vparamsCab, BE.Porc_impuesto) & "," &
              AgregarParametroVenta(vparamsCab, BE.Importe_SubTotal) & "," &
              AgregarParametroVenta(vparamsCab, BE.Importe_igv) & "," &
              AgregarParametroVenta(vparamsCab, BE.Importe_Descuento) & "," &
              AgregarParametroVenta(vparamsCab, BE.Importe_Total) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Codigo_Estado = Nothing, "03", BE.Codigo_Estado)) & "," &
              AgregarParametroVenta(vparamsCab, BE.Codigo_Banco) & "," &
              AgregarParametroVenta(vparamsCab, BE.Cuenta_Banco) & "," &
              AgregarParametroVenta(vparamsCab, BE.Tipo_Cambio) & "," &
              AgregarParametroVenta(vparamsCab, BE.Porc_descuento) & "," &
              AgregarParametroVenta(vparamsCab, BE.Flag_pos_manual) & "," &
              AgregarParametroVenta(vparamsCab, BE.Importe_InAfecto) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Idvendedor = 0, DBNull.Value, BE.Idvendedor)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Idtransaccion_referencia = 0, DBNull.Value, BE.Idtransaccion_referencia)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Idtransaccion_referencia = 0, DBNull.Value, BE.Idtransaccion_referencia)) & "," &
              AgregarParametroVenta(vparamsCab, BE.IdAuditoria) & "," &
              AgregarParametroVenta(vparamsCab, BE.Flag_notacredito) & "," &
              AgregarParametroVenta(vparamsCab, BE.idSucursal) & "," &
              AgregarParametroVenta(vparamsCab, BE.Flag_pos) & "," &
              AgregarParametroVenta(vparamsCab, BE.Codigo_documento_pos) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.PuntosAplicados = 0, DBNull.Value, BE.PuntosAplicados)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Puntos_ganados = 0, DBNull.Value, BE.Puntos_ganados)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.flag_precio_imponible = Nothing, "N", BE.flag_precio_imponible)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.tipo_notacredito = 0, DBNull.Value, BE.tipo_notacredito)) & "," &
              AgregarParametroVenta(vparamsCab, Definiciones.MiFechaAsincrono(FechaNueva(BE.Fecha_Creacion))) & "," &
              AgregarParametroVenta(vparamsCab, BE.Usuario_Creacion) & "," &
              AgregarParametroVenta(vparamsCab, BE.Maquina_creacion) & ", " &
              AgregarParametroVenta(vparamsCab, BE.Importe_ACuenta) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Flag_notacredito = "S", DBNull.Value, Definiciones.MiFecha(BE.Fecha_Cancelacion.Date))) & ", 1" & "," &
              AgregarParametroVenta(vparamsCab, BE.idcanal) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.IdMotivo_Manual = 0, DBNull.Value, BE.IdMotivo_Manual)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Motivo_Sunat = "", DBNull.Value, BE.Motivo_Sunat)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.IDPROMOCION = 0, DBNull.Value, BE.IDPROMOCION)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Importe_Redondeo = 0, DBNull.Value, BE.Importe_Redondeo)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.IMPORTE_ICBPER = 0, DBNull.Value, BE.IMPORTE_ICBPER)) & "," &
              AgregarParametroVenta(vparamsCab, IIf(BE.Codigo_Gift = 0, DBNull.Value, BE.Codigo_Gift)) & ")"


                    Dim sql_caja As String = ""
                    Dim sql_caja2 As String = ""
                    Dim sql_caja3 As String = ""
                    Dim sql_caja4 As String = ""
                    ' The header SQL text contains only placeholder names. The values reach the
                    ' server through the parameters attached next, so the text and vparamsCab must
                    ' be built in the same sequence of AgregarParametroVenta calls.
                    cmd = db.GetSqlStringCommand(vsql)
                    ' The timeout is in seconds; 100000000 is over three years, so statements
                    ' effectively wait until they finish.
                    cmd.CommandTimeout = 100000000
                    AsignarParametrosVenta(cmd, vparamsCab)
                    ' Every later step hangs off a successful header insert; otherwise control
                    ' goes straight to the rollback.
                    If db.ExecuteNonQuery(cmd, tr) >= 1 Then
                        ' The header command is disposed and replaced by the identity query. That
                        ' query runs on the same transaction, and therefore on the same
                        ' connection, as the insert that just succeeded.
                        cmd.Dispose()
                        vsql = ""
                        vsql = "SELECT SCOPE_IDENTITY()"
                        cmd = db.GetSqlStringCommand(vsql)
                        cmd.CommandTimeout = 100000000
                        ' This id keys every child row, stock posting and gift-card detail written
                        ' below.
                        vidtransaccion = db.ExecuteScalar(cmd, tr)
                        ' vsql4 now holds only the INSERT prefix with its column list. Each detail
                        ' row appends its own VALUES tuple to a copy kept in vsqlDetalle, so vsql4
                        ' itself stays unchanged for the next row.
                        vsql4 = ""
                        vsql4 = "INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,porc_descuento,importe_subtotal,importe_impuesto,importe_total,cantidad_regalo,precio_unitario_real,porc_descuento_real,glosa_descuento,flag_inafecto,flag_dscto_preferencial,idliquidacion,porc_descuento1,porc_descuento2,IDMOTOR1,IDMOTOR2,IMPORTE_ICBPER) VALUES "
                        ' The detail inserts are only prepared here. They run later, after the
                        ' payment and mirror batches have been built: one command per row, each
                        ' bound to its own entry in vdetalleParametros.
                        Dim vsqlDetalle As String = ""
                        Dim vdetalleParametros As New List(Of List(Of KeyValuePair(Of String, Object)))
                        ' DetallesDocumento must be non-null at this point, because it is
                        ' enumerated here before any null check. An empty list builds no rows and
                        ' leaves vsqlDetalle empty.
                        For Each d In BE.DetallesDocumento
                            Dim vparamsDet As New List(Of KeyValuePair(Of String, Object))
                            ' Each detail row gets a fresh parameter list, so its placeholders
                            ' always run @p0 to @p20. The SQL text is therefore identical for
                            ' every row, and the loop at 236 can reuse the last vsqlDetalle with
                            ' each row's own list.
                            vsqlDetalle = vsql4 & "(" & AgregarParametroVenta(vparamsDet, vidtransaccion) & "," &
                            AgregarParametroVenta(vparamsDet, d.Secuencia) & "," &
                            AgregarParametroVenta(vparamsDet, d.Codigo_Producto) & "," &
                            AgregarParametroVenta(vparamsDet, d.Cantidad) & "," &
                            AgregarParametroVenta(vparamsDet, d.Precio_Unitario) & "," &
                            AgregarParametroVenta(vparamsDet, d.Porcentaje_Descuento) & "," &
                            AgregarParametroVenta(vparamsDet, d.Importe_SubTotal) & "," &
                            AgregarParametroVenta(vparamsDet, d.Importe_Impuesto) & "," &
                            AgregarParametroVenta(vparamsDet, d.Importe_Total) & "," &
                            AgregarParametroVenta(vparamsDet, d.Cantidad_Regalo) & "," &
                            AgregarParametroVenta(vparamsDet, d.Precio_Unitario_Real) & "," &
                            AgregarParametroVenta(vparamsDet, d.Porc_Descuento_Real) & "," &
                            AgregarParametroVenta(vparamsDet, d.Glosa_Descuento) & "," &
                            AgregarParametroVenta(vparamsDet, IIf(d.flag_inafecto = Nothing, "N", d.flag_inafecto)) & "," &
                            AgregarParametroVenta(vparamsDet, IIf(d.flag_dscto_preferencial = Nothing, "N", d.flag_dscto_preferencial)) & "," &
                            AgregarParametroVenta(vparamsDet, IIf(d.idliquidacion = 0, DBNull.Value, d.idliquidacion)) & "," &
                            AgregarParametroVenta(vparamsDet, d.Porcentaje_Descuento1) & "," &
                            AgregarParametroVenta(vparamsDet, d.Porcentaje_Descuento2) & "," &
                            AgregarParametroVenta(vparamsDet, d.IdMotor) & "," &
                            AgregarParametroVenta(vparamsDet, d.IdMotor2) & "," &
                            AgregarParametroVenta(vparamsDet, d.IMPORTE_ICBPER) & ")"
                            ' The parameter lists are added in the same order as the document
                            ' lines, so the execution loop inserts the rows in document order.
                            vdetalleParametros.Add(vparamsDet)

                        Next

                        ' Vouchers referenced by payments are marked applied in the same batch as
                        ' the movements, so those updates also run only at 915.
                        If Not IsNothing(BE.DetallesDocumento) Then
                            ' vsql2 is still empty at this point, so this line starts the batch
                            ' with a single INSERT clause. Every movement then appends a 24-value
                            ' tuple and a comma. SQL Server accepts at most 2100 parameters per
                            ' command, which caps one batch at 87 movement rows.
                            vsql2 = vsql2 & "INSERT INTO movimiento_documento (idtransaccion,movimiento,fecha,tipo_cambio,codigo_movimiento_caja_ref,codigo_transaccion_ref,flag_nc_otro_pos,gift_card,gift_saldo,gift_fecha,nc_saldo,nc_documento,nc_fecha,nc_origen,tarjeta_cuotas,codigo_forma_pagoventa,codigo_moneda,importe,importe_mn,importe_me,cuenta_banco,codigo_banco,idvale,codigo_ap ) VALUES "
                            ' Zero amounts and empty strings become NULL. For the gift and
                            ' credit-note dates, whatever Definiciones.MiFecha returns is compared
                            ' with Nothing, and a Nothing result is stored as NULL.
                            For Each d In BE.MovimientosDocumento
                                ' All movement rows share vparamsMov, so placeholder numbers keep
                                ' counting across rows (@p0 to @p23 for the first row, @p24
                                ' onwards for the second). The whole list becomes one multi-row
                                ' INSERT that runs only at 915, after the stock postings.
                                vsql2 = vsql2 + "(" & AgregarParametroVenta(vparamsMov, vidtransaccion) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Secuencia_Movimiento) & "," &
                                  AgregarParametroVenta(vparamsMov, Definiciones.MiFecha(d.Fecha.Date)) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Tipo_Cambio) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.Codigo_Movimiento_Caja_Ref = 0, DBNull.Value, d.Codigo_Movimiento_Caja_Ref)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.Codigo_Transaccion_Ref = 0, DBNull.Value, d.Codigo_Transaccion_Ref)) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Flag_NC_Otro_Pos) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.Gift_Card = "", DBNull.Value, d.Gift_Card)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.Gift_Saldo = 0, DBNull.Value, d.Gift_Saldo)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(Definiciones.MiFecha(d.Gift_Fecha) = Nothing, DBNull.Value, Definiciones.MiFecha(d.Gift_Fecha))) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.NC_Saldo = 0, DBNull.Value, d.NC_Saldo)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.NC_Documento = "", DBNull.Value, d.NC_Documento)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(Definiciones.MiFecha(d.NC_Fecha) = Nothing, DBNull.Value, Definiciones.MiFecha(d.NC_Fecha))) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.NC_Origen = "", DBNull.Value, d.NC_Origen)) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.Tarjeta_Cuotas = 0, DBNull.Value, d.Tarjeta_Cuotas)) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Codigo_Forma_PagoVenta) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Codigo_Moneda) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Importe_Total) & "," &
                                  AgregarParametroVenta(vparamsMov, d.importe_mn) & "," &
                                  AgregarParametroVenta(vparamsMov, d.importe_me) & ", " &
                                  AgregarParametroVenta(vparamsMov, d.Cuenta_banco) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Codigo_banco) & "," &
                                  AgregarParametroVenta(vparamsMov, IIf(d.idvale = 0, DBNull.Value, d.idvale)) & "," &
                                  AgregarParametroVenta(vparamsMov, d.Codigo_AP) & "),"
                            Next

                            ' This removes the trailing comma after the last row. With no
                            ' movements it removes the space after VALUES instead, and the check
                            ' that follows then empties the statement.
                            vsql2 = vsql2.Substring(0, vsql2.Length - 1)
                            ' An empty payment list leaves vsql2 empty, so neither the movement
                            ' insert nor the voucher updates at 914 run.
                            If BE.MovimientosDocumento.Count = 0 Then
                                vsql2 = ""

                            End If
                            ' This second pass over the payments builds the mirror rows. It runs
                            ' independently of whether the movement insert was emptied, and a
                            ' payment list without referenced payments queues nothing.
                            For Each d In BE.MovimientosDocumento
                                sql_caja = ""
                                ' Only payments pointing at another transaction get a mirror row.
                                If d.Codigo_Movimiento_Caja_Ref > 0 Then

                                    vcont = vcont + 1
                                    ' This looks up the highest movimiento already stored on the
                                    ' referenced transaction, so the mirror row gets the next
                                    ' number. For example, a last movimiento of 3 gives 4, and no
                                    ' rows gives 1. The read runs inside the transaction, before
                                    ' this method inserts any mirror row.
                                    sql_caja = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & d.Codigo_Movimiento_Caja_Ref & "' order by movimiento desc "
                                    ' The referenced id is placed in the SQL text as a quoted
                                    ' literal rather than as a parameter, so this read command
                                    ' carries no parameters.
                                    cmd = db.GetSqlStringCommand(sql_caja)
                                    cmd.CommandTimeout = 100000000
                                    ' A SqlConnection without multiple active result sets allows
                                    ' only one open reader. The reader must therefore be closed
                                    ' before the next command runs on this connection and
                                    ' transaction.
                                    Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd, tr)
                                        ' HasRows is true only when the referenced transaction
                                        ' already has stored movements. Because of TOP 1 and the
                                        ' descending order, the While loop reads at most one row,
                                        ' and vnumreg2 becomes that single maximum plus one.
                                        If dr.HasRows Then
                                            While dr.Read
                                                vnumreg2 = dr.Item("movimiento") + 1

                                            End While

                                        Else
                                            vnumreg2 = 1

                                        End If
                                        dr.Close()
                                    End Using
                                    ' The read command is disposed once its reader is closed. The
                                    ' mirror row itself is only appended to sql_caja2 text here
                                    ' and is inserted later, in one batch.
                                    cmd.Dispose()


                                    ' For every payment that references another transaction, a row
                                    ' with payment form '006' is queued against that referenced
                                    ' transaction. vcont counts these rows and is compared with
                                    ' the inserted count at 972.
                                    sql_caja2 = sql_caja2 +
                                        "INSERT INTO movimiento_documento " &
                                        "(" & "idtransaccion,movimiento," &
                                        "fecha,tipo_cambio," &
                                        "codigo_movimiento_caja_ref," &
                                        "flag_nc_otro_pos,codigo_forma_pagoventa," &
                                        "codigo_moneda,importe,importe_mn,importe_me, codigo_ap " &
                                        ") " &
                                        "VALUES (" &
                                        AgregarParametroVenta(vparamsCaja, d.Codigo_Movimiento_Caja_Ref) & "," &
                                        AgregarParametroVenta(vparamsCaja, vnumreg2) & "," &
                                        AgregarParametroVenta(vparamsCaja, Definiciones.MiFecha(d.Fecha.Date)) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.Tipo_Cambio) & "," &
                                        AgregarParametroVenta(vparamsCaja, IIf(vnumreg3 = 0, DBNull.Value, vnumreg3)) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.Flag_NC_Otro_Pos) & ",'006'," &
                                        AgregarParametroVenta(vparamsCaja, d.Codigo_Moneda) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.Importe_Total) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.importe_mn) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.importe_me) & "," &
                                        AgregarParametroVenta(vparamsCaja, d.Codigo_AP) & " " &
                                        "); "

                                End If
                            Next
                            ' vglosavale collects one UPDATE for each payment carrying a positive
                            ' idvale, with both ids written as quoted literals. It is appended
                            ' right after the last VALUES tuple, so the INSERT and these updates
                            ' run as one command, and the affected-row total counts both.
                            Dim vglosavale As String = ""
                            For Each dvale In BE.MovimientosDocumento
                                If dvale.idvale > 0 Then
                                    vglosavale = vglosavale +
                                      "update vales_consumo set flag_aplicado='S', idtransaccion_aplicacion='" & vidtransaccion & "'  where idvale='" & dvale.idvale & "';"
                                End If
                            Next
                            vsql2 = vsql2 + vglosavale

                        End If
                        ' Each detail row runs as its own command with the shared vsqlDetalle
                        ' text. vfilasDetalle adds up the rows each command reports, so a document
                        ' with three lines normally totals 3.
                        Dim vfilasDetalle As Integer = 0
                        For Each vparamsDet In vdetalleParametros
                            cmd = db.GetSqlStringCommand(vsqlDetalle)
                            cmd.CommandTimeout = 100000000
                            AsignarParametrosVenta(cmd, vparamsDet)
                            vfilasDetalle += db.ExecuteNonQuery(cmd, tr)
                        Next
                        ' An empty detail list inserts no rows and ends in the rollback, even if
                        ' the header was stored.
                        If vfilasDetalle >= 1 Then
                            ' vsql4 is cleared so it can collect the used-voucher updates. The
                            ' detail text it held was already copied into vsqlDetalle.
                            vsql4 = ""


                            ' The instance created here is replaced by the loop variable on the
                            ' first pass, so only the items from BE.ValesUtilizados are ever read.
                            Dim vValesUtilizadosBE = New DocumentoVentaAsincrono_BE.ValesUtilizadosBE

                            ' Each used voucher adds one UPDATE that is concatenated as text. The
                            ' amount goes into the text by Visual Basic string conversion, and
                            ' both ids go in as quoted literals. The batch runs once, with no
                            ' parameters, and its affected-row count is not checked.
                            If Not IsNothing(BE.ValesUtilizados) Then
                                For Each vValesUtilizadosBE In BE.ValesUtilizados

                                    ' These updates record the amount applied to each used voucher
                                    ' against this sale.
                                    vsql4 = vsql4 & "update vales_consumo set flag_aplicado = 'S', importe_aplicado=" & vValesUtilizadosBE.importe_aplicado & ", idtransaccion_aplicacion='" & vidtransaccion & "' where idvale = '" & vValesUtilizadosBE.idvale & "';"

                                Next

                                If vsql4 <> "" Then
                                    cmd.Dispose()
                                    cmd = db.GetSqlStringCommand(vsql4)
                                    cmd.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd, tr)
                                End If

                            End If


                            ' A missing or empty discount list skips this block entirely, and the
                            ' sale continues.
                            If IsNothing(BE.CabeceraDocumentoDetalleDescuento) Then

                            Else

                                If BE.CabeceraDocumentoDetalleDescuento.Count > 0 Then

                                    ' vparamsDesc is shared by every discount row, so product
                                    ' codes are numbered @p0, @p1 and so on in row order, and the
                                    ' whole batch is bound to that one list. For example, two
                                    ' discount rows reference @p0 and @p1.
                                    cmd.Dispose()
                                    Dim vDescuentoBE = New DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE
                                    Dim vldet As String = ""
                                    Dim vparamsDesc As New List(Of KeyValuePair(Of String, Object))

                                    For Each vDescuentoBE In BE.CabeceraDocumentoDetalleDescuento



                                        ' Only the product code is a parameter here; the numeric
                                        ' values are written into the SQL text, and all rows go in
                                        ' one batch.
                                        vldet = vldet & "insert into cabecera_documento_detalle_descuento (idtransaccion,idcampania,importe_descuento, codigo_producto, idmotor, cantidad, idmotor2,PROCENTAJE1,PROCENTAJE2,IMPORTE_DESCUENTO1,IMPORTE_DESCUENTO2) values(" & vidtransaccion & "," & vDescuentoBE.idcampania & "," & Convert.ToString(vDescuentoBE.importe_descuento, System.Globalization.CultureInfo.InvariantCulture) & ", " & AgregarParametroVenta(vparamsDesc, vDescuentoBE.codigo_producto) & ", " & vDescuentoBE.idmotor & ", " & Convert.ToString(vDescuentoBE.cantidad, System.Globalization.CultureInfo.InvariantCulture) & ", " & vDescuentoBE.idmotor2 & ", " & vDescuentoBE.PROCENTAJE1 & ", " & vDescuentoBE.PROCENTAJE2 & ", " & Convert.ToString(vDescuentoBE.importe_descuento1, System.Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(vDescuentoBE.importe_descuento2, System.Globalization.CultureInfo.InvariantCulture) & " );"

                                    Next
                                    ' The discount batch's row count is not checked. Only an
                                    ' exception from the batch stops the sale.
                                    cmd = db.GetSqlStringCommand(vldet)
                                    cmd.CommandTimeout = 100000000
                                    AsignarParametrosVenta(cmd, vparamsDesc)
                                    db.ExecuteNonQuery(cmd, tr)

                                End If
                            End If

                            ' vdetalleKardex collects the lines that have exactly one consignment
                            ' row, and vdetalleKardex2 the lines with none that are not paper.
                            ' vcabeceraKardex and vdetalleKardex_Aux are rebuilt for each posting
                            ' and reach Kardex_DAO through BE.
                            Dim vdetalleKardex As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                            Dim vdetalleKardex2 As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                            Dim vcabeceraKardex As New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                            Dim vdetalleKardex_Aux As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                            Dim vcabeceraKardex_aux As New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                            Dim vdetalleKardex_item As New DocumentoVentaAsincrono_BE.DetalleKardexBE
                            ' vlistidKardexCab collects the posting identifiers whose accounting
                            ' vouchers are generated after commit, in the order they were queued.
                            Dim vlistidKardexCab As New List(Of Integer)
                            ' The consignor of each consignment line, read with its percentage.
                            Dim vkLinea As New Dictionary(Of DocumentoVentaAsincrono_BE.DetalleKardexBE, Integer)
                            ' vk2 keeps the customer id returned at 45, because BE.Idpersona is
                            ' overwritten by each stock posting below. The sale exit and paper
                            ' postings restore it from here.
                            Dim vk2 As Integer = BE.Idpersona
                            Dim vGlosaSerie As String = ""

                            ' BE.CabeceraKardex must be non-null, because its Count is read
                            ' without a check. An empty list leaves vIdAlmacen at 0 and
                            ' vGlosaSerie empty.
                            If BE.CabeceraKardex.Count > 0 Then
                                vIdAlmacen = BE.CabeceraKardex.Item(0).IdAlmacen
                                ' The warehouse and the glosa suffix are taken from the first
                                ' kardex header only. For example, "SALIDA POR VENTA X" leaves "
                                ' X", which is then appended to every automatic glosa.
                                vGlosaSerie = BE.CabeceraKardex.Item(0).Glosa.Replace("SALIDA POR VENTA", "")
                            End If

                            ' Without kardex headers, only the gift-card detail is stored, and no
                            ' stock movement is posted.
                            If BE.flag_ventaRapida = "S" And BE.CabeceraKardex.Count > 0 Then

                                For Each p In BE.DetalleKardex
                                    ' Lines start with automatic valuation; consignment blocks
                                    ' below switch some to "S".
                                    p.Valor_manual = "N"


                                Next

                                Dim vdetalleKardexNO_PAPEL As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                                Dim vdetalleKardexNO_PAPEL_CON_PORCENTAJE As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                                ' vdetalleKardexPAPEL collects the lines whose product is flagged
                                ' as paper. These lines never receive consignment or sale-exit
                                ' postings; they get only the consumption exit.
                                Dim vdetalleKardexPAPEL As New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                ' This loop runs one query per kardex line. The product code is
                                ' bound as a parameter, and a Nothing code is sent as an empty
                                ' string.
                                For Each p In BE.DetalleKardex

                                    Dim vSQLPapel As String = ""
                                    ' A product counts as paper only when exactly one row matches.
                                    vSQLPapel = "Select * From PRODUCTOS WHERE CODIGO_PRODUCTO= @codigo_producto and isnull(flag_papel,'N') = 'S' "

                                    cmd = db.GetSqlStringCommand(vSQLPapel)
                                    cmd.CommandTimeout = 100000000
                                    db.AddInParameter(cmd, "@codigo_producto", System.Data.DbType.String, If(p.Codigo_Producto, String.Empty))
                                    Dim dtPapel As New DataTable
                                    dtPapel = db.ExecuteDataSet(cmd, tr).Tables(0)

                                    ' Zero matching rows, or more than one, leave the line out of
                                    ' the paper list.
                                    If dtPapel.Rows.Count = 1 Then
                                        vdetalleKardexPAPEL.Add(p)
                                    End If

                                Next

                                ' This pass selects the non-consignment lines: a line is kept when
                                ' the query finds no consignment row for its product. The query
                                ' joins the product's idpersona to CONSIGNACION_PARAMETRO_PERSONA
                                ' and also requires a PRODUCTOS_CARACTERISTICAS row with IDITEM
                                ' 917.
                                For Each p In BE.DetalleKardex



                                    Dim vSQLPorcentaje As String = ""

                                    vSQLPorcentaje = "   select IsNull(x1.PORC_ASEGURADO,0) as Costo_porcentaje,x1.IdPersona " &
                                                        "	   from CONSIGNACION_PARAMETRO_PERSONA x1 WITH (NOLOCK)" &
                                                        "		Inner Join PRODUCTOS x3 With(NoLock) ON" &
                                                        "		   X3.idpersona = X1.IDPERSONA " &
                                                        "      Inner Join PRODUCTOS_CARACTERISTICAS x4 With(NoLock) On " &
                                                        "	x4.CODIGO_PRODUCTO = x3.CODIGO_PRODUCTO " &
                                                        "		 WHERE X3.CODIGO_PRODUCTO = @codigo_producto AND X4.IDITEM = 917 AND isnull(x3.flag_papel,'N') = 'N' "

                                    cmd = db.GetSqlStringCommand(vSQLPorcentaje)
                                    cmd.CommandTimeout = 100000000
                                    db.AddInParameter(cmd, "@codigo_producto", System.Data.DbType.String, If(p.Codigo_Producto, String.Empty))
                                    Dim dtCIPPorcentaje As New DataTable
                                    dtCIPPorcentaje = db.ExecuteDataSet(cmd, tr).Tables(0)

                                    If dtCIPPorcentaje.Rows.Count = 0 Then


                                        ' Paper products never return rows from the query above,
                                        ' because it requires flag_papel 'N'. This check is what
                                        ' keeps them out of vdetalleKardex2. Find searches the
                                        ' whole paper list on every pass, so p is added at most
                                        ' once, and only when no paper line has its product code.
                                        If vdetalleKardexPAPEL.Count > 0 Then

                                            For Each dpapel In vdetalleKardexPAPEL

                                                dpapel = vdetalleKardexPAPEL.Find(Function(ff)
                                                                                      Return (ff.Codigo_Producto = p.Codigo_Producto)
                                                                                  End Function)
                                                If dpapel Is Nothing Then
                                                    vdetalleKardex2.Add(p)
                                                    Exit For
                                                End If

                                            Next
                                        Else
                                            ' When there are no paper lines at all, every line
                                            ' without a consignment row is treated as a regular
                                            ' sale line.
                                            vdetalleKardex2.Add(p)
                                        End If

                                    End If

                                Next


                                ' This pass reruns the same query for each line. It keeps only
                                ' lines with exactly one consignment row, and records that row's
                                ' person and percentage on the line.
                                For Each pp In BE.DetalleKardex

                                    Dim vSQLPorcentaje As String = ""

                                    vSQLPorcentaje = "   select IsNull(x1.PORC_ASEGURADO,0) as Costo_porcentaje,x1.IdPersona " &
                                                     "	   from CONSIGNACION_PARAMETRO_PERSONA x1 WITH (NOLOCK)" &
                                                     "		Inner Join PRODUCTOS x3 With(NoLock) ON" &
                                                     "		   X3.idpersona = X1.IDPERSONA " &
                                                     "      Inner Join PRODUCTOS_CARACTERISTICAS x4 With(NoLock) On " &
                                                     "	x4.CODIGO_PRODUCTO = x3.CODIGO_PRODUCTO " &
                                                     "		 WHERE X3.CODIGO_PRODUCTO = @codigo_producto AND X4.IDITEM = 917 AND isnull(x3.flag_papel,'N') = 'N' "

                                    cmd = db.GetSqlStringCommand(vSQLPorcentaje)
                                    cmd.CommandTimeout = 100000000
                                    db.AddInParameter(cmd, "@codigo_producto", System.Data.DbType.String, If(pp.Codigo_Producto, String.Empty))
                                    Dim dtCIPPorcentaje As New DataTable
                                    dtCIPPorcentaje = db.ExecuteDataSet(cmd, tr).Tables(0)

                                    ' Only a line with exactly one consignment row enters
                                    ' vdetalleKardex. A line with two or more rows lands in
                                    ' neither this list nor vdetalleKardex2, so it gets no stock
                                    ' posting from these blocks.
                                    If dtCIPPorcentaje.Rows.Count = 1 Then

                                        ' vk ends up holding the IdPersona of the last matching
                                        ' line, which the consignment headers below take. Each
                                        ' line's consignment postings are made under its own
                                        ' person, kept in vkLinea.
                                        vk = Convert.ToInt32(dtCIPPorcentaje.Rows(0).Item("IdPersona").ToString)
                                        ' vkLinea is keyed by the line object itself. Every later
                                        ' lookup passes an object taken from vdetalleKardex, so
                                        ' each lookup finds the entry recorded here.
                                        vkLinea(pp) = vk
                                        ' Costo_porcentaje receives PORC_ASEGURADO, or 0 when it
                                        ' is NULL. It drives every consignment cost formula below.
                                        ' A percentage of 0 gives zero costs even on the postings
                                        ' that are valued with cost.
                                        pp.Costo_porcentaje = Convert.ToDecimal(dtCIPPorcentaje.Rows(0).Item("Costo_porcentaje").ToString)

                                        vdetalleKardex.Add(pp)

                                    End If

                                Next

                                ' This stays 0 when the branch has no row with FLAG_CONSIGNACION
                                ' 'S'.
                                Dim vIdAlmacen_Titan As Integer = 0

                                ' The consignment warehouse lookup and all consignment postings
                                ' happen only when at least one consignment line was found.
                                If vdetalleKardex.Count > 0 Then

                                    Dim vSQLAlmacenTitan As String = ""
                                    ' idSucursal is concatenated into the text. Zero rows, or more
                                    ' than one, leave vIdAlmacen_Titan at 0, and the postings
                                    ' below then use warehouse 0.
                                    vSQLAlmacenTitan = "SELECT T.IDALMACEN_CONSIGNACION FROM M_SUCURSALES T WITH(NOLOCK) Where T.IDSUCURSAL = " & BE.idSucursal & " AND T.FLAG_CONSIGNACION = 'S'"

                                    cmd = db.GetSqlStringCommand(vSQLAlmacenTitan)
                                    cmd.CommandTimeout = 100000000
                                    Dim dtSQLAlmacenTitan As New DataTable
                                    dtSQLAlmacenTitan = db.ExecuteDataSet(cmd, tr).Tables(0)

                                    If dtSQLAlmacenTitan.Rows.Count = 1 Then
                                        vIdAlmacen_Titan = Convert.ToInt32(dtSQLAlmacenTitan.Rows(0).Item("IDALMACEN_CONSIGNACION").ToString)
                                    End If

                                    ' Documents 001, 002, 003, 067 and 068 post three movements in
                                    ' order. First an exit from the consignment warehouse at zero
                                    ' cost (movement 65). Then an entry into the sale warehouse at
                                    ' the consignment cost (movement 67). Last an exit from the
                                    ' sale warehouse linked to the sale (movement 68).
                                    If BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "003" Or BE.Codigo_Documento = "067" Or BE.Codigo_Documento = "068" Then

                                        ' vcosto_total and vcostoD_total are shared by the entry
                                        ' loop and the sale-linked exit loop, and both are reset
                                        ' to 0 at the end of this block.
                                        Dim vClase_Detalle_aux = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                        Dim vcosto_total As Decimal
                                        Dim vcostoD_total As Decimal

                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            ' The assignment discards the new instance and points
                                            ' at the header object already in BE.CabeceraKardex,
                                            ' so each posting edits the same headers in place.
                                            ' Fields not reset here, such as Idtransaccion or
                                            ' Tipo_Persona, keep whatever an earlier posting left
                                            ' in them.
                                            vcabeceraKardex_aux = cabv
                                            ' The first posting takes the sale's own kardex header
                                            ' objects and points them at the consignment
                                            ' warehouse.
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen_Titan
                                            vcabeceraKardex_aux.Codigo_Documento = "008"
                                            vcabeceraKardex_aux.IdMovimiento = 65
                                            vcabeceraKardex_aux.Glosa = "SALIDA AUTOMATICA " & vGlosaSerie
                                            ' The person id is changed on both BE and the header
                                            ' because Kardex_DAO receives the whole BE.
                                            BE.Idpersona = 92641
                                            vcabeceraKardex_aux.IdPersona = 92641


                                            ' vcabeceraKardex ends up holding the same objects as
                                            ' BE.CabeceraKardex, in the same order.
                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        ' From here on, BE.DetalleKardex holds only consignment
                                        ' lines. The other lines survive only through
                                        ' vdetalleKardex2 and vdetalleKardexPAPEL.
                                        BE.DetalleKardex = vdetalleKardex

                                        For Each vClase_Detalle_aux In vdetalleKardex

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            ' The same DetalleKardexBE objects are reused across
                                            ' every posting in this method. The zero costs written
                                            ' here are overwritten by the next posting's cost
                                            ' calculation, so what each Nuevo_POS_Asincrono call
                                            ' receives depends on the order of these blocks.
                                            vdetalleKardex_item = vClase_Detalle_aux
                                            vdetalleKardex_item.Valor_manual = "S"
                                            vdetalleKardex_item.Costo_Movimiento = 0
                                            vdetalleKardex_item.Costo_MovimientoD = 0
                                            ' Each line is posted under its own consignor from
                                            ' vkLinea, while the header carries the person id set
                                            ' above.
                                            vdetalleKardex_item.IdPersona = vkLinea(vdetalleKardex_item)
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        ' BE is handed to Kardex_DAO with its header and detail
                                        ' lists swapped for this posting's lists. The second
                                        ' argument is 0 here, whereas the sale-linked exits pass
                                        ' vidtransaccion.
                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, 0, tr)


                                        ' New lists are created for the next posting, but they are
                                        ' filled with the same header and line objects, which
                                        ' still carry this posting's values until they are
                                        ' reassigned.
                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            vcabeceraKardex_aux = cabv
                                            ' The entry goes into the sale warehouse with no
                                            ' destination warehouse, under the consignor vk and
                                            ' Tipo_Persona 2.
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen
                                            vcabeceraKardex_aux.Idalmacen_destino = 0
                                            vcabeceraKardex_aux.Codigo_Documento = "007"
                                            vcabeceraKardex_aux.IdMovimiento = 67
                                            vcabeceraKardex_aux.Glosa = "INGRESO AUTOMATICA " & vGlosaSerie
                                            vcabeceraKardex_aux.Tipo_Persona = 2
                                            BE.Idpersona = vk
                                            vcabeceraKardex_aux.IdPersona = vk

                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        BE.DetalleKardex = vdetalleKardex

                                        For Each vClase_Detalle_aux In vdetalleKardex
                                            ' det is the first document line with the same product
                                            ' code. If two document lines share a code, every
                                            ' kardex line for that code takes the first line's
                                            ' subtotal.
                                            Dim det = BE.DetallesDocumento.Find(Function(tt)
                                                                                    Return (tt.Codigo_Producto = vClase_Detalle_aux.Codigo_Producto)
                                                                                End Function)

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            vdetalleKardex_item = vClase_Detalle_aux
                                            vdetalleKardex_item.Valor_manual = "S"

                                            ' When the sale has no exchange rate, the rate of the
                                            ' first payment movement is used. This throws when
                                            ' there are no movements. A rate that is still zero
                                            ' makes the decimal division on the next lines throw
                                            ' DivideByZeroException.
                                            If BE.Tipo_Cambio = 0 Then
                                                BE.Tipo_Cambio = BE.MovimientosDocumento(0).Tipo_Cambio
                                            End If
                                            ' The cost is the matching document line's subtotal
                                            ' times the consignment percent. For example, a
                                            ' subtotal of 200 at 60 gives 120, and at a rate of
                                            ' 3.75 the foreign cost is 32. A header discount of 10
                                            ' then multiplies these by 0.10, giving 12 and 3.2.
                                            ' Find returns the first detail with the same product
                                            ' code, and Nothing when there is none.
                                            vcosto_total = det.Importe_SubTotal * (vClase_Detalle_aux.Costo_porcentaje / 100)
                                            vcostoD_total = (det.Importe_SubTotal * (vClase_Detalle_aux.Costo_porcentaje / 100)) / BE.Tipo_Cambio

                                            If BE.Porc_descuento > 0 Then

                                                vcosto_total = vcosto_total * (BE.Porc_descuento / 100)
                                                vcostoD_total = vcostoD_total * (BE.Porc_descuento / 100)

                                            End If

                                            vdetalleKardex_item.Costo_Movimiento = vcosto_total
                                            vdetalleKardex_item.Costo_MovimientoD = vcostoD_total
                                            vdetalleKardex_item.IdPersona = vkLinea(vdetalleKardex_item)
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, 0, tr)


                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                                        ' Only the identifier of the entry posting at 519 is kept
                                        ' for accounting vouchers. The two exits around it are not
                                        ' added to vlistidKardexCab.
                                        vlistidKardexCab.Add(vnumreg4)

                                        ' The third posting points the same headers at the sale
                                        ' warehouse, links them to the sale through Idtransaccion,
                                        ' and places them under the customer id saved in vk2.
                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            vcabeceraKardex_aux = cabv
                                            vcabeceraKardex_aux.Idtransaccion = vidtransaccion
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen
                                            vcabeceraKardex_aux.Idalmacen_destino = 0
                                            vcabeceraKardex_aux.Codigo_Documento = "008"
                                            vcabeceraKardex_aux.IdMovimiento = 68
                                            vcabeceraKardex_aux.Glosa = "SALIDA AUTOMATICA " & vGlosaSerie
                                            vcabeceraKardex_aux.Tipo_Persona = 2
                                            BE.Idpersona = vk2
                                            vcabeceraKardex_aux.IdPersona = vk2

                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        BE.DetalleKardex = vdetalleKardex

                                        For Each vClase_Detalle_aux In vdetalleKardex
                                            Dim det = BE.DetallesDocumento.Find(Function(tt)
                                                                                    Return (tt.Codigo_Producto = vClase_Detalle_aux.Codigo_Producto)
                                                                                End Function)

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            vdetalleKardex_item = vClase_Detalle_aux
                                            ' The cost is recomputed with the same formula and
                                            ' discount as the entry, so this exit carries the same
                                            ' cost values. Unlike the entry, its lines use
                                            ' automatic valuation and are stamped with the sale
                                            ' id.
                                            vdetalleKardex_item.Valor_manual = "N"
                                            vdetalleKardex_item.idtransaccion = vidtransaccion

                                            vcosto_total = det.Importe_SubTotal * (vClase_Detalle_aux.Costo_porcentaje / 100)
                                            vcostoD_total = (det.Importe_SubTotal * (vClase_Detalle_aux.Costo_porcentaje / 100)) / BE.Tipo_Cambio

                                            If BE.Porc_descuento > 0 Then

                                                vcosto_total = vcosto_total * (BE.Porc_descuento / 100)
                                                vcostoD_total = vcostoD_total * (BE.Porc_descuento / 100)

                                            End If

                                            vdetalleKardex_item.Costo_Movimiento = vcosto_total

                                            vdetalleKardex_item.Costo_MovimientoD = vcostoD_total
                                            ' Unlike the entry and the first exit, each line here
                                            ' is posted under the customer, not under its
                                            ' consignor.
                                            vdetalleKardex_item.IdPersona = vk2
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        ' This is the only consignment posting called with
                                        ' vidtransaccion, and its identifier is not kept for
                                        ' vouchers.
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, vidtransaccion, tr)

                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                        ' The shared cost variables are cleared. The following
                                        ' block declares its own local cost variables inside each
                                        ' loop.
                                        vcosto_total = 0
                                        vcostoD_total = 0

                                    End If

                                    ' Document 003 also matches the block above, so for it these
                                    ' postings run after that block on the same, already changed
                                    ' header and detail objects. This block posts a return from
                                    ' the consignment warehouse (movement 66), then two entries
                                    ' into it: movement 23 at zero cost and movement 69 at the
                                    ' consignment cost.
                                    If BE.Codigo_Documento = "069" Or BE.Codigo_Documento = "003" Then

                                        ' For a 003 document, the headers arrive here still
                                        ' carrying the sale-linked exit's values, including
                                        ' Idtransaccion, which none of the three postings in this
                                        ' block resets. For a 069 document, they come straight
                                        ' from BE.
                                        Dim vClase_Detalle_aux_re = New DocumentoVentaAsincrono_BE.DetalleKardexBE

                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            vcabeceraKardex_aux = cabv
                                            ' The return leaves from the consignment warehouse
                                            ' under the consignor vk. Idalmacen_destino is not set
                                            ' in this loop, so it keeps whatever value the header
                                            ' already held.
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen_Titan
                                            vcabeceraKardex_aux.Codigo_Documento = "008"
                                            vcabeceraKardex_aux.IdMovimiento = 66
                                            vcabeceraKardex_aux.Glosa = "RETORNO AUTOMATICA " & vGlosaSerie
                                            vcabeceraKardex_aux.Tipo_Persona = 2
                                            BE.Idpersona = vk
                                            vcabeceraKardex_aux.IdPersona = vk

                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        BE.DetalleKardex = vdetalleKardex
                                        For Each vClase_Detalle_aux_re In BE.DetalleKardex
                                            Dim det = BE.DetallesDocumento.Find(Function(tt)
                                                                                    Return (tt.Codigo_Producto = vClase_Detalle_aux_re.Codigo_Producto)
                                                                                End Function)

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            vdetalleKardex_item = vClase_Detalle_aux_re
                                            vdetalleKardex_item.Valor_manual = "N"

                                            ' The cost uses the same subtotal-times-percent
                                            ' formula and the same header discount as the entry.
                                            ' BE.Tipo_Cambio is defaulted from the first payment
                                            ' only inside the 001/002/003/067/068 block, so for a
                                            ' 069 document the rate is used exactly as received.
                                            Dim vcosto_total As Decimal = det.Importe_SubTotal * (vClase_Detalle_aux_re.Costo_porcentaje / 100)
                                            Dim vcostoD_total As Decimal = (det.Importe_SubTotal * (vClase_Detalle_aux_re.Costo_porcentaje / 100)) / BE.Tipo_Cambio

                                            If BE.Porc_descuento > 0 Then

                                                vcosto_total = vcosto_total * (BE.Porc_descuento / 100)
                                                vcostoD_total = vcostoD_total * (BE.Porc_descuento / 100)

                                            End If

                                            vdetalleKardex_item.Costo_Movimiento = vcosto_total

                                            vdetalleKardex_item.Costo_MovimientoD = vcostoD_total
                                            vdetalleKardex_item.IdPersona = vkLinea(vdetalleKardex_item)
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, 0, tr)
                                        ' The return posting's identifier is queued so its
                                        ' accounting voucher is generated after commit.
                                        vlistidKardexCab.Add(vnumreg4)

                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            vcabeceraKardex_aux = cabv
                                            vcabeceraKardex_aux.Codigo_Documento = "007"
                                            ' The first re-entry into the consignment warehouse
                                            ' has zero cost and manual valuation. Its identifier
                                            ' is overwritten by the next posting, so it gets no
                                            ' voucher.
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen_Titan
                                            vcabeceraKardex_aux.Idalmacen_destino = 0
                                            vcabeceraKardex_aux.IdMovimiento = 23
                                            vcabeceraKardex_aux.Glosa = "INGRESO AUTOMATICA " & vGlosaSerie
                                            vcabeceraKardex_aux.Tipo_Persona = 2
                                            BE.Idpersona = vk
                                            vcabeceraKardex_aux.IdPersona = vk

                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        BE.DetalleKardex = vdetalleKardex

                                        For Each vClase_Detalle_aux_re In BE.DetalleKardex
                                            Dim det = BE.DetallesDocumento.Find(Function(tt)
                                                                                    Return (tt.Codigo_Producto = vClase_Detalle_aux_re.Codigo_Producto)
                                                                                End Function)

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            vdetalleKardex_item = vClase_Detalle_aux_re
                                            vdetalleKardex_item.Valor_manual = "S"
                                            vdetalleKardex_item.Costo_Movimiento = 0
                                            vdetalleKardex_item.Costo_MovimientoD = 0
                                            vdetalleKardex_item.IdPersona = vkLinea(vdetalleKardex_item)
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, 0, tr)


                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                        For Each cabv In BE.CabeceraKardex

                                            vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                            vcabeceraKardex_aux = cabv
                                            vcabeceraKardex_aux.Codigo_Documento = "007"
                                            ' The second re-entry goes into the same consignment
                                            ' warehouse under the consignor, this time valued with
                                            ' the consignment cost computed below.
                                            vcabeceraKardex_aux.IdAlmacen = vIdAlmacen_Titan
                                            vcabeceraKardex_aux.Idalmacen_destino = 0
                                            vcabeceraKardex_aux.IdMovimiento = 69
                                            vcabeceraKardex_aux.Glosa = "INGRESO AUTOMATICA " & vGlosaSerie
                                            vcabeceraKardex_aux.Tipo_Persona = 2
                                            BE.Idpersona = vk
                                            vcabeceraKardex_aux.IdPersona = vk

                                            vcabeceraKardex.Add(vcabeceraKardex_aux)

                                        Next

                                        BE.DetalleKardex = vdetalleKardex

                                        For Each vClase_Detalle_aux_re In BE.DetalleKardex
                                            Dim det = BE.DetallesDocumento.Find(Function(tt)
                                                                                    Return (tt.Codigo_Producto = vClase_Detalle_aux_re.Codigo_Producto)
                                                                                End Function)

                                            vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                            vdetalleKardex_item = vClase_Detalle_aux_re
                                            vdetalleKardex_item.Valor_manual = "N"

                                            Dim vcosto_total As Decimal = det.Importe_SubTotal * (vClase_Detalle_aux_re.Costo_porcentaje / 100)
                                            Dim vcostoD_total As Decimal = (det.Importe_SubTotal * (vClase_Detalle_aux_re.Costo_porcentaje / 100)) / BE.Tipo_Cambio

                                            If BE.Porc_descuento > 0 Then

                                                vcosto_total = vcosto_total * (BE.Porc_descuento / 100)
                                                vcostoD_total = vcostoD_total * (BE.Porc_descuento / 100)

                                            End If

                                            vdetalleKardex_item.Costo_Movimiento = vcosto_total

                                            vdetalleKardex_item.Costo_MovimientoD = vcostoD_total
                                            vdetalleKardex_item.IdPersona = vkLinea(vdetalleKardex_item)
                                            vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                        Next

                                        BE.CabeceraKardex = vcabeceraKardex
                                        BE.DetalleKardex = vdetalleKardex_Aux
                                        ' This final posting of the block also gets no voucher,
                                        ' because only the return's identifier was queued.
                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, 0, tr)


                                        vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                        vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                    End If


                                End If

                                ' The regular sale exit covers the lines with no consignment row
                                ' and no paper flag. It runs whether or not a consignment block
                                ' ran before it, and it reuses the same header objects those
                                ' blocks edited.
                                If vdetalleKardex2.Count > 0 Then
                                    For Each cabsalida In BE.CabeceraKardex

                                        vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                        ' The regular sale exit is posted under the customer id as
                                        ' movement 3, linked to this sale.
                                        vcabeceraKardex_aux = cabsalida
                                        vcabeceraKardex_aux.Idtransaccion = vidtransaccion
                                        vcabeceraKardex_aux.IdAlmacen = vIdAlmacen
                                        vcabeceraKardex_aux.Codigo_Documento = "008"
                                        vcabeceraKardex_aux.Glosa = "SALIDA POR VENTA " & vGlosaSerie
                                        vcabeceraKardex_aux.IdMovimiento = 3
                                        vcabeceraKardex_aux.Tipo_Persona = 1
                                        vcabeceraKardex_aux.Idalmacen_destino = 0
                                        BE.Idpersona = vk2
                                        ' Only this exit sets Tipo_Persona 1; the other postings
                                        ' that set it use 2.
                                        vcabeceraKardex_aux.IdPersona = BE.Idpersona

                                        vcabeceraKardex.Add(vcabeceraKardex_aux)

                                    Next

                                    BE.DetalleKardex = vdetalleKardex2
                                    vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                    ' Each line is stamped with the sale id and the customer
                                    ' person. Its cost comes from a query for that line, not from
                                    ' the consignment percentage.
                                    For Each el In BE.DetalleKardex
                                        vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                        vdetalleKardex_item = el
                                        vdetalleKardex_item.idtransaccion = vidtransaccion
                                        vdetalleKardex_item.Valor_manual = "N"
                                        vdetalleKardex_item.IdPersona = vk2


                                        ' The result columns hold line totals, not unit costs: the
                                        ' costing function's value times the quantity. For
                                        ' example, 5 × 3 gives 15, and divided by a selling rate
                                        ' of 3.75 gives 4 in foreign currency. Both functions and
                                        ' the exchange rate use the current server date, not the
                                        ' sale date.
                                        Dim vSql_Costo As String = " Select IsNull(dbo.OBTIENECOSTOFECHA(1," & vIdAlmacen & ",GETDATE(),@codigo_producto,'01'),0) * " & vdetalleKardex_item.Cantidad & " As Costo_unitarioMN, (IsNull(dbo.ObtieneCostoKardex(1,YEAR(GETDATE()),GETDATE()," & vIdAlmacen & ",@codigo_producto,'01'),0) * " & vdetalleKardex_item.Cantidad & ") / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) As Costo_unitarioME  "

                                        ' vIdAlmacen and the quantity are concatenated into the
                                        ' text; only the product code is a parameter. The
                                        ' local-currency column comes from OBTIENECOSTOFECHA and
                                        ' the foreign one from ObtieneCostoKardex, so the two
                                        ' costs are computed by different functions.
                                        cmd = db.GetSqlStringCommand(vSql_Costo)
                                        cmd.CommandTimeout = 100000000
                                        db.AddInParameter(cmd, "@codigo_producto", System.Data.DbType.String, If(vdetalleKardex_item.Codigo_Producto, String.Empty))

                                        Dim vdtCostoProducto As New DataTable
                                        vdtCostoProducto = db.ExecuteDataSet(cmd, tr).Tables(0)

                                        ' Both costs are read as text and converted back to
                                        ' Decimal. When the query yields no row, the line is
                                        ' posted with zero costs.
                                        If vdtCostoProducto.Rows.Count > 0 And Not vdtCostoProducto Is Nothing Then
                                            vdetalleKardex_item.Costo_Movimiento = Convert.ToDecimal(vdtCostoProducto.Rows(0).Item("Costo_unitarioMN").ToString)
                                            vdetalleKardex_item.Costo_MovimientoD = Convert.ToDecimal(vdtCostoProducto.Rows(0).Item("Costo_unitarioME").ToString)
                                        Else
                                            vdetalleKardex_item.Costo_Movimiento = 0
                                            vdetalleKardex_item.Costo_MovimientoD = 0
                                        End If

                                        vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                    Next

                                    BE.CabeceraKardex = vcabeceraKardex
                                    BE.DetalleKardex = vdetalleKardex_Aux
                                    ' The sale exit is posted only when the first header's glosa
                                    ' had text beyond "SALIDA POR VENTA". Otherwise these lines
                                    ' get no stock movement.
                                    If vGlosaSerie.Trim.Length > 0 Then

                                        vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, vidtransaccion, tr)

                                    End If

                                    ' The lists are replaced even when the glosa check skipped the
                                    ' posting, so the paper block starts from empty lists.
                                    vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                    vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                End If

                                If vdetalleKardexPAPEL.Count > 0 Then

                                    ' Paper lines are posted as a consumption exit (movement 33)
                                    ' from the sale warehouse, costed the same way as the sale
                                    ' exit.
                                    For Each cabkardex In BE.CabeceraKardex

                                        vcabeceraKardex_aux = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
                                        vcabeceraKardex_aux = cabkardex
                                        ' Paper lines are linked to the sale and posted under the
                                        ' customer vk2 with Tipo_Persona 2. Unlike the sale exit,
                                        ' they are posted whatever the glosa holds.
                                        vcabeceraKardex_aux.Idtransaccion = vidtransaccion
                                        vcabeceraKardex_aux.IdAlmacen = vIdAlmacen
                                        vcabeceraKardex_aux.Codigo_Documento = "008"
                                        vcabeceraKardex_aux.Glosa = "SALIDA POR CONSUMO DE " & vGlosaSerie
                                        vcabeceraKardex_aux.IdMovimiento = 33
                                        vcabeceraKardex_aux.Tipo_Persona = 2
                                        vcabeceraKardex_aux.Idalmacen_destino = 0
                                        BE.Idpersona = vk2
                                        vcabeceraKardex_aux.IdPersona = BE.Idpersona
                                        vcabeceraKardex.Add(vcabeceraKardex_aux)

                                    Next

                                    BE.DetalleKardex = vdetalleKardexPAPEL
                                    vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

                                    For Each el In BE.DetalleKardex

                                        vdetalleKardex_item = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                                        vdetalleKardex_item = el
                                        vdetalleKardex_item.idtransaccion = vidtransaccion
                                        vdetalleKardex_item.Valor_manual = "N"
                                        vdetalleKardex_item.IdPersona = vk2

                                        Dim vSql_Costo As String = " Select IsNull(dbo.OBTIENECOSTOFECHA(1," & vIdAlmacen & ",GETDATE(),@codigo_producto,'01'),0) * " & vdetalleKardex_item.Cantidad & " As Costo_unitarioMN, (IsNull(dbo.ObtieneCostoKardex(1,YEAR(GETDATE()),GETDATE()," & vIdAlmacen & ",@codigo_producto,'01'),0) * " & vdetalleKardex_item.Cantidad & ") / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) As Costo_unitarioME  "

                                        cmd = db.GetSqlStringCommand(vSql_Costo)
                                        cmd.CommandTimeout = 100000000
                                        db.AddInParameter(cmd, "@codigo_producto", System.Data.DbType.String, If(vdetalleKardex_item.Codigo_Producto, String.Empty))

                                        Dim vdtCostoProducto As New DataTable
                                        vdtCostoProducto = db.ExecuteDataSet(cmd, tr).Tables(0)

                                        If vdtCostoProducto.Rows.Count > 0 And Not vdtCostoProducto Is Nothing Then
                                            vdetalleKardex_item.Costo_Movimiento = Convert.ToDecimal(vdtCostoProducto.Rows(0).Item("Costo_unitarioMN").ToString)
                                            vdetalleKardex_item.Costo_MovimientoD = Convert.ToDecimal(vdtCostoProducto.Rows(0).Item("Costo_unitarioME").ToString)
                                        Else
                                            vdetalleKardex_item.Costo_Movimiento = 0
                                            vdetalleKardex_item.Costo_MovimientoD = 0
                                        End If
                                        vdetalleKardex_Aux.Add(vdetalleKardex_item)

                                    Next

                                    BE.CabeceraKardex = vcabeceraKardex
                                    BE.DetalleKardex = vdetalleKardex_Aux
                                    ' The paper exit's identifier is not queued for vouchers.
                                    vnumreg4 = Kardex_DAO.Nuevo_POS_Asincrono(BE, vidtransaccion, tr)
                                    vcabeceraKardex = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)
                                    vdetalleKardex_Aux = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)
                                End If

                                vGlosaSerie = ""

                                ' Nuevo_Detalle2's Boolean result is not acted on. A gift-card
                                ' failure stops the sale only if it throws.
                                If Not IsNothing(BE.DetalleGiftCard) Then
                                    If BE.DetalleGiftCard.Count > 0 Then
                                        ' Each gift-card detail is tagged with the new sale id
                                        ' before it is saved.
                                        For Each d In BE.DetalleGiftCard
                                            d.idtransaccion = vidtransaccion

                                        Next


                                        If Gift_Card_Sede_Central_DAO.Nuevo_Detalle2(BE, True, tr) = True Then

                                        End If


                                    End If

                                End If


                            Else
                                ' Without kardex headers no posting runs, so vnumreg4 is cleared
                                ' and the gift-card detail is saved the same way as in the stock
                                ' branch.
                                vnumreg4 = 0
                                If Not IsNothing(BE.DetalleGiftCard) Then

                                    If BE.DetalleGiftCard.Count > 0 Then

                                        For Each d In BE.DetalleGiftCard
                                            d.idtransaccion = vidtransaccion

                                        Next

                                        If Gift_Card_Sede_Central_DAO.Nuevo_Detalle2(BE, True, tr) = True Then

                                        End If

                                    End If

                                End If

                            End If

                            ' Consumed vouchers are saved through ValesConsumo_DAO on the same
                            ' transaction, but only when the list is non-null and non-empty. They
                            ' are handled separately from ValesUtilizados and from the payment
                            ' vouchers updated in the movement batch.
                            If Not IsNothing(BE.ValesConsumidos) Then
                                If BE.ValesConsumidos.Count > 0 Then
                                    ValesConsumo_DAO.nuevo2(BE, vidtransaccion, tr)
                                End If
                            End If


                            ' vnumreg now counts rows touched by the movement batch, including
                            ' voucher updates.
                            vnumreg = 0

                            ' The movement batch runs only now, after all stock postings, bound to
                            ' the full vparamsMov list. An empty vsql2 leaves vnumreg at 0.
                            If Not vsql2 = "" Then
                                cmd = db.GetSqlStringCommand(vsql2)
                                cmd.CommandTimeout = 100000000
                                AsignarParametrosVenta(cmd, vparamsMov)
                                vnumreg = db.ExecuteNonQuery(cmd, tr)
                            End If


                            If vnumreg >= vcont2 Then


                                Dim newnumreg2 As Integer = 0

                                ' The mirror rows run as a single command after the movement
                                ' batch, so the '006' rows are stored after this sale's own
                                ' movements. newnumreg2 stays 0 when nothing was queued.
                                If Not sql_caja2 = "" Then
                                    cmd = db.GetSqlStringCommand(sql_caja2)
                                    cmd.CommandTimeout = 100000000
                                    AsignarParametrosVenta(cmd, vparamsCaja)

                                    newnumreg2 = db.ExecuteNonQuery(cmd, tr)

                                    Dim sqlacuenta = ""

                                    ' Only payments whose form is '004' update the referenced
                                    ' document's header in this loop.
                                    For Each d In BE.MovimientosDocumento
                                        If d.Codigo_Forma_PagoVenta = "004" Then

                                            ' This sums every movement stored on the referenced
                                            ' transaction, including the '006' rows inserted just
                                            ' above. When that sum reaches this sale's total, the
                                            ' referenced document gets state '12', otherwise '03'.
                                            ' For example, 50 + 70 = 120 against a total of 100
                                            ' gives '12'.
                                            vsql2 = "SELECT ISNULL(sum(IMPORTE),0) AS IMPORTE_ACUENTA FROM MOVIMIENTO_DOCUMENTO WITH(NOLOCK) WHERE IDTRANSACCION = " & d.Codigo_Movimiento_Caja_Ref

                                            cmd = db.GetSqlStringCommand(vsql2)
                                            cmd.CommandTimeout = 100000000
                                            Dim vdt2 As DataTable = db.ExecuteDataSet(cmd, tr).Tables(0)

                                            vsql2 = ""
                                            cmd.Dispose()

                                            ' An aggregate without GROUP BY always returns one
                                            ' row, so Rows(0) exists even when the referenced
                                            ' transaction has no movements. The sum is then 0, and
                                            ' the state stays '03' unless the sale total is 0 or
                                            ' less.
                                            Dim vimporteacuenta As Decimal = System.Convert.ToDecimal(vdt2.Rows(0).Item("IMPORTE_ACUENTA").ToString)
                                            Dim vest = "03"

                                            If vimporteacuenta >= BE.Importe_Total Then
                                                vest = "12"
                                            End If
                                            ' sqlacuenta is replaced on each '004' payment, so
                                            ' when several exist only the last one's UPDATE runs.
                                            sqlacuenta = " UPDATE CABECERA_DOCUMENTO SET  IMPORTE_ACUENTA= " & vimporteacuenta & ",  CODIGO_ESTADO = '" & vest & "',  FECHA_CANCELACION=GETDATE()  WHERE  idtransaccion='" & d.Codigo_Movimiento_Caja_Ref & "' "

                                        End If

                                    Next

                                    ' The state update runs at most once, and its affected-row
                                    ' count in vresultA is not checked.
                                    If sqlacuenta.Length > 0 Then
                                        cmd = db.GetSqlStringCommand(sqlacuenta)
                                        cmd.CommandTimeout = 100000000
                                        Dim vresultA As Integer
                                        vresultA = db.ExecuteNonQuery(cmd, tr)
                                        cmd.Dispose()

                                    End If

                                End If


                                ' This holds when every queued '006' row was inserted. With no
                                ' referenced payments, both counts are 0 and bank movements are
                                ' still recorded.
                                If newnumreg2 >= vcont Then

                                    ' BE.MovimientoCuentaBanco must be non-null here. Every entry
                                    ' is stamped with the sale id, even the ones that are not
                                    ' saved. The credit-note flag must be exactly "N", so any
                                    ' other value, including Nothing, skips all entries.
                                    For Each d In BE.MovimientoCuentaBanco

                                        d.Idtransaccion = vidtransaccion
                                        If BE.Flag_notacredito = "N" Then
                                            If d.Importe > 0 Then
                                                ' This appends the series padded to three digits and
                                                ' the number padded to seven. For example, series 1
                                                ' and number 456 give " - 001-0000456". Bank
                                                ' movements are recorded only for non-credit-note
                                                ' sales and positive amounts.
                                                d.Descripcion = $"{d.Descripcion} - {BE.Numero_Serie.ToString("000")}-{BE.Numero_Documento.ToString("0000000")}"
                                                ' Nuevo2 runs on the same transaction, and its
                                                ' result is not checked.
                                                Dim newr1 = Movimiento_Cuenta_Banco_DAO.Nuevo2(d, BE, tr)
                                            End If

                                        End If

                                    Next

                                    ' BE.Idtransaccion is set before the invoice step, so
                                    ' NuevoFacturaElectronica, which receives BE, db and tr, has
                                    ' the sale id in BE.
                                    BE.Idtransaccion = vidtransaccion


                                    ' When numbering by cash register is on for a non-manual sale,
                                    ' the document counter update is skipped.
                                    If System.Configuration.ConfigurationManager.AppSettings("flag_numerador_caja") = "S" And BE.Flag_pos_manual = "N" Then


                                        If System.Configuration.ConfigurationManager.AppSettings("IsFacElectronica") = "1" Or BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "002" Then

                                            ' The electronic invoice runs on the same transaction.
                                            ' A False result skips the commit, and control falls
                                            ' through to the rollback.
                                            Dim reg4 As Boolean = NuevoFacturaElectronica(BE, db, tr)

                                            If reg4 = True Then


                                                ' Accounting vouchers are generated after commit and
                                                ' outside the transaction. A failure there leaves
                                                ' the sale committed and still raises an exception
                                                ' to the caller.
                                                tr.Commit()

                                                ' Each queued posting id gets its voucher through
                                                ' Kardex_DAO without tr, one call at a time and in
                                                ' queue order: the consignment entry first, then the
                                                ' return.
                                                If vlistidKardexCab.Count > 0 Then

                                                    For Each _item In vlistidKardexCab

                                                        Kardex_DAO.Genera_Voucher_Contable_Kardex_Movimiento(_item)

                                                    Next

                                                End If

                                                Return vidtransaccion


                                            End If


                                        Else
                                            ' This branch commits without an electronic invoice
                                            ' and then generates the vouchers the same way.
                                            tr.Commit()

                                            If vlistidKardexCab.Count > 0 Then

                                                For Each _item In vlistidKardexCab

                                                    Kardex_DAO.Genera_Voucher_Contable_Kardex_Movimiento(_item)

                                                Next

                                            End If

                                            Return vidtransaccion


                                        End If

                                    Else


                                        ' When the document counter cannot be updated, nothing
                                        ' else runs and control reaches the rollback at the end.
                                        If (Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, CInt(BE.Documento), tr, Nothing, "", BE.idSucursal)) Then

                                            ' On the counter-update path, the invoice result
                                            ' decides only whether vouchers are generated and
                                            ' whether the gift POS record is written. Both
                                            ' outcomes commit the sale.
                                            Dim reg4 As Boolean = NuevoFacturaElectronica(BE, db, tr)

                                            If reg4 = True Then


                                                tr.Commit()

                                                If vlistidKardexCab.Count > 0 Then

                                                    For Each _item In vlistidKardexCab

                                                        Kardex_DAO.Genera_Voucher_Contable_Kardex_Movimiento(_item)

                                                    Next

                                                End If

                                                Return vidtransaccion


                                            Else
                                                ' When the electronic invoice fails after the
                                                ' counter update, the sale is still committed and
                                                ' the gift POS record is written outside the
                                                ' transaction. No accounting vouchers are generated
                                                ' on this path.
                                                tr.Commit()
                                                ' Gift_Pos_DAO.Nuevo2 is called only on this path,
                                                ' with Nothing passed in place of the transaction.
                                                Gift_Pos_DAO.Nuevo2(BE, vidtransaccion, Nothing)


                                                Return vidtransaccion

                                            End If


                                        End If

                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' Every unmet check above, such as no header row, no detail rows or a failed
                    ' invoice on the numerator branch, ends here with all work undone.
                    tr.Rollback()
                    Return ""


                Catch ex As Exception
                    BE.IdAuditoria = 0
                    ' The rollback undoes every write made through tr, including those sent
                    ' through Kardex_DAO, Gift_Card_Sede_Central_DAO, ValesConsumo_DAO and
                    ' Movimiento_Cuenta_Banco_DAO, since each was given tr.
                    tr.Rollback()
                    ' The caller gets only the transaction id and the stack trace; the original
                    ' exception message and type are not carried over.
                    Throw New Exception("idtran:" & vidtransaccion & "-" & ex.StackTrace)
                End Try

            End Using
        Catch ex As Exception
            ' This rethrow keeps only the message text, so the caller sees "idtran:N-" followed by
            ' the inner stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    Private Shared Function AgregarParametroVenta(ByVal lista As List(Of KeyValuePair(Of String, Object)), ByVal valor As Object) As String
        Dim nombre As String = "@p" & lista.Count.ToString()
        If valor Is Nothing Then
            valor = String.Empty
        ElseIf TypeOf valor Is Char Then
            ' A Char is turned into a one-character string before it is stored.
            valor = valor.ToString()
        End If
        lista.Add(New KeyValuePair(Of String, Object)(nombre, valor))
        Return nombre
    End Function

    ''' <summary>
    ''' Only the name and value are set, so the provider infers each parameter's type from its
    ''' value.
    ''' </summary>
    Private Shared Sub AsignarParametrosVenta(ByVal cmd As DbCommand, ByVal lista As List(Of KeyValuePair(Of String, Object)))
        ' Binds every collected value to cmd under its own name. Because the names match the
        ' placeholders, the statement does not rely on the order of the list. An entry holding
        ' DBNull.Value is sent as SQL NULL.
        For Each par As KeyValuePair(Of String, Object) In lista
            Dim vparam As DbParameter = cmd.CreateParameter()
            vparam.ParameterName = par.Key
            vparam.Value = par.Value
            cmd.Parameters.Add(vparam)
        Next
    End Sub

#End Region

End Class
