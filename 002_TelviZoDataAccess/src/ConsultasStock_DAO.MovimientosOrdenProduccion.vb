Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration


Partial Public Class ConsultasStock_DAO


#Region "Reporte de Movimientos Detallados Por Linea en Soles Dolares o Cantidades"

    ''' <summary>
    ''' Returns a kardex movement report for the company set in the "idempresa" app setting, limited
    ''' to the given date range. The whole report is one SQL string. totalCantidades picks between
    ''' two shapes. When True, the rows are grouped and every quantity and cost column is summed.
    ''' When False, each detail line comes back with its own document, reference and sales-document
    ''' text. codigo_moneda "01" reads costo_movimiento, and any other code reads costo_movimientod.
    ''' Only the first table of the resulting DataSet is returned.
    ''' </summary>
    Public Shared Function detalleMovimiento(ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime, ByVal Filtro As String, ByVal TipoBusqueda As Integer, ByVal valor As String, ByVal totalCantidades As Boolean, ByVal codigo_moneda As String) As DataTable
        Dim dbComando As DbCommand
        Dim Sql As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' Each IIf puts either "sum" or nothing in front of a parenthesized case expression, so
        ' one column list serves both shapes. For example, with totalCantidades True the text is
        ' "entradas= sum(case when i.entrada_salida='E' then a.cantidad else 0.00 end)", and with
        ' False it is "entradas= (case ...)". The almacen_destino and almacen_origen subqueries
        ' use only c columns that are in the later group by, so they stay valid when the rows are
        ' grouped.
        Sql = "select a.codigo_producto,b.producto " _
                & ",c.idalmacen " _
                & ",unidad_medida=d.abreviado " _
                & ",categoria=isnull(e.categoria,'SIN CATEGORIA'),linea=isnull(f.linea,'SIN LINEA'),sublinea=isnull(g.sublinea,'SIN SUBLINEA') " _
                & ",tipoproducto=isnull(h.tipoproducto,'SIN LINEA CONT.') " _
                & ",movimiento= dbo.formatnum(i.idmovimiento,'000')+' - '+i.movimiento_almacen " _
                & ",tipo_cambio=c.tipo_cambio_almacen " _
                & ",c.idmovimiento " _
                & ",entradas= " & IIf(totalCantidades, "sum", "") & "(case when i.entrada_salida='E' then a.cantidad else 0.00 end)" _
                & ",salidas= " & IIf(totalCantidades, "sum", "") & "(case when i.entrada_salida='S' then a.cantidad else 0.00 end)" & _
                ",costo_entrada=" & IIf(totalCantidades, "sum", "") & "(case when i.entrada_salida='E' then " & IIf(codigo_moneda = "01", "isnull(a.costo_movimiento,0)", "isnull(a.costo_movimientod,0)") & " else 0.00 end)" _
                & ",costo_salida=" & IIf(totalCantidades, "sum", "") & "(case when i.entrada_salida='S' then " & IIf(codigo_moneda = "01", "isnull(a.costo_movimiento,0)", "isnull(a.costo_movimientod,0)") & " else 0.00 end)" _
                & ",almacen_destino=(select dbo.formatnum(idalmacen,'000') + ' - '+almacen from almacenes with(nolock) " _
                & " where idalmacen=c.idalmacen_destino)" _
                & ",almacen_origen=(select dbo.formatnum(idalmacen,'000') + ' - '+almacen from almacenes with(nolock) " _
                & " where idalmacen=c.idalmacen_origen)" _
                & ",cambio_codigo=a.codigo_producto_conversion " _
                & ",codigo_padre = isnull(b.codigo_padre,'') "
        ' costo_soles multiplies the per-line cost from UFN_OBTIENE_COSTOKARDEX_NET by the
        ' quantity before summing, so each line is weighted by its own cost. costo_dolares divides
        ' that same sum by tipo_cambio_almacen. It yields 0 when the cost or the exchange rate is
        ' 0 or null, so nothing is ever divided by zero. The outer case uses values outside the
        ' aggregate, which only works because a.codigo_producto, c.fecha, c.idalmacen and
        ' c.tipo_cambio_almacen all appear in the group by.
        If totalCantidades Then
            Sql += ",cantidad=sum(a.cantidad)" _
                & ",costo_soles=sum(isnull(dbo.UFN_OBTIENE_COSTOKARDEX_NET(" & ConfigurationManager.AppSettings("idempresa") & ",a.codigo_producto,c.fecha,c.idalmacen),0)*a.cantidad) " _
                & ",costo_dolares=case when isnull(dbo.UFN_OBTIENE_COSTOKARDEX_NET(" & ConfigurationManager.AppSettings("idempresa") & ",a.codigo_producto,c.fecha,c.idalmacen),0)=0 then 0.00" _
                & " else case when isnull(c.tipo_cambio_almacen,0)=0 then 0 else sum((isnull(dbo.UFN_OBTIENE_COSTOKARDEX_NET(" & ConfigurationManager.AppSettings("idempresa") & ",a.codigo_producto,c.fecha,c.idalmacen),0)*a.cantidad))/isnull(c.tipo_cambio_almacen,0) end end "

        Else
            ' In the per-line branch, document code '005' formats as the abbreviation, a
            ' three-digit series, a dash and a six-digit number. Every other code shows only the
            ' abbreviation and the number. documento_venta looks up the sales header by
            ' idtransaccion when that value is above 0. Otherwise it takes the first header whose
            ' codigo_transaccion_destino and company match this kardex header.
            Sql += ",almacen=(dbo.formatnum(j.idalmacen,'000') +' - ' +j.almacen)" _
               & ",documento=(case when c.codigo_documento='005'" _
               & "                  then k.abreviado+' '+ dbo.formatnum(c.numero_serie,'000')+'-'+dbo.formatnum(C.NUMERO_DOCUMENTO,'000000')" _
               & "                 else k.abreviado+' '+ dbo.formatnum(c.numero_documento,'000000')" _
               & "             end)" _
               & ",cantidad=(a.cantidad) " _
               & ",c.fecha" _
               & ",numero_orden=(select numero_orden from compras_orden_cabecera  with(nolock) where idorden=a.idorden)" _
               & ",referencia= (select abreviado from documentos with(nolock) " _
               & " where codigo_documento=c.codigo_documento_factura) +' '+ numero_documento_factura" _
               & ",documento_venta=(case when isnull(c.idtransaccion,0)>0" _
               & " then (select (select abreviado from documentos  with(nolock) where codigo_documento=x.codigo_documento)+' '+dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'0000000')" _
               & " from cabecera_documento x where idtransaccion=c.idtransaccion)" _
               & "        else (select top 1 (select abreviado from documentos  with(nolock) where codigo_documento=x.codigo_documento)+' '+dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'0000000')" _
               & " from cabecera_documento x where codigo_transaccion=c.codigo_transaccion_destino" _
               & "  and codigo_empresa=c.codigo_empresa)" _
               & " end)" _
               & ",glosa"
        End If

        ' The joins are all left joins, but the where conditions test columns of c. A detail line
        ' without a matching header is therefore dropped, so that join behaves like an inner join.
        ' Both bounds keep only the first eight characters of the Definiciones.MiFecha result. The
        ' start date is reduced to its Date part first.
        Sql += " from detalle_kardex a  with(nolock)" _
            & " left join productos b with (nolock) on a.codigo_producto=b.codigo_producto" _
            & " left join cabecera_kardex c  with (nolock) on a.idkardex=c.idkardex " _
            & " left join m_unidadmedida d with  (nolock) on b.codigo_unimed=d.codigo_unimed" _
            & " left join familia_categorias e with  (nolock) on b.idcategoria=e.idcategoria" _
            & " left join familia_lineas f with (nolock)  on b.idcategoria=f.idcategoria and b.idlinea=f.idlinea" _
            & " left join familia_sublineas g with (nolock)  on b.idcategoria=g.idcategoria and b.idlinea=g.idlinea" _
            & " and b.idsublinea=g.idsublinea" _
            & " left join tipo_producto h with  (nolock)  on b.tipo_producto=h.idtipoproducto" _
            & " left join almacenes_movimientos i with  (nolock)  on c.idmovimiento=i.idmovimiento" _
            & " left join almacenes j with (nolock) on j.idalmacen = c.idalmacen" _
            & " left join documentos k with (nolock) on k.codigo_documento = c.codigo_documento" _
            & " where c.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and c.codigo_estado<>'05' and c.fecha between '" & Left(Definiciones.MiFecha(Fecha_Incio.Date), 8) & _
            "' and '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "' "

        ' Filtro is appended verbatim after "and". It must be a complete predicate written against
        ' the aliases a through k used in the from clause.
        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If

        ' TipoBusqueda chooses where the partial match applies: 1 searches the product code, 2 the
        ' description, 6 the purchase code, and 0 any of the three. Any other value adds no
        ' condition. The value itself is never spliced into the text; it travels as @valor.
        If valor <> "" Then
            If TipoBusqueda = 1 Then
                Sql += "AND (a.codigo_producto LIKE '%' + @valor + '%') "
            ElseIf TipoBusqueda = 2 Then
                Sql += "AND (b.producto LIKE '%' + @valor + '%') "
            ElseIf TipoBusqueda = 6 Then
                Sql += "AND (b.codigo_compra LIKE '%' + @valor + '%') "
            ElseIf TipoBusqueda = 0 Then
                Sql += "AND (a.codigo_producto LIKE '%' + @valor + '%' OR b.codigo_compra LIKE '%' + @valor + '%' OR b.producto LIKE '%' + @valor + '%') "
            End If
        End If

        ' The group by must list every non-aggregated select column, so any column added to the
        ' grouped select must be added here as well. Because c.fecha and c.idmovimiento are
        ' grouped, sums stay per day and movement. For example, two entry lines of 3 and 2 units
        ' for the same product, warehouse, day and movement collapse into one row with entradas 5.
        If totalCantidades = True Then Sql += " group by  c.idalmacen,a.codigo_producto,b.producto,d.abreviado,e.categoria,f.linea,g.sublinea,h.tipoproducto,c.tipo_cambio_almacen,b.idproducto,c.fecha,i.idmovimiento,i.movimiento_almacen,c.idmovimiento,i.entrada_salida,c.idalmacen_destino,c.idalmacen_origen,a.codigo_producto_conversion,b.codigo_padre "

        db = New SqlDatabase(General.Conexion)
        dbComando = db.GetSqlStringCommand(Sql)
        ' @valor is bound whenever valor is non-empty, which is the same test that decides whether
        ' the LIKE clauses were added above.
        If valor <> "" Then
            db.AddInParameter(dbComando, "@valor", DbType.String, valor)
        End If

        Try
            ' CommandTimeout is in seconds, so this value lets long reports run without timing out
            ' in practice.
            dbComando.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbComando).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into the new exception; the original exception type and
            ' stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns one row per kardex detail line for the configured company and date range, with no
    ''' grouping. Each row is enriched by many correlated subqueries for purchase order, project,
    ''' features, supplier and sales document. Products, headers, warehouses and documents are inner
    ''' joined, so lines missing any of them are left out. Category, line, sublinea, brand, movement
    ''' type, partida and unit are left joined, and missing values are replaced with fixed texts.
    ''' doc_vta comes from the header's idtransaccion when it is above 0. Otherwise it comes from a
    ''' sales detail line that points to this kardex; when neither exists it reads 'NO ENCONTRADO'.
    ''' </summary>
    Public Shared Function Analisis_Movimientos_Logistica(ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime, ByVal Filtro As String) As DataTable

        Dim dbComando As DbCommand
        Dim Sql As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' saldo is the signed quantity: an 'E' line of 5 gives 5, and an 'S' line of 5 gives -5.
        ' costo_movimiento is negated for every non-'E' line before costo_ajuste is added.
        ' por_recepcionar subtracts only this line's entry quantity from the ordered quantity:
        ' ordered 100 with this line entering 40 gives 60. pais_proveedor shows 'Perú' for local
        ' orders and the supplier's country for 'E' orders. Subqueries without top 1, such as
        ' cantidad_oc, must find at most one row, otherwise SQL Server raises an error.
        Sql = "select a.codigo_producto,b.producto,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca" _
            & ", c.fecha" _
            & ",c.glosa" _
            & ",c.idmovimiento" _
            & ",h.movimiento_almacen" _
            & ",ingresos=case when h.entrada_salida='E' then a.cantidad else 0 end" _
            & ",salidas=case when h.entrada_salida='S' then a.cantidad else 0 end" _
            & ",saldo=(case when h.entrada_salida='E' then a.cantidad else 0 end)-(case when h.entrada_salida='S' then a.cantidad else 0 end)" _
            & ",c.documento_pos as guia_ingreso" _
            & ",i.almacen" _
            & ",c.idalmacen " _
            & ",p.abreviado+' '+ " _
            & "(case when c.codigo_documento='007' or c.codigo_documento='008' then '' else dbo.formatnum(c.numero_serie,'000') + '-' end) " _
            & " + dbo.formatnum(c.numero_documento,'0000000') as doc_alm" _
            & ",doc_vta=" _
            & "(case when isnull(c.idtransaccion,0)>0 " _
            & "     then (select (select abreviado from documentos with(nolock) where codigo_documento=q.codigo_documento)+' '+dbo.formatnum(q.numero_serie,'000')+'-'+dbo.formatnum(q.numero_documento,'000000') from cabecera_documento q with(nolock) where q.idtransaccion=c.idtransaccion and q.codigo_estado<>'05')" _
            & " else (case when (select top 1 idkardex from detalle_documento x2 with(nolock) where x2.idkardex in (a.idkardex))>0" _
            & " then (select top 1 (select abreviado from documentos with(nolock) where codigo_documento=x2.codigo_documento)+' '+dbo.formatnum(x2.numero_serie,'000')+'-'+dbo.formatnum(x2.numero_documento,'000000')  from detalle_documento x1 with(nolock) inner join cabecera_documento x2 with(nolock) on x1.idtransaccion=x2.idtransaccion where x2.codigo_estado<>'05' and x1.idkardex in (c.idkardex) )" _
            & " else 'NO ENCONTRADO' end) end)" _
            & " ,nro_oc= case when isnull(idorden,0)=0 then '' else " _
            & " (select 'OC ' + cast(numero_orden as varchar(10))  from compras_orden_cabecera x  WITH (nolock) where x.idorden = a.idorden) end" _
            & " ,proyecto_oc=case when isnull(idorden,0)=0 then ''" _
            & " else (select x2.proyecto from proyectos x2  with(nolock) where x2.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and x2.idproyecto=(select x.idproyecto " _
            & " from compras_orden_cabecera x  WITH (nolock) where x.idorden = a.idorden)) end" _
            & " ,partida=isnull(t.partida,'SIN PARTIDA')" _
            & " ,partida_nombre=isnull(t.partida_nombre,'SIN PARTIDA')" _
            & " ,b.codigo_padre" _
            & " ,temporada=(select top 1 bX1.item from productos_caracteristicas aX1  WITH (nolock)" _
            & " left join caracteristicas_items bX1  WITH (nolock) on aX1.iditem=bX1.iditem where aX1.codigo_producto like a.codigo_producto" _
            & " and BX1.idcaracteristica=(select CX1.idcaracteristica from caracteristicas CX1 with(nolock) where CX1.identificador='TEMPORADAS'))" _
            & " ,proveedor=case when c.nombre is null or c.nombre = ''" _
            & " then ( case when c.idpersona is null then ''" _
            & " else ( select persona from m_personas  with(nolock) where idpersona = c.idpersona ) end )" & vbTab & "else c.nombre" _
            & " end" _
            & " ,b.codigo_unimed" _
            & " ,usuario_solicitante=(case when isnull(c.idpersona_referencia,'')='' then '' else (select persona from m_personas WITH (nolock)  where idpersona=c.idpersona_referencia) end)" _
            & " ,codigo_maquina=(case when isnull(a.idmaquinaria,0)=0 then '' else " _
            & " (select codigo from inventarios_maquinarias WITH (nolock)  where idmaquinaria=a.idmaquinaria) end)," _
            & "costo_movimiento=(case when h.entrada_salida='E' then a.costo_movimiento else a.costo_movimiento*-1 end)+isnull(costo_ajuste,0)" _
            & " ,almacen_destino=case when isnull(c.idkardex_destino,0)<>0 then" _
            & " (select almacen from almacenes WITH (nolock)  where idalmacen=(select idalmacen from cabecera_kardex  WITH (nolock) where idkardex=c.idkardex_destino)) end" _
            & " ,b.codigo_barras" _
            & " ,sublinea=isnull(j.sublinea,'SIN SUB LINEA')" _
            & " ,unidad_medida=o.abreviado" _
            & " ,documento_referencia_almacen=((select abreviado from documentos with(nolock) where codigo_documento=c.codigo_documento_factura) +'-'+c.numero_documento_factura)" _
            & " ,producto2=isnull(b.producto2,'')" _
            & " ,descripcion_padre=(select producto from productos  with(nolock) where codigo_producto = b.codigo_padre)" _
            & " ,estado=(select estado from m_estados  with(nolock) where codigo_estado=c.codigo_estado)" _
            & " ,cantidad_oc=case when isnull(idorden,0)=0 then 0 else" _
            & " (select cantidad from compras_orden_detalle WITH (nolock) where codigo_producto=a.codigo_producto and idorden = a.idorden) end" _
            & ",cantidad_oc_padre=case when isnull(idorden,0)=0 then 0 else" _
            & " (select sum(cantidad) from compras_orden_detalle x1  WITH (nolock)" _
            & "inner join PRODUCTOS x2 WITH (nolock) on x1.CODIGO_PRODUCTO = x2.codigo_producto where x2.codigo_padre=b.codigo_padre and idorden = a.idorden) End" _
            & ",por_recepcionar=case when isnull(idorden,0)=0 then 0 else" _
            & " (select cantidad from compras_orden_detalle WITH (nolock) where codigo_producto=a.codigo_producto and idorden = a.idorden)-(case when h.entrada_salida='E' then a.cantidad else 0 end) end" _
            & ",por_recepcionar_padre= (select sum(x1.CANTIDAD)-SUM(cantidad_atendida) from COMPRAS_ORDEN_DETALLE x1" _
            & "  with(nolock) inner join PRODUCTOS x2 on x1.CODIGO_PRODUCTO=x2.CODIGO_PRODUCTO where(x2.CODIGO_PADRE = b.codigo_padre And x1.IDORDEN = a.idorden))" _
            & ",fecha_emision_oc=case when idorden is null then '' else " _
            & " (select convert(varchar(10),fecha_emision,103) from compras_orden_cabecera x  WITH (nolock) where x.idorden = a.idorden) end" _
            & " ,fecha_vencimiento_oc=case when idorden is null then '' else " _
            & " (select convert(varchar(10),fecha_vencimiento,103) from compras_orden_cabecera x  WITH (nolock) where x.idorden = a.idorden) end" _
            & " ,coleccion=b.coleccion" _
            & " ,tipo_producto=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock)" _
            & " inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem" _
            & " where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas " _
            & " with(nolock) where identificador='TIPO PRODUCTO'))" _
            & " ,origen=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock)" _
            & " inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem" _
            & " where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas " _
            & " with(nolock) where identificador='HECHO EN'))" _
            & " ,tipo_compra=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock)" _
            & " inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem" _
            & " where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas " _
            & " with(nolock) where identificador='TIPO COMPRA'))" _
            & " ,proveedor_origen = (case isnull(a.idorden,0) when 0 then" _
            & " '' else ( case isnull(( select local_exterior from compras_orden_cabecera" _
            & " with (nolock) where idorden = a.idorden ),'') when 'L' then 'NACIONAL' when 'E' then" _
            & " 'EXTRANJERO' else 'NO DEFINIDO' end ) end ) ,pais_proveedor = (case isnull(a.idorden,0) when 0 then" _
            & " '' else ( case isnull(( select local_exterior from compras_orden_cabecera" _
            & " with (nolock) where idorden = a.idorden ),'') when 'L' then 'Perú' when 'E' then" _
            & " isnull((select ubicacion_geografica from m_ubicacion_geografica with (nolock) where codigo_ubigeo" _
            & " in ( select codigo_pais from m_personas with (nolock) where idpersona = c.idpersona ) ),'NO DEFINIDO') else 'NO DEFINIDO' end ) end )" _
            & " from detalle_kardex a    WITH (nolock)" _
            & " inner join productos b WITH (nolock) on a.codigo_producto=b.codigo_producto" _
            & " inner join cabecera_kardex c  WITH (nolock) on a.idkardex=c.idkardex " _
            & " inner join almacenes i  WITH (nolock) on c.idalmacen=i.idalmacen" _
            & " inner join documentos p  WITH (nolock) on c.codigo_documento=p.codigo_documento" _
            & " left join familia_categorias d  WITH (nolock) on b.idcategoria=d.idcategoria" _
            & " left join familia_lineas e  WITH (nolock) on b.idcategoria=e.idcategoria and b.idlinea=e.idlinea" _
            & " left join familia_sublineas j  WITH (nolock) on b.idcategoria=j.idcategoria and b.idlinea=j.idlinea" _
            & " and b.idsublinea=j.idsublinea" _
            & " left join m_marcas f  WITH (nolock) on b.codigo_marca=f.codigo_marca" _
            & " left join almacenes_movimientos h  WITH (nolock) on c.idmovimiento=h.idmovimiento" _
            & " left join m_partidas t  WITH (nolock) on a.partida = t.partida" _
            & " left join m_unidadmedida o  WITH (nolock) on b.codigo_unimed = o.codigo_unimed" _
            & " where c.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and c.codigo_estado<>'05' and c.fecha between '" & Left(Definiciones.MiFecha(Fecha_Incio.Date), 8) & _
            "' and '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "' "

        ' As in detalleMovimiento, Filtro is raw SQL appended after "and", this time against this
        ' query's own aliases.
        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If

        db = New SqlDatabase(General.Conexion)
        dbComando = db.GetSqlStringCommand(Sql)

        Try
            dbComando.CommandTimeout = 100000000
            ' Only the first table of the DataSet is returned.
            Return db.ExecuteDataSet(dbComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Orden de Produccion"
    Public Shared Function Orden_Produccion(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_Temporada As String, ByVal Codigo_Marca As String, ByVal Filtro As String) As DataTable

        Dim dbComando As DbCommand
        Dim Sql As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' cant_entregada sums produccion_entregas through a left join. A product with no
        ' deliveries still appears, but its sum is NULL rather than 0.
        Sql = "select a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada,h.estado, sum(c.cantidad) As cant_entregada " _
        & "from produccion_productos a  with(nolock) " _
        & "left join cabecera_produccion z  with(nolock) on a.codigo_produccion=z.codigo_produccion and a.codigo_empresa=z.codigo_empresa " _
        & "left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " _
        & "left join produccion_entregas c  with(nolock) on a.codigo_producto=c.codigo_producto and a.codigo_produccion=c.codigo_produccion and a.codigo_empresa=c.codigo_empresa " _
        & "left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria " _
        & "left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " _
        & "left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca " _
        & "left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada " _
        & "left join m_estados h  with(nolock) on z.codigo_estado=h.codigo_estado " _
        & "where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        If Codigo_Categoria <> "" Then
            Sql += "and b.codigo_categoria=@codigo_categoria "
        End If

        ' The line, season and brand arguments are spliced in as they are, so an empty string is
        ' the only way to skip them.
        If Codigo_Linea <> "" Then
            Sql += "and " & Codigo_Linea & " "
        End If

        If Codigo_Temporada <> "" Then
            Sql += "and " & Codigo_Temporada & " "
        End If

        If Codigo_Marca <> "" Then
            Sql += "and " & Codigo_Marca & " "
        End If

        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If

        ' The group by is appended after all optional conditions because it must follow the where
        ' clause. It lists every non-aggregated column in the select.
        Sql += "group by a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,b.codigo_barras,b.codigo_generico,d.categoria,e.linea,f.marca,g.temporada,h.estado"

        db = New SqlDatabase(General.Conexion)
        dbComando = db.GetSqlStringCommand(Sql)
        ' The parameter is bound under the same non-empty test that added its placeholder, which
        ' keeps the SQL text and the parameters in step.
        If Codigo_Categoria <> "" Then
            db.AddInParameter(dbComando, "@codigo_categoria", DbType.String, Codigo_Categoria)
        End If

        Try
            dbComando.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Works in two steps. First it collects the distinct codigo_producto_conversion values
    ''' recorded on kardex lines for the given product. Then it runs the same production query as
    ''' Orden_Produccion, restricted to those converted codes. When no conversion codes exist it
    ''' returns Nothing rather than an empty table, so callers must check for Nothing. A Nothing
    ''' product code is bound as an empty string.
    ''' </summary>
    Public Shared Function Orden_Produccion_Detalle(ByVal Codigo_Producto As String) As DataTable

        Dim dbComando As DbCommand
        Dim Sql As String
        Dim Sql2 As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim dt As DataTable
        Dim dbComando2 As DbCommand
        Dim strEdit As String

        ' isnull(...,'')<>'' drops both null and empty conversion codes, and the group by returns
        ' each remaining code only once.
        Sql = "select codigo_producto_conversion from detalle_kardex  with(nolock) where codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and isnull(codigo_producto_conversion,'')<>''" _
         & " and codigo_producto=@codigo_producto group by codigo_producto_conversion"

        db = New SqlDatabase(General.Conexion)
        dbComando = db.GetSqlStringCommand(Sql)
        db.AddInParameter(dbComando, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))

        Try
            dbComando.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dbComando).Tables(0)
            If dt.Rows.Count > 0 Then
                ' strEdit starts as "(" so the first code is added without "or". For example,
                ' codes P1 and P2 produce "(a.codigo_producto='P1' or a.codigo_producto='P2' )".
                ' The codes are put into the text quoted, not bound as parameters.
                strEdit = "("
                For Each row As DataRow In dt.Rows
                    If strEdit = "(" Then
                        strEdit = strEdit & "a.codigo_producto='" & row("codigo_producto_conversion") & "' "
                    Else
                        strEdit = strEdit & "or a.codigo_producto='" & row("codigo_producto_conversion") & "' "
                    End If
                Next
                strEdit = strEdit & ")"

                ' This is the same column list, join set and group by as Orden_Produccion, but
                ' without the optional filters and with the OR list as the only product condition.
                Sql2 = "select a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada,h.estado, sum(c.cantidad) As cant_entregada " _
                & "from produccion_productos a  with(nolock) " _
                & "left join cabecera_produccion z  with(nolock) on a.codigo_produccion=z.codigo_produccion and a.codigo_empresa=z.codigo_empresa " _
                & "left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " _
                & "left join produccion_entregas c  with(nolock) on a.codigo_producto=c.codigo_producto and a.codigo_produccion=c.codigo_produccion and a.codigo_empresa=c.codigo_empresa " _
                & "left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria " _
                & "left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " _
                & "left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca " _
                & "left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada " _
                & "left join m_estados h  with(nolock) on z.codigo_estado=h.codigo_estado " _
                & "where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and " & strEdit & " group by a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,b.codigo_barras,b.codigo_generico,d.categoria,e.linea,f.marca,g.temporada,h.estado"

                ' The second command reuses the same SqlDatabase, but it is a new DbCommand, so
                ' its timeout must be set again.
                dbComando2 = db.GetSqlStringCommand(Sql2)
                dbComando2.CommandTimeout = 100000000
                dt = db.ExecuteDataSet(dbComando2).Tables(0)
                Return dt

            Else
                ' Reached only when the first query returned no conversion codes.
                Return Nothing

            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


#End Region


End Class
