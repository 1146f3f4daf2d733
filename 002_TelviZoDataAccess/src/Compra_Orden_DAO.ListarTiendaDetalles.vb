Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Utilitarios

Partial Public Class Compra_Orden_DAO

    ''' <summary>
    ''' Builds one SELECT over compras_orden_cabecera for the company in the idempresa app setting,
    ''' runs it and returns the first table of the result. Only orders with at least one detail line
    ''' in IdAlmacen are listed. The optional date range and then the caller's condition are
    ''' appended after the base WHERE, and the ORDER BY goes last, so any new condition must be
    ''' added before that last step. All values are spliced into the SQL text rather than bound as
    ''' parameters.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_Tienda(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String, ByVal IdAlmacen As Integer) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase


        ' dias_restantes clamps DATEDIFF at zero. A delivery date three days in the past gives -3
        ' and is reported as 0, while one five days ahead gives 5. cantidad and cantidad_atendida
        ' are sums over all detail lines of the order, with a null cantidad_atendida counted as
        ' 0.0. usuario and idusuario each take TOP 1 of the audit movements with IDESTADO=1 and no
        ' ORDER BY, so when several rows match, the query does not fix which one is returned.
        Secuencia = "SELECT a.titulo_uso,a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end) ,a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado,a.observacion," &
                    "(dbo.FormatNum(a.numero_orden,'000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_aprobado,'N') AS flag_aprobado," &
                    "(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WITH(NOLOCK) WHERE a.idorden=g.idorden) AS cantidad,(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WITH(NOLOCK) WHERE a.idorden=h.idorden) AS cantidad_atendida," &
                    "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE a.importe_total *" &
                    " (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," &
                    "importe_dolares=CASE WHEN a.codigo_moneda<>'01'" &
                    "                     THEN a.importe_total ELSE a.importe_total /" &
                    " (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END " &
                    ",usuario = (select top 1 sux.nombre from auditoria_movimientos amx WITH(NOLOCK) " &
                        "left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO " &
                        "where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) " &
                    ",idusuario = (select top 1 sux.codigo_usuario from auditoria_movimientos amx WITH(NOLOCK) " &
                        "left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO " &
                        "where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) " &
                    ",aprobador=(select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobacion ) "

        ' The area description is taken only from an m_area_trabajo row with codigo_estado '01'.
        ' If there is no such row, area_trabajo comes back as NULL.
        Secuencia &= ",area_trabajo= (select top 1 descripcion from m_area_trabajo WITH(NOLOCK) where area_trabajo=a.area_trabajo and codigo_estado='01')"

        ' mes_ppto turns mes_gasto 1 to 12 into Spanish month names, and any other value or a null
        ' gives NULL. The tax and amount columns follow one rule. With codigo_moneda '01', the
        ' stored amount is the soles figure and is divided by tipo_cambio for dolares. Otherwise
        ' it is the dolares figure and is multiplied for soles. For example, an amount of 100 with
        ' tipo_cambio 3.5 and a code other than '01' gives 350 in soles and 100 in dolares. A
        ' tipo_cambio of 0 is replaced by 1, so both columns then equal the stored amount.
        ' tipo_documento uses '013' when codigo_documento is null. NroOrdenOrigen is '' when there
        ' is no origin order. The warehouse test uses IN on a subquery rather than a join, so a
        ' header with many lines in that warehouse still appears once.
        Secuencia &= ",isnull(flag_comparativo,'N') as flag_comparativo,a.codigo_moneda,isnull(a.idbandeja,0) as idbandeja " &
                     ",isnull(flag_ppto,'N') as flag_ppto,usuario_aprobador_ppto=(select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobador_ppto) " &
                     ",mes_ppto=case mes_gasto " &
                     "when 1 then 'ENERO' " &
                     "when 2 then 'FEBRERO' " &
                     "when 3 then 'MARZO' " &
                     "when 4 then 'ABRIL' " &
                     "when 5 then 'MAYO' " &
                     "when 6 then 'JUNIO' " &
                     "when 7 then 'JULIO' " &
                     "when 8 then 'AGOSTO' " &
                     "when 9 then 'SETIEMBRE' " &
                     "when 10 then 'OCTUBRE' " &
                     "when 11 then 'NOVIEMBRE' " &
                     "when 12 then 'DICIEMBRE' end " &
                     ",obs_cerrado " &
                     ",obs_rechazado " &
                     ",obs_atendido " &
                     ",impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto *" &
                     " (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," &
                    "impuesto_dolares=CASE WHEN a.codigo_moneda<>'01' THEN a.importe_impuesto ELSE" &
                     " a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END " &
                    ",proyecto " &
                    ",tipo_documento=(select top 1 abreviado from documentos WITH(NOLOCK) where codigo_documento=isnull(a.codigo_documento,'013')) " &
                    ",local_exterior " &
                    ",a.codigo_documento " &
                    ",a.tipo_cambio " &
                    ",a.flag_predistribuida " &
                    ",a.IdOrden_Origen " &
                    ",NroOrdenOrigen =  isnull((select dbo.FormatNum(cb.numero_orden,'000000') from compras_orden_cabecera cb WITH(NOLOCK) where  cb.IdOrden = a.IdOrden_Origen ),'') " &
                    ",a.flag_sin_interface " &
                    " , solicitante, a.porcentaje, a.idtipo_costeo_importacion, a.idtipo_embarque " &
                    " FROM compras_orden_cabecera a WITH(NOLOCK) LEFT JOIN m_personas b WITH(NOLOCK) ON a.idpersona=b.idpersona" &
                    " LEFT JOIN m_moneda d WITH(NOLOCK) ON a.codigo_moneda=d.codigo_moneda" &
                    " LEFT JOIN m_estados f WITH(NOLOCK) ON a.codigo_estado=f.codigo_estado" &
                    " left join proyectos e WITH(NOLOCK) on a.idproyecto = e.idproyecto " &
                    " LEFT JOIN auditoria_movimientos am WITH(NOLOCK) on a.idauditoria = am.idauditoria and  am.idestado=1 and am.secuencia=(select min(secuencia) from auditoria_movimientos WITH(NOLOCK) where idauditoria=a.idauditoria and idestado=1)" &
                    " LEft JOIN sys_usuarios su WITH(NOLOCK) on su.codigo_usuario=am.usuario WHERE a.idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "'" &
                    "AND A.IDORDEN IN ( SELECT IDORDEN FROM COMPRAS_ORDEN_DETALLE WITH (NOLOCK) WHERE IDALMACEN = " & IdAlmacen & ") "

        ' A Date left at its default compares equal to Nothing, so the range is applied only when
        ' both bounds are given. If one bound is unset, the whole date filter is dropped. And,
        ' unlike AndAlso, evaluates both comparisons.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            ' The upper bound is moved to 23:59 of Fecha_Fin's day, so orders issued during that
            ' day fall inside BETWEEN. Both bounds are turned into quoted text by
            ' Definiciones.MiFecha.
            Secuencia = Secuencia & " AND a.fecha_emision BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Filtro is raw SQL placed after " AND ". It must be a complete boolean condition written
        ' with this query's aliases, such as a, b, d, e or f, for example "a.codigo_estado='01'".
        ' An empty string adds nothing.
        If Filtro <> "" Then
            Secuencia = Secuencia + " AND " & Filtro
        End If

        Secuencia &= " order by a.numero_orden asc"

        ' Each call builds its own SqlDatabase on General.Conexion, so nothing is shared between
        ' calls or between the methods here.
        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns every compras_orden_detalle row of the order IdOrden, adding product, purchase code,
    ''' request, quote, warehouse, header, payment form, state and unit data. All joins are LEFT, so
    ''' a line with missing lookups still appears, with the ISNULL defaults shown in the select.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdOrden As Integer) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase

        ' If the order has an origin order, oc_origen becomes 'OC ORIGEN: ' followed by that
        ' order's number cast to VARCHAR(6). If it has no origin, the concatenation is NULL and
        ' the outer ISNULL turns it into ''.
        Secuencia = "SELECT oc_origen = ISNULL( CASE (select numero_orden from compras_orden_cabecera with (nolock) where idorden = g.idorden_origen ) " &
                        "WHEN NULL THEN '' " &
                        "ELSE 'OC ORIGEN: ' + CAST((select numero_orden from compras_orden_cabecera with (nolock) where idorden = g.idorden_origen ) AS VARCHAR(6)) END,''), " &
                    "g.titulo_uso,a.codigo_producto,ISNULL(a.descripcion_articulo,'') AS producto,ISNULL(a.marca,'') AS marca," &
                    "ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto," &
                    "a.obs,a.cantidad,a.precio_unitario, a.secuencia ,a.porc_descuento,a.precio_total AS importe_total,ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida," &
                    "ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_atendida_solicitud,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_atendida_proforma," &
                    "0.0 AS cantidad_solicitada,0.0 AS cantidad_proforma,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_oc_solicitada,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_oc_proformada," &
                    "ISNULL(a.idsolicitud,0) AS idsolicitud,ISNULL(a.idproforma,0) AS idproforma,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra," &
                    "ISNULL(d.idauditoria,0) AS idauditoria_solicitud,ISNULL(e.idauditoria,0) AS idauditoria_proforma, isnull(a.idalmacen,0) as idalmacen, isnull(f.abreviado,0) as abreviado," &
                    "isnull(f.direccion,'') as direccion_almacen,h.forma_pago,g.condicion_pago,a.fecha_entrega,centro_costo='' ,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,a.idorden,g.tipo_cambio,g.codigo_moneda,g.idpersona " &
                    ",isnull(partida,'') as partida ,nombre_partida=isnull(partida,'')+' - '+(case when isnull(partida,'')<>'' then (select partida_nombre from m_partidas x  with(NOLOCK) where x.partida=a.partida) else '' end) " &
                    ",isnull(a.flag_complementarios,'N') as flag_complementarios,isnull(a.cuenta,'') as cuenta ,isnull(d.numero_solicitud,0) as numero_solicitud ,isnull(idmaquinaria,0) as idmaquinaria,isnull(a.flag_acuerdo,'N') as flag_acuerdo " &
                    ",isnull(g.incluye_impuesto,'N') as incluye_impuesto ,porc_impuesto " &
                    ",isnull(p.abreviado,'') as abreviadoUM " &
                    ",g.numero_orden ,g.fecha_emision ,g.IdOrden_Origen " &
                    ",simbolo_moneda='' " &
                    ",isnull(tolerancia_ingreso,0) as tolerancia_ingreso ,a.codigo_estado ,j.estado " &
                    ",idproyecto = isnull(a.idproyecto,0) " &
                    ",flag_inventario=isnull(a.flag_inventario,'N') " &
                    ",b.codigo_padre" &
                    ",color=isnull((select top 1 bx.item from productos_caracteristicas ax " &
                    " WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " &
                    "where ax.codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='COLORES PT')),'NO DEFINIDO') " &
                    ",talla=ISNULL((select top 1 bx.item from productos_caracteristicas ax " &
                    " WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " &
                    "where ax.codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='TALLAS PT')),'NO DEFINIDO')  " &
                    ",pvp= isnull((select top 1 isnull(precio,0) from lista_precios_cabecera x1 with (nolock) left join LISTA_PRECIOS_DETALLE_ITEM x2 with (nolock) on x1.idlista=x2.idlista  where flag_maestro='S' and CODIGO_PRODUCTO = b.codigo_padre) , 0) "
        ' cantidad_distribuida comes from the cntdist subquery. That subquery totals
        ' COMPRAS_ORDEN_DETALLE_DIST_UNIDADES per order and product before the join, so joining it
        ' does not multiply detail rows. A product with no distribution rows gets 0. Two detail
        ' lines of the same product both show that product's full total.
        Secuencia &= ",ISNULL(cntdist.cantidad_distribuida,0) as cantidad_distribuida "
        ' Warehouse data is joined only for warehouses with codigo_estado '01'. For any other
        ' warehouse, idalmacen still comes from the detail row, but direccion_almacen falls back
        ' to ''. pvp in the select reads the price list flagged flag_maestro='S' for the product's
        ' codigo_padre, and gives 0 when there is none. color and talla take the first
        ' characteristic item under the 'COLORES PT' or 'TALLAS PT' identifier, and give 'NO
        ' DEFINIDO' otherwise.
        Secuencia = Secuencia +
                   "FROM compras_orden_detalle a  with(NOLOCK)" &
                    " LEFT JOIN productos b  with(NOLOCK) ON a.codigo_producto=b.codigo_producto" &
                    " LEFT JOIN productos_compras c  with(NOLOCK) ON a.codigo_producto=c.codigo_producto" &
                    " LEFT JOIN compras_solicitud_cabecera d  with(NOLOCK) ON a.idsolicitud=d.idsolicitud" &
                    " LEFT JOIN compras_proforma_cabecera e  with(NOLOCK) ON a.idproforma=e.idproforma" &
                    " LEFT JOIN almacenes f  with(NOLOCK) ON a.idalmacen=f.idalmacen and f.codigo_estado='01'" &
                    " left join almacenes_empresas i  with(NOLOCK) on f.idalmacen=i.idalmacen " &
                    " and i.idempresa = '" & ConfigurationManager.AppSettings.Item("idempresa") & "'" &
                    " LEFT JOIN compras_orden_cabecera g  with(NOLOCK) on a.idorden = g.idorden" &
                    " LEFT JOIN m_formapago h  with(NOLOCK) on g.codigo_forpag = h.codigo_forpag" &
                    " left join m_estados j  with(NOLOCK) on a.codigo_estado=j.codigo_estado " &
                    " left join m_unidadmedida p  with(NOLOCK) on p.codigo_unimed = a.codigo_unimed " &
                    " left join (SELECT IDORDEN,CODIGO_PRODUCTO,ISNULL(SUM(CANTIDAD),0) AS cantidad_distribuida FROM dbo.COMPRAS_ORDEN_DETALLE_DIST_UNIDADES with(NOLOCK) GROUP BY IDORDEN,CODIGO_PRODUCTO) cntdist " &
                    " on  cntdist.IDORDEN=a.idorden and cntdist.codigo_producto=a.codigo_producto" &
                    " WHERE a.idorden=" & IdOrden

        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of IdOrden with most of the columns of Listar_Todos_Detalles. It
    ''' has no oc_origen or cantidad_distribuida and uses no NOLOCK hints on the main joins. Its pvp
    ''' takes the first LISTA_PRECIOS_DETALLE_ITEM price for the parent code from any price list,
    ''' not only the flag_maestro one.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles2(ByVal IdOrden As Integer, ByVal filtro As String) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase

        Secuencia = "SELECT g.titulo_uso,a.codigo_producto,ISNULL(a.descripcion_articulo,'') AS producto,ISNULL(a.marca,'') AS marca,ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.obs,a.cantidad,a.precio_unitario, a.secuencia ,a.porc_descuento,a.precio_total AS importe_total,ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_atendida_solicitud,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_atendida_proforma,0.0 AS cantidad_solicitada,0.0 AS cantidad_proforma,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_oc_solicitada,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_oc_proformada,ISNULL(a.idsolicitud,0) AS idsolicitud,ISNULL(a.idproforma,0) AS idproforma,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra,ISNULL(d.idauditoria,0) AS idauditoria_solicitud,ISNULL(e.idauditoria,0) AS idauditoria_proforma, isnull(a.idalmacen,0) as idalmacen, isnull(f.abreviado,0) as abreviado,isnull(f.direccion,'') as direccion_almacen,h.forma_pago,g.condicion_pago,a.fecha_entrega,centro_costo='' ,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,a.idorden,g.tipo_cambio,g.codigo_moneda,g.idpersona " &
                         ",isnull(partida,'') as partida ,nombre_partida=isnull(partida,'')+' - '+(case when isnull(partida,'')<>'' then (select partida_nombre from m_partidas x where x.partida=a.partida) else '' end) " &
                         ",isnull(a.flag_complementarios,'N') as flag_complementarios,isnull(a.cuenta,'') as cuenta ,isnull(d.numero_solicitud,0) as numero_solicitud ,isnull(idmaquinaria,0) as idmaquinaria,isnull(a.flag_acuerdo,'N') as flag_acuerdo " &
                         ",isnull(g.incluye_impuesto,'N') as incluye_impuesto ,porc_impuesto " &
                         ",isnull(p.abreviado,'') as abreviadoUM " &
                         ",g.numero_orden ,g.fecha_emision ,g.IdOrden_Origen " &
                         ",simbolo_moneda='' " &
                         ",isnull(tolerancia_ingreso,0) as tolerancia_ingreso ,a.codigo_estado ,j.estado " &
                        ",idproyecto = isnull(a.idproyecto,0) " &
                    ",flag_inventario=isnull(a.flag_inventario,'N') " &
                    ",b.codigo_padre" &
                    ",color=isnull((select top 1 bx.item from productos_caracteristicas ax " &
                    " WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " &
                    "where ax.codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='COLORES PT')),'NO DEFINIDO') " &
                    ",talla=ISNULL((select top 1 bx.item from productos_caracteristicas ax " &
                    " WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " &
                    "where ax.codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='TALLAS PT')),'NO DEFINIDO')  " &
                    ",pvp= isnull((select top 1 isnull(precio,0) from LISTA_PRECIOS_DETALLE_ITEM with (nolock)  where CODIGO_PRODUCTO = b.codigo_padre) , 0)" &
                         "FROM compras_orden_detalle a LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto LEFT JOIN compras_solicitud_cabecera d ON a.idsolicitud=d.idsolicitud LEFT JOIN compras_proforma_cabecera e ON a.idproforma=e.idproforma LEFT JOIN almacenes f ON a.idalmacen=f.idalmacen and f.codigo_estado='01' left join almacenes_empresas i on f.idalmacen=i.idalmacen and i.idempresa = '" & ConfigurationManager.AppSettings.Item("idempresa") & "' LEFT JOIN compras_orden_cabecera g on a.idorden = g.idorden LEFT JOIN m_formapago h on g.codigo_forpag = h.codigo_forpag left join m_estados j on a.codigo_estado=j.codigo_estado  left join m_unidadmedida p on p.codigo_unimed = a.codigo_unimed  WHERE a.idorden=" & IdOrden

        ' filtro is appended right after "WHERE a.idorden=<n>" with no separator. It must
        ' therefore start with its own space and operator, for example " AND
        ' a.codigo_estado='01'", or the SQL will not parse.
        If filtro <> "" Then
            Secuencia = Secuencia + filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Finds detail lines by the visible numero_orden within the configured company, not by the
    ''' internal idorden. It returns one row per detail line of every header that matches that
    ''' number.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles3(ByVal NroOrden As Integer, ByVal filtro As String) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase

        ' The comma join in the FROM works as an inner join, so a header with no detail lines
        ' gives no rows. NroOrden is compared as quoted text against numero_orden.
        Secuencia = "select b.idorden,b.numero_orden,a.codigo_producto,a.descripcion_articulo as producto,a.cantidad,b.codigo_estado " &
                        " from compras_orden_detalle a, compras_orden_cabecera b " &
                     " where a.idorden=b.idorden and b.idempresa='" & ConfigurationManager.AppSettings.Item("idempresa") & "' and b.numero_orden='" & NroOrden & "' "

        ' As in Listar_Todos_Detalles2, filtro is appended raw and must begin with its own " AND
        ' ..." after the last quoted value.
        If filtro <> "" Then
            Secuencia = Secuencia + filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns the distribution rows of an order from compras_orden_detalle_distribucion, with
    ''' nulls in partida, idalmacen, centro_costo, idproyecto and idcentrogestion replaced by '' or
    ''' 0. When Codigo_Producto is given, only that product's rows are returned.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Distribuciones(ByVal IdOrden As Integer, ByVal Codigo_Producto As String) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase

        Secuencia = "SELECT codigo_producto,secuencia,ISNULL(partida,'') AS partida,ISNULL(idalmacen,0) AS idalmacen,cantidad_solicitada,ISNULL(centro_costo,'') AS centro_costo,ISNULL(idproyecto,0) AS idproyecto,fecha_entrega,ISNULL(idcentrogestion,'') AS idcentrogestion FROM compras_orden_detalle_distribucion WHERE idorden='" & IdOrden & "' "

        ' In Visual Basic, Nothing compares equal to "", so a Codigo_Producto of Nothing skips the
        ' filter and returns all products.
        If Codigo_Producto <> "" Then
            Secuencia = Secuencia & "AND codigo_producto=@codigo_producto"
        End If

        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        ' The parameter is added under the same test that appended @codigo_producto. The two
        ' checks must change together, or the command ends up with an unbound placeholder or an
        ' unused parameter.
        If Codigo_Producto <> "" Then
            Db.AddInParameter(Cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        End If

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the cost-centre split rows of an order (quantity, percentage, amount and weight per
    ''' product and sequence), limited to the configured company. It has no optional filter.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Distribuciones_centrocosto(ByVal idorden As Integer) As DataTable

        Dim Secuencia As String
        Dim Cmd As DbCommand
        Dim Db As SqlDatabase

        ' idorden is quoted here, as in the distribution query. The idempresa setting is inserted
        ' without quotes, unlike the other queries here.
        Secuencia = "SELECT codigo_producto,secuencia,idalmacen,cantidad,centro_costo,porcentaje,importe,peso " &
                    " FROM compras_orden_detalle_centrocosto WHERE idorden='" & idorden & "' and idempresa=" & ConfigurationManager.AppSettings("idempresa")

        Db = New SqlDatabase(General.Conexion)
        Cmd = Db.GetSqlStringCommand(Secuencia)

        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
