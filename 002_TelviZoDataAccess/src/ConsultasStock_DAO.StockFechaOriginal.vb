' Builds and runs one SQL Server query that reports product stock as of a given date for one or
' more warehouses. Each row carries catalog descriptions, reserved and available quantities and,
' optionally, costs. SepararLista splits the comma-separated warehouse text into separate values.
' StockFechaOriginal turns those values into numbered @idalmacen placeholders, appends SQL
' fragments according to its flags and filters, binds the matching parameters and runs the text
' through the Enterprise Library SqlDatabase. Each optional fragment that uses a parameter is
' paired with a binding step under the same test, so both sides must change together.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities.Command
Imports System.Data.SqlClient.SqlParameter
Imports System.Data.SqlClient.SqlException
Imports SPM.Command
Imports TelviZo.BusinessEntities

Partial Public Class ConsultasStock_DAO

#Region "ConsultasStock (Guiones)"

    ''' <summary>
    ''' Splits a comma-separated list, trims each part and removes one pair of surrounding single
    ''' quotes, so the text "'01', '02',03" yields 01, 02 and 03. A null list yields an empty array.
    ''' The length check keeps a lone quote from reaching Substring with a negative length.
    ''' </summary>
    Private Shared Function SepararLista(ByVal lista As String) As String()
        Dim valores As New List(Of String)
        If lista IsNot Nothing Then
            For Each parte As String In lista.Split(","c)
                Dim valor As String = parte.Trim()
                If valor.Length >= 2 AndAlso valor.StartsWith("'") AndAlso valor.EndsWith("'") Then
                    valor = valor.Substring(1, valor.Length - 2)
                End If
                valores.Add(valor)
            Next
        End If
        Return valores.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first table of the query result. It has one row per product, or one row per
    ''' product and warehouse when verStockPorAlmacen is True.
    ''' </summary>
    Public Shared Function StockFechaOriginal(ByVal idalmacen As String, ByVal idcategoria As Integer, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Fecha As DateTime, ByVal Flag_Stock_Cero_Consultas As String, ByVal codigo_producto As String, ByVal costo As Boolean, ByVal verStockPorAlmacen As Boolean) As DataTable
        ' The warehouse values are parsed once, so the SQL placeholders and the bound parameters
        ' both come from the same array.
        Dim valoresAlmacen() As String = SepararLista(idalmacen)
        Dim listaAlmacen As String = ""
        ' For three warehouse values this produces "@idalmacen0,@idalmacen1,@idalmacen2". The
        ' binding loop further down walks the same array in the same order, so each name lines up
        ' with its value.
        For i As Integer = 0 To valoresAlmacen.Length - 1
            If i > 0 Then listaAlmacen &= ","
            listaAlmacen &= "@idalmacen" & i
        Next
        ' In the column list built next, estancia is the absolute number of days between today and
        ' the earliest kardex date for the product in the selected warehouses. When there is no
        ' kardex date it falls back to fecha_inicial from the product's earliest-year opening
        ' balance. The idempresa application setting is inlined directly into these subqueries.
        Dim Sql As String
        ' This is the outer column list over the STK aggregate, joined to PRODUCTOS as p. The
        ' almacen name is looked up only when rows are kept per warehouse; otherwise an
        ' empty-string column keeps the column set the same.
        Sql = "select " & vbNewLine & _
            "almacen=" & IIf(verStockPorAlmacen, "(select top 1 almacen from almacenes  with(nolock) where idalmacen=STK.idalmacen)", "''") & " " & vbCrLf & _
            ",STK.codigo_producto, stock, um.unidad_medida, p.producto, mar.marca,p.codigo_padre,p.codigo_unimed,p.idcategoria " + vbNewLine & _
            ",cat.categoria,lin.linea,slin.sublinea ,p.codigo_barras   " + vbNewLine & _
            ",temporada=(select top 1 item from productos_caracteristicas a with(nolock)  left join caracteristicas_items b with(nolock)  on a.iditem=b.iditem where a.codigo_producto=p.codigo_producto and b.idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TEMPORADAS'))" + vbNewLine & _
            ",coleccion=p.coleccion " + vbNewLine & _
            ",subcategoria=SUBCATEGORIA.ITEM " + vbNewLine & _
            ",material=MATERIAL.ITEM " + vbNewLine & _
            ",descrip_padre=(select producto from productos with(nolock) where codigo_producto=p.codigo_padre) " + vbNewLine & _
            ",estancia=ABS(DATEDIFF(DAY,GETDATE(),ISNULL((" + vbNewLine & _
             "SELECT TOP 1 ck.fecha " + vbNewLine & _
             "FROM detalle_kardex dk  with (nolock) left join cabecera_kardex ck with (nolock)  on dk.idkardex = ck.idkardex " + vbNewLine & _
             "WHERE  dk.codigo_producto=p.codigo_producto AND " + vbNewLine & _
             "ck.idalmacen in (" + listaAlmacen + ") " + vbNewLine & _
             "and ck.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " " + vbNewLine & _
             "ORDER BY ck.fecha asc)" + vbNewLine & _
             ",(SELECT TOP 1 fecha_inicial " + vbNewLine & _
             "FROM almacenes_saldo_inicial_anio asx with (nolock)  " + vbNewLine & _
             "WHERE asx.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " AND codigo_producto=p.codigo_producto AND " + vbNewLine & _
             "asx.idalmacen in (" + listaAlmacen + ") " + vbNewLine & _
             "ORDER BY anio asc)))) " + vbNewLine & _
            ",tipo_producto=(select top 1 bx.item " + vbNewLine & _
           "from productos_caracteristicas ax " & _
           " WITH (nolock) " + vbNewLine & _
           "left join caracteristicas_items bx " & _
           " WITH (nolock) on ax.iditem=bx.iditem " + vbNewLine & _
           "where ax.codigo_producto = p.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) " + vbNewLine & _
          ",vigente=(SELECT ITEM FROM CARACTERISTICAS_ITEMS WITH (NOLOCK) WHERE IDCARACTERISTICA = 30 AND IDITEM IN (  SELECT IDITEM FROM PRODUCTOS_CARACTERISTICAS WITH (NOLOCK) WHERE CODIGO_PRODUCTO = p.codigo_producto ) ) " + vbNewLine & _
            ",origen=(select top 1 bx.item " + vbNewLine & _
           "from productos_caracteristicas ax " & _
           " WITH (nolock) " + vbNewLine & _
           "left join caracteristicas_items bx " & _
           " WITH (nolock) on ax.iditem=bx.iditem " + vbNewLine & _
           "where ax.codigo_producto = p.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) " + vbNewLine & _
            ",disponible=isnull(stock,0)-(isnull(( select sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0)  " + vbNewLine & _
               "from separaciones_cabecera ax  with(nolock) left join separaciones_Detalle bx with(nolock)  on ax.idseparacion=bx.idseparacion " + vbNewLine & _
               "left join SEPARACIONES_DEVOLUCION dx  with(nolock) on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO  " + vbNewLine & _
               "where ax.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' The reservation subqueries reuse the same @idalmacen list, so reservations are counted
        ' only for the warehouses whose stock is summed.
        Sql = Sql & vbNewLine & " and ax.idalmacen in (" + listaAlmacen + ") "
        ' disponible is stock minus the outstanding reservation, which is the separated quantity
        ' less the returned quantity, minus the dispatched quantity. Headers with codigo_estado
        ' '05' are excluded. For stock 12, separated 4, returned 1 and dispatched 2, the result is
        ' 12 - ((4 - 1) - 2) = 11. Each part is wrapped in isnull, so a product with no
        ' reservations keeps its full stock.
        Sql = Sql & vbNewLine & " and ax.codigo_estado<>'05'  and bx.codigo_producto=p.codigo_producto),0) " + vbNewLine + _
            "- isnull((select sum(cantidad_despacho) " + vbNewLine + _
            " from SEPARACIONES_DESPACHO x1  with(nolock) left join cabecera_kardex x2  with(nolock) on x1.idkardex=x2.idkardex " + vbNewLine + _
            " left join separaciones_cabecera x3 with(nolock)  on x1.idseparacion=x3.idseparacion " + vbNewLine + _
            " where x2.codigo_estado<>'05' and x1.codigo_producto = p.codigo_producto "
        ' In disponible, dispatches are limited by the warehouse of the separation header (x3).
        Sql = Sql & vbNewLine & " and x3.idalmacen in (" + listaAlmacen + ") "
        ' total_separado computes the outstanding reservation on its own, which gives (4 - 1) - 2
        ' = 1 in the example above.
        Sql = Sql & vbNewLine & "),0)) " + vbNewLine + _
            ",total_separado=isnull(( select sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0)  " + vbNewLine + _
                "from separaciones_cabecera ax with(nolock)  left join separaciones_Detalle bx with(nolock)  on ax.idseparacion=bx.idseparacion " + vbNewLine + _
                "left join SEPARACIONES_DEVOLUCION dx with(nolock)  on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO  " + vbNewLine + _
                "where ax.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        Sql = Sql & vbNewLine & " and ax.idalmacen in (" + listaAlmacen + ") "
        Sql = Sql & vbNewLine & " and ax.codigo_estado<>'05'   and bx.codigo_producto=p.codigo_producto),0) " + vbNewLine + _
            "- isnull((select sum(cantidad_despacho) " + vbNewLine + _
           "from SEPARACIONES_DESPACHO x1 with(nolock)  left join cabecera_kardex x2 with(nolock)  on x1.idkardex=x2.idkardex " + vbNewLine + _
           "where x2.codigo_estado<>'05' and x1.codigo_producto = p.codigo_producto "
        ' Here dispatches are limited by the warehouse of the kardex header (x2) instead of the
        ' separation header. The two figures can therefore differ when a separation is dispatched
        ' from another warehouse.
        Sql = Sql & vbNewLine & " and x2.idalmacen in (" + listaAlmacen + ") "
        Sql = Sql & vbNewLine & "),0) "

        ' Unit costs divide the total cost by stock, except when Flag_Stock_Cero_Consultas is "S":
        ' then the divisor is 1 and the unit cost equals the total. With costo 120 and stock 12
        ' the unit cost is 10, or 120 under "S". A stock of 0 always gives 0, so there is no
        ' division by zero. The color and talla columns appear only in this mode.
        If costo = True Then
            Sql = Sql & vbNewLine & _
            ",costo=isnull(costo_movimiento,0) " + vbNewLine + _
           ",costo_unitario=case when stock=0 then 0 else isnull(costo_movimiento,0)/" & IIf(Flag_Stock_Cero_Consultas = "S", "1", "stock") & " end " + vbNewLine + _
           ",costo_me= isnull(costo_movimientod,0) " + vbNewLine + _
           ",costo_unitario_me=case when stock=0 then 0 else isnull(costo_movimientod,0)/" & IIf(Flag_Stock_Cero_Consultas = "S", "1", "stock") & " end " + vbNewLine & _
           ",color= COLOR.ITEM " + vbNewLine & _
           ",talla= TALLA.ITEM "
        End If
        ' codigo_compra is a correlated scalar subquery, and a null code comes back as an empty
        ' string.
        Sql = Sql & vbNewLine & ",codigo_compra=(select codigo_compra=ISNULL(codigo_compra,'') from productos_compras with (nolock) where codigo_producto=STK.CODIGO_PRODUCTO) "

        ' The per-warehouse flag must be applied the same way here, in every inner select list and
        ' in every GROUP BY below. Otherwise SQL Server rejects idalmacen as neither grouped nor
        ' aggregated.
        Sql = Sql & vbNewLine & IIf(verStockPorAlmacen, ",STK.idalmacen", "") & "  "


        ' STK sums signed kardex movements: entries (entrada_salida 'E') add quantity and cost,
        ' and all other movements subtract them. The cost is the absolute movement cost less the
        ' absolute adjustment cost. Only movements on or before @fecha in the same calendar year
        ' count, and headers with codigo_estado '05' are skipped.
        Sql = Sql & vbNewLine & _
            " from (  " + vbNewLine & _
            "    select codigo_producto,costo_movimiento=sum(costo_movimiento),costo_movimientod=sum(costo_movimientod),SUM(STOCK) as STOCK " + vbNewLine & _
            "                 " & IIf(verStockPorAlmacen, ",idalmacen", "") & "  " + vbNewLine & _
            "        from(    " + vbNewLine & _
            "	        select CODIGO_PRODUCTO " + vbNewLine & _
            "                  ,costo_movimiento=sum((case when m.entrada_salida='E' then ABS(isnull(costo_movimiento,0))-ABS(isnull(costo_ajuste,0)) else (ABS(isnull(costo_movimiento,0))-ABS(isnull(costo_ajuste,0)))*-1 end)) " + vbNewLine + _
            "                  ,costo_movimientod=sum((case when m.entrada_salida='E' then isnull(costo_movimientod,0) else isnull(costo_movimientod,0)*-1 end))" + vbNewLine + _
            "                  ,SUM(cantidad*case when m.ENTRADA_SALIDA ='E' then 1 else -1 end) as STOCK  " + vbNewLine + _
            "                 " & IIf(verStockPorAlmacen, ",c.idalmacen", "") & "  " + vbNewLine + _
            "	        from detalle_kardex d with(nolock)   " + vbNewLine + _
            "	        inner join CABECERA_KARDEX c with(nolock)  on c.IDKARDEX=d.IDKARDEX  " + vbNewLine + _
            "	        left join ALMACENES_MOVIMIENTOS m with(nolock)  on m.IDMOVIMIENTO =c.IDMOVIMIENTO   " + vbNewLine + _
            "	        where c.CODIGO_ESTADO<>'05'  and c.IDEMPRESA =@idempresa  " + vbNewLine + _
            "	        and  c.FECHA<=@fecha and year(c.FECHA)=year(@fecha) "

        ' Kardex movements are restricted to the selected warehouses through the same placeholder
        ' list.
        Sql = Sql & vbNewLine & " and (c.idalmacen in (" + listaAlmacen + "))  "
        Sql = Sql & "  "

        ' UNION ALL adds the year's opening balance as an extra row per product, and the outer
        ' GROUP BY folds it into the movements. An opening balance of 10, entries of 5 and exits
        ' of 3 give a stock of 12.
        Sql = Sql & vbNewLine & "	        group by d.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", "") & "  " & _
                  "                       " + vbNewLine & _
                  "           union all " + _
                  "                                       " + vbNewLine & _
                  "	        select codigo_producto,costo_movimiento=isnull(sum(costo_mn),0),costo_movimientod=isnull(sum(costo_me),0),SUM(stock_inicial) as STOCK " + vbNewLine & _
                  "           " & IIf(verStockPorAlmacen, ",idalmacen", "") & "  " + vbNewLine & _
                  "	        from ALMACENES_SALDO_INICIAL_ANIO  s  with(nolock)  " + vbNewLine & _
                  "	        where ANIO=YEAR(@fecha)  "
        ' Opening balances are read for the same warehouse list and the same year as @fecha.
        Sql = Sql & vbNewLine & "	        and (idalmacen in (" + listaAlmacen + "))  "
        Sql = Sql & "  "
        ' The LEFT JOINs keep products that lack a unit, brand, family or characteristic. The
        ' INNER JOIN to PRODUCTOS drops stock rows that have no product record. The clause where
        ' 1=1 lets every later filter start with "and".
        Sql = Sql & vbNewLine & "	        and IDEMPRESA=@idempresa and CODIGO_ESTADO<>'05'  " & _
                  "	          " + vbNewLine & _
                  "	        group by s.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", "") & "  " + vbNewLine & _
                  "                         " + vbNewLine & _
                  "       ) as STK1  " + vbNewLine & _
                  "                        " + vbNewLine & _
                  "    group by STK1.CODIGO_PRODUCTO  " & IIf(verStockPorAlmacen, ",idalmacen", "") & "  " + vbNewLine & _
                  "                      " + vbNewLine & _
                  "    ) as STK  " + vbNewLine & _
                  "         " + vbNewLine & _
                  "    inner join PRODUCTOS P with(nolock) on p.CODIGO_PRODUCTO =stk.CODIGO_PRODUCTO  " + vbNewLine & _
                  "    left join M_UNIDADMEDIDA um with(nolock)  on um.CODIGO_UNIMED =p.CODIGO_UNIMED   " + vbNewLine & _
                  "    left join M_MARCAS mar with(nolock)  on p.CODIGO_MARCA =mar.CODIGO_MARCA   " + vbNewLine & _
                  "    left join FAMILIA_CATEGORIAS cat with(nolock)  on p.idCATEGORIA =cat.idcategoria  " + vbNewLine & _
                  "    left join FAMILIA_LINEAS lin with(nolock)  on p.idlinea=lin.idlinea  " + vbNewLine & _
                  "    left join FAMILIA_SUBLINEAS slin with(nolock)  on p.idsublinea=slin.idsublinea   " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (1) ) TEMP ON P.CODIGO_PRODUCTO=TEMP.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (31) ) SUBCATEGORIA ON P.CODIGO_PRODUCTO=SUBCATEGORIA.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (32) ) MATERIAL ON P.CODIGO_PRODUCTO=MATERIAL.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (18) ) TALLA ON P.CODIGO_PRODUCTO=TALLA.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (17) ) COLOR ON P.CODIGO_PRODUCTO=COLOR.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (21) ) TIPO_PROD ON P.CODIGO_PRODUCTO=TIPO_PROD.CODIGO_PRODUCTO " + vbNewLine & _
                  "   LEFT JOIN (select a.CODIGO_PRODUCTO,b.ITEM from PRODUCTOS_CARACTERISTICAS a with(nolock) inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (20) ) ORIGEN ON P.CODIGO_PRODUCTO=ORIGEN.CODIGO_PRODUCTO " + vbNewLine & _
                  "    where 1=1 "


        ' Zero-stock filtering works as follows: an empty flag adds no filter. With costo, "S"
        ' keeps zero-stock rows and any other value adds stock<>0. Without costo, any non-empty
        ' flag adds stock<>0.
        If Flag_Stock_Cero_Consultas = "" Then
            Sql = Sql & "  "
        Else
            If costo = True Then
                Sql = Sql & vbNewLine & "  " + IIf(Flag_Stock_Cero_Consultas = "S", "", "  and stock<>0   ") + "   "
            Else
                Sql = Sql & vbNewLine & " and stock<>0 "
            End If
        End If
        ' The same non-empty test guards the @codigo_producto binding below, so the placeholder
        ' and its parameter always appear together.
        If codigo_producto <> "" Then
            Sql = Sql & vbNewLine & " and p.codigo_producto=@codigo_producto"
        End If
        ' A category of 0 means no category filter is applied.
        If idcategoria <> 0 Then
            Sql = Sql & vbNewLine & " and cat.idcategoria='" & idcategoria & "' "
        End If
        If Not IsNothing(Codigo_Temporada) Then
            If Codigo_Temporada.Length > 0 Then

            End If
        End If
        ' The text that Concatenar returns for the line codes is appended to the WHERE clause.
        If Not IsNothing(Codigo_Linea) Then
            If Codigo_Linea.Length > 0 Then
                Sql = Sql & vbNewLine + Concatenar(Codigo_Linea, "lin", "idlinea", True, "S") + " "
            End If
        End If
        ' Filtro is matched as a substring of the product code, the name, the barcode or any of
        ' the three, depending on Tipo_Busqueda. Other search types add no condition. The @filtro
        ' binding further down uses the same non-empty test.
        If Filtro <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo Then
                Sql = Sql + vbNewLine & "AND (p.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Cadena Then
                Sql = Sql + vbNewLine & "AND (p.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.CodigoBarra Then
                Sql = Sql + vbNewLine & "AND (p.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Mixta Then
                Sql = Sql & vbNewLine & "AND (p.codigo_producto LIKE '%' + @filtro + '%' OR " & _
                    vbNewLine & "p.producto LIKE '%' + @filtro + '%' OR p.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        Try
            ' A new SqlDatabase is created on each call from the connection string in
            ' General.Conexion.
            Dim db As New SqlDatabase(General.Conexion)
            Dim com As DbCommand

            com = db.GetSqlStringCommand(Sql)
            com.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.Int))
            com.Parameters("@idempresa").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            com.Parameters.Add(New SqlParameter("@fecha", SqlDbType.VarChar))
            ' @fecha is sent as the first eight characters of the MiFecha result, typed as
            ' varchar. SQL Server converts it implicitly when comparing it with c.FECHA and when
            ' evaluating YEAR(@fecha).
            com.Parameters("@fecha").Value = Left(MiFecha(Fecha), 8)
            com.Parameters.Add(New SqlParameter("@moneda", SqlDbType.VarChar))
            com.Parameters("@moneda").Value = "01"
            ' Binds each warehouse value to the placeholder with the same index that was built
            ' into the SQL text.
            For i As Integer = 0 To valoresAlmacen.Length - 1
                com.Parameters.Add(New SqlParameter("@idalmacen" & i, SqlDbType.VarChar))
                com.Parameters("@idalmacen" & i).Value = valoresAlmacen(i)
            Next
            If codigo_producto <> "" Then
                com.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                com.Parameters("@codigo_producto").Value = codigo_producto
            End If
            If Filtro <> "" Then
                com.Parameters.Add(New SqlParameter("@filtro", SqlDbType.VarChar))
                com.Parameters("@filtro").Value = Filtro
            End If
            ' CommandTimeout is measured in seconds, so this value leaves the query with no
            ' practical time limit.
            com.CommandTimeout = 100000000
            ' ExecuteDataSet runs the single query, and only its first result table is returned.
            Return db.ExecuteDataSet(com).Tables(0)

        Catch ex As Exception
            ' The new exception carries only the message, so callers receive a plain Exception
            ' without the original exception type or stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
