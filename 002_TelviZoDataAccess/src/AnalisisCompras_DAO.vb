Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Drawing
Imports System.Data.Sql
Imports System.Text.RegularExpressions

''' <summary>
''' Builds and runs read-only purchasing reports on SQL Server and returns each result as a
''' DataTable. Every function is Shared and keeps no state, so calls can come in any order. Each one
''' assembles a T-SQL string, opens a SqlDatabase on General.Conexion, runs it with a very long
''' timeout and returns the first table of the result. Most queries splice dates formatted by
''' MiFecha and the idempresa AppSettings value straight into the text; a few use SqlParameters.
''' Most reports read order headers joined to their detail lines and to lookup tables for supplier,
''' currency, state and product family. Any failure is rethrown as a plain Exception that carries
''' only the original message.
''' </summary>
Public Class AnalisisCompras_DAO

    ''' <summary>
    ''' Returns one row per purchase-order detail line whose order was issued between desde and
    ''' hasta for the configured company. Passing idpersona = 0 returns every supplier; any other
    ''' value keeps only that supplier's orders.
    ''' </summary>
    Public Shared Function analisisComprasPorFechas(ByVal desde As Date, ByVal hasta As Date, ByVal idpersona As Int32) As System.Data.DataTable
        ' The detail is inner-joined to its header, product and warehouse, so a line with no match
        ' in any of those three is dropped; every other lookup is a left join and yields NULL when
        ' missing. Dates are rendered with style 103 as text, and fecha_emision2 keeps the raw
        ' emission date for sorting. Most of the extra columns are correlated subqueries evaluated
        ' per line, such as audit-trail approvals, warehouse documents and product characteristics
        ' looked up by identifier name. For example, cantidad 10 with cantidad_atendida 4 gives
        ' cantidad_por_atender 6, and a NULL on either side counts as 0.
        Dim consulta As String = "select a.idorden" & _
                    ",a.numero_orden" & _
                    ",convert(varchar(20),a.fecha_emision,103) as fecha_emision " & _
                    ",convert( varchar(20),a.fecha_vencimiento,103) as fecha_vencimiento" & _
                    ",fecha_emision2=a.fecha_emision " & _
                    ",h.persona " & _
                    ",i.abreviado as moneda" & _
                    ",a.titulo_uso" & _
                    ",j.descripcion as area_trabajo" & _
                    ",a.tipo_cambio " & _
                    ",m.estado" & _
                    ",n.forma_pago" & _
                    ",a.condicion_pago" & _
                    ",a.observacion " & _
                    ",b.codigo_producto" & _
                    ",b.descripcion_articulo" & _
                    ",b.cantidad" & _
                    ",b.precio_unitario" & _
                    ",b.porc_descuento " & _
                    ",b.precio_total" & _
                    ",a.importe_descuento_global" & _
                    ",fecha_emision_solicitud=(case when isnull(b.idsolicitud,0)>0 then (select convert(varchar(20),ax.fecha_solicitud,103) " & _
                    " from compras_solicitud_cabecera ax " & _
                    " WITH (nolock) where idempresa=" & ConfigurationManager.AppSettings("idempresa") & " and ax.idsolicitud=b.idsolicitud) end)" & _
                    ",numero_solicitud=(case when isnull(b.idsolicitud,0)>0 then (select ax.numero_solicitud from compras_solicitud_cabecera ax " & _
                    " WITH (nolock) where idempresa=" & ConfigurationManager.AppSettings("idempresa") & " and ax.idsolicitud=b.idsolicitud) end)" & _
                    ",numero_proforma=(case when isnull(b.idsolicitud,0)>0 then (select numero_proforma from COMPRAS_PROFORMA_CABECERA  " & _
                    " WITH (nolock) where idempresa=" & ConfigurationManager.AppSettings("idempresa") & " and idproforma=b.idproforma) end)" & _
                    ",fecha_aprobacion_solicitud=(case when isnull(b.idsolicitud,0)>0 " & _
                    " then (select top 1 fecha from auditoria_movimientos WITH (nolock) " & _
                    " where idauditoria=(select ax.idauditoria from compras_solicitud_cabecera ax with (nolock) where ax.idsolicitud=b.idsolicitud) and GLOSA = 'APROBACION DE OC' order by fecha desc)" & _
                    " end)" & _
                    ",b.centro_costo" & _
                    ",fecha_entrega=convert(varchar(20),b.fecha_entrega,103) " & _
                    ",l.almacen,l.abreviado as almacen_abreviado" & _
                    ",d.abreviado unidad_medida " & _
                    ",proyecto=(select proyecto from proyectos x " & _
                    " WITH (nolock) where x.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and x.idproyecto=a.idproyecto) " & _
                    ",aprobado_por=(select nombre from sys_usuarios WITH (nolock) " & _
                    " where codigo_usuario=(select top 1 usuario from auditoria_movimientos with (nolock)" & _
                    " where idauditoria=a.idauditoria and GLOSA = 'APROBACION DE OC' order by secuencia desc)) " & _
                    ",b.cantidad_atendida " & _
                    ",usuario_creacion=(select sux.nombre from auditoria_movimientos amx " & _
                     " WITH (nolock) left join sys_usuarios sux " & _
                     " WITH (nolock) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria) " & _
                    ",maquinaria=p.codigo " & _
                    ",partida=case when isnull(b.partida,'')='' or b.partida='' then 'NO DEFINIDO' else b.partida end   " & _
                    ",partida_nombre=q.partida_nombre " & _
                    ",e.categoria " & _
                    ",f.linea " & _
                    ",g.sublinea " & _
                    ",cantidad_por_atender=isnull(b.cantidad,0)-isnull(cantidad_atendida,0) " & _
                    ",parte_almacen=(select top 1 (case when t.codigo_documento='007' then 'PE' end) + ' '+ dbo.formatnum(t.numero_documento,'000000') from detalle_kardex r " & _
                     " WITH (nolock) left join cabecera_kardex t " & _
                     " WITH (nolock) on r.idkardex=t.idkardex and t.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' where r.idorden=a.idorden) " & _
                    ",y.marca " & _
                    ",tipo_documento=(select abreviado from documentos " & _
                     " WITH (nolock) where codigo_documento=isnull(a.codigo_documento,'013')) " & _
                    ",fecha_aprobacion=(select top 1 fecha from auditoria_movimientos " & _
                     " WITH (nolock) where idauditoria=a.idauditoria and idestado=7 order by secuencia desc)" & _
                    ",h.numero_identidad " & _
                    ",coleccion=c.coleccion " & _
                    ",tipo_producto=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) " & _
                    ",origen=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) " & _
                    ",local_exterior=(case when isnull(a.local_exterior,'L')='L' then 'LOCAL' else 'EXTERIOR' end) " & _
                    ",tipo_distribucion=(case when isnull(a.flag_predistribuida,'N')='N' then 'SIMPLE' else 'PREDISTRIBUIDA' end) " & _
                    ",temporada=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (nolock) " & _
                     " where identificador='TEMPORADAS')) " & _
                    ",subcategoria=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (nolock) " & _
                     " where identificador='SUBCATEGORIA')) " & _
                    ",material=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (nolock) " & _
                     " where identificador='MATERIAL')) " & _
                    ",color=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (nolock) " & _
                     " where identificador='COLORES PT')) " & _
                    ",talla=(select top 1 bx.item from productos_caracteristicas ax " & _
                     " WITH (nolock) left join caracteristicas_items bx " & _
                     " WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (nolock) " & _
                     " where identificador='TALLAS PT')) " & _
                    ",c.codigo_padre,a.FLAG_ENVIADO_DINET " & _
                    ",pvp = ( " & _
                        "select top 1 lpdi.precio from lista_precios_detalle_item lpdi with (nolock) " & _
                        "where lpdi.codigo_producto = c.codigo_padre or lpdi.codigo_producto = c.codigo_producto )," & _
                    "desc_padre = ( select px1.producto from productos px1 with (nolock) where px1.codigo_producto = c.codigo_padre " & _
                    ")" & _
                    "from compras_orden_detalle b " & _
                    " WITH (nolock) inner join compras_orden_cabecera a WITH (nolock) on b.idorden = a.idorden inner join productos c " & _
                    " WITH (nolock) on b.codigo_producto = c.codigo_producto inner join almacenes l " & _
                    " WITH (nolock) on b.idalmacen = l.idalmacen left join m_unidadmedida d " & _
                    " WITH (nolock) on c.codigo_unimed = d.codigo_unimed left join familia_categorias e " & _
                    " WITH (nolock) on c.idcategoria = e.idcategoria left join familia_lineas f " & _
                    " WITH (nolock) on c.idlinea = f.idlinea and c.idcategoria = f.idcategoria left join familia_sublineas g " & _
                    " WITH (nolock) on c.idsublinea=g.idsublinea and c.idlinea = g.idlinea and c.idcategoria = g.idcategoria left join m_personas h " & _
                    " WITH (nolock) on a.idpersona = h.idpersona left join m_moneda i " & _
                    " WITH (nolock) on a.codigo_moneda = i.codigo_moneda left join m_area_trabajo j " & _
                    " WITH (nolock) on a.area_trabajo = j.area_trabajo  left join m_estados m " & _
                    " WITH (nolock) on a.codigo_estado = m.codigo_estado left join m_formapago n " & _
                    " WITH (nolock) on a.codigo_forpag = n.codigo_forpag left join INVENTARIOS_MAQUINARIAS p " & _
                    " WITH (nolock) on b.idmaquinaria = p.idmaquinaria left join m_partidas q " & _
                    " WITH (nolock) on b.partida = q.partida left join m_marcas y " & _
                    " WITH (nolock) on c.codigo_marca=y.codigo_marca where a.fecha_emision between '" & MiFecha(desde) & "' and '" & MiFecha(hasta) & "' and a.idempresa=" & ConfigurationManager.AppSettings("idempresa")
        ' This filter is appended after the company condition, so it further narrows the
        ' date-range result rather than replacing it.
        If idpersona <> 0 Then
            consulta = consulta + " and h.idpersona = '" & idpersona & "'"
        End If
        ' SqlDatabase is built directly from the connection string in General.Conexion instead of
        ' from a named configuration entry, so every report in this class uses that one
        ' connection.
        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(consulta)

        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1157 days and in effect never
            ' expires. A long report therefore keeps the caller blocked until SQL Server finishes
            ' or the connection drops.
            oCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            ' The caller gets a base Exception holding only the message text. The original
            ' exception type, such as SqlException, and its stack trace are not kept as
            ' InnerException.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists cost-centre distribution amounts of orders issued between desde and hasta, with
    ''' product family, order state, supplier and currency attached through left joins.
    ''' </summary>
    Public Shared Function analisisPPTO(ByVal desde As Date, ByVal hasta As Date) As System.Data.DataTable
        Dim consulta As String
        ' For each row the cost centre is matched against the idcc of the first
        ' CENTROCOSTO_EMPRESA_ANIO row for this company and for the year of the order's emission
        ' date. An order therefore resolves its cost-centre name from that year's catalogue. The
        ' WHERE condition on c.fecha_emision also drops distribution rows that have no matching
        ' order header, even though the join is a left join.
        consulta = "select " & _
                 " c.fecha_emision,a.codigo_producto,e.categoria,f.linea,g.sublinea" & _
                  ",producto,d.centro_costo,h.estado " & _
                  ",persona,moneda=j.abreviado,numero_orden,nombre_cc=d.descripcion" & _
                  ",a.importe from COMPRAS_ORDEN_DETALLE_CENTROCOSTO a left join productos b" & _
                  " on a.codigo_producto = b.codigo_producto left join compras_orden_cabecera c " & _
                  "on a.idorden=c.idorden left join CENTROCOSTO d on a.centro_costo=d.centro_costo and" & _
                  " idcc=(select top 1 idcentrocosto from CENTROCOSTO_EMPRESA_ANIO where idempresa=" & ConfigurationManager.AppSettings("idempresa") & _
                  " and anio=year(c.fecha_emision))" & _
                  " left join familia_categorias e on" & _
                " b.idcategoria=e.idcategoria left join familia_lineas f on b.idlinea=f.idlinea and b.idcategoria=f.idcategoria" & _
                " left join familia_sublineas g on" & _
                " b.idcategoria=g.idcategoria and b.idlinea=g.idlinea and b.idsublinea=g.idsublinea" & _
                " left join m_estados h " & _
                "on c.codigo_estado=h.codigo_estado left join m_personas i " & _
                "on c.idpersona=i.idpersona left join m_moneda j on c.codigo_moneda = j.codigo_moneda" & _
                " where c.fecha_emision between '" & MiFecha(desde) & "' and '" & MiFecha(hasta) & "' and c.idempresa=" & ConfigurationManager.AppSettings("idempresa")


        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(consulta)

        Try
            oCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Ranks suppliers by the total of their approved orders (flag_aprobado 'S') issued in the
    ''' range, and returns the first `top` of them. A non-empty filtro is appended as extra WHERE
    ''' text joined with AND.
    ''' </summary>
    Public Shared Function rankingProveedor(ByVal top As Integer, ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String) As System.Data.DataTable
        Dim consulta As String

        ' Each order is converted both ways with its own tipo_cambio. For example, an order with
        ' codigo_moneda '02', importe_total 100 and tipo_cambio 3.5 adds 350 to importe_soles and
        ' 100 to importe_dolares. A tipo_cambio of 0 is replaced by 1, so such an order adds its
        ' plain importe_total to both columns.
        consulta = "select top " & top & " b.idpersona " & _
                    ",b.persona " & _
                    ",importe_soles=sum(CASE WHEN a.codigo_moneda='01' THEN a.importe_total " & _
                    "ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) end) " & _
                    ",importe_dolares=sum(CASE WHEN a.codigo_moneda='02' THEN a.importe_total " & _
                    "ELSE  " & _
                    "a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END) " & _
                    "from compras_orden_cabecera a left join m_personas b on a.idpersona = b.idpersona " & _
                    "where a.flag_aprobado='S' and fecha_emision between '" & MiFecha(desde) & "' and '" & MiFecha(hasta) & "' and a.idempresa=" & ConfigurationManager.AppSettings("idempresa") & " "

        ' filtro goes in after the fixed WHERE clause and before GROUP BY. It must therefore be a
        ' complete boolean condition over columns of a or b, without a leading AND.
        If filtro <> "" Then
            consulta = consulta & " and " & filtro
        End If
        ' ORDER BY 3 refers to the third select column, importe_soles, so the ranking is always by
        ' the total in the '01' currency column, largest first.
        consulta = consulta & " group by b.idpersona,persona order by 3 desc "
        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(consulta)

        Try
            oCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Ranks products bought on approved orders in the range. Importe_Cantidad "I" sorts by the
    ''' summed line total and any other value sorts by summed quantity. Asc_Desc "A" sorts ascending
    ''' and any other value descending. Top limits the rows and filtro is appended as an extra AND
    ''' condition.
    ''' </summary>
    Public Shared Function rankingProducto(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Top As Integer, ByVal Importe_Cantidad As String, ByVal Asc_Desc As String, ByVal filtro As String) As System.Data.DataTable
        Dim _sql As String

        ' The end bound is moved to 23:59 of Fecha_Fin so that orders stamped later that day are
        ' still included. dscto re-derives the discount per line: cantidad 10, porc_descuento 5
        ' and precio_unitario 20 give 10 × (0.05 × 20) = 10. The stock column comes from
        ' almacenes_saldos for the warehouse named in comercial_parametros of the order's company.
        ' Orders with codigo_estado '05' and lines without a product code are excluded.
        _sql = "SELECT TOP " & (Top) & " a.codigo_producto,b.producto,ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,SUM(a.cantidad) " & _
                           "AS cantidad,importe_soles=SUM(case when i.codigo_moneda='01' then a.precio_total else a.precio_total * (case when i.tipo_cambio=0 then 1 else i.tipo_cambio end) end),importe_dolares=SUM(case when i.codigo_moneda='02' then a.precio_total else a.precio_total / (case when i.tipo_cambio=0 then 1 else i.tipo_cambio end) end),SUM(a.cantidad * " & _
                           "((a.porc_descuento/100) * a.precio_unitario)) AS dscto,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea," & _
                           "ISNULL(e.marca,'SIN MARCA') AS marca,ISNULL(h.stock_fecha,0.0) AS stock_fecha ,a.codigo_unimed ,b.factor ,linea_contable=j.descripcion " & _
                           "FROM compras_orden_detalle a  WITH (nolock) LEFT JOIN compras_orden_cabecera i WITH (nolock)  ON a.idorden=i.idorden LEFT JOIN productos b  WITH (nolock)" & _
                           " ON a.codigo_producto=b.codigo_producto " & _
                           "LEFT JOIN familia_categorias c WITH (nolock)  ON b.idcategoria=c.idcategoria LEFT JOIN familia_lineas d  WITH (nolock) ON b.idlinea=d.idlinea AND" & _
                           " b.idcategoria=d.idcategoria LEFT JOIN m_marcas e WITH (nolock)  ON b.codigo_marca=e.codigo_marca " & _
                           "LEFT JOIN comercial_parametros g WITH (nolock)  ON i.idempresa=g.idempresa LEFT JOIN almacenes_saldos h WITH (nolock)  ON i.idempresa=h.idempresa" & _
                           " AND g.idalmacen=h.idalmacen AND a.codigo_producto=h.codigo_producto" & _
                           " left join m_tipo_producto j  WITH (nolock) on b.tipo_producto=j.tipo_producto " & _
                           "WHERE i.flag_aprobado='S' and isnull(a.codigo_producto,'')<>'' and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND i.codigo_estado<>'05' AND i.fecha_emision BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        ' Same contract as in rankingProveedor: filtro must be a complete condition and may
        ' reference any of the aliases a, b, c, d, e, g, h, i or j.
        If filtro <> "" Then
            _sql = _sql + " and " + filtro
        End If

        ' Every non-aggregated select column must appear in this GROUP BY, including h.stock_fecha
        ' and factor. Adding a column to the select list without adding it here makes SQL Server
        ' reject the query. The sort uses SUM(a.precio_total) in order currency, not the converted
        ' importe_soles or importe_dolares.
        _sql = _sql & " GROUP BY a.codigo_producto,b.producto,h.stock_fecha,c.categoria,d.linea,e.marca," & _
                                        "b.codigo_barras,a.codigo_unimed,factor,j.descripcion  " & _
                                      "ORDER BY " & IIf(Importe_Cantidad = "I", "SUM(a.precio_total)", "SUM(a.cantidad)") & " " & IIf(Asc_Desc = "A", "ASC", "DESC") & ""

        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(_sql)
        ' dt is replaced by the query result; dc and dr are not used afterwards.
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Dim dr As Integer = 0


        Try
            oCommand.CommandTimeout = 100000000
            dt = oDatabase.ExecuteDataSet(oCommand).Tables(0)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists every order line of the configured company that has the given product code, with no
    ''' date or state filter. Callers use it to drill into one row returned by rankingProducto.
    ''' </summary>
    Public Shared Function rankingProductoDetalle(ByVal codigo_producto As String) As System.Data.DataTable
        Dim _sql As String

        ' The WHERE condition on b.codigo_producto turns the left join to the detail into a
        ' match-only join, so orders without that product never appear.
        _sql = "select a.idorden,numero_orden,fecha_emision,persona,precio_total,moneda=d.abreviado " & _
                ",codigo_producto,precio_unitario,cantidad  " & _
                "from compras_orden_cabecera a left join compras_orden_detalle b on a.idorden = b.idorden " & _
                "left join m_personas c on a.idpersona = c.idpersona left join m_moneda d on a.codigo_moneda=d.codigo_moneda " & _
                "where a.idempresa=@1 and b.codigo_producto=@2 "


        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(_sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Dim dr As Integer = 0

        Try
            oCommand.CommandTimeout = 100000000
            ' idempresa is read from AppSettings as text and sent as an Int parameter. If the
            ' setting holds something that does not convert to an integer, the call fails when the
            ' command runs, inside the Try.
            oCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            oCommand.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            oCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            oCommand.Parameters("@2").Value = codigo_producto

            dt = oDatabase.ExecuteDataSet(oCommand).Tables(0)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Produces the per-product totals used for ABC analysis on approved orders issued in the
    ''' range. The rows are sorted by importe_consumo, largest first, and a non-empty filtro is
    ''' appended as an extra AND condition.
    ''' </summary>
    Public Shared Function ABCCompras(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal filtro As String) As System.Data.DataTable
        Dim _sql As String
        ' precio_promedio is the plain average unit price of the product on orders whose state is
        ' not '05', '03' or '26'. It is not restricted to approved orders, unlike the outer rows.
        ' importe_consumo is that same average multiplied by the summed quantity, so an average of
        ' 4 with a quantity of 25 gives 100. Only the outer start bound uses the first eight
        ' characters of the MiFecha text, while the subqueries and every end bound use the full
        ' value.
        _sql = "SELECT  a.codigo_producto " & _
                                             ",b.producto " & _
                                             ",ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras " & _
                                             ",cantidad=SUM(a.cantidad) " & _
                                             ",precio_promedio=(select avg(precio_unitario) from compras_orden_cabecera ax left join compras_orden_detalle bx on ax.idorden=bx.idorden where ax.codigo_estado not in ('05','03','26') " & _
                                             " and isnull(bx.codigo_producto,'')<>'' and ax.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'AND ax.fecha_emision BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and bx.codigo_producto=a.codigo_producto ) " & _
                                             ",importe_consumo=(select avg(precio_unitario) from compras_orden_cabecera ax left join compras_orden_detalle bx on ax.idorden=bx.idorden where ax.codigo_estado not in ('05','03','26') " & _
                                             " and isnull(bx.codigo_producto,'')<>'' and ax.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'AND ax.fecha_emision BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and bx.codigo_producto=a.codigo_producto )*SUM(a.cantidad) " & _
                                             ",importe_soles=SUM(case when i.codigo_moneda='01' then a.precio_total else a.precio_total * (case when i.tipo_cambio=0 then 1 else i.tipo_cambio end) end) ,importe_dolares=SUM(case when i.codigo_moneda='02' then a.precio_total else a.precio_total / (case when i.tipo_cambio=0 then 1 else i.tipo_cambio end) end) ,SUM(a.cantidad * " & _
                                             "((a.porc_descuento/100) * a.precio_unitario)) AS dscto " & _
                                             ",ISNULL(c.categoria,'SIN CATEGORIA') AS categoria " & _
                                             ",ISNULL(d.linea,'SIN LINEA') AS linea " & _
                                             ",ISNULL(e.marca,'SIN MARCA') AS marca " & _
                                             ",a.codigo_unimed ,linea_contable=j.descripcion " & _
                                             "FROM compras_orden_detalle a LEFT JOIN compras_orden_cabecera i ON a.idorden=i.idorden LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
                                             "LEFT JOIN familia_categorias c ON b.idcategoria=c.idcategoria LEFT JOIN familia_lineas d ON b.idlinea=d.idlinea AND b.idcategoria=d.idcategoria LEFT JOIN m_marcas e ON b.codigo_marca=e.codigo_marca left join m_tipo_producto j on b.tipo_producto=j.tipo_producto" & _
                                             " WHERE i.flag_aprobado='S' and isnull(a.codigo_producto,'')<>'' and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND i.codigo_estado<>'05' AND i.fecha_emision BETWEEN '" & Microsoft.VisualBasic.Left(MiFecha(Fecha_Inicio.Date), 8) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        If filtro <> "" Then
            _sql = _sql + " and " + filtro
        End If

        ' ORDER BY 6 refers to the sixth select column: codigo_producto, producto, codigo_barras,
        ' cantidad, precio_promedio, then importe_consumo. Reordering the select list changes
        ' which column drives the ranking.
        _sql = _sql + " GROUP BY a.codigo_producto,b.producto,c.categoria,d.linea,e.marca,b.codigo_barras,a.codigo_unimed,j.descripcion" & _
                                          " order by 6 desc"
        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(_sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Dim dr As Integer = 0


        Try
            oCommand.CommandTimeout = 100000000
            dt = oDatabase.ExecuteDataSet(oCommand).Tables(0)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a single row of counts of purchase requests for the configured company whose request
    ''' date falls in the year anio. There is one column for the total and one for each state code
    ''' or rejection flag.
    ''' </summary>
    Public Shared Function analisisEstadoSolicitudes(ByVal anio As Integer) As System.Data.DataTable
        Dim _sql As String

        ' Every subquery reuses @1 and @2, so only two parameters are needed. total_SC counts all
        ' requests regardless of state. RECHAZADO counts by flag_rechazado and not by state, so a
        ' rejected request is also counted in the column for its state code. State codes not
        ' listed here appear only in total_SC.
        _sql = "select " & _
        "total_SC=(select count(idsolicitud) from compras_solicitud_cabecera where idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",GENERADO=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='03' and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",RECHAZADO=(select count(idsolicitud) from compras_solicitud_cabecera where flag_rechazado='S' and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",ANULADo=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='05' and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",EN_PROCESO=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='06' and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",PRACIAL_OC=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='35' and " & _
        "  idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",TOTAL_OC=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='36'and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",PARCIAL_ATENDIDO=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='37'and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",TOTAL_ATENDIDO=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='38'and idempresa=@1 and year(fecha_solicitud)=@2)" & _
        ",LIQUIDADO=(select count(idsolicitud) from compras_solicitud_cabecera where codigo_estado='40'and idempresa=@1 and year(fecha_solicitud)=@2)"


        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(_sql)


        Try
            oCommand.CommandTimeout = 100000000
            ' Both parameters are declared Int; year(fecha_solicitud) is compared with @2, so anio
            ' must be a four-digit calendar year such as 2000 or later.
            oCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            oCommand.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            oCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
            oCommand.Parameters("@2").Value = anio

            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Groups approved orders in the range by supplier and by category, line and subline, and
    ''' reports how many lines and how much total each supplier had per family.
    ''' </summary>
    Public Shared Function ComprasPorFamilia(ByVal desde As Date, ByVal hasta As Date) As System.Data.DataTable
        Dim consulta As String
        ' The outer query only defines the groups; cantidad and importe are recomputed by
        ' correlated subqueries that repeat the same company, state, approval and date conditions
        ' for the group's supplier and family. cantidad counts order lines, not distinct products,
        ' so the same product on three orders counts 3. Both date bounds use the first eight
        ' characters of the MiFecha text. A family with no orders returns NULL for importe, not 0.
        consulta = "select c.categoria, d.linea, e.sublinea" & _
                  ",persona " & _
                  ",b.idcategoria,b.idlinea,b.idsublinea" & _
                  ",cantidad=( Select count(codigo_producto) from " & _
                  " (select bx.codigo_producto from " & _
                  "compras_orden_cabecera ax left join compras_orden_detalle bx on ax.idorden = bx.idorden " & _
                  "left join productos cx on bx.codigo_producto = cx.codigo_producto where " & _
                  "cx.idcategoria = b.idcategoria And cx.idlinea = b.idlinea And cx.idsublinea = b.idsublinea " & _
                  "and ax.codigo_estado<>'05' and ax.idpersona = cab.idpersona and ax.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and ax.flag_aprobado='S' and ax.fecha_emision between '" & Microsoft.VisualBasic.Left(MiFecha(desde), 8) & "' and '" & Microsoft.VisualBasic.Left(MiFecha(hasta), 8) & "') as tabla )" & _
                  ",importe=(select sum(precio_total) from" & _
                  " compras_orden_cabecera ax left join compras_orden_detalle bx on ax.idorden=bx.idorden " & _
                  "left join productos cx on bx.codigo_producto = cx.codigo_producto where " & _
                  "cx.idcategoria = b.idcategoria And cx.idlinea = b.idlinea And cx.idsublinea = b.idsublinea " & _
                  "and ax.codigo_estado<>'05' and ax.idpersona = cab.idpersona and ax.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and ax.flag_aprobado='S' and ax.fecha_emision between '" & Microsoft.VisualBasic.Left(MiFecha(desde), 8) & "' and '" & Microsoft.VisualBasic.Left(MiFecha(hasta), 8) & "') " & _
                  "from compras_orden_cabecera cab  " & _
                 "left join compras_orden_detalle a  " & _
                 "on cab.idorden = a.idorden " & _
                 "left join productos b on a.codigo_producto = b.codigo_producto " & _
                  "left join familia_categorias c on " & _
                  "b.idcategoria=c.idcategoria" & _
                  " left join familia_lineas d on " & _
                  "d.idcategoria=b.idcategoria and d.idlinea=b.idlinea " & _
                   "left join familia_sublineas e on" & _
                   " e.idcategoria=b.idcategoria and e.idlinea=b.idlinea and e.idsublinea=b.IDSUBLINEA" & _
                     " left join m_personas f on" & _
                     " cab.idpersona = f.idpersona " & _
                 "where cab.codigo_estado<>'05' and cab.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and cab.flag_aprobado='S' and cab.fecha_emision between '" & Microsoft.VisualBasic.Left(MiFecha(desde), 8) & "' and '" & Microsoft.VisualBasic.Left(MiFecha(hasta), 8) & "' group by persona,c.categoria,d.linea,e.sublinea,b.idcategoria,b.idlinea,b.idsublinea,cab.idpersona " & _
                  "order by categoria,linea,sublinea asc"

        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(consulta)

        Try
            oCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the result of USP_CONSULTA_ANALISIS_DISTRIBUCION_ORDENCOMPRA for a company flag, an
    ''' order number and a product code. Only the first result set the procedure produces is
    ''' returned.
    ''' </summary>
    Public Shared Function analisisDistribucionPorOC(ByVal flag_corporativo As Integer, ByVal numero_oc As Integer, ByVal codigo As String) As System.Data.DataTable
        Dim consulta As String
        ' The two integers are written into the EXEC text, while the product code is bound through
        ' @codigo as the third positional argument.
        consulta = "exec USP_CONSULTA_ANALISIS_DISTRIBUCION_ORDENCOMPRA " & flag_corporativo & "," & numero_oc & ",@codigo"


        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(consulta)

        Try
            oCommand.CommandTimeout = 100000000
            oCommand.Parameters.Add(New SqlClient.SqlParameter("@codigo", SqlDbType.VarChar))
            ' A Nothing code is sent as an empty string, so the procedure always receives a
            ' non-NULL value.
            oCommand.Parameters("@codigo").Value = If(codigo, "")
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Searches order headers for the order-search screen, one row per order. flag_corporativo &gt;
    ''' 0 limits the rows to that company id, OC &gt; 0 to that order number, and a code keeps only
    ''' orders having a line whose product code starts with it.
    ''' </summary>
    Public Shared Function buscarOC(ByVal flag_corporativo As Integer, ByVal OC As Integer, ByVal codigo As String) As DataTable
        Dim _sql As String

        ' Company id 2 is always excluded, so calling with flag_corporativo = 2 returns no rows.
        ' The supplier, company and state joins are inner joins, so an order missing any of them
        ' is not listed. fecha_emision is selected twice.
        _sql = "select empresa,a.numero_orden,a.idorden,fecha_emision,proveedor=persona, fecha_emision" & _
                ",a.fecha_entrega,fecha_vencimiento ,e.estado," & _
                "tipo=(case when isnull(a.flag_predistribuida,'N')='N' then 'SIMPLE' else 'PREDISTRIBUIDO' end )," & _
                "origen=(case when isnull(a.local_exterior,'L')='L' then 'COMPRA LOCAL' else 'IMPORTACION' end) " & _
                "from compras_orden_cabecera a with (nolock) " & _
                "left join compras_orden_detalle b  with (nolock) on a.idorden = b.idorden " & _
                "inner join m_personas d  with (nolock) on a.idpersona = d.idpersona inner join empresas c  with (nolock) " & _
                "on a.idempresa = c.idempresa inner join m_estados e  with (nolock) on a.codigo_estado = e.codigo_estado where a.idempresa<>2 "

        ' Here flag_corporativo is used directly as an idempresa value, not as the AppSettings
        ' company.
        If flag_corporativo > 0 Then
            _sql = _sql + " and a.idempresa=" & flag_corporativo
        End If
        If OC > 0 Then
            _sql = _sql + " and a.numero_orden = '" & OC & "'"
        End If
        ' In Visual Basic, comparing a String to Nothing with = treats Nothing as an empty string.
        ' Both Nothing and "" therefore skip the product filter.
        If Not codigo = Nothing Then
            _sql = _sql & " and b.codigo_producto like @codigo"
        End If

        ' The left join to detail lines repeats an order once per line; grouping by every selected
        ' header column collapses them back to one row per order.
        _sql = _sql + " group by  empresa,a.numero_orden,e.estado,a.flag_predistribuida,a.local_exterior,a.idorden,fecha_emision,persona, fecha_emision,a.fecha_entrega,fecha_vencimiento  "
        Dim oDatabase As New SqlDatabase(General.Conexion)
        Dim oCommand As DbCommand = oDatabase.GetSqlStringCommand(_sql)

        Try
            oCommand.CommandTimeout = 100000000
            ' This test must match the one that added "like @codigo". Otherwise the SQL would
            ' reference an undeclared parameter, or the parameter would be declared but unused.
            ' The trailing % makes it a starts-with match.
            If Not codigo = Nothing Then
                oCommand.Parameters.Add(New SqlClient.SqlParameter("@codigo", SqlDbType.VarChar))
                oCommand.Parameters("@codigo").Value = codigo & "%"
            End If
            Return oDatabase.ExecuteDataSet(oCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
