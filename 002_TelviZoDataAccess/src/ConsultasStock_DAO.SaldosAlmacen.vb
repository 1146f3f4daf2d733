Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data.Common

Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities

Partial Public Class ConsultasStock_DAO

#Region "Saldos Almacen"
    ''' <summary>
    ''' Builds one SELECT over the stock-at-date view, adds filter clauses that depend on the
    ''' arguments, and binds parameters to match. It returns the first result table. Codigo_Almacen
    ''' is a comma-separated list of warehouse ids; each id may be wrapped in single quotes. Each
    ''' array argument is handed to Concatenar, which produces the SQL fragment for that filter.
    ''' </summary>
    Public Shared Function Listar_Saldos_Almacen(ByVal Codigo_Almacen As String, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String(), ByVal Codigo_Temporada As String(), ByVal Codigo_Marca As String(), ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Flag_Dias_Estancias As Boolean, ByVal Flag_Stock_Cero_Consultas As String, ByVal costos As Boolean, ByVal flag_corporativo As Boolean) As DataTable

        ' Temporada, subcategoria, material and color each come from a correlated subquery that
        ' takes the first characteristic item whose identificador matches. A product without that
        ' characteristic gets NULL. Inside these subqueries the alias a refers to
        ' productos_caracteristicas, not to the outer view, so they key on b.codigo_producto. The
        ' price is looked up under the product's codigo_padre, so a product with no parent gets a
        ' NULL price.
        Dim Sql As String = "SELECT a.idalmacen,a.codigo_producto,precio = (select top 1 precio from lista_precios_detalle_item with (nolock) where idlista = 27 and codigo_producto in ( select top 1 codigo_padre from productos with (nolock) where codigo_producto = a.codigo_producto ) ),b.producto,b.idcategoria,stock_fecha=isnull(a.stock_fecha,0) ,h.almacen,b.codigo_padre,ISNULL((select abreviado from m_unidadmedida with(nolock) where codigo_estado='01' and codigo_unimed=b.codigo_unimed),'SIN U.M.') AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,b.codigo_unimed,ISNULL(e.linea,'SIN LINEA') AS linea,ISNULL(f.marca,'SIN MARCA') AS marca,temporada=(select top 1 item from productos_caracteristicas a  with (nolock) inner join caracteristicas_items bx  with (nolock) on a.iditem=bx.iditem where a.codigo_producto=b.codigo_producto and bx.idcaracteristica=(select idcaracteristica from caracteristicas  with (nolock) where identificador='TEMPORADAS')),subcategoria=(select top 1 item from productos_caracteristicas a  with (nolock) inner join caracteristicas_items bx  with (nolock) on a.iditem=bx.iditem where a.codigo_producto=b.codigo_producto and bx.idcaracteristica=(select idcaracteristica from caracteristicas  with (nolock) where identificador='SUBCATEGORIA')),material=(select top 1 item from productos_caracteristicas a  with (nolock) inner join caracteristicas_items bx  with (nolock) on a.iditem=bx.iditem where a.codigo_producto=b.codigo_producto and bx.idcaracteristica=(select idcaracteristica from caracteristicas  with (nolock) where identificador='MATERIAL')),ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,color=(select top 1 item from productos_caracteristicas a  with (nolock) inner join caracteristicas_items bx  with (nolock) on a.iditem=bx.iditem where a.codigo_producto=b.codigo_producto and bx.idcaracteristica=(select idcaracteristica from caracteristicas  with (nolock) where identificador='COLORES PT')) "

        ' estancia is the absolute number of days between today and the product's earliest kardex
        ' date in that warehouse. With no kardex movement it falls back to fecha_inicial from the
        ' earliest-year initial balance row. For example, a first movement 30 days ago gives 30.
        ' If both lookups are empty, DATEDIFF receives NULL and estancia is NULL.
        Sql &= ",ABS(DATEDIFF(DAY,GETDATE(),ISNULL((SELECT TOP 1 ck.fecha FROM detalle_kardex dk  with (nolock) inner join cabecera_kardex ck with (nolock)  on dk.idkardex = ck.idkardex WHERE  dk.codigo_producto=a.codigo_producto AND ck.idalmacen=a.idalmacen ORDER BY ck.fecha asc),(SELECT TOP 1 fecha_inicial FROM almacenes_saldo_inicial_anio asx with (nolock)  WHERE asx.idempresa=a.idempresa AND codigo_producto=a.codigo_producto AND asx.idalmacen=a.idalmacen ORDER BY anio asc)))) AS estancia "

        ' costo is stock times the unit cost for the configured company. No cost row gives a NULL
        ' costo, and more than one cost row makes SQL Server fail the whole query.
        If costos Then
            Sql &= " ,costo=isnull(a.stock_fecha,0) * (select costo_unitario_mn from productos_costos where idempresa=" & ConfigurationManager.AppSettings("idempresa") & " and codigo_producto=a.codigo_producto) "
        End If

        ' These characteristic subqueries key on a.codigo_producto from the view, which the inner
        ' join to productos makes equal to b.codigo_producto.
        Sql &= ",i.empresa,codigo_padre=isnull(b.codigo_padre,'NO DEFINIDO') ,descripcion_padre=(select top 1 producto from productos  with(nolock) where codigo_producto = b.codigo_padre) ,coleccion=b.coleccion ,tipo_producto=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) ,origen=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) ,talla=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TALLAS PT')) ,tipo_compra=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO COMPRA')) "

        ' Products, warehouses and companies are inner joined, so stock rows missing any of them
        ' are dropped. Category, line and brand are left joins, so missing ones fall back to the
        ' 'SIN ...' defaults in the select list. WHERE 1=1 lets every later filter start with AND.
        Sql &= "FROM VW_STOCKALAFECHA a with (nolock) " & _
               "inner JOIN productos b with (nolock)  ON a.codigo_producto=b.codigo_producto " & _
               "LEFT JOIN familia_categorias d with (nolock)  ON b.idcategoria=d.idcategoria " & _
               "LEFT JOIN familia_lineas e with (nolock)  ON b.idcategoria=e.idcategoria AND b.idlinea=e.idlinea " & _
               "LEFT JOIN m_marcas f with (nolock)  ON b.codigo_marca=f.codigo_marca " & _
               "inner JOIN almacenes h with (nolock)  ON a.idalmacen=h.idalmacen inner join empresas i with (nolock)  on a.idempresa=i.idempresa WHERE  1=1  "
        ' Without the corporate flag, rows are limited to the company configured in AppSettings.
        ' With it, every company's stock is returned.
        If flag_corporativo = False Then
            Sql &= " and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        End If

        ' The values collected here are bound after the command exists. The list's current count
        ' numbers each placeholder, so name and value stay paired by index.
        Dim almacenes As New List(Of String)
        ' In VB a string compared with Nothing is treated as empty, so both Nothing and "" skip
        ' the warehouse filter.
        If Codigo_Almacen <> Nothing Then
            Dim nombres As New List(Of String)
            ' For example, "'A1','B''2'" yields @idalmacen0 = A1 and @idalmacen1 = B'2. An empty
            ' token, such as one from a trailing comma, still becomes a parameter holding an empty
            ' string.
            For Each valor As String In Codigo_Almacen.Split(","c)
                Dim item As String = valor.Trim()
                ' Quotes are stripped only when both ends carry one, and doubled quotes inside are
                ' then unescaped. Unquoted ids pass through unchanged.
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = item.Substring(1, item.Length - 2).Replace("''", "'")
                End If
                nombres.Add("@idalmacen" & almacenes.Count)
                almacenes.Add(item)
            Next
            Sql &= "AND a.idalmacen in (" & String.Join(",", nombres) & ") "
        End If

        ' Nothing also compares equal to "" here, so a missing category adds no filter and binds
        ' no parameter.
        If Codigo_Categoria <> "" Then
            Sql &= "AND b.idcategoria=@idcategoria "
        End If

        ' The fragments returned for lines and brands are appended directly to the WHERE clause.
        Sql &= Concatenar(Codigo_Linea, "b", "idlinea", True, "S") & " " & Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        ' The temporada fragment is built once to test whether it is empty. It is built again
        ' inside an EXISTS subquery aliased tx, so it only applies to the product's TEMPORADAS
        ' characteristic rows.
        If Concatenar(Codigo_Temporada, "tx", "iditem", True, "S") <> "" Then
            Sql &= "AND EXISTS (select 1 from productos_caracteristicas tx with (nolock) inner join caracteristicas_items ty with (nolock) on tx.iditem=ty.iditem where tx.codigo_producto=b.codigo_producto and ty.idcaracteristica=(select idcaracteristica from caracteristicas with (nolock) where identificador='TEMPORADAS') " & Concatenar(Codigo_Temporada, "tx", "iditem", True, "S") & ") "
        End If

        If Filtro <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo Then
                Sql &= "AND (b.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Descripcion Then
                Sql &= "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Barras Then
                Sql &= "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Todos Then
                Sql &= "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        ' Only the literal "N" removes zero-stock rows. Any other value, including Nothing, keeps
        ' them.
        If Flag_Stock_Cero_Consultas = "N" Then Sql &= "AND ISNULL(a.stock_fecha,0.0)<>0 "

        ' FORCE ORDER makes SQL Server join the tables in the order written. The tab only serves
        ' as whitespace before the hint.
        Sql &= "ORDER BY a.codigo_producto  OPTION" & vbTab & "(FORCE ORDER)"

        ' SqlDatabase is built from the connection string returned by General.Conexion().
        Dim db As New SqlDatabase(General.Conexion())
        Dim command As DbCommand = db.GetSqlStringCommand(Sql)
        ' Parameters are added in the same index order that produced @idalmacen0, @idalmacen1 and
        ' so on above.
        For i As Integer = 0 To almacenes.Count - 1
            db.AddInParameter(command, "@idalmacen" & i, DbType.String, almacenes(i))
        Next
        ' Each parameter is bound under the same condition that added its placeholder. If the two
        ' drift apart, the command fails with an undeclared or unused parameter.
        If Codigo_Categoria <> "" Then db.AddInParameter(command, "@idcategoria", DbType.String, Codigo_Categoria)
        If Filtro <> "" Then db.AddInParameter(command, "@filtro", DbType.String, Filtro)
        Try
            ' CommandTimeout is in seconds, so this value effectively lets the report run without
            ' a time limit.
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message text of the database
            ' error.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists nonzero stock of one warehouse for the configured company, together with price data
    ''' from list idlista, and returns the first DataTable typed as Object. Temporada,
    ''' codigo_generico, generico, diseno and color are returned as fixed empty strings.
    ''' </summary>
    Public Shared Function stockConListaPrecios(ByVal idalmacen As Integer, ByVal idlista As Integer) As Object
        ' Each price column is its own scalar subquery filtered by list and product. A product
        ' absent from the list gets the 'SIN ...' labels and NULL for precio, porc_descuento and
        ' precio_oferta. Two matching detail rows make the query fail.
        Dim Sql As String = "SELECT a.idalmacen,a.codigo_producto,b.producto,ISNULL(a.stock_fecha,0) AS stock_fecha,h.almacen,ISNULL((select abreviado from m_unidadmedida  with(nolock) where codigo_estado='01' and codigo_unimed=b.codigo_unimed),'SIN U.M.') AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,b.codigo_unimed,ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,ISNULL(e.linea,'SIN LINEA') AS linea,ISNULL(f.marca,'SIN MARCA') AS marca,'' AS temporada,'' AS codigo_generico,'' AS generico,'' AS diseno,'' AS color, lista=isnull((select ax.lista from lista_precios_cabecera ax  with(nolock) left join lista_precios_detalle_item bx  with(nolock) on ax.idlista = bx.idlista left join m_precios cx on bx.idprecio = cx.idprecio where ax.idlista='" & idlista & "' and  bx.codigo_producto=a.codigo_producto),'SIN LISTA PRECIOS'), tipo_precio=isnull((select cx.descripcion from lista_precios_cabecera ax  with(nolock) left join lista_precios_detalle_item bx  with(nolock) on ax.idlista = bx.idlista left join m_precios cx  with(nolock) on bx.idprecio = cx.idprecio where ax.idlista='" & idlista & "' and  bx.codigo_producto=a.codigo_producto),'SIN TIPO DE PRECIO'), precio=(select bx.precio from lista_precios_cabecera ax  with(nolock) left join lista_precios_detalle_item bx  with(nolock) on ax.idlista = bx.idlista left join m_precios cx  with(nolock) on bx.idprecio = cx.idprecio where ax.idlista='" & idlista & "' and  bx.codigo_producto=a.codigo_producto), porc_descuento=(select bx.porc_descuento from lista_precios_cabecera ax with(nolock)  left join lista_precios_detalle_item bx  with(nolock) on ax.idlista = bx.idlista left join m_precios cx  with(nolock) on bx.idprecio = cx.idprecio where ax.idlista='" & idlista & "' and  bx.codigo_producto=a.codigo_producto), precio_oferta=(select bx.precio_oferta from lista_precios_cabecera ax  with(nolock) left join lista_precios_detalle_item bx  with(nolock) on ax.idlista = bx.idlista left join m_precios cx  with(nolock) on bx.idprecio = cx.idprecio where ax.idlista='" & idlista & "' and  bx.codigo_producto=a.codigo_producto) "
        ' disponible is stock minus the summed quantities of separations in the same company and
        ' warehouse whose header status is not '05'. For example, stock 10 with separations of 3
        ' and 2 gives 5. With no separations it subtracts 0.
        Sql &= ",disponible=isnull(stock_fecha,0)-isnull((select sum(isnull(cantidad,0)) from separaciones_cabecera ax  with(nolock) left join separaciones_Detalle bx  with(nolock) on ax.idseparacion=bx.idseparacion where ax.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and ax.idalmacen=h.idalmacen and ax.codigo_estado<>'05' and bx.codigo_producto=b.codigo_producto),0) "
        ' Every join is LEFT, so balance rows without a product master are still returned with
        ' default labels. The WHERE keeps nonzero stock for the configured company and the
        ' requested warehouse.
        Sql &= "FROM almacenes_saldos a  with(nolock) " & _
                "LEFT JOIN productos b  with(nolock) ON a.codigo_producto=b.codigo_producto " & _
                "LEFT JOIN familia_categorias d  with(nolock) ON b.idcategoria=d.idcategoria " & _
                "LEFT JOIN familia_lineas e  with(nolock) ON b.idcategoria=e.idcategoria AND b.idlinea=e.idlinea " & _
                "LEFT JOIN m_marcas f  with(nolock) ON b.codigo_marca=f.codigo_marca " & _
                "LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen left join almacenes_empresas i  with(nolock) on h.idalmacen = i.idalmacen and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'  " & _
            "WHERE  isnull(stock_fecha,0)<>0 and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND a.idalmacen='" & idalmacen & "' ORDER BY a.codigo_producto "

        Dim db As New SqlDatabase(General.Conexion())
        Dim command As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function ListarSaldosAlmacenTalratro(ByVal idalmacen As String, ByVal stock_fecha_anterior As Date) As DataTable

        ' The year filter uses the first four characters of MiFecha(stock_fecha_anterior), so that
        ' string must begin with the year. Movement ids come from
        ' Almacen_Movimiento_DAO.buscaMovimento. Purchases are kardex lines on the purchase
        ' movement. Other receipts need documents 040 or 007 on any other movement. Salidas need
        ' documents 005 or 008 on the sale or itinerant movements. Headers in status '05' are
        ' excluded. SUM over no rows yields NULL, not 0. The almacenes join has no product
        ' condition, so every row shows the same warehouse name.
        Dim Sql As String = "SELECT b.codigo_producto,b.producto,h.almacen,ISNULL((select abreviado from m_unidadmedida  with(nolock) where codigo_estado='01' and codigo_unimed=b.codigo_unimed),'SIN U.M.') AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,b.codigo_unimed,ISNULL(e.linea,'SIN LINEA') AS linea,ISNULL(f.marca,'SIN MARCA') AS marca,ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras " & _
            ",ingreso_compras=(select sum(cantidad) " & _
            " from cabecera_kardex ax  with(nolock) left join detalle_kardex bx on ax.idkardex=bx.idkardex" & _
            " where  ax.idalmacen=@idalmacen and ax.codigo_estado<>'05' and year(ax.fecha)='" & Left(MiFecha(stock_fecha_anterior), 4) & "' and ax.idmovimiento ='" & CStr(Almacen_Movimiento_DAO.buscaMovimento("flag_permitir_compra", "S", "E")) & "' and bx.codigo_producto=b.codigo_producto) " & _
            ",otros_ingresos=(select sum(cantidad) " & _
            " from cabecera_kardex ax  with(nolock) left join detalle_kardex bx on ax.idkardex=bx.idkardex" & _
            " where  ax.idalmacen=@idalmacen and ax.codigo_estado<>'05' and codigo_documento in ('040','007') and year(ax.fecha)='" & Left(MiFecha(stock_fecha_anterior), 4) & "' and ax.idmovimiento <>'" & CStr(Almacen_Movimiento_DAO.buscaMovimento("flag_permitir_compra", "S", "E")) & "' and bx.codigo_producto=b.codigo_producto) " & _
            ",stock_fecha=(select sum(isnull(asx.stock_fecha,0)) from almacenes_saldos asx with(nolock)  where asx.codigo_producto=b.codigo_producto and asx.idalmacen=@idalmacen and asx.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "') " & _
            ",stock_anterior=0" & _
            ",salidas=(select sum(cantidad) " & _
            "from cabecera_kardex ax  with(nolock) left join detalle_kardex bx  with(nolock) on ax.idkardex=bx.idkardex where ax.idalmacen=@idalmacen and ax.codigo_estado<>'05' and codigo_documento in ('005','008') and year(ax.fecha)='" & Left(MiFecha(stock_fecha_anterior), 4) & "' and ax.idmovimiento in ('" & CStr(Almacen_Movimiento_DAO.buscaMovimento("flag_venta", "S", "S")) & "','" & CStr(Almacen_Movimiento_DAO.buscaMovimento("flag_itinerante", "S", "S")) & "') and bx.codigo_producto=b.codigo_producto) " & _
            "FROM productos b  with (nolock)  " & _
            "LEFT JOIN m_familia_categorias d  with(nolock) ON b.codigo_categoria=d.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas e  with(nolock) ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
            "LEFT JOIN m_marcas f  with(nolock) ON b.codigo_marca=f.codigo_marca LEFT JOIN almacenes h  with(nolock) ON  h.idalmacen=@idalmacen left join almacenes_empresas i  with(nolock) on h.idalmacen = i.idalmacen and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'  "


        Sql &= "ORDER BY b.codigo_producto "

        Dim db As New SqlDatabase(General.Conexion())
        Dim command As DbCommand = db.GetSqlStringCommand(Sql)
        ' @idalmacen feeds the join and every subquery. Nothing is bound as an empty string, which
        ' leaves the warehouse name NULL and every sum NULL.
        db.AddInParameter(command, "@idalmacen", DbType.String, If(idalmacen, ""))
        Try
            command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
