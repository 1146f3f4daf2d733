Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones


Partial Public Class ConsultasStock_DAO

    ''' <summary>
    ''' Returns stock as of Fecha, with one row per product and warehouse, for the warehouses listed
    ''' in idalmacen. Each row carries product details, characteristic items, days in stock and,
    ''' when costo is True, costs in two currencies. Stock is that year's opening balance plus the
    ''' signed kardex movements from the same year up to Fecha. Optional filters for category,
    ''' season, brand, line, product code and a search text narrow the rows.
    ''' </summary>
    Public Shared Function StockFecha(ByVal idalmacen As String, ByVal idcategoria As Integer, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String,
                                    ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Fecha As Date _
                             , ByVal Flag_Stock_Cero_Consultas As String, ByVal codigo_producto As String, ByVal costo As Boolean, ByVal verStockPorAlmacen As Boolean) As DataTable

        Dim Sql As String

        Dim valoresAlmacen As String() = If(idalmacen, "").Split(","c)
        Dim parametrosAlmacen(valoresAlmacen.Length - 1) As String
        For i As Integer = 0 To valoresAlmacen.Length - 1
            parametrosAlmacen(i) = "@idalmacen" & i
        Next
        Dim listaAlmacen As String = String.Join(",", parametrosAlmacen)


        ' With either setting of verStockPorAlmacen, almacen is looked up from STK.idalmacen.
        ' estancia is the absolute number of days between @fecha and the product's earliest kardex
        ' date. That date is searched in the row's own warehouse when verStockPorAlmacen is True,
        ' and in every listed warehouse otherwise. wareHouseId falls back to 'NO ENVIAR' when no
        ' VTEX row matches the warehouse and brand. disponible simply repeats stock, and
        ' total_separado is always 0.
        Sql = "select almacen=" & IIf(verStockPorAlmacen, "(select top 1 almacen from almacenes  with(nolock) where idalmacen=STK.idalmacen)", "(select top 1 almacen from almacenes  with(nolock) where idalmacen=STK.idalmacen)") & " " _
                                     & ",STK.codigo_producto, stock, um.unidad_medida, p.producto, mar.marca, " _
                                     & " mar.CODIGO_MARCA,  ISNULL(VTX.ALMACENES_VTEX,'NO ENVIAR') AS wareHouseId, " _
                                     & "  VTX.NOMBRE_WL_VTEX AS WhiteLabels,p.codigo_padre,p.codigo_unimed,p.idcategoria " _
                                     & ",cat.categoria,lin.linea,slin.sublinea ,p.codigo_barras   " _
                                     & ",temporada=TEMP.ITEM " _
                                     & ",subcategoria=SUBCATEGORIA.ITEM " _
                                     & ",material=MATERIAL.ITEM " _
                                     & ",coleccion=p.coleccion " _
                                     & ",descrip_padre=(select producto from productos with(nolock) where codigo_producto=p.codigo_padre) " _
                                     & ",estancia=ISNULL((ABS(DATEDIFF(DAY,@fecha,ISNULL(" _
                                     & "(" _
                                     & "SELECT TOP 1 ck.fecha " _
                                     & "FROM detalle_kardex dk  with (nolock) left join cabecera_kardex ck with (nolock)  on dk.idkardex = ck.idkardex " _
                                     & "WHERE  dk.codigo_producto=p.codigo_producto " _
                                     & IIf(verStockPorAlmacen, " AND CK.IDALMACEN = STK.IDALMACEN ", "AND ck.idalmacen in (" & listaAlmacen & ") ") _
                                     & "and ck.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " " _
                                     & "ORDER BY ck.fecha asc)" _
                                     & ",0)))),0) " _
                                     & ",tipo_producto=TIPO_PROD.ITEM " _
                                     & ",origen=ORIGEN.ITEM " _
                                     & ",disponible=STK.Stock " _
                                     & ",total_separado=0 " _
                                     & ""

        ' The unit cost is PRODUCTOS_COSTOS.costo_unitario_mn. It is zeroed when stock is 0 or
        ' when the product's characteristic-30 item is 1406; a missing item defaults to 1405, so
        ' the cost is kept. costo multiplies the unit cost by stock, or by 1 when the flag is "S".
        ' For example, unit cost 15 and stock 10 give 150, or 15 with "S". The _me columns divide
        ' by tc_venta for currency '02' on @fecha, and with no exchange-rate row for that date
        ' they come out NULL.
        If costo = True Then
            Sql = Sql & ",costo = ( case stock when 0 then 0 else ( case isnull(pcx1.iditem,1405 ) when 1406 then 0 else isnull(pc.costo_unitario_mn,0) end ) end ) * " & IIf(Flag_Stock_Cero_Consultas = "S", "1", "stock")
            Sql = Sql & ",costo_unitario = ( case stock when 0 then 0 else ( case isnull(pcx1.iditem,1405 ) when 1406 then 0 else isnull(pc.costo_unitario_mn,0) end ) end ) "
            Sql = Sql & ",costo_me = ( ( case stock when 0 then 0 else ( case isnull(pcx1.iditem,1405 ) when 1406 then 0 else isnull(pc.costo_unitario_mn,0) end ) end ) * " & IIf(Flag_Stock_Cero_Consultas = "S", "1", "stock") & ") / tcx1.tc_venta "
            Sql = Sql & ",costo_unitario_me = ( case stock when 0 then 0 else ( case isnull(pcx1.iditem,1405 ) when 1406 then 0 else isnull(pc.costo_unitario_mn,0) end ) end ) / tcx1.tc_venta "
            Sql = Sql & ",color= COLOR.ITEM "
            Sql = Sql & ",talla= TALLA.ITEM "
            Sql = Sql & ",vigente= CI.ITEM "
        End If

        ' This subquery must return at most one row per product; otherwise SQL Server raises an
        ' error when it runs.
        Sql = Sql & ",codigo_compra=(select codigo_compra=ISNULL(codigo_compra,'') from productos_compras with (nolock) where codigo_producto=STK.CODIGO_PRODUCTO) "

        ' idalmacen is selected and grouped on in both settings of verStockPorAlmacen. Rows are
        ' therefore always split per warehouse, and these places must change together.
        Sql = Sql & IIf(verStockPorAlmacen, ",STK.idalmacen", ",STK.idalmacen") & "  "

        ' Movements with no matching ALMACENES_MOVIMIENTOS row have a null ENTRADA_SALIDA and
        ' count as outputs (-1). Headers with estado '05' and detail movement 57 are left out. The
        ' year condition keeps earlier years out, because the opening balance carries them.
        Sql = Sql & " from (  " _
                                 & "    select codigo_producto,SUM(STOCK) as STOCK " _
                                 & "                 " & IIf(verStockPorAlmacen, ",idalmacen", ",idalmacen") & "  " _
                                 & "        from(    " _
                                 & "	        select CODIGO_PRODUCTO " _
                                 & "                  ,SUM(cantidad*case when m.ENTRADA_SALIDA ='E' then 1 else -1 end) as STOCK  " _
                                 & "                 " & IIf(verStockPorAlmacen, ",c.idalmacen", ",c.idalmacen") & "  " _
                                 & "	        from detalle_kardex d with(nolock)   " _
                                 & "	        inner join CABECERA_KARDEX c with(nolock)  on c.IDKARDEX=d.IDKARDEX  " _
                                 & "	        left join ALMACENES_MOVIMIENTOS m with(nolock)  on m.IDMOVIMIENTO =c.IDMOVIMIENTO   " _
                                 & "	        where c.CODIGO_ESTADO<>'05'  and c.IDEMPRESA =@idempresa  " _
                                 & "	        and  c.FECHA<=@fecha and year(c.FECHA)=year(@fecha) " _
                                 & "	        and  d.idmovimiento not in ( 57 ) "

        ' The kardex branch is limited to the warehouse placeholders built at the start.
        Sql = Sql & " and (c.idalmacen in (" & listaAlmacen & "))  "

        ' UNION ALL stacks the kardex sums on that year's opening balances, and the outer GROUP BY
        ' adds them. For example, opening 20 plus 5 in and 8 out gives 17.
        Sql = Sql & "  " _
                                 & "	        group by d.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", ",idalmacen") & "  " _
                                 & "                       " _
                                 & "           union all " _
                                 & "                                       " _
                                 & "	        select codigo_producto,SUM(stock_inicial) as STOCK " _
                                 & "           " & IIf(verStockPorAlmacen, ",idalmacen", ",idalmacen") & "  " _
                                 & "	        from ALMACENES_SALDO_INICIAL_ANIO  s  with(nolock)  " _
                                 & "	        where ANIO=YEAR(@fecha)  "

        ' Opening balances use the same warehouse placeholders, so both halves of the union cover
        ' the same warehouses.
        Sql = Sql & "	        and (idalmacen in (" & listaAlmacen & "))  "

        ' Each characteristic LEFT JOIN adds one row per matching item, so a product with two
        ' items under the same characteristic appears twice. TEMP also exposes IDITEM for the
        ' season filter. PCX1 and CI supply the characteristic-30 item used by the cost columns
        ' and vigente.
        Sql = Sql & "  " _
                                 & "	        and IDEMPRESA=@idempresa and CODIGO_ESTADO<>'05'  " _
                                 & "	          " _
                                 & "	        group by s.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", ",idalmacen") & "  " _
                                 & "                         " _
                                 & "       ) as STK1  " _
                                 & "                        " _
                                 & "    group by STK1.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", ",idalmacen") & "  " _
                                 & "                      " _
                                 & "    ) as STK  " _
                                 & "         " _
                                 & "    inner join PRODUCTOS P with(nolock) on p.CODIGO_PRODUCTO =stk.CODIGO_PRODUCTO  " _
                                 & "    left join M_UNIDADMEDIDA um with(nolock)  on um.CODIGO_UNIMED =p.CODIGO_UNIMED   " _
                                 & "    left join M_MARCAS mar with(nolock)  on p.CODIGO_MARCA =mar.CODIGO_MARCA   " _
                                 & "    left join FAMILIA_CATEGORIAS cat with(nolock)  on p.idCATEGORIA =cat.idcategoria  " _
                                 & "    left join FAMILIA_LINEAS lin with(nolock)  on p.idlinea=lin.idlinea  " _
                                 & "    left join FAMILIA_SUBLINEAS slin with(nolock)  on p.idsublinea=slin.idsublinea   " _
                                 & "   LEFT JOIN (select a.IDITEM, a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (1) ) TEMP ON P.CODIGO_PRODUCTO=TEMP.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (31) ) SUBCATEGORIA ON P.CODIGO_PRODUCTO=SUBCATEGORIA.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (32) ) MATERIAL ON P.CODIGO_PRODUCTO=MATERIAL.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (18) ) TALLA ON P.CODIGO_PRODUCTO=TALLA.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (17) ) COLOR ON P.CODIGO_PRODUCTO=COLOR.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (21) ) TIPO_PROD ON P.CODIGO_PRODUCTO=TIPO_PROD.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (20) ) ORIGEN ON P.CODIGO_PRODUCTO=ORIGEN.CODIGO_PRODUCTO " _
                                 & "   LEFT JOIN PRODUCTOS_COSTOS PC WITH (NOLOCK) ON P.CODIGO_PRODUCTO = PC.CODIGO_PRODUCTO AND PC.IDEMPRESA = @idempresa " _
                                 & "   LEFT JOIN PRODUCTOS_CARACTERISTICAS PCX1 WITH (NOLOCK) ON P.CODIGO_PRODUCTO = PCX1.CODIGO_PRODUCTO AND PCX1.IDITEM IN ( SELECT IDITEM FROM CARACTERISTICAS_ITEMS CIX1 WITH (NOLOCK) WHERE CIX1.IDCARACTERISTICA = 30 ) " _
                                 & "   LEFT JOIN TIPO_CAMBIO TCX1 WITH (NOLOCK) ON TCX1.FECHA = @fecha AND TCX1.CODIGO_MONEDA = '02'  " _
                                 & "   LEFT JOIN CARACTERISTICAS_ITEMS CI WITH (NOLOCK) ON PCX1.IDITEM = CI.IDITEM " _
                                 & " LEFT JOIN VTEX_ALMACENES_WHITELABELS VTX ON STK.idalmacen=VTX.IDALMACEN AND  mar.CODIGO_MARCA= VTX.CODIGO_MARCA "

        ' With 1=1 in place, every optional condition below can start with "and".
        Sql = Sql & "    where 1=1 "

        ' An empty flag keeps zero-stock rows, and so does "S". Any other value drops them.
        If Flag_Stock_Cero_Consultas = "" Then


        Else
            Sql = Sql & "  " & IIf(Flag_Stock_Cero_Consultas = "S", "", "  and stock<>0   ") & "   "
        End If

        If codigo_producto <> "" Then
            Sql = Sql & " and p.codigo_producto=@codigo_producto"
        End If

        ' Zero means no category filter.
        If idcategoria <> 0 Then
            Sql = Sql & " and cat.idcategoria='" & idcategoria & "' "
        End If

        ' Nothing or an empty array adds no condition. Otherwise Concatenar's text for TEMP.IDITEM
        ' is appended.
        If Not IsNothing(Codigo_Temporada) Then
            If Codigo_Temporada.Length > 0 Then
                Sql = Sql & Concatenar(Codigo_Temporada, "TEMP", "IDITEM", True, "S") & " "
            End If
        End If

        ' The brand condition is built on p.codigo_marca and is added only for a non-empty array.
        If Not IsNothing(Codigo_Marca) Then
            If Codigo_Marca.Length > 0 Then
                Sql = Sql & Concatenar(Codigo_Marca, "p", "codigo_marca", True, "S") & " "
            End If
        End If

        ' The line condition is built on lin.idlinea and is added only for a non-empty array.
        If Not IsNothing(Codigo_Linea) Then
            If Codigo_Linea.Length > 0 Then
                Sql = Sql & Concatenar(Codigo_Linea, "lin", "idlinea", True, "S") & " "
            End If
        End If

        If Not Filtro = "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo Then
                Sql = Sql & "AND (p.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Descripcion Then
                Sql = Sql & "AND (p.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.CodigoBarra Then
                Sql = Sql & "AND (p.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Ambos Then
                Sql = Sql & "AND (p.codigo_producto LIKE '%' + @filtro + '%' OR p.producto LIKE '%' + @filtro + '%' OR p.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If


        ' OPTION must close the statement, so any new condition has to be appended before this
        ' line. FORCE ORDER makes SQL Server join the tables in the order they are written.
        Sql = Sql & " option (force order) "

        Try
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
            ' The idempresa setting must be numeric, since the parameter is typed Int.
            dbCommand.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.Int))
            dbCommand.Parameters("@idempresa").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            dbCommand.Parameters.Add(New SqlParameter("@fecha", SqlDbType.VarChar))
            ' @fecha is sent as text and converted by SQL Server where it is compared with
            ' c.FECHA, passed to YEAR and matched against TCX1.FECHA.
            dbCommand.Parameters("@fecha").Value = Left(MiFecha(Fecha), 8)


            dbCommand.Parameters.Add(New SqlParameter("@moneda", SqlDbType.VarChar))
            dbCommand.Parameters("@moneda").Value = "01"

            For i As Integer = 0 To valoresAlmacen.Length - 1
                dbCommand.Parameters.Add(New SqlParameter(parametrosAlmacen(i), SqlDbType.VarChar))
                ' Trim("'"c) strips every leading and trailing single quote, so quoted and
                ' unquoted ids give the same value.
                dbCommand.Parameters(parametrosAlmacen(i)).Value = valoresAlmacen(i).Trim().Trim("'"c)
            Next

            If codigo_producto <> "" Then
                dbCommand.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                dbCommand.Parameters("@codigo_producto").Value = codigo_producto
            End If

            If Not Filtro = "" Then
                dbCommand.Parameters.Add(New SqlParameter("@filtro", SqlDbType.VarChar))
                dbCommand.Parameters("@filtro").Value = Filtro
            End If

            dbCommand.CommandTimeout = 100000000

            ' Only the first table of the result set is returned.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers get only the message, in a plain Exception, without the original type or
            ' stack trace.
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
