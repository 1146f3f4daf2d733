Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data

Imports TelviZo.BusinessEntities


''' <summary>
''' Runs inventory audit queries against SQL Server through Enterprise Library's SqlDatabase and
''' returns each result as a DataTable for display. Most methods follow the same steps. They build a
''' T-SQL string, open a SqlDatabase on General.Conexion and attach parameters, with the company id
''' read from the idempresa app setting. They then set a very large timeout and take the first table
''' of ExecuteDataSet. Kardex quantities and costs are signed by entrada_salida: 'S' rows count as
''' negative and all other rows as positive, and most queries leave out rows whose codigo_estado is
''' '05'. Warehouse lists that arrive as comma-separated text go through ListaParametros, which
''' turns them into integer parameters before the command is built. Errors reach callers as a new
''' Exception that holds only the original message.
''' </summary>
Public Class AuditoriaInventarios_DAO

    ''' <summary>
    ''' The query methods from SaldoFinalVsSaldoInicial through codigosCostoAjuste keep their
    ''' database, command, SQL text and result in these instance fields and overwrite them on each
    ''' call, so an instance holds the state of its latest query. transferenciasInconsistentes and
    ''' auditoriaKardexVsAsiento use local variables instead.
    ''' </summary>
    Dim db As Sql.SqlDatabase
    Dim cmd As Common.DbCommand
    Dim str As String
    ''' <summary>
    ''' Starts as an empty table and is replaced by the first table of each successful query. If a
    ''' query throws, the method exits before replacing it, so the previous result stays here.
    ''' </summary>
    Dim TB As New DataTable

    ''' <summary>
    ''' Compares, per company, product and warehouse, the closing balance rebuilt for the year
    ''' before periodo with the opening balance stored for periodo. The computed side (Stock_fecha,
    ''' CostoMN, CostoME) adds the prior year's stored opening, its signed kardex movements and its
    ''' signed cost adjustments. The stored side (stock_inicial, costo_inicial_mn, costo_inicial_me)
    ''' comes from ALMACENES_SALDO_INICIAL_ANIO for periodo. Dif_cantidad, Dif_CostoMN and
    ''' Dif_CostoME are the computed value minus the stored one.
    ''' </summary>
    Public Function SaldoFinalVsSaldoInicial(ByVal periodo As Integer, ByVal diferencias As Boolean) As DataTable
        ' Example: periodo 2024 gives anio_anterior 2023, so the 2023 opening and 2023 movements
        ' are rolled forward and compared with the opening saved for 2024.
        Dim anio_anterior As Integer = periodo - 1
        ' Four UNION ALL branches each fill one side and put zeros on the other, so the outer SUM
        ' per product and warehouse merges them. The branches are movements (quantity and cost),
        ' adjustments (cost only, quantity 0, lines with a nonzero costo_ajuste), the @2 opening
        ' as computed stock and the @1 opening as stored stock. Only warehouses present in
        ' ALMACENES survive. A row is kept only when both Stock_fecha and stock_inicial are
        ' nonzero, so a product found on just one side is not listed. Stored costs are rounded to
        ' four decimals.
        str = "select * ,Dif_cantidad = Stock_fecha-stock_inicial  ,idalmacen ,Dif_CostoMN=CostoMN-costo_inicial_mn  " &
              ",Dif_CostoME=CostoMe-costo_inicial_me from ( " &
              "select * from (  " &
              "select idempresa,codigo_producto,idalmacen,sum(stock_fecha) as Stock_fecha " &
              " ,sum(costo_mn) as CostoMN  ,sum(costo_me) as CostoME " &
              " ,sum(stock_inicial) as stock_inicial   ,round(sum(costo_inicial_mn),4) costo_inicial_mn " &
              " ,round(sum(costo_inicial_me),4) costo_inicial_me " &
              " ,almacen=(select dbo.formatnum(idalmacen,'000') + ' - ' + almacen from ALMACENES where IDALMACEN =sf.IDALMACEN )" &
              " from (  " &
              " select idempresa,codigo_producto ,c.idalmacen  , sum(cantidad*case when entrada_salida ='S' then -1 else 1 end) as stock_fecha " &
              " ,sum(costo_movimiento*case when entrada_salida ='S' then -1 else 1 end) as Costo_mn " &
              " ,sum(costo_movimientod*case when entrada_salida ='S' then -1 else 1 end) as Costo_me " &
              " ,0 stock_inicial   ,0 costo_inicial_mn " &
              " ,0 costo_inicial_me " &
              " from detalle_kardex d with (nolock) " &
              " inner join cabecera_kardex c   with (nolock) on c.idkardex=d.idkardex " &
              " inner join almacenes_movimientos m  with (nolock) on c.idmovimiento=m.idmovimiento " &
              " where c.codigo_estado<>'05' and c.idempresa=@3  and year(c.fecha)=@2 " &
              " group by idempresa,codigo_producto,idalmacen " &
              " union all" &
              " select idempresa,codigo_producto ,(c.idalmacen) , 0 as stock_fecha" &
              ",sum(costo_ajuste*case when entrada_salida ='S' then -1 else 1 end) as Costo_mn" &
              ",sum(costo_ajusted*case when entrada_salida ='S' then -1 else 1 end) as Costo_me" &
              ",0 as stock_inicial" &
              ",0 as costo_inicial_mn" &
              ",0 as costo_inicial_me " &
              "  from detalle_kardex d with (nolock) " &
              " inner join cabecera_kardex c   with (nolock) on c.idkardex=d.idkardex" &
              " inner join almacenes_movimientos m  with (nolock) on c.idmovimiento=m.idmovimiento" &
              " where c.codigo_estado<>'05'" &
              " and c.idempresa=@3" &
              " and year(c.fecha)=@2 and isnull(costo_ajuste,0)<>0" &
              " group by idempresa,codigo_producto,c.idalmacen " &
              " union all  " &
              "select idempresa,codigo_producto ,s.idalmacen, (stock_inicial),(costo_mn),(costo_me)  " &
              ",0 stock_inicial   ,0 costo_inicial_mn " &
              " ,0 costo_inicial_me " &
              " from ALMACENES_SALDO_INICIAL_ANIO s with (nolock) " &
              " where codigo_estado<>'05' and idempresa=@3  " &
              " and s.anio=@2 " &
              "        union all " &
              " select idempresa,codigo_producto,idalmacen,0 as Stock_fecha  " &
              " ,0 as Costo_mn" &
              " ,0 as Costo_me    " &
              "   , (stock_inicial) as  stock_inicial    " &
              ",(costo_mn) as costo_inicial_mn " &
              ",(costo_me)  as costo_inicial_me  " &
              " from ALMACENES_SALDO_INICIAL_ANIO s with (nolock)   " &
              " where codigo_estado<>'05' " &
              " and s.anio=@1 " &
              " and idempresa=@3   " &
              " ) as SF   " &
              " where idalmacen in (select idalmacen from almacenes)   " &
              " group by idempresa,codigo_producto,idalmacen " &
              " ) as Dif where  (stock_fecha<>0 and stock_inicial<>0) " &
              ") as Dif2"

        ' With diferencias set, only rows whose quantity or CostoMn differ are kept; a CostoME
        ' difference alone does not qualify. Example: a 2023 opening of 10, entries of 5 and exits
        ' of 3 give Stock_fecha 12, and a stored 2024 opening of 11 yields Dif_cantidad 1, so the
        ' row is kept.
        If diferencias Then
            ' The condition is appended after the closing alias Dif2, so it applies to the
            ' outermost select's columns.
            str += " where (Stock_fecha-stock_inicial)<>0  or (CostoMn-costo_inicial_mn)<>0"
        End If

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            ' @1 carries periodo and @2 the previous year; swapping them would compare the wrong
            ' pair of years.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = periodo
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = anio_anterior
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            ' CommandTimeout is in seconds; the large value keeps long audit scans from hitting
            ' the default limit.
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB

    End Function

    ''' <summary>
    ''' Lists kardex detail lines of the configured company between desde and hasta whose movement
    ''' cost is zero, negative or null (null counts as 0). The range limits are the first eight
    ''' characters of MiFecha's text, embedded as quoted literals, and BETWEEN includes both ends.
    ''' </summary>
    Public Function movimientosNoValidos(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable
        ' Entradas and CostoEntradas take cantidad and cost only when ENTRADA_SALIDA is 'E', and
        ' Salidas and CostoSalidas only when it is 'S'; otherwise they are 0. Because
        ' almacenes_movimientos is left-joined, a header with no movement type gets 0 in all four.
        ' Documento is the abbreviation, then a three-digit zero-padded series with '-' when
        ' numero_serie is present, then a seven-digit padded number. For example, 'FAC', series 5
        ' and number 123 give 'FAC - 005-0000123'. Characteristic ids 30, 21 and 26 supply
        ' vigencia, tipo_producto and tipo_compra.
        str = "select idempresa,idalmacen, codigo_producto,c.fecha,Entradas=isnull(case when mov.ENTRADA_SALIDA ='E' then cantidad else null end,0),Salidas=isnull(case when mov.ENTRADA_SALIDA ='S' then cantidad else null end,0),CostoEntradas=isnull(case when mov.ENTRADA_SALIDA ='E' then costo_movimiento  else null end,0),CostoSalidas=isnull(case when mov.ENTRADA_SALIDA ='S' then costo_movimiento  else null end,0),mov.movimiento_almacen,Documento=doc.abreviado+' - '+case when c.numero_serie is not null then  REPLICATE('0', 3 - DATALENGTH(cast(c.numero_serie as varchar(3)))) + cast(c.numero_serie as varchar(3))+'-' else '' end+ REPLICATE('0', 7 - DATALENGTH(cast(c.numero_documento  as varchar(7)))) + cast(c.numero_documento  as varchar(7)),Almacen=(select almacen from almacenes  with (nolock) where idalmacen=c.idalmacen),Producto=(select producto from productos  with (nolock) where codigo_producto=d.codigo_producto) ," &
            "vigencia = (" &
            "   select item" &
            "   from caracteristicas_items with (nolock)" &
            "   where idcaracteristica = 30" &
            "   and iditem in" &
            "   ( select isnull(iditem,0) from productos_caracteristicas with (nolock) where codigo_producto = d.codigo_producto )" &
            ")," &
            "tipo_producto = (" &
            "   select item" &
            "   from caracteristicas_items with (nolock)" &
            "   where idcaracteristica = 21" &
            "   and iditem in" &
            "   ( select isnull(iditem,0) from productos_caracteristicas with (nolock) where codigo_producto = d.codigo_producto )" &
            ")," &
            "tipo_compra = (" &
            "   select item" &
            "   from caracteristicas_items with (nolock)" &
            "   where idcaracteristica = 26" &
            "   and iditem in" &
            "   ( select isnull(iditem,0) from productos_caracteristicas with (nolock) where codigo_producto = d.codigo_producto )" &
            ")" &
        " from detalle_kardex d with (nolock)" &
        " inner join cabecera_kardex c with (nolock) on c.idkardex=d.idkardex" &
        " left join almacenes_movimientos mov  with (nolock) on mov.idmovimiento=c.idmovimiento" &
        " left join documentos doc  with (nolock) on doc.codigo_documento=c.codigo_documento" &
        " where c.idempresa=@1" &
        " and c.codigo_estado<>'05'" &
        " and isnull(costo_movimiento,0)<=0" &
        " and c.fecha between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "'"

        ' filtro is appended verbatim after " and ", so it must be a complete SQL condition over
        ' the aliases d, c, mov and doc. An empty string adds nothing.
        If filtro <> "" Then str += " and " & filtro

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' This is the only bound parameter; the dates are already written into the text.
            cmd.Parameters("@1").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB

    End Function

    ''' <summary>
    ''' Returns each distinct company, product and warehouse combination with at least one kardex
    ''' line in year anio whose costo_movimiento is zero or negative. Unlike movimientosNoValidos,
    ''' the cost is not wrapped in isnull, so lines with a null cost fail the comparison and are
    ''' left out.
    ''' </summary>
    Public Function agrupoCodigos(ByVal anio As Integer) As DataTable

        str = "select  idempresa,codigo_producto,idalmacen  " &
              " from detalle_kardex d with (nolock)" &
              " inner join cabecera_kardex c with (nolock) on c.idkardex=d.idkardex" &
              " where c.idempresa=@1 and c.codigo_estado<>'05' and costo_movimiento<=0 and year(c.fecha)=@2" &
              " group by idempresa,codigo_producto,idalmacen"

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = anio
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB

    End Function


    ''' <summary>
    ''' Warehouse-level summary of the roll-forward comparison in SaldoFinalVsSaldoInicial. The
    ''' per-product rows are built the same way, then summed and ordered by the formatted almacen
    ''' label. Here there is no cost-adjustment branch, and detail lines whose codigo_estado is '05'
    ''' are excluded too. The years and, in the last branch, the company id are written into the
    ''' text.
    ''' </summary>
    Public Function SaldoFinalVsSaldoInicialPorAlmacen(ByVal periodo As Integer) As DataTable
        Dim anio_anterior As Integer = periodo - 1
        ' Dif_Stock wraps each sum in isnull, so it is always a number; Dif_Costo does not, so a
        ' null cost sum makes it null. Example: StockF 120 and StockI 100 give Dif_Stock 20.
        str = "select almacen ,sum(stock_fecha) StockF,sum(costomn) as CostoF,sum(stock_inicial) as StockI,sum(costo_inicial_mn) as CostoI,isnull(sum(stock_fecha),0)-isnull(sum(stock_inicial),0) as Dif_Stock,sum(costomn)-sum(costo_inicial_mn) as Dif_Costo " &
        "from" &
        " ( " &
        "    select *" &
        "    ,Dif_cantidad = isnull(Stock_fecha-stock_inicial,0)" &
        "    ,Dif_CostoMN=CostoMN-costo_inicial_mn" &
        "    ,Dif_CostoME=CostoMe-costo_inicial_me" &
        "    from" &
        "     (" &
        "        select * from" &
        "         (" &
        "            select idempresa,codigo_producto,idalmacen,isnull(sum(stock_fecha),0) as Stock_fecha" &
        "            ,sum(costo_mn) as CostoMN,sum(costo_me) as CostoME,sum(stock_inicial) as stock_inicial" &
        "            ,round(sum(costo_inicial_mn),4) costo_inicial_mn" &
        "            ,round(sum(costo_inicial_me),4) costo_inicial_me" &
        "            ,almacen=(select dbo.formatnum(idalmacen,'000')+' - '+almacen from ALMACENES where IDALMACEN =sf.IDALMACEN )" &
        "            from" &
        "             (" &
        "                select idempresa,codigo_producto ,c.idalmacen , isnull(sum(cantidad*case when entrada_salida ='S' then -1 else 1 end),0) as stock_fecha" &
        "                ,sum(costo_movimiento*case when entrada_salida ='S' then -1 else 1 end) as Costo_mn" &
        "                ,sum(costo_movimientod*case when entrada_salida ='S' then -1 else 1 end) as Costo_me" &
        "                ,0 stock_inicial ,0 costo_inicial_mn,0 costo_inicial_me" &
        "                from detalle_kardex d with (nolock) inner join cabecera_kardex c   with (nolock) on c.idkardex=d.idkardex" &
        "                inner join almacenes_movimientos m  with (nolock) on c.idmovimiento=m.idmovimiento" &
        "                where c.codigo_estado<>'05' and d.codigo_estado<>'05' and c.idempresa=@3 and year(c.fecha)=" & periodo - 1 &
        "                group by idempresa,codigo_producto,idalmacen" &
        "                union all" &
        "                select idempresa,codigo_producto ,s.idalmacen, (stock_inicial),(costo_mn),(costo_me)  ,0 stock_inicial,0 costo_inicial_mn,0 costo_inicial_me" &
        "                from ALMACENES_SALDO_INICIAL_ANIO s with (nolock)" &
        "                where codigo_estado<>'05' and idempresa=@3" &
        "                and s.anio=" & periodo - 1 &
        "                union all" &
        "                select idempresa,codigo_producto,idalmacen,0 as Stock_fecha,0 as CostoMN,0 as CostoME, (stock_inicial) as  stock_inicial ,(costo_mn) as costo_inicial_mn ,(costo_me)  as costo_inicial_me" &
        "                from ALMACENES_SALDO_INICIAL_ANIO s with (nolock)" &
        "                where codigo_estado<>'05'" &
        "                and s.anio=" & periodo &
        "                and idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") &
        "            ) as SF" &
        "            where idalmacen in (select idalmacen from almacenes)" &
        "            group by idempresa,codigo_producto,idalmacen" &
        "        ) as Dif" &
        "        where(stock_fecha <> 0 And stock_inicial <> 0 )" &
        "     ) Dif2" &
        " ) as Resumen" &
        " group by almacen order by 1"

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            ' The text refers to @3 for the company in most branches; the years are already
            ' embedded from periodo.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = periodo
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = anio_anterior
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB

    End Function

    ''' <summary>
    ''' Finds kardex lines dated between desde and hasta whose stock_fecha is below zero while the
    ''' line's cantidad is positive. No idempresa condition is applied, so rows of any company in
    ''' the database are returned, ordered by idkardex, the Almacen label and fecha. The inner joins
    ''' drop lines whose warehouse or movement type has no matching row. Warehouse 4 named 'Central'
    ''' shows as '4 - Central', unpadded.
    ''' </summary>
    Public Function movimientosConSaldoCero(ByVal desde As DateTime, ByVal hasta As DateTime) As DataTable
        str = "select c.idkardex  ,cast(c.idalmacen as varchar(5))+' - '+ alm.almacen as Almacen  ,c.fecha,cantidad,stock_fecha,costo_fecha,d.codigo_producto ,c.idalmacen ,mov.MOVIMIENTO_ALMACEN   from detalle_kardex d with (nolock) " &
             "  inner join cabecera_kardex c with(nolock) on c.idkardex=d.idkardex" &
             "  inner join almacenes alm with (nolock) on alm.idalmacen=c.idalmacen" &
             "  inner join almacenes_movimientos mov with (nolock) on mov.idmovimiento=c.idmovimiento" &
             "  where c.codigo_estado<>'05'" &
             " and isnull(stock_fecha,0)<0" &
             " and isnull(cantidad,0)>0 " &
             " and c.fecha between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "' " &
             " order by 1,2,3"

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB
    End Function

    Private Function ListaParametros(ByVal valores As String, ByVal prefijo As String, ByVal parametros As List(Of SqlParameter)) As String
        Dim nombres As New List(Of String)
        For Each valor As String In valores.Split(","c)
            ' Basing the suffix on the current count keeps names unique even if the list already
            ' holds parameters from an earlier call.
            Dim nombre As String = "@" & prefijo & parametros.Count
            parametros.Add(New SqlParameter(nombre, SqlDbType.Int) With {.Value = Integer.Parse(valor.Trim())})
            nombres.Add(nombre)
        Next
        Return String.Join(",", nombres)
    End Function

    ''' <summary>
    ''' For each product in the given warehouses, returns its stock and cost for the calendar year
    ''' of hasta, built from that year's stored opening plus all signed movements dated in that
    ''' year. It also returns the resulting unit cost and dbo.UFN_OBTIENE_COSTOKARDEX_NET for each
    ''' of the twelve months before hasta.
    ''' </summary>
    Public Function VariacionCostoUnitario(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal idalmacen As String) As DataTable
        Dim almacenes As New List(Of SqlParameter)
        ' The same parameter names are reused in both IN clauses, so one parameter set serves the
        ' movement branch and the opening branch.
        Dim listaAlmacen As String = ListaParametros(idalmacen, "alm", almacenes)
        ' COSTO_UNITARIO divides cost by stock only when stock is nonzero and is 0 otherwise;
        ' COSTO 150 with STOCK 30 gives 5. Each CostoMesAnteriorNN passes hasta moved back NN
        ' months by DATEADD, so with hasta in May, 01 is evaluated in April and 12 in the previous
        ' May. Rows are ordered by almacen, codigo_producto and STOCK.
        str = "select idalmacen,almacen,codigo_producto " &
              "  ,(select producto from productos where codigo_producto=sf1.codigo_producto) as Descripcion" &
              "  ,stock_fecha as STOCK" &
              "  ,costomn as COSTO" &
              "  ,case when stock_fecha<>0 then costomn/stock_fecha else 0 end as COSTO_UNITARIO" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-1 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior01" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-2 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior02" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-3 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior03" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-4 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior04" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-5 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior05" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-6 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior06" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-7 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior07" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-8 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior08" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-9 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior09" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-10 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior10" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-11 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior11" &
              "  ,dbo.UFN_OBTIENE_COSTOKARDEX_NET (sf1.idempresa,sf1.codigo_producto,dateadd(m,-12 ,'" & Left(MiFecha(hasta), 8) & "'),13) CostoMesAnterior12" &
              "  from (" &
              "  select idempresa,codigo_producto,idalmacen" &
              "  ,sum(stock_fecha) as Stock_fecha" &
              "  ,sum(costo_mn) as CostoMN" &
              "  ,sum(costo_me) as CostoME" &
              "  ,almacen=(select dbo.formatnum(idalmacen,'000')+' - '+ almacen from ALMACENES  with (nolock) where IDALMACEN =sf.IDALMACEN )" &
              "  from (  " &
              "  select idempresa,codigo_producto ,c.idalmacen " &
              "  , sum(cantidad*case when entrada_salida ='S' then -1 else 1 end) as stock_fecha" &
              "  ,sum(costo_movimiento*case when entrada_salida ='S' then -1 else 1 end) as Costo_mn" &
              "  ,sum(costo_movimientod*case when entrada_salida ='S' then -1 else 1 end) as Costo_me" &
              "  from detalle_kardex d with (nolock)" &
              "   inner join cabecera_kardex c   with (nolock) on c.idkardex=d.idkardex" &
              "   inner join almacenes_movimientos m  with (nolock) on c.idmovimiento=m.idmovimiento" &
              "  where c.codigo_estado<>'05' and d.codigo_estado<>'05' and c.idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") &
              "   and year(c.fecha)=" & hasta.Year &
              "   and c.idalmacen in (" & listaAlmacen & ")" &
              "    group by idempresa,codigo_producto,idalmacen  " &
              "  union all  " &
              "  select idempresa,codigo_producto ,s.idalmacen, (stock_inicial),(costo_mn),(costo_me) " &
              "  from ALMACENES_SALDO_INICIAL_ANIO s with (nolock)" &
              "   where codigo_estado<>'05' and idempresa=" & Configuration.ConfigurationManager.AppSettings("idempresa") &
              "    and s.anio=" & hasta.Year &
              "   and idalmacen in (" & listaAlmacen & ")" &
              "    ) as sf" &
              "      group by idempresa,codigo_producto,idalmacen     ) as sf1  " &
              " order by 2,3,5"

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            ' The parameters from ListaParametros must be attached before execution because the
            ' text refers to them by name.
            cmd.Parameters.AddRange(almacenes.ToArray())
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB
    End Function

    ''' <summary>
    ''' Lists kardex lines in the chosen warehouses dated between desde and hasta that carry a
    ''' nonzero costo_ajuste, with document, product and warehouse names. The WHERE test on
    ''' b.costo_ajuste drops headers without detail lines despite the left join. No codigo_estado or
    ''' idempresa condition is applied, so lines in any state and company appear.
    ''' </summary>
    Public Function codigosCostoAjuste(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal idalmacen As String) As DataTable
        Dim almacenes As New List(Of SqlParameter)
        Dim listaAlmacen As String = ListaParametros(idalmacen, "alm", almacenes)
        ' documento is the abbreviation, a space and dbo.formatnum of numero_documento with mask
        ' '000000'. When a document, product or warehouse row is missing, the left join leaves
        ' that column null.
        str = "select a.idkardex ,a.fecha " &
              ",tipo_documento=d.abreviado" &
              ",documento=(d.abreviado+ ' ' +  dbo.formatnum(a.numero_documento,'000000')) " &
              ",b.codigo_producto,producto,cantidad " &
              ",a.idalmacen ,costo_ajuste = isnull(costo_ajuste,0) ,e.almacen from cabecera_kardex a " &
              " with (nolock) left join detalle_kardex b " &
              " with (nolock) on a.idkardex = b.idkardex left join productos c with (nolock) on b.codigo_producto = c.codigo_producto" &
              " left join documentos d  with (nolock) on a.codigo_documento = d.codigo_documento" &
              " left join almacenes e with (nolock) on a.idalmacen = e.idalmacen" &
              " where isnull(b.costo_ajuste, 0) <> 0 and a.fecha between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "'" &
              " and a.idalmacen in (" & listaAlmacen & ")"

        db = New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.Parameters.AddRange(almacenes.ToArray())
            cmd.CommandTimeout = 100000000
            TB = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return TB
    End Function

    ''' <summary>
    ''' Delegates to stored procedure USP_AUDITORIA_INCONSISTENCIA_TRANSFERENCIAS_KARDEX for the
    ''' configured company, year anio and months desde through hasta.
    ''' </summary>
    Public Function transferenciasInconsistentes(ByVal anio As Integer, ByVal desde As Integer, ByVal hasta As Integer) As DataTable

        ' These locals shadow the class fields, so this call leaves the shared db, cmd and TB
        ' untouched.
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        Dim ds As New DataSet

        Try

            cmd = db.GetStoredProcCommand("USP_AUDITORIA_INCONSISTENCIA_TRANSFERENCIAS_KARDEX")
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@idempresa", DbType.Int32, Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@anio", DbType.Int32, anio)
            db.AddInParameter(cmd, "@mes_ini", DbType.Int32, desde)
            db.AddInParameter(cmd, "@mes_fin", DbType.Int32, hasta)

            ds = db.ExecuteDataSet(cmd)

            ' Only the first result set is returned; any further tables from the procedure are
            ' discarded.
            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads vw_auditoria_asiento_contable_kardex for the configured company and adds the company
    ''' name from EMPRESAS. Columns are renamed to display captions with spaces and accents, so
    ''' callers must read them by those captions.
    ''' </summary>
    Public Function auditoriaKardexVsAsiento(Optional filtro As String = "") As DataTable

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand

        ' The company id is written into the text, which ends with a space so filtro can follow
        ' directly.
        Dim vsql = "SELECT " &
                    "B.EMPRESA AS 'EMPRESA', " &
                    "A.fecha AS 'FECHA', " &
                    "A.almacen AS 'ALMACÉN', " &
                    "A.doc_almacen AS 'DOC. ALMACÉN', " &
                    "A.idkardex AS 'idkardex', " &
                    "A.idvoucher AS 'idvoucher', " &
                    "A.importe_kardex AS 'IMPORTE KARDEX', " &
                    "A.importe_contabilidad AS 'IMPORTE ASIENTO', " &
                    "A.movimiento_almacen AS 'MOVIMIENTO', " &
                    "A.glosa AS 'GLOSA' " &
                    "from vw_auditoria_asiento_contable_kardex a with (nolock) " &
                    "inner join EMPRESAS b with (nolock) " &
                    "on a.idempresa = b.idempresa " &
                    "where a.idempresa = " & Configuration.ConfigurationManager.AppSettings("idempresa") & " "

        ' filtro goes in verbatim right after the company condition. A non-empty value must start
        ' with its own connector, such as " and ...", and may use the aliases A and B. The default
        ' empty string returns all view rows for the company.
        vsql += filtro

        vsql += " ORDER BY A.FECHA, A.ALMACEN "

        cmd = db.GetSqlStringCommand(vsql)

        Try

            cmd.CommandTimeout = 100000000
            ' The first table is returned directly without passing through the TB field.
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
