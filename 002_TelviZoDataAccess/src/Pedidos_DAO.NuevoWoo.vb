Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities.Pedidos_BE
Imports System.Reflection.Emit.OpCodes

Partial Public Class Pedidos_DAO


    ''' <summary>
    ''' Returns True only after a commit. It writes an audit movement and an order header, then adds
    ''' one derived detail line for each supply parameter whose brand and company match products in
    ''' BE.Detalles. If the audit call or the header insert does not succeed, the function returns
    ''' its default False without reaching Commit. Any exception rolls back and is rethrown as a
    ''' plain Exception that carries only the message.
    ''' </summary>
    Public Function nuevo_Woo(ByVal BE As Pedidos_BE) As Boolean
        Dim conPedidos As New SqlDatabase(General.Conexion)
        Dim identidad As Integer
        Dim sql As String = ""
        Dim dtDatos As DataTable
        Dim cmdPedidos As Data.Common.DbCommand
        Try
            ' The Using block disposes the connection when it exits, whether the method returns or
            ' throws.
            Using conexionPedidos As Data.Common.DbConnection = conPedidos.CreateConnection
                conexionPedidos.Open()
                Dim transactionPed As Common.DbTransaction = conexionPedidos.BeginTransaction

                Try

                    ' IDAUDITORIA is reset before the audit call. The header insert later writes
                    ' whatever value BE.IDAUDITORIA holds at that point.
                    BE.IDAUDITORIA = 0
                    ' The order is created only when the audit movement is recorded inside the
                    ' same transaction.
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 1, "NUEVO PEDIDO", transactionPed) = True Then



                        ' Each row ties a company and a brand to a product code and a percentage
                        ' in valor_parametro. These rows drive the detail lines generated further
                        ' down.
                        sql = "select a.idparametro,a.idempresa,a.codigo_marca,b.codigo_producto,b.valor_parametro from parametro_suministro_mayorista_cabecera a  " &
                            "with (nolock)inner join parametro_suministro_mayorista_detalle b  " &
                              "with (nolock) on a.idparametro=b.idparametro "


                        cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                        cmdPedidos.CommandTimeout = 100000000
                        dtDatos = conPedidos.ExecuteDataSet(cmdPedidos).Tables(0)

                        Dim dtHistorial As New DataTable

                        ' Holds one row per incoming detail, tagged with the product's brand and
                        ' the order's company, so quantities can later be summed per brand and
                        ' company.
                        dtHistorial.Columns.Add("idpedido", GetType(Integer))
                        dtHistorial.Columns.Add("contador")
                        dtHistorial.Columns.Add("MARCA", GetType(Integer))
                        dtHistorial.Columns.Add("CODIGO_PRODUCTO")
                        dtHistorial.Columns.Add("CANTIDAD", GetType(Integer))
                        dtHistorial.Columns.Add("IDEMPRESA", GetType(Integer))


                        dtHistorial.AcceptChanges()

                        Dim dtRow As DataRow
                        Dim IDPEDIDO As Integer
                        Dim cont As Integer
                        Dim contador As Integer
                        Dim marca As Integer

                        Dim IDEMPRESAA As Integer


                        ' This value is only provisional. It is replaced by the identity read
                        ' right after the header insert.
                        sql = "SELECT isnull(max(idpedido),0)+1 as pedido from PEDIDO_CABECERA WITH(NOLOCK) "


                        cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                        cmdPedidos.CommandTimeout = 100000000
                        IDPEDIDO = conPedidos.ExecuteScalar(cmdPedidos)
                        cmdPedidos.Dispose()

                        ' UPDLOCK with HOLDLOCK inside the transaction keeps the lock on this
                        ' company's range until commit or rollback, so concurrent callers for the
                        ' same company wait here. A zero BE.IDEMPRESA falls back to the idempresa
                        ' app setting, the same as in the insert below.
                        sql = "SELECT isnull(max(numero_pedido),0) as pedido from PEDIDO_CABECERA WITH(UPDLOCK, HOLDLOCK) where idempresa='" & IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA) & "'"

                        cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                        cmdPedidos.CommandTimeout = 100000000
                        cont = conPedidos.ExecuteScalar(cmdPedidos, transactionPed)
                        ' A company with no orders starts at 10000. Otherwise the next number
                        ' follows the maximum, so 10457 gives 10458.
                        If cont = 0 Then
                            cont = 10000
                        Else
                            cont = cont + 1
                        End If

                        cmdPedidos.Dispose()

                        sql = ""
                        ' Zero-valued optional ids become SQL NULL, and a zero company or branch
                        ' falls back to app settings. Document '006', payment '010', state '01',
                        ' interface 3, zero amounts and zero freight are fixed values. The
                        ' warehouse comes from the sys_parametro_net subquery. Text fields are
                        ' passed as parameters below.
                        sql += "insert into pedido_cabecera (FECHA,fecha_vencimiento,idlocal,IDEMPRESA,NUMERO_SERIE	 ,NUMERO_PEDIDO	 ,CODIGO_DOCUMENTO	 ,IDPERSONA	 ,CODIGO_MONEDA	 ,CODIGO_FORPAG	 ,IDALMACEN	 ,IDVENDEDOR	 ,IDSUCURSAL	 ,IDLISTA	 ,PORCENTAJE_IMPUESTO	 ,IMPORTE_NETO	 ,IMPORTE_DESCUENTO	 ,IMPORTE_IMPUESTO	 ,IMPORTE_TOTAL	 ,CODIGO_DOCUMENTO_GENERAR	 ,IMPORTE_INAFECTO	 ,COMENTARIO	 ,FLAG_APROBADO	 ,CODIGO_ESTADO	 ,IDAUDITORIA	 ,ORDEN_CLIENTE,DESCUENTO_IMPORTE," +
"FLAG_PRECIO_IMPONIBLE,IDPERSONA_CAJERO,TIPO_CAMBIO,UBIGEO_DINET,IDAGENCIA,IDPEDIDO_TIPO,IDINTERFACE_PEDIDO,IDTIPO_TRANSFERENCIA,FLAG_CANJE_LETRAS,IDECOMMERCE,IDORDER,IDPERSONA_LOCAL,IMPORTE_FLETE)	" +
  "  values('" & Left(MiFecha(BE.FECHA), 8) & "'" +
      ",'" & Left(MiFecha(BE.FECHA_VENCIMIENTO), 8) & "'" +
      "," & IIf(BE.IDLOCAL = 0, "NULL", BE.IDLOCAL) & "" +
      "," & IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA) & "" +
  "," & BE.NUMERO_SERIE & "" +
      "," & cont & "" +
      ",'006'" +
      "," & BE.IDPERSONA & "" +
      ",@CODIGO_MONEDA" +
      ",'010'" +
      ",( select DATO FROM sys_paRAMETRO_NET  with (nolock) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION SUMINISTROS')" +
      "," & BE.IDVENDEDOR & "" +
      "," & IIf(BE.IDSUCURSAL = 0, System.Configuration.ConfigurationManager.AppSettings("idsucursal"), BE.IDSUCURSAL) & "" +
      "," & IIf(BE.IDLISTA = 0, "NULL", BE.IDLISTA) & "" +
      ",'" & BE.PORCENTAJE_IMPUESTO & "'" +
      ",'0'" +
      ",'0'" +
      ",'0'" +
      ",'0'" +
  ",@CODIGO_DOCUMENTO_GENERAR" +
      ",'0'" +
      ",@COMENTARIO" +
      ",@FLAG_APROBADO" +
      ",'01'" +
      ",'" & BE.IDAUDITORIA & "'" +
      ",@ORDEN_CLIENTE" +
      ",'0'" +
      ",@FLAG_PRECIO_IMPONIBLE" +
        "," & IIf(BE.IDPERSONA_CAJERO = 0, "NULL", BE.IDPERSONA_CAJERO) & "" +
        "," & IIf(BE.TIPO_CAMBIO = 0, "NULL", BE.TIPO_CAMBIO) & "" +
        ",@UBIGEO_DINET" +
      "," & BE.IDAGENCIA & "" +
      "," & BE.IDPEDIDO_TIPO & "" +
      ",3" +
        "," & IIf(BE.IDTIPO_TRANSFERENCIA = 0, "NULL", BE.IDTIPO_TRANSFERENCIA) & "" +
        ",@FLAG_CANJE_LETRAS" +
      "," & BE.IDECOMMERCE & "" +
      "," & BE.IDORDER & "" +
      "," & BE.IDPERSONA_LOCAL & "" +
        ",0.0" +
      ")"

                        cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                        cmdPedidos.CommandTimeout = 100000000
                        conPedidos.AddInParameter(cmdPedidos, "@COMENTARIO", DbType.String, BE.COMENTARIO & "")
                        conPedidos.AddInParameter(cmdPedidos, "@ORDEN_CLIENTE", DbType.String, BE.ORDEN_CLIENTE & "")
                        conPedidos.AddInParameter(cmdPedidos, "@CODIGO_MONEDA", DbType.String, BE.CODIGO_MONEDA & "")
                        conPedidos.AddInParameter(cmdPedidos, "@CODIGO_DOCUMENTO_GENERAR", DbType.String, BE.CODIGO_DOCUMENTO_GENERAR & "")
                        conPedidos.AddInParameter(cmdPedidos, "@FLAG_APROBADO", DbType.String, BE.FLAG_APROBADO & "")
                        conPedidos.AddInParameter(cmdPedidos, "@FLAG_PRECIO_IMPONIBLE", DbType.String, BE.FLAG_PRECIO_IMPONIBLE & "")
                        conPedidos.AddInParameter(cmdPedidos, "@UBIGEO_DINET", DbType.String, BE.UBIGEO_DINET & "")
                        conPedidos.AddInParameter(cmdPedidos, "@FLAG_CANJE_LETRAS", DbType.String, BE.FLAG_CANJE_LETRAS & "")
                        ' Execution continues only when the header insert reports exactly one
                        ' affected row.
                        If conPedidos.ExecuteNonQuery(cmdPedidos, transactionPed) = 1 Then

                            cmdPedidos.Dispose()
                            sql = ""

                            ' Returns the last identity generated on this connection, which
                            ' becomes the new order id used for every detail line.
                            sql = "SELECT @@IDENTITY"

                            cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                            cmdPedidos.CommandTimeout = 100000000
                            IDPEDIDO = conPedidos.ExecuteScalar(cmdPedidos, transactionPed)

                            sql = ""

                            ' contador starts at 0, so details are numbered 1 to n in the order of
                            ' BE.Detalles.
                            For Each mardetalle As DetalleBE In BE.Detalles

                                contador += 1

                                ' When the product has no row, ExecuteScalar returns Nothing,
                                ' which converts to 0 in marca.
                                sql = "select CODIGO_MARCA from PRODUCTOS where CODIGO_PRODUCTO=@CODIGO_PRODUCTO"
                                cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                                cmdPedidos.CommandTimeout = 100000000
                                conPedidos.AddInParameter(cmdPedidos, "@CODIGO_PRODUCTO", DbType.String, mardetalle.CODIGO_PRODUCTO & "")

                                marca = conPedidos.ExecuteScalar(cmdPedidos, transactionPed)


                                dtRow = dtHistorial.NewRow
                                dtRow("idpedido") = IDPEDIDO
                                dtRow("contador") = contador
                                dtRow("MARCA") = marca
                                dtRow("CODIGO_PRODUCTO") = mardetalle.CODIGO_PRODUCTO
                                dtRow("CANTIDAD") = mardetalle.CANTIDAD
                                ' Uses the same company fallback as the header, so the Compute
                                ' filter below matches these rows against the parameter's
                                ' idempresa.
                                dtRow("IDEMPRESA") = IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA)

                                dtHistorial.Rows.Add(dtRow)
                            Next

                            sql = ""
                            Dim cont_reg As Integer = 0
                            Dim cantidadtotal As Integer = 0
                            Dim cantidadnueva As Decimal = 0
                            ' Each parameter row produces at most one detail line. Parameters
                            ' whose brand and company have no ordered quantity are skipped.
                            For Each fila In dtDatos.Rows

                                ' Compute returns DBNull when no row matches, and that case
                                ' becomes 0. For example, two details of brand 12 with quantities
                                ' 3 and 4 give 7 for a parameter with brand 12 and the same
                                ' company.
                                cantidadtotal = IIf(IsDBNull(dtHistorial.Compute("sum(CANTIDAD)", "MARCA=" & fila("codigo_marca") & " and IDEMPRESA=" & fila("idempresa"))), 0, dtHistorial.Compute("sum(CANTIDAD)", "MARCA=" & fila("codigo_marca") & " and IDEMPRESA=" & fila("idempresa")))

                                If cantidadtotal <> 0 Then


                                    ' The percentage is applied and the result is rounded up. For
                                    ' example, 7 units at 15 give 1.05, which becomes 2.
                                    cantidadnueva = cantidadtotal * (fila("valor_parametro") / 100)
                                    cantidadnueva = Math.Ceiling(cantidadnueva)
                                    ' cont_reg counts the generated lines. It serves both as
                                    ' SECUENCIA and as the expected row count for the batch.
                                    cont_reg = cont_reg + 1

                                    ' The INSERT statements are appended into one batch. Each line
                                    ' uses the parameter's product code, zero prices, state '25'
                                    ' and SKU 'NO DEFINIDO'. Only these derived lines reach
                                    ' pedido_detalle, while the order's own details stay in
                                    ' dtHistorial.
                                    sql += "insert into pedido_detalle (" _
                                       & "" & "IDPEDIDO" +
                                       ",SECUENCIA" +
                                       ",CODIGO_PRODUCTO" +
                                       ",CANTIDAD" +
                                       ",PRECIO_UNITARIO" +
                                       ",PORCENTAJE_DESCUENTO" +
                                       ",IMPORTE" +
                                       ",PRECIO_BRUTO" +
                                       ",DESCUENTO" +
                                       ",FLAG_INAFECTO" +
                                       ",PRECIO_UNITARIO_NC" +
                                       ",CANTIDAD_ATENDIDA" +
                                       ",CODIGO_ESTADO" +
                                       ",SKU_CLIENTE" +
                                       ",PRECIO_PUBLICO" +
                                       ",IDEMPRESA" +
                                       ",FLAG_TITULO" +
                                       ",PRECIO_TITULO" +
                                       ",IDOFERTA" +
                                       ",OBS" +
                                       ") values(" + "" +
                           CStr(IDPEDIDO) + "" +
                           "," & cont_reg & "" +
                           ",'" & fila("codigo_producto") & "'" +
                           "," & Convert.ToInt32(cantidadnueva) & "" +
                           ",0" +
                           ",'0'" +
                           ",'0'" +
                           ",'0'" +
                           ",'0'" +
                           ",'0'" +
                           ",'0'" +
                           ",'0'" +
                           ",'25'" +
                           ",'NO DEFINIDO'" +
                           ",'0'" +
                           "," & IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA) & "" +
                           ",'N'" +
                           ",'0'" +
                           ",'0'" +
                           ",''" +
                           ")"


                                End If
                            Next
                            ' VB treats Nothing as an empty string in this comparison, so this
                            ' branch runs only when at least one INSERT was appended. Otherwise
                            ' only the header is committed.
                            If sql <> Nothing Then

                                cmdPedidos = conPedidos.GetSqlStringCommand(sql)
                                cmdPedidos.CommandTimeout = 100000000
                                ' ExecuteNonQuery returns the rows affected across the whole
                                ' batch. With three generated lines, 3 or more is accepted.
                                If conPedidos.ExecuteNonQuery(cmdPedidos, transactionPed) >= cont_reg Then

                                    transactionPed.Commit()
                                    Return True

                                Else
                                    ' The function value is set to False here and then returned at
                                    ' the end of the function.
                                    nuevo_Woo = False
                                    transactionPed.Rollback()
                                End If
                            Else
                                transactionPed.Commit()
                                Return True
                            End If

                        End If

                    End If

                Catch ex As Exception
                    ' The rollback undoes the audit movement, the header and any details written
                    ' in this transaction.
                    BE.IDAUDITORIA = 0
                    nuevo_Woo = False
                    transactionPed.Rollback()

                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            ' Wraps errors from opening the connection or starting the transaction, as well as
            ' errors already rethrown by the inner handler, again keeping only the message.
            Throw New Exception(ex.Message)

        End Try
    End Function

End Class
