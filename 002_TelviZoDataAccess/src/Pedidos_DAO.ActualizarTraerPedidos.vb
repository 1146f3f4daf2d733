Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.Common
Imports Newtonsoft.Json


Partial Public Class Pedidos_DAO

#Region "Metodos Públicos"


    ''' <summary>
    ''' Saves an edited order inside one transaction. It first writes an audit movement, then
    ''' updates the header row, then applies movements when there are any, and finally replaces
    ''' every detail line. Only when all of these steps succeed does it commit, return True and
    ''' store BE in General.ListaDetMQ_Pedido. Any exception rolls the transaction back and is
    ''' rethrown as a new Exception that carries only the original message.
    ''' </summary>
    Public Function actualizar(ByVal BE As Pedidos_BE) As Boolean
Dim mensaje_transaccion As Boolean
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim strSQL As String
strSQL = "" 
 
       Try
            Using DbConn As DbConnection = baseDatos.CreateConnection
                DbConn.Open()
                Dim MiTran As DbTransaction = DbConn.BeginTransaction
                Try
  ' The audit id is reset to 0 before it is passed to the audit call with code 2 and the text
  ' "ACTUALIZACION". That call runs in MiTran, so its audit row is undone if a later step rolls
  ' back.
  BE.IDAUDITORIA = 0
                    mensaje_transaccion= Auditoria_DAO.Nuevo_Movimientos (BE.IDAUDITORIA, 2,"ACTUALIZACION",MiTran)
                    ' Every later step depends on the audit call returning True. When it does not,
                    ' the function ends here and returns False without touching the order.
                    If mensaje_transaccion= True Then
                    strSQL = ""

                     ' The header update mixes literals and parameters. Dates are the first 8
                     ' characters of Definiciones.MiFecha, and amounts are written as quoted
                     ' literals. Optional ids become SQL NULL when they are 0: IDLOCAL=0 gives
                     ' "idlocal=NULL", while IDLOCAL=15 gives "idlocal=15". IDPERSONA, IDALMACEN,
                     ' IDAGENCIA, IDPEDIDO_TIPO, IDINTERFACE_PEDIDO and IDPERSONA_LOCAL have no
                     ' such case, so a 0 in them is written as 0. Free-text and code fields go
                     ' through the @ parameters added below.
                     strSQL = "update pedido_cabecera set " _
                             & "FECHA='" & Left(Definiciones.MiFecha(BE.FECHA), 8) & "'" _
                             & ",fecha_vencimiento='" & Left(Definiciones.MiFecha(BE.FECHA_VENCIMIENTO), 8) & "'" _
                             & ",idlocal=" & IIf(BE.IDLOCAL = 0, "NULL", BE.IDLOCAL) & "" _
                             & ",IDPERSONA=" & BE.IDPERSONA & " " _
                             & ",CODIGO_MONEDA=@codigo_moneda" _
                             & ",CODIGO_FORPAG=@codigo_forpag" _
                             & ",IDALMACEN=" & BE.IDALMACEN & "" _
                             & ",IDVENDEDOR=" & IIf(BE.IDVENDEDOR = 0, "NULL", BE.IDVENDEDOR) & "" _
                             & ",IDSUCURSAL=" & IIf(BE.IDSUCURSAL = 0, "NULL", BE.IDSUCURSAL) & "" _
                             & ",IDLISTA=" & IIf(BE.IDLISTA = 0, "NULL", BE.IDLISTA) & "" _
                             & ",PORCENTAJE_IMPUESTO='" & BE.PORCENTAJE_IMPUESTO & "'" _
                             & ",IMPORTE_NETO='" & BE.IMPORTE_NETO & "' " _
                             & ",IMPORTE_DESCUENTO='" & BE.IMPORTE_DESCUENTO & "'" _
                             & ",IMPORTE_IMPUESTO='" & BE.IMPORTE_IMPUESTO & "'" _
                             & ",IMPORTE_TOTAL='" & BE.IMPORTE_TOTAL & "'" _
                             & ",IMPORTE_INAFECTO='" & BE.IMPORTE_INAFECTO & "'" _
                             & ",COMENTARIO=@comentario" _
                             & ",FLAG_APROBADO=@flag_aprobado " _
                             & ",ORDEN_CLIENTE	=@orden_cliente " _
                             & ",DESCUENTO_IMPORTE	='" & BE.DESCUENTO_IMPORTE & "' " _
                             & ",FLAG_PRECIO_IMPONIBLE=@flag_precio_imponible" _
                             & ",IDPERSONA_CAJERO=" & IIf(BE.IDPERSONA_CAJERO = 0, "NULL", BE.IDPERSONA_CAJERO) & " " _
                             & ",UBIGEO_DINET=@ubigeo_dinet " _
                             & ",IDAGENCIA=" & BE.IDAGENCIA & " " _
                             & ",IDPEDIDO_TIPO=" & BE.IDPEDIDO_TIPO & " " _
                             & ",IDINTERFACE_PEDIDO=" & BE.IDINTERFACE_PEDIDO & " " _
                             & ",IDTIPO_TRANSFERENCIA=" & IIf(BE.IDTIPO_TRANSFERENCIA = 0, "NULL", BE.IDTIPO_TRANSFERENCIA) & " " _
                             & ",IDPERSONA_LOCAL=" & BE.IDPERSONA_LOCAL & " " _
                             & ",CODIGO_COMPRADOR=@codigo_comprador " _
                            & ",FLAG_CLIENTE=@flag_cliente " _
                  & ",FLAG_VENDEDOR=@flag_vendedor " _
                                       & ",FLAG_COLA=@flag_cola " _
                             & "where idpedido=" & BE.IDPEDIDO & " "

                        ' Each parameter value is prefixed with "", so a field left as Nothing is
                        ' sent as an empty string rather than NULL. For example, a COMENTARIO of
                        ' Nothing stores ''.
                        Dim dbCommand As DbCommand = baseDatos.GetSqlStringCommand(strSQL)
                        dbCommand.CommandTimeout = 100000000
                        dbCommand.Parameters.Add(New SqlParameter("@comentario", "" & BE.COMENTARIO))
                        dbCommand.Parameters.Add(New SqlParameter("@orden_cliente", "" & BE.ORDEN_CLIENTE))
                        dbCommand.Parameters.Add(New SqlParameter("@codigo_moneda", "" & BE.CODIGO_MONEDA))
                        dbCommand.Parameters.Add(New SqlParameter("@codigo_forpag", "" & BE.CODIGO_FORPAG))
                        dbCommand.Parameters.Add(New SqlParameter("@flag_aprobado", "" & BE.FLAG_APROBADO))
                        dbCommand.Parameters.Add(New SqlParameter("@flag_precio_imponible", "" & BE.FLAG_PRECIO_IMPONIBLE))
                        dbCommand.Parameters.Add(New SqlParameter("@ubigeo_dinet", "" & BE.UBIGEO_DINET))
                        dbCommand.Parameters.Add(New SqlParameter("@codigo_comprador", "" & BE.CODIGO_COMPRADOR))
                        dbCommand.Parameters.Add(New SqlParameter("@flag_cliente", "" & BE.FLAG_CLIENTE))
                        dbCommand.Parameters.Add(New SqlParameter("@flag_vendedor", "" & BE.FLAG_VENDEDOR))
                        dbCommand.Parameters.Add(New SqlParameter("@flag_cola", "" & BE.FLAG_COLA))
                        ' The header step succeeds only when exactly one row has the given
                        ' idpedido. If no row matches, the movement and detail steps are skipped
                        ' and the function returns False.
                        mensaje_transaccion = baseDatos.ExecuteNonQuery(dbCommand, MiTran) = 1
                        If mensaje_transaccion = True Then
                            dbCommand.Dispose()
                        
                            ' Movements are applied only when the order carries a MOVIMIENTOS
                            ' value. They share MiTran, and the result of actualiza_Movimiento is
                            ' not checked here.
                            If IsNothing(BE.MOVIMIENTOS) = False Then
                                actualiza_Movimiento(BE.IDPEDIDO, BE.MOVIMIENTOS, MiTran)
                            End If

                            strSQL = ""

                            ' All detail lines of the order are removed before BE.Detalles is
                            ' inserted again, so Detalles becomes the complete new set of lines.
                            ' The result of ExecuteScalar is ignored, so an order that had no
                            ' lines is not treated as a failure.
                            strSQL = "delete from pedido_detalle where idpedido=@1 "
                            dbCommand = baseDatos.GetSqlStringCommand(strSQL)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            dbCommand.Parameters("@1").Value = BE.IDPEDIDO
                            baseDatos.ExecuteScalar(dbCommand, MiTran)

                            strSQL = ""
                            ' iI numbers the lines from 1 and serves two purposes. It is the
                            ' SECUENCIA value, and it is the suffix that keeps each line's
                            ' parameter names distinct. Three details give SECUENCIA 1, 2, 3 and
                            ' the names @prod1 to @prod3, @sku1 to @sku3 and @obs1 to @obs3.
                            Dim iI = 0
                            Dim parametros As New List(Of SqlParameter)
                            ' BE.Detalles must not be Nothing. If it is, For Each throws, and the
                            ' Catch below rolls back the whole update, including the header.
                            For Each mBE As Pedidos_BE.DetalleBE In BE.Detalles
                                iI = iI + 1
                                ' Every INSERT is appended to a single batch, so all lines go to
                                ' the server in one command. IDEMPRESA=0 is written as NULL, and
                                ' any other value is written as a quoted literal. The remaining
                                ' numeric fields are embedded directly in the statement text.
                                strSQL = strSQL & "insert into pedido_detalle (" _
                                    & "IDPEDIDO" _
                                    & ",SECUENCIA" _
                                    & ",CODIGO_PRODUCTO" _
                                    & ",CANTIDAD" _
                                    & ",PRECIO_UNITARIO" _
                                    & ",PORCENTAJE_DESCUENTO" _
                                    & ",IMPORTE" _
                                    & ",PRECIO_BRUTO" _
                                    & ",DESCUENTO" _
                                    & ",FLAG_INAFECTO" _
                                    & ",PRECIO_UNITARIO_NC" _
                                    & ",CANTIDAD_ATENDIDA" _
                                    & ",CODIGO_ESTADO" _
                                    & ",SKU_CLIENTE" _
                                    & ",PRECIO_PUBLICO" _
                                     & ",IDEMPRESA" _
                                    & ",flag_titulo" _
                                    & ",precio_titulo" _
                                    & ",idoferta" _
                                    & ",obs" _
                                    & ") values(" _
                                    & "" & BE.IDPEDIDO & "" _
                                    & "," & iI & "" _
                                    & ",@prod" & iI & "" _
                                    & "," & mBE.CANTIDAD & "" _
                                    & "," & mBE.PRECIO_UNITARIO & "	 " _
                                    & ",'" & mBE.PORCENTAJE_DESCUENTO & "'" _
                                    & ",'" & mBE.IMPORTE & "'" _
                                    & ",'" & mBE.PRECIO_BRUTO & "'" _
                                    & ",'" & mBE.DESCUENTO & "'" _
                                    & ",'" & mBE.FLAG_INAFECTO & "'" _
                                    & ",'" & mBE.PRECIO_UNITARIO_NC & "'" _
                                    & ",'" & mBE.CANTIDAD_ATENDIDA & "'" _
                                    & ",'" & mBE.CODIGO_ESTADO & "'" _
                                    & ",@sku" & iI & "" _
                                    & ",'" & mBE.PRECIO_PUBLICO & "'" _
                                    & "," & IIf(mBE.IDEMPRESA = 0, "NULL", "'" & mBE.IDEMPRESA & "'") & "" _
                                    & ",'" & mBE.flag_titulo & "'" _
                                    & ",'" & mBE.precio_titulo & "'" _
                                    & ",'" & mBE.idoferta & "'" _
                                    & ",@obs" & iI & "" _
                                    & ")"
                                ' Only the product code, SKU and observation are parameterized,
                                ' giving three parameters per line. Because SQL Server accepts at
                                ' most 2100 parameters per command, one order can hold at most 700
                                ' lines.
                                parametros.Add(New SqlParameter("@prod" & iI, "" & mBE.CODIGO_PRODUCTO))
                                parametros.Add(New SqlParameter("@sku" & iI, "" & mBE.SKU_CLIENTE))
                                parametros.Add(New SqlParameter("@obs" & iI, "" & mBE.obs))
                            Next
                            ' a1 stays 0 when the order has no details, because the insert command
                            ' is never run. In that case the check below compares 0 >= 0, so an
                            ' order with no lines still commits.
                            Dim a1 As Integer
                            If iI > 0 Then
                                dbCommand = baseDatos.GetSqlStringCommand(strSQL)
                                dbCommand.CommandTimeout = 100000000
                                dbCommand.Parameters.AddRange(parametros.ToArray())
                                a1 = baseDatos.ExecuteNonQuery(dbCommand, MiTran)
                            End If
                            ' ExecuteNonQuery returns the rows affected across the whole batch,
                            ' with one row per INSERT. Four details give a1=4, and 4 >= 4 commits.
                            mensaje_transaccion = (a1 >= iI)

                            If mensaje_transaccion = True Then
                                ' General.ListaDetMQ_Pedido is assigned only after the commit
                                ' succeeds, so it never holds an order whose changes were rolled
                                ' back.
                                MiTran.Commit()
                                actualizar = True
                                General.ListaDetMQ_Pedido = BE
                            Else
                                actualizar = False
                                MiTran.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
' The audit id is cleared again and the transaction is rolled back before rethrowing. The new
' Exception keeps the message but drops the original type and stack trace.
BE.IDAUDITORIA = 0
                    actualizar = False
                    MiTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also catches connection and transaction-start errors, and it
            ' wraps whatever the inner handler threw a second time.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the order headers of the company configured in AppSettings("idempresa"), adding names
    ''' looked up for local, warehouse, seller, currency, state, payment form and zone. ok is a
    ''' constant False BIT column. fecha_aprobacion is the latest audit movement whose glosa is
    ''' 'APROBACIÓN DE PEDIDO'. Documento labels the linked sales document by code: 001 is 'FT ',
    ''' 002 'BV ', 067 'FE ' and 068 'BE ', followed by the formatted series and number. An order
    ''' linked to several document transactions returns one row per transaction.
    ''' </summary>
    Public Function traerPedidos(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable
        Dim baseDatos As New SqlDatabase(General.Conexion)


        Dim dbCommand As DbCommand
        Dim strSQL As String
        Dim sComi As String = """"
        strSQL = "select ok = CAST( 0 AS BIT ), c.NUMERO_IDENTIDAD " _
               & ",a.fecha" _
               & ",a.idpedido" _
               & ",a.idempresa" _
               & ",a.numero_serie	 " _
               & ",a.numero_pedido	 " _
               & ",orden_cliente	 " _
               & ",local=(select nombre_local from m_personas_locales with (nolock) where idlocal=a.idlocal) " _
               & ",a.codigo_documento " _
               & ",almacen=(select almacen from almacenes with (nolock) where idalmacen=a.idalmacen) " _
               & ",vendedor=(select vendedor from clientes_vendedores with (nolock) where idvendedor=a.idvendedor) " _
               & ",idlista	 " _
               & ",porcentaje_impuesto	 " _
               & ",importe_neto	 " _
               & ",importe_descuento	 " _
               & ",importe_impuesto	 " _
               & ",importe_total	 " _
               & ",codigo_documento_generar	 " _
               & ",importe_inafecto	 " _
               & ",comentario	 " _
               & ",flag_aprobado	 " _
               & ",a.idauditoria	 " _
               & ",orden_cliente	 " _
               & ",b.moneda " _
               & ",persona " _
               & ",d.estado " _
               & ",e.forma_pago " _
               & ",cantidad=(select sum(cantidad) from pedido_detalle with (nolock) where idpedido=a.idpedido) " _
               & ",a.codigo_estado " _
                & ",a.codigo_moneda " _
                & ",a.codigo_forpag " _
                & ",a.idalmacen " _
                & ",a.idvendedor " _
                & ",a.flag_precio_imponible " _
                & ",a.idpersona " _
                & ",a.comentario " _
                & ", a.IDECOMMERCE" _
                & ", ISNULL(a.IDORDER,0) AS IDORDER " _
                & ",a.flag_canje_letras " _
                  & ",f.zona " _
                  & ", A.idpedido_tipo " _
               & ",fecha_aprobacion = ( " _
                               & "select top 1 x1.fecha " _
                               & "from auditoria_movimientos x1 with (nolock) " _
                               & "where x1.idauditoria = a.idauditoria " _
                                 & "and x1.glosa = 'APROBACIÓN DE PEDIDO' " _
                               & "order by x1.fecha desc " _
                             & ")" _
             & "   ,porc_descuento,metodo_pago,payment_gateway,  isnull(vales,'') as vales  " _
              & "   , flag_cola =(select  isnull(bx.flag_cola,'N') from pedido_cabecera ax inner join PEDIDO_TIPO bx " _
                & "   on bx.IDPEDIDO_TIPO= ax.IDPEDIDO_TIPO where ax.IDPEDIDO= a.IDPEDIDO)" _
                 & ",dd.idtransaccion" _
               & ",'Documento' = " _
               & "	case " _
               & "	when cd.codigo_documento='001' then 'FT ' +dbo.formatnum(cd.numero_serie,'000')+'-'+ dbo.formatnum(cd.numero_documento,'000000') " _
               & "	when cd.codigo_documento='002' then 'BV ' +dbo.formatnum(cd.numero_serie,'000')+'-'+dbo.formatnum(cd.numero_documento,'000000') " _
               & "	when cd.codigo_documento='067' then 'FE ' +dbo.formatnum(cd.numero_serie,'000')+'-'+ dbo.formatnum(cd.numero_documento,'000000') " _
               & "	when cd.codigo_documento='068' then 'BE ' +dbo.formatnum(cd.numero_serie,'000')+'-'+dbo.formatnum(cd.numero_documento,'000000') " _
               & "	END from pedido_cabecera a with (nolock) " _
                  & " left join m_moneda b with (nolock) on a.codigo_moneda=b.codigo_moneda" _
                    & " left join m_personas c with (nolock) on  c.idpersona=a.idpersona  " _
                    & " left join m_estados d with (nolock) on a.codigo_estado=d.codigo_estado" _
                    & " left join m_formapago  e with (nolock) on a.codigo_forpag = e.codigo_forpag" _
                    & " left join planificacion_zona f with (nolock) on c.idzona = f.idzona" _
                    & " left join (" _
                     & " select distinct idpedido, idtransaccion" _
                     & " from detalle_documento with (nolock)" _
                    & " ) dd on dd.idpedido = a.idpedido" _
                    & " left join (" _
                    & " select idtransaccion, codigo_documento, numero_serie, numero_documento" _
                    & " from cabecera_documento with (nolock)" _
                    & " where codigo_estado not in ('02', '05')" _
                    & " ) cd on dd.idtransaccion = cd.idtransaccion" _
               & " where a.idempresa=@1 "


        ' The date range is applied only when both bounds are set. A DateTime passed as Nothing
        ' equals DateTime.MinValue, so leaving either bound empty drops the date filter. BETWEEN
        ' includes both end dates and compares against the first 8 characters of MiFecha.
        If (desde <> Nothing) And (hasta <> Nothing) Then
            strSQL = strSQL & " and fecha between '" & MiFecha(desde).Substring(0, 8) & "' and '" & MiFecha(hasta).Substring(0, 8) & "'"
        End If
        ' filtro is appended as raw SQL after " and ", so it must be a complete predicate written
        ' with this query's aliases (a, b, c, d, e, f, dd, cd). Both "" and Nothing skip it,
        ' because VB compares Nothing equal to "".
        If filtro <> "" Then strSQL = strSQL & " and " & filtro

        ' almacen here is the output column alias taken from the subquery, which ORDER BY is
        ' allowed to reference.
        strSQL = strSQL & " order by almacen, a.idorder "
        dbCommand = baseDatos.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' The company comes from configuration, not from the caller. Every caller therefore
            ' sees only the orders of the configured company.
            dbCommand.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            Return baseDatos.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists web orders of the configured company along with their shipping data and the linked
    ''' FE/BE document. The INNER JOINs with ALMACENES and PEDIDO_DETALLE leave out orders that have
    ''' no warehouse or no detail lines. In CODIGO_ESTADO_ENVIO, a missing department or an empty
    ''' delivery address gives 32. Otherwise, state 02 or 05 gives '05', and any other state gives
    ''' 25 or 10 depending on whether FLAG_ENVIADO is 'S' or 'N'. The CASE mixes text and integers,
    ''' so SQL Server gives it an integer type and '05' comes back as 5. For example, a department
    ''' and address are set, state is '01' and the flag is NULL, so the flag is treated as 'N' and
    ''' the result is 10.
    ''' </summary>
    Public Function traerPedidosEC(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable
        Dim baseDatos As New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand
        Dim strSQL As String
        Dim sComi As String = """"
        strSQL =
            "SELECT ok = CAST( 0 AS BIT ), " &
                "'ALMACEN' = B.ALMACEN, " &
                "'NUM. PEDIDO WEB' = A.IDORDER, " &
                "'FECHA' = A.FECHA, " &
                "'NUM. DOC' = A.DNI_CONTACTO, " &
                "'CLIENTE' = A.NOM_CONTACTO, " &
                "'DOCUMENTO' = " &
                "CASE " &
                    "WHEN E.CODIGO_DOCUMENTO='067' " &
                    "THEN 'FE ' + DBO.FORMATNUM(E.NUMERO_SERIE,'000')+'-'+ DBO.FORMATNUM(E.NUMERO_DOCUMENTO,'000000') " &
                    "WHEN E.CODIGO_DOCUMENTO='068' " &
                    "THEN 'BE ' + DBO.FORMATNUM(E.NUMERO_SERIE,'000')+'-'+DBO.FORMATNUM(E.NUMERO_DOCUMENTO,'000000') " &
                "END, " &
                "'IMPORTE TOTAL' = E.IMPORTE_TOTAL, " &
                "'ENVIADO DINET' = ISNULL(A.FLAG_ENVIADO,'N'), " &
                "'CODIGO_ESTADO_ENVIO' = " &
                "CASE ISNULL(F.DEPARTAMENTO,0) " &
                    "WHEN '0' " &
                    "THEN 32 " &
                    "ELSE CASE ISNULL(A.DIRECCION_ENTREGA,'') " &
                    "WHEN NULL " &
                    "THEN 32 " &
                    "WHEN '' " &
                    "THEN 32 " &
                    "ELSE CASE A.CODIGO_ESTADO " &
                        "WHEN '02' " &
                        "THEN '05' " &
                        "WHEN '05' " &
                        "THEN '05' " &
                        "ELSE CASE ISNULL(A.FLAG_ENVIADO,'N') " &
                            "WHEN 'S' " &
                            "THEN 25 " &
                            "WHEN 'N' " &
                            "THEN 10 " &
                        "END " &
                    "END " &
                "END " &
            "END, " &
            "'FECHA ENVIO DINET' = A.FECHA_TXT_GENERADO, " &
            "'UBIGEO_DINET' = A.UBIGEO_DINET, " &
            "'DEPARTAMENTO' = F.DEPARTAMENTO, " &
            "'PROVINCIA' =	 F.PROVINCIA, " &
            "'DISTRITO' = F.DISTRITO, " &
            "'DIRECCION_ENTREGA' = A.DIRECCION_ENTREGA " &
            "FROM PEDIDO_CABECERA A WITH (NOLOCK) " &
            "INNER JOIN ALMACENES B WITH (NOLOCK) " &
            "ON A.IDALMACEN = B.IDALMACEN " &
            "INNER JOIN PEDIDO_DETALLE C WITH (NOLOCK) " &
            "ON A.IDPEDIDO = C.IDPEDIDO " &
            "LEFT JOIN DETALLE_DOCUMENTO D WITH (NOLOCK) " &
            "ON C.IDPEDIDO = D.IDPEDIDO " &
            "LEFT JOIN CABECERA_DOCUMENTO E WITH (NOLOCK) " &
            "ON D.IDTRANSACCION = E.IDTRANSACCION " &
            "LEFT JOIN M_UBICACION_GEOGRAFICA_DINET F WITH (NOLOCK) " &
            "ON A.UBIGEO_DINET = F.UBIGEO_DINET " &
            "WHERE A.IDEMPRESA = @1 "


        ' The date filter follows the same rules as in traerPedidos: both bounds must be set and
        ' both ends are included. The column is qualified as A.FECHA.
        If (desde <> Nothing) And (hasta <> Nothing) Then
            strSQL = strSQL & " AND A.FECHA BETWEEN '" & MiFecha(desde).Substring(0, 8) & "' and '" & MiFecha(hasta).Substring(0, 8) & "'"
        End If

        ' Joining PEDIDO_DETALLE produces one row per detail line. Grouping by every selected
        ' column collapses those rows back to one per order and document. An order with two linked
        ' documents still yields two rows.
        strSQL = strSQL &
            " GROUP BY B.ALMACEN, A.IDORDER, A.FECHA, A.DNI_CONTACTO, A.NOM_CONTACTO, E.CODIGO_DOCUMENTO, E.NUMERO_SERIE, E.NUMERO_DOCUMENTO, " &
            "A.UBIGEO_DINET, F.DEPARTAMENTO, F.PROVINCIA, F.DISTRITO, A.DIRECCION_ENTREGA, A.CODIGO_ESTADO, A.FLAG_ENVIADO, " &
            "E.IMPORTE_TOTAL, A.FECHA_TXT_GENERADO "

        ' The result is sorted by warehouse name and then by web order number, in the same order
        ' as the leading columns of the select.
        strSQL = strSQL & " ORDER BY B.ALMACEN, A.IDORDER "

        dbCommand = baseDatos.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' The company id is read from configuration in the same way as in traerPedidos, so
            ' both lists cover the same company.
            dbCommand.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            Return baseDatos.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
