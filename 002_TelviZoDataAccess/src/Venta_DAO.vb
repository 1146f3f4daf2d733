Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports Newtonsoft.Json

''' <summary>
''' Builds T-SQL text for sales reports and two small write operations, runs it through an
''' Enterprise Library SqlDatabase, and returns either a DataTable or a success flag. The read
''' methods join document headers and lines with category, line, brand, stock, cost and
''' product-characteristic lookups. They filter by a date range and by company or branch values
''' taken from the arguments or from AppSettings. The three analysis methods then append one
''' synthetic "DESCUENTO" row per discounted document. The two write methods open their own
''' connection and transaction, and commit only when the affected-row count matches what they
''' expect. The class holds no state: each call builds its own SqlDatabase from General.Conexion().
''' </summary>
Public Class Venta_DAO
    ''' <summary>
    ''' Returns the top Top products by quantity or amount for the period. flag_padre "S" aggregates
    ''' by parent code b.codigo_padre; any other value aggregates by a.codigo_producto.
    ''' Importe_Cantidad "I" ranks by amount and anything else by quantity. Asc_Desc "A" sorts
    ''' ascending and anything else descending. An idempresa or idalmacen of 0 disables that filter
    ''' through the "(col=v or v=0)" pattern. Example: Top=10, "I", "D" yields "SELECT TOP 10 ...
    ''' ORDER BY 4 DESC".
    ''' </summary>
    Public Shared Function Listar_Ranking_Ventas(Fecha_Inicio As Date, Fecha_Fin As Date, Top As Integer, Importe_Cantidad As String, Asc_Desc As String, idempresa As Integer, idalmacen As Integer, idsucursal As Integer, categorias As String, flag_padre As String) As DataTable
        ' Each SUM multiplies by -1 when the header's codigo_documento is '003', so those
        ' documents subtract. For example, 5 units sold plus a '003' line of 2 units gives
        ' cantidad 3. The dscto column is quantity × (percent/100 × unit price): 2 units at 50
        ' with 10% gives 10. Company 2 is always excluded, and so are empty product codes. Both
        ' date bounds keep only the first 8 characters of Definiciones.MiFecha's output. The
        ' select-list order matters because ORDER BY uses positions 3 and 4.
        Dim Str_Sql As String = "SELECT TOP " & Top & " " _
            & "codigo_producto=" & IIf(flag_padre = "S", "b.codigo_padre", "a.codigo_producto") & " " _
            & ",producto=(select  producto from productos with(nolock) where codigo_producto=" & IIf(flag_padre = "S", "b.codigo_padre", "a.codigo_producto") & ") " _
            & ",SUM(a.cantidad * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS cantidad" _
            & ",SUM(a.importe_total * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total" _
            & ",SUM(a.cantidad * ((a.porc_descuento/100) * a.precio_unitario) * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS dscto" _
            & ",ISNULL(c.categoria,'SIN CATEGORIA') AS categoria" _
            & ",ISNULL(d.linea,'SIN LINEA') AS linea" _
            & ",ISNULL(e.marca,'SIN MARCA') AS marca" _
            & ",stock_fecha=isnull((select sum(stock_fecha) " _
            & "from VW_STOCKALAFECHA x1 with (nolock) " _
            & "inner join productos x2 with (nolock) on x1.codigo_producto = x2.codigo_producto " _
            & "where " & IIf(flag_padre = "S", "x2.codigo_padre = b.codigo_padre", "x1.codigo_producto=a.codigo_producto") & " " _
            & "and (x1.idempresa=" & idempresa & " or " & idempresa & "=0) and (idalmacen=" & idalmacen & " or " & idalmacen & "=0)),0) " _
            & ",a.codigo_unimed " _
            & ",b.factor " _
            & ",temporada=(select top 1 bx.item " _
            & "from productos_caracteristicas ax  WITH (nolock) " _
            & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
            & "where ax.codigo_producto = b.codigo_padre and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='TEMPORADAS')) " _
            & ",coleccion=b.coleccion " _
            & ",tipo_producto=(select top 1 bx.item " _
            & "from productos_caracteristicas ax  WITH (nolock) " _
            & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
            & "where ax.codigo_producto = b.codigo_padre and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) " _
            & ",origen=(select top 1 bx.item " _
            & "from productos_caracteristicas ax  WITH (nolock) " _
            & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
            & "where ax.codigo_producto = b.codigo_padre and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) " _
            & "FROM detalle_documento a with(nolock) " _
            & "inner JOIN cabecera_documento i  with(nolock) ON a.idtransaccion=i.idtransaccion " _
            & "inner JOIN productos b  with(nolock) ON a.codigo_producto=b.codigo_producto " _
            & "LEFT JOIN familia_categorias c  with(nolock) ON b.idcategoria=c.idcategoria " _
            & "LEFT JOIN familia_lineas d  with(nolock) ON b.idlinea=d.idlinea AND b.idcategoria=d.idcategoria " _
            & "LEFT JOIN m_marcas e  with(nolock) ON b.codigo_marca=e.codigo_marca " _
            & "WHERE isnull(i.FLAG_SALDO_ANTERIOR,'N')='N' and i.idempresa not in (2) and isnull(a.codigo_producto,'')<>'' " _
            & "and (i.idempresa='" & idempresa & "' or " & idempresa & "=0) " _
            & "AND i.codigo_estado<>'05' " _
            & "AND i.fecha_documento BETWEEN '" & Left(Definiciones.MiFecha(Fecha_Inicio), 8) & "' AND '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "' "

        ' The argument only switches this filter on. The branch value compared is
        ' AppSettings("idsucursal"), not idsucursal itself, so any positive argument gives the
        ' same SQL.
        If idsucursal > 0 Then
            Str_Sql = Str_Sql & " and i.idsucursal='" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'"
        End If

        ' Builds one named placeholder per comma-separated entry. For example, "'A', 'B'" produces
        ' "@categoria0,@categoria1". The values are bound after the command exists, and they must
        ' split into the same count as here, which holds because both places split the same string
        ' on ",".
        If categorias <> "" Then
            Dim Marcadores As New List(Of String)
            For Indice As Integer = 0 To categorias.Split(","c).Length - 1
                Marcadores.Add("@categoria" & Indice)
            Next
            Str_Sql = Str_Sql & " and  b.idcategoria in (" & String.Join(",", Marcadores) & ") "
        End If

        ' Without flag_padre "S", b.codigo_padre is still grouped because the temporada,
        ' tipo_producto and origen subqueries read it. Barcode, unit, factor and coleccion are
        ' also grouping keys, so one product sold in two units of measure yields two ranking rows.
        ' Columns 4 and 3 are importe_total and cantidad in the select list.
        Str_Sql += " GROUP BY " & IIf(flag_padre = "S", "b.codigo_padre", "a.codigo_producto,b.codigo_padre") & ",c.categoria,d.linea,e.marca," _
            & "b.codigo_barras,a.codigo_unimed,factor,coleccion " _
            & "ORDER BY " & IIf(Importe_Cantidad = "I", "4", "3") & " " & IIf(Asc_Desc = "A", "ASC", "DESC") & ""

        ' Each call creates its own SqlDatabase from the connection string returned by
        ' General.Conexion(). No connection or command is reused between methods.
        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        ' Binds each category after trimming spaces and then single quotes. For example, " 'B'"
        ' becomes B, so callers may pass quoted or unquoted lists.
        If categorias <> "" Then
            Dim Valores As String() = categorias.Split(","c)
            For Indice As Integer = 0 To Valores.Length - 1
                db.AddInParameter(Cmd, "@categoria" & Indice, DbType.String, Valores(Indice).Trim().Trim("'"c))
            Next
        End If
        Dim Table As New DataTable
        Dim Columna As New DataColumn
        Dim contador As Integer = 0
        Try
            ' CommandTimeout is in seconds, so 100000000 lets long reports run without a
            ' client-side timeout. Every method in this class uses the same value.
            Cmd.CommandTimeout = 100000000
            Table = db.ExecuteDataSet(Cmd).Tables(0)

            ' Adds an Int32 "indice" column after the query returns. It is filled with the 1-based
            ' position of each row in the order SQL Server sorted them, giving the ranking number.
            Columna = New DataColumn
            Columna.DataType = System.Type.GetType("System.Int32")
            Columna.ColumnName = "indice"
            Table.Columns.Add(Columna)

            ' Accepting changes after adding the column, and again after numbering, leaves every
            ' row Unchanged. Consumers checking RowState or GetChanges therefore see no pending
            ' edits from the numbering.
            Table.AcceptChanges()

            For Each Fila As DataRow In Table.Rows
                contador = contador + 1
                Fila.Item("indice") = contador
            Next

            Table.AcceptChanges()

            Return Table
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message; the
            ' original exception type is not kept. The other methods in this class rethrow the
            ' same way.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Aggregates sales per customer from VISTA_VENTAS_CLIENTES_RANKING for whole days from
    ''' Fecha_Inicio to Fecha_Fin at 23:59. The company comes from AppSettings("codigo_empresa"), a
    ''' different key from the "idempresa" used by most other methods. An IdSucursal of 0 keeps all
    ''' branches, and rows with a null branch are treated as branch 1.
    ''' </summary>
    Public Shared Function Listar_Ranking_Clientes(Fecha_Inicio As Date, Fecha_Fin As Date, IdSucursal As Integer) As DataTable
        ' Contact fields that may differ between rows use MAX to collapse to one value per
        ' customer group. tickets counts view rows, and ticket_promedio divides the summed total
        ' by that count: 3 rows totalling 300 give 100. Results are sorted by total with the
        ' default ascending order, so the smallest buyer comes first.
        Dim Str_Sql As String = "select idpersona,persona,xidentidad,numero_identidad,flag_madre,ubicacion_geografica,max(direccion) as direccion,max(telefono) as telefono,max(email1) as email1,sum(importe_total) as importe_total,sum(imp_xCobrar) as imp_xCobrar ,apellido_paterno,apellido_materno,nombres,max(movil) as movil,max(cumpleanio) as cumpleanio " _
            & ",min(fecha_admision) as fecha_admision" _
            & ",tickets=count(*),sum(unidades) as unidades,sum(importe_total)/count(*) as ticket_promedio from VISTA_VENTAS_CLIENTES_RANKING a with(nolock) WHERE " _
            & "a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
            & " a.codigo_estado<>'05' AND (isnull(a.idsucursal,1)=" & IdSucursal & " or " & IdSucursal & "=0) and a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(CDate(Fecha_Fin.Date).AddHours(23).AddMinutes(59)) & "' " _
            & "GROUP BY idpersona,persona,numero_identidad,xidentidad,flag_madre,ubicacion_geografica " _
            & ",apellido_paterno,apellido_materno,nombres order by sum(importe_total) "

        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)

        ' The query runs with no parameters because every value is already concatenated into
        ' Str_Sql. Only the first result table is returned.
        Try
            Cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists every document header of one customer, where Codigo_Auxiliar is matched against
    ''' a.idpersona, in the given day range. It returns signed amounts, a formatted document label,
    ''' the time of creation and a per-document quantity total. The company comes from
    ''' AppSettings("idempresa"). The inner join to m_sucursales drops headers whose idsucursal has
    ''' no matching branch.
    ''' </summary>
    Public Shared Function Listar_Ranking_Clientes_Detallado(Codigo_Auxiliar As Integer, Fecha_Inicio As Date, Fecha_Fin As Date, IdSucursal As Integer) As DataTable
        ' Amounts flip sign for codigo_documento '003', while the cantidad subquery flips on
        ' flag_notacredito instead. CONVERT style 108 yields hh:mi:ss from fecha_creacion.
        ' punto_emision takes the branch name when idsucursal is positive and the emission-point
        ' name otherwise. The document label pads serie and number through dbo.formatnum with the
        ' masks shown.
        Dim Str_Sql As String = "SELECT a.idtransaccion," _
            & "a.fecha_documento," _
            & "b.abreviado AS mon," _
            & "(a.importe_total * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total," _
            & "c.estado," _
            & "(a.importe_subtotal * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_subtotal," _
            & "(a.importe_inafecto * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_inafecto," _
            & "(a.importe_igv * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_igv," _
            & "a.codigo_estado," _
            & "documento=d.abreviado+ ' ' +  dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000'),CONVERT(VARCHAR,a.fecha_creacion,108) AS hora," _
            & "ISNULL(a.idauditoria,0) AS idauditoria " _
            & ",punto_emision=(case when isnull(a.idsucursal,0)>0 then (select top 1 sucursal from m_sucursales  with(nolock) where idsucursal=a.idsucursal) else (select top 1 punto_emision from m_punto_emision  with(nolock) where codigo_punto_emision=a.codigo_punto_emision) end) " _
            & ",cantidad=(select case when isnull(a.flag_notacredito,'N')='S' then sum(cantidad)*-1 else sum(cantidad) end  from detalle_documento  with(nolock) where idtransaccion=a.idtransaccion) " _
            & "FROM cabecera_documento a with(nolock) " _
            & "inner join m_moneda b  with(nolock) ON a.codigo_moneda=b.codigo_moneda " _
            & "inner join m_estados c  with(nolock) ON a.codigo_estado=c.codigo_estado " _
            & "inner join documentos d  with(nolock) on a.codigo_documento = d.codigo_documento " _
            & "inner join m_sucursales e with(nolock) on a.idsucursal = e.idsucursal " _
            & "WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.idpersona='" & Codigo_Auxiliar & "' AND a.codigo_estado<>'05' AND a.fecha_documento BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        ' The branch condition is appended only for a positive IdSucursal. Zero or negative values
        ' return documents of all branches.
        If IdSucursal > 0 Then
            Str_Sql = Str_Sql & " AND (isnull(a.idsucursal,1)=" & IdSucursal & " or " & IdSucursal & "=0) "
        End If

        ' Chronological order is appended last, after any branch filter, so the WHERE clause stays
        ' contiguous.
        Str_Sql += "ORDER BY a.fecha_documento asc"

        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)

        Try
            Cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per sales line with normalized tax, subtotal and total amounts, unit cost,
    ''' stock and price-list data, excluding codigo_documento '006' and codigo_estado '05'. filtro
    ''' is raw SQL appended after " and ", so it may reference any alias in the FROM clause.
    ''' Discount rows are then appended in memory.
    ''' </summary>
    Public Shared Function AnalisisDistribucion(Fecha_Inicio As Date, Fecha_Fin As Date, filtro As String) As DataTable
        ' importe_total takes the absolute stored total, then negates it when flag_notacredito is
        ' "S". Credit-note lines are therefore always negative and others positive whatever sign
        ' was stored: 100 or -100 with "S" both give -100. For non-inafecto POS lines the subtotal
        ' is rebuilt as qty × discounted price / (1 + tax%): 2 × 118 at 0% discount and 18% gives
        ' 200. importe_impuesto is total minus subtotal, here 236 − 200 = 36. Inafecto lines get
        ' subtotal 0.
        Dim Str_Sql As String = "SELECT a.codigo_producto,b.producto,c.categoria,d.linea,g.marca,i.sublinea," _
              & "importe_impuesto= (abs((CASE WHEN  p.flag_notacredito='S' THEN case when  a.importe_total>0 then a.importe_total*-1 else a.importe_total end ELSE a.importe_total END))*(case when p.flag_notacredito='S' then -1 else 1 end)) - " _
              & "abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
              & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
              & "            else a.importe_subtotal       end)  else 0  end ))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
              & "a.porc_descuento,importe_subtotal=abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
              & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
              & "            else a.importe_subtotal       end)  else 0  end))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
              & "importe_inafecto=(case when a.flag_inafecto='S' then a.importe_subtotal  else 0 end),cantidad=(CASE WHEN p.flag_notacredito='S' THEN a.cantidad*-1 ELSE a.cantidad END)," _
              & "importe_total=abs((CASE WHEN  p.flag_notacredito='S' " _
              & " THEN case when  a.importe_total>0 then a.importe_total*-1 else a.importe_total end ELSE a.importe_total END))*(case when p.flag_notacredito='S' then -1 else 1 end) ," _
              & "a.codigo_unimed " _
              & ",unidad_medida=(select unidad_medida from m_unidadmedida x with (nolock) where x.codigo_unimed=a.codigo_unimed ) " _
              & ",punto_emision=(case when (isnull(codigo_punto_emision,0)=0 or isnull(j.idsucursal,0)>0) then (select top 1 sucursal from m_sucursales with (nolock) where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(j.idsucursal,0)) else (select top 1 punto_emision from m_punto_emision with (nolock) where codigo_empresa='0" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  and codigo_punto_emision=isnull(j.codigo_punto_emision,0)) end) " _
              & ",isnull(importe_descuento,0) as importe_descuento " _
              & ",b.codigo_padre " _
              & ",j.porc_impuesto " _
              & ",costo_venta=isnull((select top 1 costo_unitario from vista_costos_sku with (nolock) where codigo_producto=b.codigo_producto and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'),0)*cantidad " _
              & ",documento=p.abreviado +' '+ dbo.formatnum(j.numero_serie,'000') +'-'+ dbo.formatnum(j.numero_documento,'0000000') " _
              & ",a.precio_unitario " _
              & ",j.flag_precio_imponible " _
              & ",p.flag_notacredito " _
              & ",stock_fecha=isnull((select sum(isnull(stock_fecha,0)) from almacenes_saldos  with (nolock) where codigo_producto=b.codigo_producto and idalmacen = (select idalmacen from m_sucursales where idsucursal=j.idsucursal) and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "),0) " _
              & ",temporada=(select top 1 item  from caracteristicas_items a with (nolock)  left join productos_caracteristicas bx with (nolock) on a.iditem=bx.iditem and  idcaracteristica = (select top 1 idcaracteristica from caracteristicas where identificador='temporadas')  where bx.codigo_producto=b.codigo_producto) " _
              & ",PVP=(select precio from lista_precios_detalle_item with (nolock) where  codigo_producto = b.codigo_producto and idlista=1 and idprecio=1) " _
              & "from detalle_documento a with (nolock) inner join productos b  with (nolock) on  a.codigo_producto=b.codigo_producto" _
              & " inner JOIN cabecera_documento j  with (nolock) on a.idtransaccion=j.idtransaccion" _
              & " inner join documentos p with (nolock) on j.codigo_documento = p.codigo_documento" _
              & " left join familia_categorias c  with (nolock) on b.idcategoria=c.idcategoria" _
              & " left join familia_lineas d  with (nolock) on b.idcategoria=d.idcategoria and b.idlinea=d.idlinea" _
              & " LEFT JOIN m_marcas g  with (nolock) on b.codigo_marca=g.codigo_marca" _
              & " LEFT JOIN familia_sublineas i  with (nolock) on b.idcategoria=i.idcategoria and b.idlinea=i.idlinea and  b.idsublinea=i.idsublinea" _
              & " left join movimiento_documento h with (nolock) on a.idtransaccion = h.idtransaccion" _
              & " WHERE j.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and j.codigo_estado<>'05' and j.codigo_documento<>'006' and j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' and '" & Definiciones.MiFecha(CDate(Fecha_Fin.Date).AddHours(23).AddMinutes(59)) & "' and a.codigo_producto<>'' "

        ' filtro is concatenated verbatim after " and ". It must be a complete boolean SQL
        ' expression; an empty string adds nothing.
        If filtro <> "" Then
            Str_Sql = Str_Sql & " and " & filtro
        End If

        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        Dim Table As New DataTable
        Dim Nueva_Tabla As New DataTable
        Dim Lista_Descuentos As ArrayList
        Dim Fila_Descuento As DataRow
        Dim Descuento_Agregado As Boolean
        Try
            Cmd.CommandTimeout = 100000000
            ' All post-processing works on the table returned by the query, and that same table
            ' instance is returned.
            Table = db.ExecuteDataSet(Cmd).Tables(0)
            Nueva_Tabla = Table.Copy

            'Quitamos los documentos que solo son de descuento
            Lista_Descuentos = New ArrayList
            ' Select() with no arguments returns an array snapshot of the rows. Discount rows
            ' added inside the loop are therefore never visited, and the loop does not modify the
            ' collection it is enumerating.
            Descuento_Agregado = False
            For Each Fila As DataRow In Table.Select
                ' Only lines with a non-zero importe_descuento can produce a discount row.
                ' Lista_Descuentos holds the document labels that already received one, so at most
                ' one discount row is added per label.
                If Math.Abs(Fila.Item("importe_descuento")) > 0 Then
                    ' This is a linear search over the labels already handled. The flag it sets is
                    ' reset straight away, so each qualifying line starts the check as not yet
                    ' added.
                    For Each Valor As String In Lista_Descuentos
                        If Valor = Fila.Item("documento") Then
                            Descuento_Agregado = True
                            Exit For
                        End If
                    Next

                    If Descuento_Agregado = True Then
                        Descuento_Agregado = False
                    Else
                        '#### Agrego la linea del Descuento
                        Fila_Descuento = Table.NewRow

                        Fila_Descuento.Item("producto") = "DESCUENTO"
                        Fila_Descuento.Item("codigo_producto") = "DESCUENTO"
                        Fila_Descuento.Item("marca") = "DESCUENTO"
                        Fila_Descuento.Item("categoria") = "DESCUENTO"
                        Fila_Descuento.Item("linea") = "DESCUENTO"
                        Fila_Descuento.Item("sublinea") = "DESCUENTO"
                        Fila_Descuento.Item("cantidad") = 0

                        ' When flag_precio_imponible is "N", the discount is taken net of tax and
                        ' made negative, except on credit notes. For example, discount 11.8 at 18%
                        ' gives -10. Otherwise the full discount is negated regardless of the
                        ' credit-note flag.
                        Fila_Descuento.Item("importe_subtotal") = IIf(Fila.Item("flag_precio_imponible") = "N", Fila.Item("importe_descuento") / (1 + (Fila.Item("porc_impuesto") / 100)) * IIf(Fila.Item("flag_notacredito") = "S", 1, -1), Fila.Item("importe_descuento") * -1)

                        ' The sign follows the credit-note flag: positive for "S", negative
                        ' otherwise. The stored discount's own sign is kept, so a negative stored
                        ' discount on a sale becomes positive here.
                        Fila_Descuento.Item("importe_total") = Fila.Item("importe_descuento") * IIf(Fila.Item("flag_notacredito") = "S", 1, -1)

                        ' Tax is the difference of the two amounts just set. For example, -11.8 −
                        ' (-10) = -1.8, so the discount row reduces the tax total in proportion.
                        Fila_Descuento.Item("importe_impuesto") = Fila_Descuento.Item("importe_total") - Fila_Descuento.Item("importe_subtotal")

                        ' Only punto_emision is copied from the source line, so the discount row
                        ' groups under the same branch. Every column not assigned here, including
                        ' documento and the dates, stays DBNull in this method.
                        Fila_Descuento.Item("punto_emision") = Fila.Item("punto_emision")

                        'fin 
                        Table.Rows.Add(Fila_Descuento)
                        ' Recording the label here is what stops a second line of the same
                        ' document from adding another discount row.
                        Lista_Descuentos.Add(Fila.Item("documento"))
                    End If
                    '#### Fin
                End If
            Next

            ' Marks the appended discount rows as Unchanged so the returned table has no pending
            ' additions.
            Table.AcceptChanges()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Table
    End Function

    ''' <summary>
    ''' Returns one row per sales line enriched with customer, seller, channel, season, cost and
    ''' store-age columns. Amounts are converted by tipo_cambio when the header currency code is not
    ''' '01'. filtro is appended after " and ". An idpersona of 0 means all customers. Discount rows
    ''' are then appended with more header columns copied than in AnalisisDistribucion.
    ''' </summary>
    Public Shared Function Listar_Analisis_Ventas(Fecha_Inicio As Date, Fecha_Fin As Date, idpersona As Integer, filtro As String) As DataTable
        ' fecha_documento is rendered as text with style 103, and fecha_documento2 keeps the raw
        ' datetime for sorting. Amounts use the same abs-then-sign rule as AnalisisDistribucion,
        ' multiplied by tipo_cambio for codes other than '01': total 50 at rate 3.5 gives 175.
        ' redondeo is subtotal × (1 + tax%) − total: 100 at 18% against a stored 117.99 gives
        ' 0.01.
        Dim Str_Sql As String = "SELECT fecha_documento=CONVERT(char(10), j.fecha_documento,103),fecha_documento2=fecha_documento,a.codigo_producto,b.producto,c.categoria,d.linea,e.vendedor,g.marca,i.sublinea,k.numero_identidad," _
              & "persona=k.persona+' '+(case when isnull(k.minicodigo,'')<>'' then '- '+k.minicodigo else '' end) ," _
              & "documento=p.abreviado +' '+ dbo.formatnum(j.numero_serie,'000') +'-'+ dbo.formatnum(j.numero_documento,'0000000') ," _
              & "tipo_documento=p.abreviado ," _
              & "numero_documento=dbo.formatnum(j.numero_documento,'0000000'),numero_serie=dbo.formatnum(j.numero_serie,'000')," _
              & "importe_impuesto= (abs((CASE WHEN  p.flag_notacredito='S' THEN case when  a.importe_total>0 then (case j.codigo_moneda when '01' then (a.importe_total*-1) else (j.tipo_cambio*(a.importe_total*-1)) end ) else (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) end ELSE (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) END))*(case when p.flag_notacredito='S' then -1 else 1 end)) - " _
              & "abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
              & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
              & "            else (case j.codigo_moneda when '01' then a.importe_subtotal else (j.tipo_cambio * a.importe_subtotal) end )       end)  else 0  end ))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
              & "a.porc_descuento,importe_subtotal=abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
              & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
              & "            else (case j.codigo_moneda when '01' then a.importe_subtotal else (j.tipo_cambio * a.importe_subtotal ) end )       end)  else 0  end))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
              & "importe_inafecto=(case when a.flag_inafecto='S' then a.importe_subtotal  else 0 end),cantidad=(CASE WHEN p.flag_notacredito='S' THEN a.cantidad*-1 ELSE a.cantidad END)," _
              & "redondeo=((a.importe_subtotal*(a.porc_impuesto/100))+a.importe_subtotal)-a.importe_total," _
              & "importe_total=abs((CASE WHEN  p.flag_notacredito='S' " _
              & " THEN case when  a.importe_total>0 then (case j.codigo_moneda when '01' then (a.importe_total * -1) else (j.tipo_cambio * (a.importe_total*-1)) end ) else (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total ) end ) end ELSE (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) END))*(case when p.flag_notacredito='S' then -1 else 1 end) ," _
              & "unidad_medida=(select unidad_medida from m_unidadmedida x  with(nolock) where x.codigo_unimed=b.codigo_unimed ) ," _
              & "punto_emision=(select top 1 sucursal from m_sucursales with(nolock)  where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(j.idsucursal,0)) ," _
              & "numero_mes=month(fecha_documento) ," _
              & "numero_dia=day(fecha_documento) ," _
              & "canal=(CASE WHEN EXISTS(SELECT idpersona FROM m_personas_clientes_canal_venta  with(nolock) where idpersona=j.idpersona) then (select canal from CLIENTES_CANAL_VENTA  with(nolock) where idcanal=(SELECT idcanal FROM m_personas_clientes_canal_venta with(nolock) where idpersona=j.idpersona)) else (select top 1 canal from m_canal_negocio  with(nolock) where codigo_canal=(select top 1 codigo_canal from m_auxiliares with(nolock) where idpersona=k.idpersona)) end)   " _
              & ",isnull(importe_descuento,0) as importe_descuento " _
              & ",b.codigo_padre " _
              & ",j.porc_impuesto " _
              & ",a.precio_unitario " _
              & ",j.flag_precio_imponible " _
              & ",p.flag_notacredito " _
              & ",temporada=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
              & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
              & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TEMPORADAS')) " _
              & ",b.codigo_barras " _
              & ",descripcion_padre=(select producto from productos  with(nolock) where codigo_producto = b.codigo_padre) " _
              & ",costo_venta_unit=isnull((select sum(costo_movimiento)/sum(cantidad) from detalle_kardex  with (nolock) where idkardex=dbo.ObtieneIdKardex(a.idtransaccion) and codigo_producto=a.codigo_producto ),0)   " _
              & ",costo_venta=(case when j.flag_notacredito='S' then a.cantidad*-1 else a.cantidad end)*isnull((select sum(costo_movimiento)/sum(cantidad) from detalle_kardex  with(nolock) where idkardex=dbo.ObtieneIdKardex(a.idtransaccion) and codigo_producto=a.codigo_producto ),0)   " _
              & ",coleccion=b.coleccion " _
              & ",tipo_producto=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
              & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
              & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) " _
              & ",origen=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
              & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
              & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) " _
              & ",dias_antiguedad_tienda=(ABS(DATEDIFF(DAY,GETDATE(),ISNULL((SELECT TOP 1 ck.fecha  FROM detalle_kardex dk  with(nolock)" _
              & " inner join cabecera_kardex ck with(nolock) on dk.idkardex = ck.idkardex" _
              & " WHERE  dk.codigo_producto=a.codigo_producto AND ck.idalmacen in (select top 1 idalmacen from m_sucursales  with(nolock) where idsucursal=j.idsucursal) and ck.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  ORDER BY ck.fecha asc) ,(SELECT TOP 1 fecha_inicial  FROM almacenes_saldo_inicial_anio asx with(nolock) " _
              & " WHERE asx.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_producto=a.codigo_producto AND  asx.idalmacen in (select top 1 idalmacen from m_sucursales with(nolock) where idsucursal=j.idsucursal)  ORDER BY anio asc))))) " _
              & ",tipo_compra=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
              & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
              & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO COMPRA')) " _
              & "from detalle_documento a  with(nolock) " _
              & " inner JOIN cabecera_documento j  with(nolock) on a.idtransaccion=j.idtransaccion" _
              & " inner join documentos p with(nolock)  on j.codigo_documento = p.codigo_documento" _
              & " inner join productos b  with(nolock) on  a.codigo_producto=b.codigo_producto" _
              & " left join familia_categorias c  with(nolock) on b.idcategoria=c.idcategoria" _
              & " left join familia_lineas d  with(nolock) on b.idcategoria=d.idcategoria and b.idlinea=d.idlinea" _
              & " LEFT JOIN clientes_vendedores e  with(nolock) on j.idvendedor=e.idvendedor" _
              & " LEFT JOIN m_marcas g with(nolock)  on b.codigo_marca=g.codigo_marca" _
              & " LEFT JOIN familia_sublineas i with(nolock)  on b.idcategoria=i.idcategoria and b.idlinea=i.idlinea and  b.idsublinea=i.idsublinea" _
              & " LEFT JOIN m_personas k with(nolock)  ON j.idpersona=k.idpersona" _
              & " WHERE j.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and j.codigo_estado<>'05' and j.codigo_documento<>'006' and j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Inicio.Date) _
              & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and a.codigo_producto<>'' "

        ' The filter is appended before the idpersona condition. Both are ANDed onto the base
        ' WHERE clause, so their order has no effect on the result.
        If filtro <> "" Then
            Str_Sql = Str_Sql & " and " & filtro
        End If
        ' idpersona is quoted as text in the comparison. A value of 0 skips this condition
        ' entirely.
        If idpersona <> 0 Then
            Str_Sql = Str_Sql & " and j.idpersona = '" & idpersona & "'"
        End If

        ' OPTION (FORCE ORDER) makes SQL Server keep the join order written in the FROM clause.
        ' Reordering the joins above therefore changes the execution plan.
        Str_Sql = Str_Sql & " option (force order)"

        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        Dim Table As New DataTable
        Dim Nueva_Tabla As New DataTable
        Dim Lista_Descuentos As ArrayList
        Dim Fila_Descuento As DataRow
        Dim Descuento_Agregado As Boolean
        Try
            Cmd.CommandTimeout = 100000000
            Table = db.ExecuteDataSet(Cmd).Tables(0)
            Nueva_Tabla = Table.Copy

            'Quitamos los documentos que solo son de descuento
            Lista_Descuentos = New ArrayList
            Descuento_Agregado = False
            ' Uses the same snapshot loop as AnalisisDistribucion. This version also copies
            ' document, date, number, type, seller, customer, identity, channel and month/day onto
            ' the discount row, so it groups with its document in reports.
            For Each Fila As DataRow In Table.Select
                If Math.Abs(Fila.Item("importe_descuento")) > 0 Then
                    For Each Valor As String In Lista_Descuentos
                        If Valor = Fila.Item("documento") Then
                            Descuento_Agregado = True
                            Exit For
                        End If
                    Next

                    If Descuento_Agregado = True Then
                        Descuento_Agregado = False
                    Else
                        '#### Agrego la linea del Descuento
                        Fila_Descuento = Table.NewRow
                        ' Copying these header columns keeps the discount row inside the same
                        ' date, customer and channel groups as the original document. Product-side
                        ' descriptive columns are set to "DESCUENTO".
                        Fila_Descuento.Item("punto_emision") = Fila.Item("punto_emision")
                        Fila_Descuento.Item("producto") = "DESCUENTO"
                        Fila_Descuento.Item("descripcion_padre") = "DESCUENTO"
                        Fila_Descuento.Item("codigo_producto") = "DESCUENTO"
                        Fila_Descuento.Item("codigo_padre") = "DESCUENTO"
                        Fila_Descuento.Item("fecha_documento") = Fila.Item("fecha_documento")
                        Fila_Descuento.Item("fecha_documento2") = Fila.Item("fecha_documento2")
                        Fila_Descuento.Item("numero_documento") = Fila.Item("numero_documento")
                        Fila_Descuento.Item("numero_serie") = Fila.Item("numero_serie")
                        Fila_Descuento.Item("tipo_documento") = Fila.Item("tipo_documento")
                        Fila_Descuento.Item("categoria") = "DESCUENTO"
                        Fila_Descuento.Item("linea") = "DESCUENTO"
                        Fila_Descuento.Item("sublinea") = "DESCUENTO"
                        Fila_Descuento.Item("vendedor") = Fila.Item("vendedor")
                        Fila_Descuento.Item("persona") = Fila.Item("persona")
                        Fila_Descuento.Item("documento") = Fila.Item("documento")
                        Fila_Descuento.Item("cantidad") = 0
                        ' Uses the same subtotal rule as AnalisisDistribucion. The discount is
                        ' taken net of tax only when flag_precio_imponible is "N", and otherwise
                        ' it is just negated.
                        Fila_Descuento.Item("importe_subtotal") = IIf(Fila.Item("flag_precio_imponible") = "N", Fila.Item("importe_descuento") / (1 + (Fila.Item("porc_impuesto") / 100)) * IIf(Fila.Item("flag_notacredito") = "S", 1, -1), Fila.Item("importe_descuento") * -1)
                        ' The absolute value is applied before signing, so the result depends only
                        ' on the credit-note flag. For example, a discount of 20 becomes -20 on a
                        ' sale and 20 on a credit note.
                        Fila_Descuento.Item("importe_total") = IIf(Fila.Item("flag_notacredito") = "S", Math.Abs(Fila.Item("importe_descuento")), Math.Abs(Fila.Item("importe_descuento")) * -1)
                        Fila_Descuento.Item("importe_impuesto") = Fila_Descuento.Item("importe_total") - Fila_Descuento.Item("importe_subtotal")
                        Fila_Descuento.Item("numero_identidad") = Fila.Item("numero_identidad")
                        Fila_Descuento.Item("canal") = Fila.Item("canal")
                        Fila_Descuento.Item("numero_mes") = Fila.Item("numero_mes")
                        Fila_Descuento.Item("numero_dia") = Fila.Item("numero_dia")

                        'fin 
                        Table.Rows.Add(Fila_Descuento)
                        ' The label is stored after the row is added, so a later line with the
                        ' same documento is skipped.
                        Lista_Descuentos.Add(Fila.Item("documento"))
                    End If
                    '#### Fin
                End If
            Next

            Table.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Table
    End Function
    ''' <summary>
    ''' Executes stored procedure USP_CONSULTA_AVANCE_META2 with year, month, company and branch as
    ''' positional arguments and returns its first result set.
    ''' </summary>
    Public Shared Function avanceMes(anio As Integer, mes As Integer, idempresa As Integer, idsucursal As Integer) As DataTable
        Dim Str_Sql As String = "exec USP_CONSULTA_AVANCE_META2 " & anio & "," & mes & "," & idempresa & "," & idsucursal & ""
        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        Try
            Cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stores the version string for a branch in SUCURSALES_VERSIONES: it updates the existing row
    ''' or inserts a new one, stamping GETDATE(). Both arguments are untyped and converted to text
    ''' with &amp; "", so Nothing becomes an empty string. It returns True only when exactly one row
    ''' was affected, and otherwise rolls back and returns False.
    ''' </summary>
    Public Shared Function Grabar_Version(idsucursal, version) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Str_Sql As String
        Try
            Using Cn As DbConnection = db.CreateConnection
                Cn.Open()
                Dim Transaccion As DbTransaction = Cn.BeginTransaction
                Try


                    ' The existence check runs inside the same transaction as the following write,
                    ' so the update-or-insert decision and the write share one connection.
                    Str_Sql = "SELECT idsucursal FROM SUCURSALES_VERSIONES WHERE idsucursal=@idsucursal "

                    Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
                    db.AddInParameter(Cmd, "@idsucursal", DbType.String, idsucursal & "")
                    Cmd.CommandTimeout = 100000000
                    ' Only HasRows is inspected, so several matching rows still choose UPDATE.
                    ' That UPDATE then affects more than one row, fails the equals-1 test and is
                    ' rolled back.
                    Using Reader As DbDataReader = db.ExecuteReader(Cmd, Transaccion)
                        If Reader.HasRows Then
                            Str_Sql = "UPDATE SUCURSALES_VERSIONES  SET version=@version" _
                                & ",fecha=GETDATE()" _
                            & "WHERE IDSUCURSAL = @idsucursal"
                        Else
                            Str_Sql = "INSERT INTO SUCURSALES_VERSIONES (idsucursal,version,fecha) VALUES (@idsucursal,@version,getdate())"
                        End If
                        ' The reader must be closed before the next command runs on the same
                        ' connection, since only one open reader per connection is allowed without
                        ' MARS.
                        Reader.Close()
                    End Using

                    Cmd.Dispose()
                    ' A new command is built for the chosen statement. Both statements use the
                    ' same two parameters, so the binding code is shared.
                    Cmd = db.GetSqlStringCommand(Str_Sql)
                    db.AddInParameter(Cmd, "@idsucursal", DbType.String, idsucursal & "")
                    db.AddInParameter(Cmd, "@version", DbType.String, version & "")
                    Cmd.CommandTimeout = 100000000
                    ' Commits only when the row count is exactly 1. Any other count, including 0,
                    ' is rolled back and returns False without an exception.
                    If db.ExecuteNonQuery(Cmd, Transaccion) = 1 Then
                        Transaccion.Commit()
                        Return True
                    Else
                        Transaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Database errors roll back inside the using block. The outer catch then wraps
                    ' the message once more before it reaches the caller.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Extends Listar_Analisis_Ventas with idcanal, geographic department, province and district,
    ''' area, zone, module, purchase code and supplier columns, some read from tables in other
    ''' databases named in the query. It wraps the whole query as derived table XYZ so that filtro2
    ''' can filter on these computed aliases. Unlike the other methods, filtro is appended with no "
    ''' and " prefix, and FLAG_SALDO_ANTERIOR 'S' headers are excluded.
    ''' </summary>
    Public Shared Function Listar_Analisis_Ventas2(Fecha_Inicio As Date, Fecha_Fin As Date, idpersona As Integer, filtro As String, filtro2 As String) As DataTable
        ' Department and province are resolved by truncating the customer's ubigeo code and
        ' padding it with zeros: '150132' gives '150000' for department and '150100' for province.
        ' Season now comes from a LEFT JOIN on derived table x, so a product with several season
        ' items returns one line row per item. Cost uses every kardex id returned by
        ' dbo.ObtieneIdKardexV2 for the transaction.
        Dim Str_Sql As String = "select *  from ( SELECT fecha_documento=CONVERT(char(10), j.fecha_documento,103),fecha_documento2=fecha_documento,a.codigo_producto,b.producto,c.categoria,d.linea,e.vendedor,g.marca,i.sublinea,k.numero_identidad," _
 & "persona=k.persona+' '+(case when isnull(k.minicodigo,'')<>'' then '- '+k.minicodigo else '' end) ," _
 & "documento=p.abreviado +' '+ dbo.formatnum(j.numero_serie,'000') +'-'+ dbo.formatnum(j.numero_documento,'0000000') ," _
 & "tipo_documento=p.abreviado ," _
 & "numero_documento=dbo.formatnum(j.numero_documento,'0000000'),numero_serie=dbo.formatnum(j.numero_serie,'000')," _
 & "importe_impuesto= (abs((CASE WHEN  p.flag_notacredito='S' THEN case when  a.importe_total>0 then (case j.codigo_moneda when '01' then (a.importe_total*-1) else (j.tipo_cambio*(a.importe_total*-1)) end ) else (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) end ELSE (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) END))*(case when p.flag_notacredito='S' then -1 else 1 end)) - " _
 & "abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
 & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
 & "            else (case j.codigo_moneda when '01' then a.importe_subtotal else (j.tipo_cambio * a.importe_subtotal) end )       end)  else 0  end ))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
 & "a.porc_descuento,importe_subtotal=abs((case when a.flag_inafecto='N' then (case when j.flag_pos='S'" _
 & "            then (cantidad*(precio_unitario-(precio_unitario*(a.porc_descuento/100))))/(1+(j.porc_impuesto/100))" _
 & "            else (case j.codigo_moneda when '01' then a.importe_subtotal else (j.tipo_cambio * a.importe_subtotal ) end )       end)  else 0  end))*(case when p.flag_notacredito='S' then -1 else 1 end)," _
 & "importe_inafecto=(case when a.flag_inafecto='S' then a.importe_subtotal  else 0 end),cantidad=(CASE WHEN p.flag_notacredito='S' THEN a.cantidad*-1 ELSE a.cantidad END)," _
 & "redondeo=((a.importe_subtotal*(a.porc_impuesto/100))+a.importe_subtotal)-a.importe_total," _
 & "importe_total=abs((CASE WHEN  p.flag_notacredito='S' " _
 & " THEN case when  a.importe_total>0 then (case j.codigo_moneda when '01' then (a.importe_total * -1) else (j.tipo_cambio * (a.importe_total*-1)) end ) else (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total ) end ) end ELSE (case j.codigo_moneda when '01' then a.importe_total else (j.tipo_cambio * a.importe_total) end ) END))*(case when p.flag_notacredito='S' then -1 else 1 end) ," _
 & "unidad_medida=(select unidad_medida from m_unidadmedida x  with(nolock) where x.codigo_unimed=b.codigo_unimed ) ," _
 & "punto_emision=(select top 1 sucursal from m_sucursales with(nolock)  where idsucursal=isnull(j.idsucursal,0)) ," _
 & "numero_mes=month(fecha_documento) ," _
 & "numero_dia=day(fecha_documento) ," _
 & "canal=(CASE WHEN EXISTS(SELECT idpersona FROM m_personas_clientes_canal_venta  with(nolock) where idpersona=j.idpersona) then (select canal from CLIENTES_CANAL_VENTA  with(nolock) where idcanal=(SELECT idcanal FROM m_personas_clientes_canal_venta with(nolock) where idpersona=j.idpersona)) else (select top 1 canal from m_canal_negocio  with(nolock) where codigo_canal=(select top 1 codigo_canal from m_auxiliares with(nolock) where idpersona=k.idpersona)) end)   " _
  & ",idcanal=(CASE WHEN EXISTS(SELECT idpersona FROM m_personas_clientes_canal_venta  with(nolock) where idpersona=j.idpersona) then (select idcanal from CLIENTES_CANAL_VENTA  with(nolock) where idcanal=(SELECT idcanal FROM m_personas_clientes_canal_venta with(nolock) where idpersona=j.idpersona)) else (select top 1 convert(int,codigo_canal) from m_canal_negocio  with(nolock) where codigo_canal=(select top 1 codigo_canal from m_auxiliares with(nolock) where idpersona=k.idpersona)) end)   " _
           & ",isnull(importe_descuento,0) as importe_descuento " _
           & ",b.codigo_padre " _
           & ",j.porc_impuesto " _
           & ",a.precio_unitario " _
           & ",j.flag_precio_imponible " _
           & ",p.flag_notacredito " _
           & ",x.item as temporada " _
           & ",b.codigo_barras " _
           & ",descripcion_padre=(select producto from productos  with(nolock) where codigo_producto = b.codigo_padre) " _
           & ",costo_venta_unit=isnull((select sum(costo_movimiento)/sum(cantidad) from detalle_kardex  with (nolock) WHERE IDKARDEX In(Select IdKardex From dbo.ObtieneIdKardexV2(a.IDTRANSACCION)) and codigo_producto=a.codigo_producto ),0)   " _
           & ",costo_venta=(case when j.flag_notacredito='S' then a.cantidad*-1 else a.cantidad end)*isnull((select sum(costo_movimiento)/sum(cantidad) from detalle_kardex  with(nolock) WHERE IDKARDEX In(Select IdKardex From dbo.ObtieneIdKardexV2(a.IDTRANSACCION)) and codigo_producto=a.codigo_producto ),0)   " _
           & ",coleccion=b.coleccion " _
           & ",tipo_producto=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
           & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
           & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO PRODUCTO')) " _
           & ",origen=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
           & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
           & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='HECHO EN')) " _
           & ",dias_antiguedad_tienda=(ABS(DATEDIFF(DAY,GETDATE(),ISNULL((SELECT TOP 1 ck.fecha  FROM detalle_kardex dk  with(nolock)" _
           & " inner join cabecera_kardex ck with(nolock) on dk.idkardex = ck.idkardex" _
           & " WHERE  dk.codigo_producto=a.codigo_producto AND ck.idalmacen in (select top 1 idalmacen from m_sucursales  with(nolock) where idsucursal=j.idsucursal) and ck.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  ORDER BY ck.fecha asc) ,(SELECT TOP 1 fecha_inicial  FROM almacenes_saldo_inicial_anio asx with(nolock) " _
           & " WHERE asx.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_producto=a.codigo_producto AND  asx.idalmacen in (select top 1 idalmacen from m_sucursales with(nolock) where idsucursal=j.idsucursal)  ORDER BY anio asc))))) " _
           & ",tipo_compra=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " _
           & "inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " _
           & "where ax.codigo_producto = a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TIPO COMPRA')) " _
           & ",departamento=(select UBICACION_GEOGRAFICA from [torberio_faro].[dbo].M_UBICACION_GEOGRAFICA  WITH (nolock)  where CODIGO_UBIGEO_REAL = (select substring(CODIGO_UBIGEO_REAL,1,2) from [torberio_faro].[dbo].M_UBICACION_GEOGRAFICA   WITH (nolock) where CODIGO_UBIGEO=(select ubigeo from [torberio_faro].[dbo].M_PERSONAS   WITH (nolock) where idpersona=j.idpersona))+'0000' )" _
           & ",provincia=(select UBICACION_GEOGRAFICA from [torberio_faro].[dbo].M_UBICACION_GEOGRAFICA  WITH (nolock)  where CODIGO_UBIGEO_REAL = (select substring(CODIGO_UBIGEO_REAL,1,4) from [torberio_faro].[dbo].M_UBICACION_GEOGRAFICA   WITH (nolock) where CODIGO_UBIGEO=(select ubigeo from [torberio_faro].[dbo].M_PERSONAS   WITH (nolock) where idpersona=j.idpersona))+'00' )" _
           & ",distrito=(select UBICACION_GEOGRAFICA from [torberio_faro].[dbo].M_UBICACION_GEOGRAFICA  WITH (nolock)  where CODIGO_UBIGEO=(select ubigeo from [torberio_faro].[dbo].M_PERSONAS   WITH (nolock) where idpersona=j.idpersona) )" _
           & ",area=(select AREA from [torberio_faro].[dbo].PLANIFICACION_AREA f  WITH (nolock)  inner join [torberio_faro].[dbo].M_PERSONAS b   WITH (nolock) on f.IDZONA=b.IDZONA and f.IDAREA=b.IDAREA where b.IDPERSONA=j.idpersona)" _
           & ",zona=(select ZONA from [torberio_faro].[dbo].PLANIFICACION_ZONA f  WITH (nolock)  inner join [torberio_faro].[dbo].M_PERSONAS b   WITH (nolock) on f.IDZONA=b.IDZONA where b.IDPERSONA=j.idpersona)" _
           & ",modulo=(select MODULO from [torberio_faro].[dbo].PLANIFICACION_MODULO f  WITH (nolock)  inner join [torberio_faro].[dbo].M_PERSONAS b   WITH (nolock) on f.IDZONA=b.IDZONA and f.IDAREA=b.IDAREA and f.IDMODULO=b.IDMODULO where b.IDPERSONA=j.idpersona)" _
           & ",codigo_compra=(select codigo_compra=ISNULL(codigo_compra,'') from productos_compras xx with (nolock) where xx.codigo_producto=a.CODIGO_PRODUCTO)" _
           & ",proveedor = ( select dlp.proveedor from [torberio_faro_reporting].[dbo].datamart_logistica_productos dlp with (nolock) where dlp.codigo_producto = a.codigo_producto)" _
           & " from detalle_documento a  with(nolock) " _
           & " inner JOIN cabecera_documento j  with(nolock) on a.idtransaccion=j.idtransaccion" _
           & " inner join documentos p with(nolock)  on j.codigo_documento = p.codigo_documento" _
           & " inner join productos b  with(nolock) on  a.codigo_producto=b.codigo_producto" _
           & " left join familia_categorias c  with(nolock) on b.idcategoria=c.idcategoria" _
           & " left join familia_lineas d  with(nolock) on b.idcategoria=d.idcategoria and b.idlinea=d.idlinea" _
           & " LEFT JOIN clientes_vendedores e  with(nolock) on j.idvendedor=e.idvendedor" _
           & " LEFT JOIN m_marcas g with(nolock)  on b.codigo_marca=g.codigo_marca" _
           & " LEFT JOIN familia_sublineas i with(nolock)  on b.idcategoria=i.idcategoria and b.idlinea=i.idlinea and  b.idsublinea=i.idsublinea" _
           & " LEFT JOIN m_personas k with(nolock)  ON j.idpersona=k.idpersona" _
           & " LEFT join ( select ax.codigo_producto,bx.item " _
           & " from productos_caracteristicas ax  WITH (nolock) " _
           & " inner join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem" _
           & " where  idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TEMPORADAS') ) x on a.codigo_producto=x.codigo_producto" _
           & " WHERE j.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and j.codigo_estado<>'05' and j.codigo_documento<>'006' and isnull(j.FLAG_SALDO_ANTERIOR,'N')='N' and j.fecha_documento between '" & Definiciones.MiFecha(Fecha_Inicio.Date) _
           & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and a.codigo_producto<>'' "

        ' filtro goes in verbatim, so callers must supply their own leading " and ". It can only
        ' reference aliases from the inner FROM clause.
        If filtro <> "" Then
            Str_Sql = Str_Sql & filtro
        End If
        If idpersona <> 0 Then
            Str_Sql = Str_Sql & " and j.idpersona = '" & idpersona & "'"
        End If

        ' Closes the derived table. "where 1=1" lets filtro2 always start with " and " whether or
        ' not it is empty.
        Str_Sql = Str_Sql & ") XYZ where 1=1 "

        ' filtro2 is applied to XYZ's output columns, so it can test computed values such as
        ' canal, departamento or costo_venta that the inner WHERE cannot see.
        If filtro2 <> "" Then
            Str_Sql = Str_Sql & filtro2
        End If

        ' The force-order hint is appended after the outer WHERE and applies to the whole
        ' statement, including the derived table.
        Str_Sql = Str_Sql & " option (force order)"

        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        Dim Table As New DataTable
        Dim Nueva_Tabla As New DataTable
        Dim Lista_Descuentos As ArrayList
        Dim Fila_Descuento As DataRow
        Dim Descuento_Agregado As Boolean
        Try
            Cmd.CommandTimeout = 100000000

            Table = db.ExecuteDataSet(Cmd).Tables(0)
            Nueva_Tabla = Table.Copy

            'Quitamos los documentos que solo son de descuento
            Lista_Descuentos = New ArrayList
            Descuento_Agregado = False
            ' This loop is the same discount-row pass as in Listar_Analisis_Ventas. It runs on the
            ' filtered outer result, so filtro2 can remove lines before any discount row is
            ' generated.
            For Each Fila As DataRow In Table.Select
                If Math.Abs(Fila.Item("importe_descuento")) > 0 Then
                    For Each Valor As String In Lista_Descuentos
                        If Valor = Fila.Item("documento") Then
                            Descuento_Agregado = True
                            Exit For
                        End If
                    Next

                    If Descuento_Agregado = True Then
                        Descuento_Agregado = False
                    Else
                        '#### Agrego la linea del Descuento
                        Fila_Descuento = Table.NewRow
                        Fila_Descuento.Item("punto_emision") = Fila.Item("punto_emision")
                        Fila_Descuento.Item("producto") = "DESCUENTO"
                        Fila_Descuento.Item("descripcion_padre") = "DESCUENTO"
                        Fila_Descuento.Item("codigo_producto") = "DESCUENTO"
                        Fila_Descuento.Item("codigo_padre") = "DESCUENTO"
                        Fila_Descuento.Item("fecha_documento") = Fila.Item("fecha_documento")
                        Fila_Descuento.Item("fecha_documento2") = Fila.Item("fecha_documento2")
                        Fila_Descuento.Item("numero_documento") = Fila.Item("numero_documento")
                        Fila_Descuento.Item("numero_serie") = Fila.Item("numero_serie")
                        Fila_Descuento.Item("tipo_documento") = Fila.Item("tipo_documento")
                        Fila_Descuento.Item("categoria") = "DESCUENTO"
                        Fila_Descuento.Item("linea") = "DESCUENTO"
                        Fila_Descuento.Item("sublinea") = "DESCUENTO"
                        Fila_Descuento.Item("vendedor") = Fila.Item("vendedor")
                        Fila_Descuento.Item("persona") = Fila.Item("persona")
                        Fila_Descuento.Item("documento") = Fila.Item("documento")
                        Fila_Descuento.Item("cantidad") = 0
                        ' The net-of-tax division applies only when flag_precio_imponible is "N".
                        ' For example, a discount of 5.9 at 18% on a sale gives -5.
                        Fila_Descuento.Item("importe_subtotal") = IIf(Fila.Item("flag_precio_imponible") = "N", Fila.Item("importe_descuento") / (1 + (Fila.Item("porc_impuesto") / 100)) * IIf(Fila.Item("flag_notacredito") = "S", 1, -1), Fila.Item("importe_descuento") * -1)
                        ' The absolute discount is signed by the credit-note flag. With 5.9 this
                        ' gives -5.9, and the tax on the next line becomes -0.9.
                        Fila_Descuento.Item("importe_total") = IIf(Fila.Item("flag_notacredito") = "S", Math.Abs(Fila.Item("importe_descuento")), Math.Abs(Fila.Item("importe_descuento")) * -1)
                        Fila_Descuento.Item("importe_impuesto") = Fila_Descuento.Item("importe_total") - Fila_Descuento.Item("importe_subtotal")
                        Fila_Descuento.Item("numero_identidad") = Fila.Item("numero_identidad")
                        Fila_Descuento.Item("canal") = Fila.Item("canal")
                        Fila_Descuento.Item("numero_mes") = Fila.Item("numero_mes")
                        Fila_Descuento.Item("numero_dia") = Fila.Item("numero_dia")

                        'fin 
                        Table.Rows.Add(Fila_Descuento)
                        Lista_Descuentos.Add(Fila.Item("documento"))
                    End If
                    '#### Fin
                End If
            Next

            Table.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Table
    End Function
    ''' <summary>
    ''' Returns one row per DESCUENTOS_MANUALES_ACCESO entry with CODIGO_ESTADO '01' and the given
    ''' document number. The row is shaped with the column names
    ''' Grabar_Autorizacion_Descuento_Manual reads: IDSUCURSAL comes from AppSettings, IDPERSONA is
    ''' the document number, IDVENDEDOR and IDTRANSACCION are 0, COMENTARIO is blank, and NOMBRES is
    ''' added.
    ''' </summary>
    Public Shared Function AnalizadorHD(ByVal NumeroDocumento As Integer) As DataTable
        Dim Str_Sql As String
        Str_Sql = "SELECT " & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & " as IDSUCURSAL, 0 as IDVENDEDOR, NUMERO_DOCUMENTO as IDPERSONA,0 as IDMOTOR, " & _
                              "'' as DESCRIPCION, 0 as IDTRANSACCION, '' as COMENTARIO ,NOMBRES  " & _
                              "FROM DESCUENTOS_MANUALES_ACCESO WHERE CODIGO_ESTADO='01' AND NUMERO_DOCUMENTO=" & NumeroDocumento
        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
        Try
            Cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Grabar_Autorizacion_Descuento_Manual(TB As DataTable) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Str_Sql As String = ""

        Try
            Using Cn As DbConnection = db.CreateConnection
                Cn.Open()
                Dim Transaccion As DbTransaction = Cn.BeginTransaction
                Try
                    ' The list's current count is used as the next placeholder index. This keeps
                    ' @comentario0, @comentario1 and so on aligned with list positions when the
                    ' values are bound.
                    Dim Comentarios As New List(Of Object)
                    For Each Fila As DataRow In TB.Rows
                        Str_Sql = Str_Sql & " insert into DESCUENTOS_MANUALES_HISTORIAL (" _
                                & "IDSUCURSAL,IDVENDEDOR,IDPERSONA,IDTRANSACCION,COMENTARIO)  " _
                                & "values ( " & Fila.Item("IDSUCURSAL") & "," & Fila.Item("IDVENDEDOR") & "," & Fila.Item("IDPERSONA") & "," & Fila.Item("IDTRANSACCION") & ",@comentario" & Comentarios.Count & " )"
                        ' Concatenating with "" turns a Nothing comment into an empty string
                        ' before binding. The list grows by exactly one entry per input row.
                        Comentarios.Add(Fila.Item("COMENTARIO") & "")
                    Next

                    Dim Cmd As DbCommand = db.GetSqlStringCommand(Str_Sql)
                    For Indice As Integer = 0 To Comentarios.Count - 1
                        db.AddInParameter(Cmd, "@comentario" & Indice, DbType.String, Comentarios(Indice))
                    Next
                    Cmd.CommandTimeout = 100000000
                    ' ExecuteNonQuery returns the summed count of all INSERTs in the batch. For
                    ' example, 3 input rows must report 3 affected; any other total rolls back and
                    ' returns False.
                    If db.ExecuteNonQuery(Cmd, Transaccion) = Comentarios.Count Then
                        Transaccion.Commit()
                        Return True
                    Else
                        Transaccion.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Any failure rolls back every insert in the batch together, so a partial
                    ' history is never committed.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
