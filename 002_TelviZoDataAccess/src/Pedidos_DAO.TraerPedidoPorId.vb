' Reads and writes order data for the partial Pedidos_DAO class; each method builds its own
' SqlDatabase from Conexion and runs one parameterized SQL text command. traerPedidoPorId loads
' one order header, limited to the company id in the app settings, into a Pedidos_BE and fills in
' defaults for NULL columns. traerDetallePorId returns that order's lines as a DataTable, with
' amounts and fulfilled quantities computed in SQL. nueva_agencia inserts one transport-agency row
' and reports whether exactly one row was written. The methods share no state, so they can be
' called in any order, and each rethrows any failure as a new Exception carrying only the original
' message.
Imports TelviZo.BusinessEntities.General
Imports System.Math
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.SqlClient

Partial Public Class Pedidos_DAO

#Region "Pedidos"


    ''' <summary>
    ''' idpedido has no declared type and is bound to an Int parameter. If no header row matches,
    ''' the method returns a freshly constructed Pedidos_BE with all properties left at their
    ''' defaults, not Nothing.
    ''' </summary>
    Public Function traerPedidoPorId(ByVal idpedido) As BusinessEntities.Pedidos_BE
        Dim be As New BusinessEntities.Pedidos_BE
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        ' The CASE expressions turn an empty string into 'S' for FLAG_CLIENTE and FLAG_VENDEDOR,
        ' and into 'N' for CODIGO_COMPRADOR. A NULL fails the ='' test and passes through the ELSE
        ' unchanged, so the reader code below still has to handle DBNull for these columns. ISNULL
        ' already turns a NULL FLAG_COLA into 'N'.
        Dim consultaCabecera As String = "" _
        & "select idpedido,FECHA,fecha_vencimiento,idlocal,NUMERO_SERIE " _
        & ",NUMERO_PEDIDO " _
        & ",IDPERSONA	" _
        & ",CODIGO_MONEDA	" _
        & ",CODIGO_FORPAG " _
        & ",IDALMACEN	" _
        & ",IDVENDEDOR " _
        & ",IDSUCURSAL " _
        & ",IDLISTA	 " _
        & ",PORCENTAJE_IMPUESTO	 " _
        & ",IMPORTE_NETO	 " _
        & ",IMPORTE_DESCUENTO	 " _
        & ",IMPORTE_IMPUESTO	 " _
        & ",IMPORTE_TOTAL	 " _
        & ",CODIGO_DOCUMENTO_GENERAR	 " _
        & ",IMPORTE_INAFECTO	 " _
        & ",COMENTARIO " _
        & ",FLAG_APROBADO	 " _
        & ",CODIGO_ESTADO	 " _
        & ",IDAUDITORIA	 " _
        & ",ORDEN_CLIENTE " _
        & ",DESCUENTO_IMPORTE " _
        & ",FLAG_PRECIO_IMPONIBLE " _
        & ",IDPERSONA_CAJERO " _
        & ",TIPO_CAMBIO " _
        & ",UBIGEO_DINET " _
        & ",IDAGENCIA " _
        & ",IDPEDIDO_TIPO " _
        & ",IDINTERFACE_PEDIDO " _
        & ",FLAG_CANJE_LETRAS" _
        & ",IDECOMMERCE " _
        & ",IDORDER " _
        & ",IDPERSONA_LOCAL " _
        & ",IMPORTE_FLETE " _
        & ",CANTIDADLETRA " _
        & ",DIAS " _
        & ",FRECUENCIA " _
        & ",FLAG_CLIENTE=(CASE WHEN FLAG_CLIENTE='' THEN 'S' ELSE FLAG_CLIENTE END) " _
        & ",FLAG_VENDEDOR=(CASE WHEN FLAG_VENDEDOR='' THEN 'S' ELSE FLAG_VENDEDOR END) " _
        & ",ISNULL(FLAG_COLA,'N') AS FLAG_COLA " _
        & ",CODIGO_COMPRADOR=(CASE WHEN CODIGO_COMPRADOR='' THEN 'N' ELSE CODIGO_COMPRADOR END) " _
        & "from pedido_cabecera where idpedido=@1 and idempresa=@2"
        cmd = db.GetSqlStringCommand(consultaCabecera)

        Try
            ' CommandTimeout is given in seconds.
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idpedido
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            ' The company id comes from the idempresa app setting. An order id that belongs to
            ' another company matches no row, so the caller gets the empty entity.
            cmd.Parameters("@2").Value = ConfigurationManager.AppSettings("idempresa")
            cmd.CommandTimeout = 100000000
            Using rs As DbDataReader = db.ExecuteReader(cmd)
                ' If more than one row matched, each row overwrites the previous one, so the
                ' values from the last row read are kept.
                If rs.HasRows Then
                    While rs.Read
                        ' IIf evaluates both arguments, so rs.Item is always read. That is
                        ' harmless, because reading a DBNull column does not throw. The null
                        ' default differs by column: "" for codes and text, 0 for ids and amounts,
                        ' and Nothing for the dates.
                        be.IDPEDIDO = IIf(IsDBNull(rs.Item("idpedido")), "", rs.Item("idpedido"))
                        be.FECHA = IIf(IsDBNull(rs.Item("FECHA")), Nothing, rs.Item("FECHA"))
                        be.FECHA_VENCIMIENTO = IIf(IsDBNull(rs.Item("fecha_vencimiento")), Nothing, rs.Item("fecha_vencimiento"))
                        be.IDLOCAL = IIf(IsDBNull(rs.Item("idlocal")), 0, rs.Item("idlocal"))
                        be.NUMERO_SERIE = IIf(IsDBNull(rs.Item("NUMERO_SERIE")), 0, rs.Item("NUMERO_SERIE"))
                        be.NUMERO_PEDIDO = IIf(IsDBNull(rs.Item("NUMERO_PEDIDO")), 0, rs.Item("NUMERO_PEDIDO"))
                        be.IDPERSONA = IIf(IsDBNull(rs.Item("IDPERSONA")), 0, rs.Item("IDPERSONA"))
                        be.CODIGO_MONEDA = IIf(IsDBNull(rs.Item("CODIGO_MONEDA")), "", rs.Item("CODIGO_MONEDA"))
                        be.CODIGO_FORPAG = IIf(IsDBNull(rs.Item("CODIGO_FORPAG")), "", rs.Item("CODIGO_FORPAG"))
                        be.IDALMACEN = IIf(IsDBNull(rs.Item("IDALMACEN")), 0, rs.Item("IDALMACEN"))
                        be.IDVENDEDOR = IIf(IsDBNull(rs.Item("IDVENDEDOR")), 0, rs.Item("IDVENDEDOR"))
                        be.IDSUCURSAL = IIf(IsDBNull(rs.Item("IDSUCURSAL")), 0, rs.Item("IDSUCURSAL"))
                        be.IDLISTA = IIf(IsDBNull(rs.Item("IDLISTA")), 0, rs.Item("IDLISTA"))
                        be.PORCENTAJE_IMPUESTO = IIf(IsDBNull(rs.Item("PORCENTAJE_IMPUESTO")), 0, rs.Item("PORCENTAJE_IMPUESTO"))
                        be.IMPORTE_NETO = IIf(IsDBNull(rs.Item("IMPORTE_NETO")), 0, rs.Item("IMPORTE_NETO"))
                        be.IMPORTE_DESCUENTO = IIf(IsDBNull(rs.Item("IMPORTE_DESCUENTO")), 0, rs.Item("IMPORTE_DESCUENTO"))
                        be.IMPORTE_IMPUESTO = IIf(IsDBNull(rs.Item("IMPORTE_IMPUESTO")), 0, rs.Item("IMPORTE_IMPUESTO"))
                        be.IMPORTE_TOTAL = IIf(IsDBNull(rs.Item("IMPORTE_TOTAL")), 0, rs.Item("IMPORTE_TOTAL"))
                        be.CODIGO_DOCUMENTO_GENERAR = IIf(IsDBNull(rs.Item("CODIGO_DOCUMENTO_GENERAR")), "", rs.Item("CODIGO_DOCUMENTO_GENERAR"))
                        be.IMPORTE_INAFECTO = IIf(IsDBNull(rs.Item("IMPORTE_INAFECTO")), 0, rs.Item("IMPORTE_INAFECTO"))
                        be.COMENTARIO = IIf(IsDBNull(rs.Item("COMENTARIO")), "", rs.Item("COMENTARIO"))
                        be.FLAG_APROBADO = IIf(IsDBNull(rs.Item("FLAG_APROBADO")), "", rs.Item("FLAG_APROBADO"))
                        be.CODIGO_ESTADO = IIf(IsDBNull(rs.Item("CODIGO_ESTADO")), "", rs.Item("CODIGO_ESTADO"))
                        be.IDAUDITORIA = IIf(IsDBNull(rs.Item("IDAUDITORIA")), 0, rs.Item("IDAUDITORIA"))
                        be.ORDEN_CLIENTE = IIf(IsDBNull(rs.Item("ORDEN_CLIENTE")), "", rs.Item("ORDEN_CLIENTE"))
                        be.DESCUENTO_IMPORTE = IIf(IsDBNull(rs.Item("DESCUENTO_IMPORTE")), 0, rs.Item("DESCUENTO_IMPORTE"))
                        ' Unlike the other flags, a NULL FLAG_PRECIO_IMPONIBLE defaults to "S".
                        be.FLAG_PRECIO_IMPONIBLE = IIf(IsDBNull(rs.Item("FLAG_PRECIO_IMPONIBLE")), "S", rs.Item("FLAG_PRECIO_IMPONIBLE"))
                        be.IDPERSONA_CAJERO = IIf(IsDBNull(rs.Item("IDPERSONA_CAJERO")), 0, rs.Item("IDPERSONA_CAJERO"))
                        be.TIPO_CAMBIO = IIf(IsDBNull(rs.Item("TIPO_CAMBIO")), 0, rs.Item("TIPO_CAMBIO"))
                        be.UBIGEO_DINET = IIf(IsDBNull(rs.Item("UBIGEO_DINET")), "", rs.Item("UBIGEO_DINET"))
                        be.IDAGENCIA = IIf(IsDBNull(rs.Item("IDAGENCIA")), 0, rs.Item("IDAGENCIA"))
                        be.IDPEDIDO_TIPO = IIf(IsDBNull(rs.Item("IDPEDIDO_TIPO")), 0, rs.Item("IDPEDIDO_TIPO"))
                        be.IDINTERFACE_PEDIDO = IIf(IsDBNull(rs.Item("IDINTERFACE_PEDIDO")), 0, rs.Item("IDINTERFACE_PEDIDO"))
                        be.FLAG_CANJE_LETRAS = IIf(IsDBNull(rs.Item("FLAG_CANJE_LETRAS")), "N", rs.Item("FLAG_CANJE_LETRAS"))
                        be.IDECOMMERCE = IIf(IsDBNull(rs.Item("IDECOMMERCE")), 0, rs.Item("IDECOMMERCE"))
                        be.IDORDER = IIf(IsDBNull(rs.Item("IDORDER")), 0, rs.Item("IDORDER"))
                        be.IDPERSONA_LOCAL = IIf(IsDBNull(rs.Item("IDPERSONA_LOCAL")), 0, rs.Item("IDPERSONA_LOCAL"))

                        be.IMPORTE_FLETE = IIf(IsDBNull(rs.Item("IMPORTE_FLETE")), 0.0, rs.Item("IMPORTE_FLETE"))

                        ' These defaults ("S", "S", "N") only apply to NULL values, because empty
                        ' strings were already replaced by the CASE expressions in the query.
                        be.FLAG_CLIENTE = IIf(IsDBNull(rs.Item("FLAG_CLIENTE")), "S", rs.Item("FLAG_CLIENTE"))
                        be.FLAG_VENDEDOR = IIf(IsDBNull(rs.Item("FLAG_VENDEDOR")), "S", rs.Item("FLAG_VENDEDOR"))
                        be.CODIGO_COMPRADOR = IIf(IsDBNull(rs.Item("CODIGO_COMPRADOR")), "N", rs.Item("CODIGO_COMPRADOR"))

                        ' A NULL in these three columns becomes the Double 0.0, not the Integer 0
                        ' used elsewhere.
                        be.cantidadletra = IIf(IsDBNull(rs.Item("CANTIDADLETRA")), 0.0, rs.Item("CANTIDADLETRA"))
                        be.dias = IIf(IsDBNull(rs.Item("DIAS")), 0.0, rs.Item("DIAS"))
                        be.frecuencia = IIf(IsDBNull(rs.Item("FRECUENCIA")), 0.0, rs.Item("FRECUENCIA"))
                        be.FLAG_COLA = IIf(IsDBNull(rs.Item("FLAG_COLA")), "N", rs.Item("FLAG_COLA"))

                    End While
                End If
            End Using

            ' This point is also reached when the reader had no rows, which returns the unfilled
            ' entity.
            Return be
        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack trace are not passed
            ' on.
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Unlike the header query, this one filters by idpedido alone and does not use idempresa.
    ''' </summary>
    Public Function traerDetallePorId(ByVal idpedido As Integer) As DataTable
        Dim db As New SqlDatabase(Conexion)
        Dim cmd As DbCommand
        ' importes is importe/1.18, IMPORTE_IMPUESTO is that value times 0.18, and IMPORTE_TOTAL
        ' is importe itself. For example, importe 118 gives importes 100, IMPORTE_IMPUESTO 18 and
        ' IMPORTE_TOTAL 118. cantidad_atendida adds up the detalle_documento quantities for the
        ' same order and product. It skips document headers whose codigo_estado is '05' or whose
        ' FLAG_SALDO_ANTERIOR is not 'N', and gives 0 when nothing matches. atendido_almacen does
        ' the same sum from the kardex tables, with only the '05' exclusion. trf takes one
        ' idreposicion, chosen with TOP 1, from the replenishments linked to the order that
        ' contain the product. StockDisponible is always 0. porc_descuento, idpedido_tipo,
        ' FLAG_CANJE_LETRAS and tipo_interface are read from the order header and repeated on
        ' every line.
        Dim consultaDetalle As String = "select idpedido,a.secuencia,a.codigo_producto,cantidad," & _
         "ROUND (precio_unitario , 2 ) as precio_unitario,porcentaje_descuento,importes= (importe/1.18)   " & _
         ",importe as importe ,precio_bruto,importe_neto,descuento " & _
         ",flag_inafecto=isnull(b.flag_inafecto,'N'), porc_descuento =" & _
         "(select porc_descuento from pedido_cabecera with (nolock) where IDPEDIDO=a.idpedido), " & _
         "idpedido_tipo =(select idpedido_tipo from pedido_cabecera with (nolock) where IDPEDIDO=a.idpedido),FLAG_CANJE_LETRAS=isnull((select " & _
         "FLAG_CANJE_LETRAS from pedido_cabecera with (nolock) where IDPEDIDO=a.idpedido),'N')" & _
         ",precio_unitario_nc,a.codigo_estado " & _
         ",sku_cliente,ROUND (precio_publico , 2 ) as precio_publico ,b.producto ,unidad_medida=c.abreviado" & _
         " ,b.codigo_unimed ,a.idempresa " & _
         ",cantidad_atendida=isnull((select sum(x2.cantidad) from cabecera_documento x1" & _
         " left join  detalle_documento x2 with (nolock) on x1.idtransaccion=x2.idtransaccion" & _
         " where x1.codigo_estado<>'05'" & _
         " and x2.idpedido=a.idpedido" & _
         " and x2.codigo_producto = a.codigo_producto" & _
         " and isnull(x1.FLAG_SALDO_ANTERIOR,'N')='N' ),0) " & _
         ",atendido_almacen=isnull((select sum(x2.cantidad) from cabecera_kardex x1 with (nolock)" & _
         " left join detalle_kardex x2 with (nolock) on x1.idkardex= x2.idkardex" & _
         " where x1.codigo_estado<>'05' and x2.idpedido=a.idpedido" & _
         " and x2.codigo_producto=a.codigo_producto" & _
         ")," & _
         "0) " & _
         ",idoferta=isnull(idoferta,1) " & _
         ",flag_titulo=isnull(flag_titulo,'N') " & _
         ",precio_titulo=isnull(precio_titulo,0) " & _
         ",obs=isnull(obs,'') " & _
         ",tipo_interface = (select xp.idinterface_pedido from pedido_cabecera xp with (nolock)" & _
         " where xp.idpedido = @1),trf = (select top 1 x1.idreposicion from reposiciones_detalle x1 with (nolock)" & _
         " where x1.codigo_producto = a.codigo_producto and x1.idreposicion in" & _
         " ( select x2.idreposicion from reposiciones_cabecera x2 with (nolock)" & _
         " where x2.idpedido = a.idpedido ) ) ,a.precio_unitario,(importe/1.18)*0.18 " & _
         " as IMPORTE_IMPUESTO, importe   as IMPORTE_TOTAL, StockDisponible = 0 ,b.CODIGO_PADRE," & _
         " c.codigo_sunat" & _
         " from pedido_detalle a with (nolock) left join productos b with (nolock) on a.codigo_producto=b.codigo_producto" & _
         " left join m_unidadmedida c with (nolock) on b.codigo_unimed=c.codigo_unimed" & _
         " where idpedido=@1"

        cmd = db.GetSqlStringCommand(consultaDetalle)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idpedido
            ' The DataTable is the first table of the result set. An order with no lines gives an
            ' empty table, not an error.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the INSERT reports exactly one affected row.
    ''' </summary>
    Function nueva_agencia(ByVal BE As BusinessEntities.Pedido_Agencia_BE) As Boolean
        Dim cmd As DbCommand

        Dim consulta As String = "INSERT INTO pedido_agencia_transporte (idagencia,identificado,agencia,numero_identidad,direccion,glosa)" & _
                                 " VALUES (@1,@2,@3,@4,@5,@6)"

        Dim db As New SqlDatabase(Conexion)

        cmd = db.GetSqlStringCommand(consulta)

        Try
            cmd.CommandTimeout = 100000000
            ' idagencia is sent as a string, so the parameter's type is inferred from that string
            ' value.
            cmd.Parameters.Add(New SqlParameter("@1", CStr(BE.idagencia)))
            ' Any text field that is Nothing is sent as an empty string instead of NULL.
            cmd.Parameters.Add(New SqlParameter("@2", If(BE.identificado, "")))
            cmd.Parameters.Add(New SqlParameter("@3", If(BE.agencia, "")))
            cmd.Parameters.Add(New SqlParameter("@4", If(BE.numero_identidad, "")))
            cmd.Parameters.Add(New SqlParameter("@5", If(BE.direccion, "")))
            cmd.Parameters.Add(New SqlParameter("@6", If(BE.glosa, "")))
            Return db.ExecuteNonQuery(cmd) = 1

        Catch ex As Exception
            ' As in the other methods, only the message of the failure reaches the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
