Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports System.Configuration

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Reads the detail lines of inventory movement documents (kardex) from SQL Server and returns
    ''' them as DataTables, plus a count of movement headers. Each function builds one SQL string,
    ''' splicing in its arguments and the company id from the "idempresa" app setting, then runs it
    ''' through an Enterprise Library SqlDatabase opened on General.Conexion. The only state the
    ''' functions share is that configuration and connection string, so they can be called in any
    ''' order. Every function rethrows failures as a plain Exception that carries only the original
    ''' message.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdKardex As Integer, ByVal IdAlmacen As Integer, Optional ByVal filtro As String = "") As DataTable

        ' Returns one row per detail line of the kardex IdKardex, with nulls replaced by defaults
        ' such as 0, '' or 'NO DEFINIDO'. stock_fecha comes from the saldo row for IdAlmacen in
        ' the configured company and is 0.0 when that row is missing. cantidad_devuelta sums
        ' linked movements that have a kardex reference, and cantidad_facturada sums those with a
        ' transaction reference; each skips references whose header has codigo_estado '05' and
        ' flag_consignacion 'S'. The talla and color subqueries use TOP 1 without ORDER BY, so a
        ' product with several such items gets one of them. Both accounting accounts use the plan
        ' for the current calendar year from GETDATE(), not the document's date.
        Dim sql As String = "SELECT a.idkardex," &
                            "a.secuencia," &
                            "a.codigo_producto," &
                            "b.producto," &
                            "ISNULL(b.flag_no_kardex,'N') as flag_no_kardex," &
                            "a.cantidad," &
                            "ISNULL(a.precio_unitario,0) As precio_unitario," &
                            "a.precio_venta," &
                            "ISNULL(a.codigo_unimed,'') AS codigo_unimed," &
                            "costo_movimiento=isnull(a.costo_movimiento,0) ," &
                            "costo_movimientod=isnull(a.costo_movimientod,0) ," &
                            "0.0 AS cantidad_oc," & ' Cantidad por atender en la orden de compra
                            "ISNULL(a.cantidad_atendida_orden_compra,0.0) AS cantidad_atendida_orden_compra," &
                            "ISNULL(a.idorden,0) AS idorden," &
                            "ISNULL(a.idrequerimiento,0) AS idrequerimiento," &
                            "0.0 AS cantidad_req," &
                            "ISNULL(a.cantidad_atendida_requerimiento,0.0) AS cantidad_atendida_requerimiento," &
                            "ISNULL(c.stock_fecha,0.0) AS stock_fecha," &
                            "0 AS stock_cajas," &
                            "0 AS stock_botellas," &
                            "ISNULL(a.partida,'') AS partida," &
                            "ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra," &
                            "e.abreviado as unidad_medida," &
                            "idsolicitud=isnull(a.idsolicitud,0) ," &
                            "a.idmaquinaria," &
                            "isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras ," &
                            "isnull(porc_descuento,0) as porc_descuento," &
                            "importe_subtotal," &
                            "importe_impuesto," &
                            "importe_total," &
                            "isnull(a.flag_inafecto,'N') as flag_inafecto," &
                            "0.0 as descuento ," &
                            "guia_remision=(case when isnull(idguia,'')='' then '' else (select 'GS ' + dbo.formatnum(numero_serie,'000') + '-' + dbo.formatnum(numero_documento,'000000') from cabecera_kardex  with(nolock) where codigo_estado<>'05' and flag_consignacion='S' and idkardex=idguia and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "') end) ," &
                            "idguia=isnull(idguia,0) ," &
                            "isnull(glosa_detalle,'') as glosa_detalle ," &
                            "cantidad_devuelta=isnull((select sum(cantidad) from detalle_kardex_movimiento ax  with(nolock) where idkardex='" & IdKardex & "' and codigo_producto=a.codigo_producto and idkardex_referencia<>0 and ax.idkardex_referencia not in (select idkardex from cabecera_kardex  with(nolock) where idkardex=ax.idkardex_referencia and codigo_estado='05' and flag_consignacion='S' )),0) ," &
                            "cantidad_facturada=isnull((select sum(cantidad) from detalle_kardex_movimiento ax with(nolock)  where idkardex='" & IdKardex & "' and codigo_producto=a.codigo_producto and idtransaccion_referencia<>0 and ax.idtransaccion_referencia not in (select cx.idtransaccion from cabecera_documento cx  with(nolock) where cx.idtransaccion=ax.idtransaccion_referencia and codigo_estado='05' and flag_consignacion='S')),0)," &
                            "isnull(valor_manual,'N') as valor_manual ," &
                            "talla=(select top 1  item from caracteristicas_items a1  with(nolock) " &
                            "            left join productos_caracteristicas b1  with(nolock) on a1.iditem = b1.iditem  " &
                            "            where b1.codigo_producto=a.codigo_producto and a1.idcaracteristica = (select idcaracteristica from caracteristicas  with(nolock) where identificador='TALLAS PT') ) ," &
                            "color=(select top 1  item from caracteristicas_items a1  with(nolock) " &
                            "            left join productos_caracteristicas b1  with(nolock)  on a1.iditem = b1.iditem   " &
                            "            where b1.codigo_producto=a.codigo_producto and a1.idcaracteristica = (select idcaracteristica from caracteristicas  with(nolock) where identificador='COLORES PT') ) ," &
                            "generico=isnull((select producto from productos  with(nolock) where flag_padre='S' and codigo_producto=b.codigo_padre),'') ," &
                            "codigo_padre=isnull(codigo_padre,'') ," &
                            "codigo_producto_conversion=isnull(codigo_producto_conversion,'') ," &
                            "producto2=isnull(b.producto2,'') ," &
                            "unidad_medida=e.abreviado ," &
                            "iditem_frente=isnull(iditem_frente,0) ," &
                            "idpedido=isnull(idpedido,0) ," &
                            "cuenta_consumo=isnull((select cuenta_consumo from M_TIPO_PRODUCTO_CUENTA_ANIO  with(nolock) where tipo_producto=b.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO  with(nolock) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') ," &
                            "cuenta_costo=isnull((select cuenta_costo from M_TIPO_PRODUCTO_CUENTA_ANIO  with(nolock) where tipo_producto=b.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO  with(nolock) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') ," &
                            "numero_lote=isnull(a.numero_lote,'') ," &
                            "codigo_unimed_sunat = (select x1.codigo_sunat from m_unidadmedida x1 with (nolock) where x1.codigo_unimed = a.codigo_unimed)" &
                            " FROM detalle_kardex a with (nolock) " &
                            "LEFT JOIN productos b  with(nolock) ON a.codigo_producto=b.codigo_producto " &
                            "LEFT JOIN almacenes_saldos c  with(nolock) ON c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND c.idalmacen='" & IdAlmacen & "' AND a.codigo_producto=c.codigo_producto " &
                            "LEFT JOIN productos_compras d  with(nolock) ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e  with(nolock) on b.codigo_unimed=e.codigo_unimed " &
                            " WHERE a.idkardex='" & IdKardex & "' "

        ' The filter is pasted as raw SQL after an AND, so it must be a complete condition written
        ' with this query's aliases (a, b, c, d, e). An empty string adds nothing.
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If

        ' The ORDER BY is appended after the optional filter, so the filter text cannot carry its
        ' own ORDER BY clause.
        sql = sql & " order by a.secuencia "

        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = database.GetSqlStringCommand(sql)

        Try
            ' CommandTimeout is measured in seconds, so this value leaves the query without any
            ' practical time limit.
            cmd.CommandTimeout = 100000000

            ' Only the first result set is read. A kardex with no detail lines returns an empty
            ' table that still has all the columns.
            Return database.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message is kept. The original exception type and inner exception are lost,
            ' so callers can only catch Exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Groups the lines of one kardex by the product's parent code, giving one row per parent, unit
    ''' and discount combination with the quantities summed. For example, two lines whose products
    ''' share parent P1, with quantities 3 and 5 and the same unit and discount, give one row with
    ''' cantidad 8 and codigo_producto P1. If those lines had different porc_descuento values, they
    ''' would stay as two rows. Lines whose product has no parent all fall into a single group whose
    ''' codigo_producto is null. The constant columns (stock_cajas, talla, color, generico and
    ''' others) give the result the same column names as Listar_Todos_Detalles. The stock join uses
    ''' the literal warehouse '26'.
    ''' </summary>
    Public Shared Function ListarDetallesPorPadres(ByVal IdKardex As Integer, ByVal IdAlmacen As Integer) As DataTable

        Dim sql As String = "select " &
                            "codigo_padre as codigo_producto," &
                            "(select producto from productos  with(nolock) where codigo_producto = b.codigo_padre) as producto," &
                            "sum(cantidad) as cantidad," &
                            "ISNULL(e.codigo_unimed,'') AS codigo_unimed," &
                            "e.abreviado as unidad_medida," &
                            "(select codigo_barras from productos  with(nolock) where codigo_producto = b.codigo_padre)  as codigo_barras ," &
                            "isnull(porc_descuento,0) as porc_descuento ," &
                            "0 AS stock_cajas," &
                            "0 AS stock_botellas," &
                            "0 as idmaquinaria," &
                            "0 as precio_venta," &
                            "'' as glosa_detalle ," &
                            "generico='' ," &
                            "talla='' ," &
                            "color='' ," &
                            "codigo_padre FROM detalle_kardex a  with(nolock) " &
                            "LEFT JOIN productos b with(nolock)  ON a.codigo_producto=b.codigo_producto " &
                            "LEFT JOIN almacenes_saldos c  with(nolock) ON c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND c.idalmacen='26' AND a.codigo_producto=c.codigo_producto " &
                            "LEFT JOIN productos_compras d  with(nolock) ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e  with(nolock) on b.codigo_unimed=e.codigo_unimed " &
                            " WHERE a.idkardex='" & IdKardex & "' group by b.codigo_padre ,e.codigo_unimed,e.abreviado,porc_descuento"

        ' Runs the query in the same way as the per-line listing: an effectively unlimited
        ' timeout, the first table returned, and errors reduced to their message.
        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = database.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Return database.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the kardex detail lines whose header belongs to transaction idtransaccion in the
    ''' configured company. Header data (series, number, date, document code) plus the warehouse
    ''' address and movement name are repeated on every line. Because the WHERE tests columns of the
    ''' header c, lines without a matching header are dropped even though the join is a LEFT JOIN.
    ''' costo_movimiento is recomputed rather than read from the table: a line with cantidad 4 and
    ''' precio_unitario 2.50 gives 10.00. If either value is null, the result is null. A transaction
    ''' can match several kardex headers, and their lines come back together in no fixed order.
    ''' </summary>
    Public Shared Function traerDetallePorDocVenta(ByVal idtransaccion As Integer) As DataTable

        Dim sql As String = "SELECT a.secuencia," &
                            "a.codigo_producto," &
                            "b.producto," &
                            "a.cantidad," &
                            "a.precio_unitario," &
                            "a.precio_venta," &
                            "ISNULL(a.codigo_unimed,'') AS codigo_unimed," &
                            "(a.cantidad * a.precio_unitario) AS costo_movimiento," &
                            "0.0 AS cantidad_oc," & ' Cantidad por atender en la orden de compra
                            "ISNULL(a.cantidad_atendida_orden_compra,0.0) AS cantidad_atendida_orden_compra," &
                            "ISNULL(a.idorden,0) AS idorden," &
                            "ISNULL(a.idrequerimiento,0) AS idrequerimiento," &
                            "0.0 AS cantidad_req," &
                            "ISNULL(a.cantidad_atendida_requerimiento,0.0) AS cantidad_atendida_requerimiento," &
                            "ISNULL(a.partida,'') AS partida," &
                            "ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra," &
                            "e.abreviado as unidad_medida," &
                            "idsolicitud ," &
                            "a.idmaquinaria," &
                            "isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras ," &
                            "isnull(porc_descuento,0) as porc_descuento," &
                            "importe_subtotal," &
                            "importe_impuesto," &
                            "importe_total," &
                            "isnull(a.flag_inafecto,'N') as flag_inafecto," &
                            "0.0 as descuento ," &
                            "c.numero_serie ," &
                            "c.numero_documento ," &
                            "c.fecha ," &
                            "almacen_direccion=f.direccion ," &
                            "g.movimiento_almacen," &
                            "c.codigo_documento" &
                            " FROM detalle_kardex a  with(nolock)" &
                            " left join cabecera_kardex c  with(nolock) on a.idkardex=c.idkardex " &
                            "LEFT JOIN productos b  with(nolock) ON a.codigo_producto=b.codigo_producto " &
                            "LEFT JOIN productos_compras d  with(nolock) ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e  with(nolock) on b.codigo_unimed=e.codigo_unimed " &
                            " left join almacenes f  with(nolock) on c.idalmacen=f.idalmacen " &
                            "left join almacenes_empresas w  with(nolock) on c.idalmacen=w.idalmacen and w.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'" &
                            " left join almacenes_movimientos g  with(nolock) on c.idmovimiento=g.idmovimiento" &
                            " WHERE c.idtransaccion='" & idtransaccion & "' and c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = database.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Return database.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the lines of documents with codigo_documento '008' and flag_consignacion 'S' that are
    ''' not in state '05', with cantidad reduced by what linked movements have already consumed. For
    ''' example, a line of 10 with movements of 3 and 2 reports cantidad 5. Movements whose
    ''' referenced transaction or kardex is a state '05' consignment header are not subtracted. The
    ''' remaining quantity subtracts every movement on the line, while cantidad_devuelta and
    ''' cantidad_facturada count only movements that have a nonzero kardex or transaction reference.
    ''' </summary>
    Public Shared Function traerDetallePorCliente(ByVal idpersona As Integer, ByVal filtro As String) As DataTable

        Dim sql As String = "SELECT f.idkardex " &
                            ",a.secuencia " &
                            ",a.codigo_producto " &
                            ",b.producto " &
                            ",cantidad=a.cantidad -(isnull((select sum(cantidad) from detalle_kardex_movimiento ax  with (nolock)  " &
                            " where ax.idkardex=f.idkardex and ax.codigo_producto=a.codigo_producto and ax.idtransaccion_referencia not in (select cx.idtransaccion from cabecera_documento cx  with(nolock) where cx.idtransaccion=ax.idtransaccion_referencia and codigo_estado='05' and flag_consignacion='S')" &
                            " and ax.idkardex_referencia not in (select idkardex from cabecera_kardex  with(nolock) where idkardex=ax.idkardex_referencia and codigo_estado='05' and flag_consignacion='S') " &
                            "),0)) " &
                            ",a.precio_unitario,a.precio_venta, " &
                            "ISNULL(a.codigo_unimed,'') AS codigo_unimed " &
                            ",e.abreviado as unidad_medida,idsolicitud " &
                            ",documento=(g.abreviado+' '+dbo.formatnum(f.numero_serie,'000')+'-'+dbo.formatnum(f.numero_documento,'000000')) " &
                            ",f.fecha as fecha_emision " &
                            ",f.idalmacen " &
                            ",f.codigo_moneda,porc_descuento,importe_subtotal,importe_impuesto, a.flag_inafecto " &
                            ",guia_remision=(case when isnull(idguia,'')='' then '' else (select 'GS ' + dbo.formatnum(numero_serie,'000') + '-' + dbo.formatnum(numero_documento,'000000') from cabecera_kardex  with(nolock) where codigo_estado<>'05' and flag_consignacion='S' and idkardex=idguia and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "') end) " &
                            ",h.persona ,importe_total=isnull(a.importe_total,0) " &
                            ",cantidad_devuelta=isnull((select sum(cantidad) from detalle_kardex_movimiento ax  with (nolock) where idkardex=a.idkardex and codigo_producto=a.codigo_producto and idkardex_referencia<>0 and ax.idkardex_referencia not in (select idkardex from cabecera_kardex with (nolock)  where idkardex=ax.idkardex_referencia and codigo_estado='05' and flag_consignacion='S' )),0) " &
                            ",cantidad_facturada=isnull((select sum(cantidad) from detalle_kardex_movimiento ax with (nolock)  where idkardex=a.idkardex and codigo_producto=a.codigo_producto and idtransaccion_referencia<>0 and ax.idtransaccion_referencia not in (select cx.idtransaccion from cabecera_documento cx with (nolock)  where cx.idtransaccion=ax.idtransaccion_referencia and codigo_estado='05' and flag_consignacion='S')),0)" &
                            ",costo_unit_soles=dbo.UFN_OBTIENE_COSTOKARDEX_NET(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ",b.codigo_producto,GETDATE(),f.idalmacen) " &
                            ",costo_unit_dolares=dbo.UFN_OBTIENE_COSTOKARDEX_NET(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ",b.codigo_producto,GETDATE(),f.idalmacen)/" & System.Configuration.ConfigurationManager.AppSettings("tipo_cambio") &
                            " FROM detalle_kardex a  with(nolock)" &
                            " left join cabecera_kardex f with (nolock)  on a.idkardex = f.idkardex and f.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'" &
                            " LEFT JOIN productos b with (nolock)  ON a.codigo_producto=b.codigo_producto" &
                            " LEFT JOIN productos_compras d with (nolock)  ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e with (nolock)  on b.codigo_unimed=e.codigo_unimed  left join documentos g with (nolock)  on g.codigo_documento=f.codigo_documento" &
                            " left join m_personas h with (nolock)  on f.idpersona=h.idpersona" &
                            " WHERE f.codigo_documento='008' and f.codigo_estado<>'05' and f.flag_consignacion ='S' "

        ' An idpersona of 0 means no client filter, so pending lines for all clients are returned.
        If idpersona <> 0 Then
            sql = sql & " and f.idpersona='" & idpersona & "' "
        End If

        ' As in Listar_Todos_Detalles, the filter is raw SQL appended after an AND and can
        ' reference aliases a, b, d, e, f, g and h. No ORDER BY is added, so rows come back in
        ' whatever order the server returns them.
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If

        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = database.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Return database.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the kardex headers that use the movement type IdMovimiento, across all companies,
    ''' since the query has no idempresa condition.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal IdMovimiento As Integer) As Integer

        Dim sql As String = "SELECT COUNT(idkardex) FROM cabecera_kardex  with(nolock) WHERE idmovimiento='" & IdMovimiento & "' "

        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = database.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            ' COUNT always yields exactly one row, so ExecuteScalar returns a number (0 when
            ' nothing matches) and CInt does not receive a null.
            Return CInt(database.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
