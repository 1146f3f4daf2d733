Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient


Partial Public Class Producto_DAO


    ''' <summary>
    ''' Obtiene el listado de todos los productos existentes en la base de datos.
    ''' </summary>
    ''' <returns>Listado de productos.</returns>

    Public Shared Function Listar_Todos(Filtro_Busqueda As String, Tipo_Busqueda As eTipoBusqueda, _
                                        Codigo_Categoria As String, Codigo_Linea As String, _
                                        Filtro As String, mostrar_acuerdo As Boolean, iditems As String, _
                                        Optional caracteristicas As Boolean = False, _
                                        Optional stock_global As Boolean = False, _
    Optional Codigo_Marca As String() = Nothing) As DataTable

        ' The base column list wraps nullable columns in ISNULL, so the caller gets text
        ' placeholders such as 'SIN CATEGORIA' or 'NO DEFINIDO' instead of NULL. cantidad always
        ' starts at 0.0. stock_fecha adds up every VW_STOCKALAFECHA row for the product under the
        ' idempresa read from AppSettings, and a product with no rows there gets 0.0.
        Dim Sql As String = _
            "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado," & _
            "ISNULL(a.coleccion,'') as coleccion," & _
            "ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," & _
            "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," & _
            "ISNULL(d.linea,'SIN LINEA') AS linea," & _
            "ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea," & _
            "ISNULL(a.codigo_unimed,'') AS codigo_unimed," & _
            "ISNULL(a.flag_inafecto,'N') AS flag_inafecto," & _
            "ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra," & _
            "0.0 AS cantidad," & _
            "stock_fecha=ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g  with (nolock) WHERE g.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto),0.0) ," & _
            "flag_no_kardex=isnull(a.flag_no_kardex,'N')," & _
            "ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,g.marca ," & _
            "comprador=(select nombre from sys_usuarios where codigo_usuario = e.usuario_comprador ) ," & _
            "flag_padre=isnull(flag_padre,'N') ," & _
            "a.codigo_padre ," & _
            "i.grupo ," & _
            "tipo_producto = j.descripcion,flag_solo_padre=(isnull(flag_solo_padre,'N')) "

        ' When mostrar_acuerdo is True, seven agreement columns are added, each read from
        ' agreements with codigo_estado '03' through its own TOP 1 subquery. When it is False,
        ' only importe=0 is added, so porc_descuento, proveedor_acuerdo, flag_acuerdo, documento,
        ' moneda_abreviado and codigo_moneda are missing from the result. Callers must check for
        ' these columns before reading them.
        If mostrar_acuerdo = True Then
            ' flag_acuerdo is 'S' only when the matched agreement has a non-empty persona name,
            ' and ISNULL turns "no agreement found" into 'N'. documento passes idacuerdo through
            ' dbo.FormatNum with the pattern '0000000'.
            Sql += _
            ",porc_descuento=(select top 1 isnull(porc_descuento,0) from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx   with (nolock) on acx.idacuerdo = adx.idacuerdo where acx.codigo_estado='03' and codigo_producto=a.codigo_producto) ," & _
            "importe=(select top 1 isnull(importe,0) from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx  with (nolock) on acx.idacuerdo = adx.idacuerdo where acx.codigo_estado='03' and adx.codigo_producto=a.codigo_producto) ," & _
            "proveedor_acuerdo=(select top 1 p.persona from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p  with (nolock) on p.idpersona = acx.idpersona where acx.codigo_estado='03' and adx.codigo_producto = a.codigo_producto) ," & _
            "flag_acuerdo=isnull((select top 1 case when p.persona<>'' then 'S' else 'N' end from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx  with (nolock) on acx.idacuerdo = adx.idacuerdo left join m_personas p  with (nolock) on p.idpersona = acx.idpersona where acx.codigo_estado='03' and adx.codigo_producto = a.codigo_producto),'N') ," & _
            "documento=(select top 1 (dbo.FormatNum(acx.idacuerdo,'0000000')) AS documento from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx  with (nolock) on acx.idacuerdo = adx.idacuerdo left join m_personas p  with (nolock) on p.idpersona = acx.idpersona where acx.codigo_estado='03' and adx.codigo_producto = a.codigo_producto) ," & _
            "moneda_abreviado=(select top 1 mx.abreviado from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx  with (nolock) on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona left join m_moneda mx  with (nolock) on acx.codigo_moneda=mx.codigo_moneda where acx.codigo_estado='03' and adx.codigo_producto = a.codigo_producto) ," & _
            "codigo_moneda=(select top 1 acx.codigo_moneda from acuerdo_proveedor_cabecera acx  with (nolock) left join acuerdo_proveedor_detalle adx  with (nolock) on acx.idacuerdo = adx.idacuerdo left join m_personas p  with (nolock) on p.idpersona = acx.idpersona where acx.codigo_estado='03' and adx.codigo_producto = a.codigo_producto) "
        Else
            ' This keeps an importe column in the result even without agreements, so code that
            ' reads importe works in both modes.
            Sql += ",importe=0"
        End If
       

        ' These columns are added in every call. fecha_registro and usuario_creacion come from the
        ' auditoria_movimientos row joined further down, which only matches rows with idestado=1,
        ' so both are NULL when there is no such row.
        Sql += _
           ",a.codigo_barras,h.fecha as fecha_registro," & _
           "usuario_creacion=(select nombre from sys_usuarios  with (nolock) where codigo_usuario = h.usuario) ," & _
           "cast(0 as int) as idmaquinaria ," & _
           "flag_planificacion=isnull(a.flag_planificacion,'N')"
        ' The item subquery uses alias pc, which exists only through the LEFT JOIN added under the
        ' same flag further down. The two blocks must stay tied to the same condition, or the SQL
        ' will not compile.
        If caracteristicas = True Then
            ' Because productos_caracteristicas is joined row by row, a product appears once for
            ' each characteristic row it has, each copy with its own item.
            Sql += ",item=(select top 1 item from caracteristicas_items  with (nolock) where iditem=pc.iditem) "
        End If

        ' stock_global adds up almacenes_saldos for the product with no company or warehouse
        ' condition. It is 0 when no rows exist.
        If stock_global = True Then
            Sql += ",stock_global=isnull((select sum(stock_fecha) from almacenes_saldos  with (nolock) where codigo_producto=a.codigo_producto),0) "
        End If

        ' Each characteristic column finds its caracteristicas row by the identificador text, for
        ' example 'TALLAS PT' for talla, then takes the first matching item of the product. If no
        ' characteristic has that identificador, or the product has no item for it, the column is
        ' NULL. descripcion_padre repeats the product name only for rows with flag_padre 'S'.
        Sql += _
           ",codigo_padre=(case when isnull(flag_padre,'N')='S' then '' else isnull(a.codigo_padre,'NO DEFINIDO') end) ," & _
           "coleccion=a.coleccion ,tipo_prod=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) ," & _
           "origen=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) ," & _
           "tipo_compra=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO COMPRA')) ," & _
           "subcategoria=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='SUBCATEGORIA')) ," & _
           "material=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='MATERIAL')) ," & _
           "vigencia=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='VIGENCIA')) ," & _
           "temporada=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TEMPORADAS')) ," & _
           "talla=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TALLAS PT')) ," & _
           "color=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='COLORES PT')) ," & _
           "descripcion_padre=(case when a.flag_padre='S' then a.producto else '' end) "
        ' Every lookup is a LEFT JOIN, so a product with no unit, family, brand, purchase code or
        ' audit row is still returned, and its missing fields fall back to the ISNULL placeholders
        ' above. Aliases b through j are used by the select list and by the filters appended
        ' later.
        Sql += _
            "FROM productos a  with (nolock) " & _
               "LEFT JOIN m_unidadmedida b  with (nolock) ON a.codigo_unimed=b.codigo_unimed " & _
               "LEFT JOIN familia_categorias c  with (nolock) ON a.idcategoria=c.idcategoria " & _
               "LEFT JOIN familia_lineas d  with (nolock) ON a.idcategoria=d.idcategoria AND a.idlinea=d.idlinea " & _
               "LEFT JOIN familia_sublineas e  with (nolock) ON a.idcategoria=e.idcategoria AND a.idlinea=e.idlinea AND a.idsublinea=e.idsublinea " & _
               "LEFT JOIN familia_grupos i  with (nolock) ON a.idcategoria=i.idcategoria AND a.idlinea=i.idlinea AND a.idsublinea=i.idsublinea and a.idgrupo=i.idgrupo " & _
               "LEFT JOIN productos_compras f  with (nolock) ON a.codigo_producto=f.codigo_producto " & _
               "LEFT JOIN m_marcas g  with (nolock) ON a.codigo_marca=g.codigo_marca " & _
               "Left join auditoria_movimientos h  with (nolock) on a.idauditoria = h.idauditoria and idestado=1 " & _
               "left join m_tipo_producto j  with (nolock) on j.tipo_producto = a.tipo_producto "

        If caracteristicas = True Then
            Sql += "" & _
                      " left join productos_caracteristicas pc  with (nolock) on a.codigo_producto = pc.codigo_producto "
        End If

        ' This always-true base condition lets every later filter start with AND, whichever
        ' filters are present.
        Sql += _
            " WHERE  NOT a.codigo_producto IS NULL "
        ' An empty Filtro_Busqueda adds no search condition. If Tipo_Busqueda matches none of the
        ' four branches, no condition is added either, even though the parameter is still bound
        ' further down.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo_Producto Then
                Sql += "AND (a.codigo_producto LIKE @filtro_busqueda) "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Descripcion Then
                Sql += "AND (a.producto LIKE @filtro_busqueda) "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Codigo_CompraProducto Then
                Sql += "AND (f.codigo_compra LIKE @filtro_busqueda) "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Todos Then
                'Busca por codigo y descripcion
                Sql += "AND (a.codigo_producto LIKE @filtro_busqueda OR f.codigo_compra LIKE @filtro_busqueda OR a.producto LIKE @filtro_busqueda) "
            End If
        End If
        ' The category and line filters use named parameters. Each one is added only when its
        ' argument is non-empty, which matches the condition used to bind its value further down.
        If Codigo_Categoria <> "" Then
            Sql += "AND a.idcategoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql += "AND a.idlinea=@codigo_linea "
        End If
        If iditems <> "" Then
            Sql += "AND i.iditem in (" & iditems & ") "
        End If
        If Filtro <> "" Then
            Sql += "AND " & Filtro
        End If
       
        Sql += Definiciones.Concatenar(Codigo_Marca, "g", "codigo_marca", True, "I")

        ' Only the point-of-sale credential gets an ORDER BY. In every other case SQL Server
        ' returns rows in no guaranteed order.
        If General.CredencialSistema = eCredencial.PuntoDeVenta Then
            Sql += " order by " & OrdenCodigoBarras("a.codigo_barras") & " "
        End If

        Dim _SqlDatabase As New SqlDatabase(Conexion)

        Dim _SqlStringCommand As DbCommand = _SqlDatabase.GetSqlStringCommand(Sql)
        ' Each parameter is bound under the same condition that added its placeholder, so no
        ' placeholder is left without a value. Wrapping the text in % makes it a substring match:
        ' "123" becomes "%123%" and matches "A1234". Any % or _ typed by the user still acts as a
        ' LIKE wildcard.
        If Filtro_Busqueda <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@filtro_busqueda", DbType.String, "%" & Filtro_Busqueda & "%")
        If Codigo_Categoria <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        Dim dt As New DataTable
        Dim col As New DataColumn

        Try
            _SqlStringCommand.CommandTimeout = 100000000
            ' Only the first result set of the returned DataSet is used.
            dt = _SqlDatabase.ExecuteDataSet(_SqlStringCommand).Tables(0)
            col = New DataColumn
            col.DataType = System.Type.GetType("System.Boolean")
            col.ColumnName = "ok"

            ' The "ok" Boolean column is added on the client after the query, so it exists in
            ' every result whatever columns the SQL produced.
            dt.Columns.Add(col)

            dt.AcceptChanges()

            ' Each row gets ok = False, so callers see an unchecked value instead of DBNull.
            For Each dr As DataRow In dt.Rows
                dr("ok") = False

            Next

            ' The loop above marks every row as Modified, and this second AcceptChanges resets
            ' them to Unchanged. Without it, code that uses GetChanges or RowState would see the
            ' initialization as user edits.
            dt.AcceptChanges()

            Return dt
        Catch ex As Exception
            ' The new exception keeps only the message text, so callers receive a plain Exception
            ' whatever the original type was.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists products for one warehouse (idalmacen) and one persona (idpersona). It adds cost,
    ''' stock, available quantity, agreement terms and accounting accounts to each row. With the
    ''' default idalmacen of 0, every warehouse-bound column reads warehouse 0.
    ''' </summary>
    Public Shared Function Listar_Todos2(ByVal Filtro_Busqueda As String, _
                                       ByVal Tipo_Busqueda As eTipoBusqueda, _
                                       ByVal Codigo_Categoria As String, _
                                       ByVal Codigo_Linea As String, _
                                       ByVal Filtro As String, ByVal idpersona As Integer, Optional idalmacen As Integer = 0 _
                                       , Optional ByVal itemsConStock As String = "N") As DataTable

        ' costo_movimiento calls dbo.OBTIENECOSTOFECHA for the company, the warehouse, the current
        ' date and the product. costo_movimientod divides that same cost by
        ' dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA for today. For example, a cost of 37.00 with a rate of
        ' 3.70 gives 10.00. The agreement columns only consider agreements with codigo_estado '25'
        ' that belong to idpersona.
        Dim Sql As String = "" & _
            "SELECT a.codigo_producto," & _
            "a.producto,a.producto2," & _
            "costo_movimiento =(select dbo.OBTIENECOSTOFECHA(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "," & idalmacen & ",GETDATE(),a.codigo_producto,'01')) ," & _
            "costo_movimientod=(select dbo.OBTIENECOSTOFECHA(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "," & idalmacen & ",GETDATE(),a.codigo_producto,'01') / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE())) ," & _
            "ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," & _
            "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," & _
            "ISNULL(d.linea,'SIN LINEA') AS linea," & _
            "ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea," & _
            "ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed," & _
            "ISNULL(a.flag_inafecto,'N') AS flag_inafecto," & _
            "ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra," & _
            "0.0 AS cantidad,0.0 as stock_cajas,0.0 as stock_botellas," & _
            "stock_fecha=isnull((select top 1 stock_fecha from almacenes_saldos WITH (NOLOCK) where codigo_producto=a.codigo_producto and idalmacen=" & idalmacen & " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " ),0) ," & _
            "ISNULL(a.flag_no_kardex,'N') as flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,isnull(g.marca,'NO DEFINIDO') as marca, " & _
            "(select top 1 isnull(ad.porc_descuento,0) from acuerdo_proveedor_detalle ad WITH (NOLOCK) left join acuerdo_proveedor_cabecera ac WITH (NOLOCK) on ac.idacuerdo = ad.idacuerdo where codigo_estado='25' and ad.codigo_producto=a.codigo_producto and ac.idpersona=" & idpersona & ") as porc_descuento, " & _
            "(select top 1 isnull(ad.importe,0) from acuerdo_proveedor_detalle ad WITH (NOLOCK) left join acuerdo_proveedor_cabecera ac WITH (NOLOCK) on ac.idacuerdo = ad.idacuerdo where codigo_estado='25' and ad.codigo_producto=a.codigo_producto and ac.idpersona=" & idpersona & ") as importe ," _
              & "precio_oferta=0.00," & _
              "codigo_moneda=(select top 1 acx.codigo_moneda from acuerdo_proveedor_cabecera acx WITH (NOLOCK) left join acuerdo_proveedor_detalle adx WITH (NOLOCK) on acx.idacuerdo = adx.idacuerdo left join m_personas p WITH (NOLOCK) on p.idpersona = acx.idpersona where acx.codigo_estado='25' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & ") ," & _
                 "moneda_abreviado=(select top 1 mx.abreviado from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona left join m_moneda mx on acx.codigo_moneda=mx.codigo_moneda where acx.codigo_estado='25' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & ") ," & _
                "flag_acuerdo=isnull((select top 1 case when p.persona<>'' then 'S' else 'N' end from acuerdo_proveedor_cabecera acx WITH (NOLOCK) left join acuerdo_proveedor_detalle adx WITH (NOLOCK) on acx.idacuerdo = adx.idacuerdo left join m_personas p WITH (NOLOCK) on p.idpersona = acx.idpersona where acx.codigo_estado='25' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & "),'N') ," & _
                "a.codigo_barras,isnull(a.codigo_botella,'') as codigo_botella,isnull(a.codigo_caja,'') as codigo_caja,isnull(flag_retornable,'N') as flag_retornable,cast(0 as int) as idmaquinaria ," & _
                "cast(0 as int) as idmaquinaria ," & _
                "disponible=isnull((select stock_fecha from almacenes_saldos WITH (NOLOCK) where idalmacen='" & idalmacen & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and codigo_producto=a.codigo_producto)-(isnull(" & _
                   "( select" & _
                     " sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0) " & _
                     " from separaciones_cabecera ax WITH (NOLOCK)" & _
                     " left join separaciones_Detalle bx WITH (NOLOCK) on ax.idseparacion=bx.idseparacion" & _
                     " left join SEPARACIONES_DEVOLUCION dx WITH (NOLOCK) on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO" & _
                    "  where ax.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' " & _
                      " and ax.idalmacen='" & idalmacen & "' " & _
                      " and ax.codigo_estado<>'05' " & _
                      " and bx.codigo_producto=a.codigo_producto)," & _
                    "0) - isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 WITH (NOLOCK) left join cabecera_kardex x2 WITH (NOLOCK) on x1.idkardex=x2.idkardex " & _
                    "left join separaciones_cabecera x3 WITH (NOLOCK) on x1.idseparacion=x3.idseparacion where x2.codigo_estado<>'05' and x1.codigo_producto = a.codigo_producto  and x3.idalmacen='" & idalmacen & "' ),0)),0) ," & _
                    "isnull(codigo_padre,'') as codigo_padre ," & _
                    "codigo_producto_conversion='' ," & _
                    "a.idcategoria ," & _
                    "proveedor=p.persona ," & _
                    "color=(select top 1 item from productos_caracteristicas ax WITH (NOLOCK) left join caracteristicas_items bx WITH (NOLOCK) on ax.iditem = bx.iditem where codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (NOLOCK) where identificador ='COLORES PT')) ," & _
                    "talla=(select top 1 item from productos_caracteristicas ax WITH (NOLOCK) left join caracteristicas_items bx WITH (NOLOCK) on ax.iditem = bx.iditem where codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas WITH (NOLOCK) where identificador ='TALLAS PT')) ," & _
                    "cuenta_consumo=isnull((select cuenta_consumo from M_TIPO_PRODUCTO_CUENTA_ANIO WITH (NOLOCK) where tipo_producto=a.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO WITH (NOLOCK) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') ," & _
                    "cuenta_costo=isnull((select cuenta_costo from M_TIPO_PRODUCTO_CUENTA_ANIO WITH (NOLOCK) where tipo_producto=a.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO WITH (NOLOCK) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') ," & _
                    "cuenta_activo=isnull((select cuenta_activo from M_TIPO_PRODUCTO_CUENTA_ANIO WITH (NOLOCK) where tipo_producto=a.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO WITH (NOLOCK) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') ," & _
                    "cuenta_gasto=isnull((select cuenta_gasto from M_TIPO_PRODUCTO_CUENTA_ANIO WITH (NOLOCK) where tipo_producto=a.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO WITH (NOLOCK) where anio=year(getdate()) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")),'') " & _
                "FROM productos a WITH (NOLOCK) " & _
                "LEFT JOIN m_unidadmedida b WITH (NOLOCK) ON a.codigo_unimed=b.codigo_unimed " & _
                "LEFT JOIN familia_categorias c WITH (NOLOCK) ON a.idcategoria=c.idcategoria " & _
                "LEFT JOIN familia_lineas d WITH (NOLOCK) ON c.idcategoria=d.idcategoria AND a.idlinea=d.idlinea " & _
                "LEFT JOIN familia_sublineas e WITH (NOLOCK) ON c.idcategoria=e.idcategoria AND d.idlinea=e.idlinea AND a.idsublinea=e.idsublinea " & _
                "LEFT JOIN productos_compras f WITH (NOLOCK) ON a.codigo_producto=f.codigo_producto " & _
                "LEFT JOIN m_marcas g WITH (NOLOCK) ON a.codigo_marca=g.codigo_marca " & _
                "left join m_personas p WITH (NOLOCK) on a.idpersona=p.idpersona " & _
           "WHERE  NOT a.codigo_producto IS NULL "

        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo_Producto Then
                Sql += "AND (a.codigo_producto LIKE @filtro_busqueda)  "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Descripcion Then
                Sql += "AND (a.producto LIKE @filtro_busqueda) "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Codigo_CompraProducto Then
                Sql += "AND (f.codigo_compra LIKE @filtro_busqueda) "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Todos Then
                'Busca por codigo y descripcion
                Sql += "AND (a.codigo_producto LIKE @filtro_busqueda OR f.codigo_compra LIKE @filtro_busqueda OR a.producto LIKE @filtro_busqueda or a.codigo_barras LIKE @filtro_busqueda )  "
            End If
        End If
        If Codigo_Categoria <> "" Then
            Sql += " AND a.idcategoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql += " AND a.idlinea=@codigo_linea "
        End If

        ' Only the exact value "S" enables this filter. It keeps products whose VW_STOCKALAFECHA
        ' total for this company and warehouse is above zero, so products with zero, negative or
        ' missing stock are dropped.
        If itemsConStock = "S" Then
            Sql += " AND ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g WITH (NOLOCK) WHERE g.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto and g.idalmacen='" & idalmacen & "'),0.0)>0 "
        End If

        If Filtro <> "" Then
            Sql += " AND " & Filtro
        End If

        If General.CredencialSistema = eCredencial.PuntoDeVenta Then
            ' After the barcode ordering, codigo_producto breaks ties, so products with the same
            ' barcode always come out in the same order.
            Sql += " order by " & OrdenCodigoBarras("a.codigo_barras") & ",a.codigo_producto asc"
        End If
        Dim _SqlDatabase As New SqlDatabase(Conexion)
        Dim _SqlStringCommand As DbCommand = _SqlDatabase.GetSqlStringCommand(Sql)
        If Filtro_Busqueda <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@filtro_busqueda", DbType.String, "%" & Filtro_Busqueda & "%")
        If Codigo_Categoria <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then _SqlDatabase.AddInParameter(_SqlStringCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        Dim dt As New DataTable
        Dim col As New DataColumn

        Try
            ' The column setup below works the same way as in Listar_Todos: rows are returned with
            ' ok = False and RowState Unchanged.
            _SqlStringCommand.CommandTimeout = 100000000
            dt = _SqlDatabase.ExecuteDataSet(_SqlStringCommand).Tables(0)
            col = New DataColumn
            col.DataType = System.Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            dt.Columns.Add(col)
            dt.AcceptChanges()
            For Each dr As DataRow In dt.Rows
                dr("ok") = False
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' ORDER BY terms for a barcode column: digit-only codes of up to 18 digits sort as numbers, then
    ''' every code as text, so a 13-digit or non-numeric code needs no failing cast to int.
    ''' </summary>
    Friend Shared Function OrdenCodigoBarras(ByVal columna As String) As String
        ' A barcode is given a numeric sort key only when it contains no non-digit character and
        ' has 1 to 18 digits; 18 digits always fit in a bigint. "7750001234567" sorts as the
        ' number 7750001234567. "AB12" and the empty string get NULL, which SQL Server puts first
        ' in ascending order, and the second term then orders them as text. "0012" and "12" share
        ' the key 12, and the text term puts "0012" first.
        Return "case when " & columna & " not like '%[^0-9]%' and len(" & columna & ") between 1 and 18 then cast(" & columna & " as bigint) end," & columna
    End Function

End Class
