Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports System.Data.SqlServerCe


Partial Public Class ConsultasStock_DAO

#Region "Bindcard"
    ''' <summary>
    ''' Per-product stock and cost summary for the warehouses in idalmacen between desde and hasta.
    ''' A derived table named Bindcard unions three sources with the same seven columns. The first
    ''' is movements inside the range (entradas, salidas and their costs). The second is net
    ''' movement earlier in the same year (Antes). The third is the yearly opening balance for the
    ''' year of desde (Antes and costo_inicial). The outer query sums them per product. Example:
    ''' Antes rows of 10 and -3 with entradas 6 and salidas 2 give inicial 7 and stock_final 11.
    ''' </summary>
    Public Shared Function bindCard(ByVal idalmacen As String, ByVal idcategoria As Integer, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal desde As Date, ByVal hasta As Date, ByVal Flag_Stock_Cero_Consultas As String, ByVal codigo_producto As String, ByVal costo As Boolean) As DataTable
        Dim Consulta As String = "select "
        ' costo_inicial adds a correlated subquery to the opening-balance cost. It sums the signed
        ' cost of nonzero-cost movements from the first day of desde's year to the day before
        ' desde: entries positive, exits negative, plus every costo_ajuste. The range branch keeps
        ' only lines with nonzero costo_movimiento, so zero-cost lines never reach entradas or
        ' salidas, while the Antes branch counts every line. idalmacen is inserted inside IN ( ...
        ' ) in each branch, so it must already be a comma-separated SQL list.
        Consulta += " Bindcard.codigo_producto,p.producto " _
               & ",SUM(Bindcard.antes) as inicial" _
               & ",SUM(Bindcard.Entradas) as entradas" _
               & ",SUM(Bindcard.Salidas) as salidas " _
               & " ,stock_final=sum(Bindcard.antes)+sum(Bindcard.entradas)-sum(Bindcard.salidas) " _
               & ",categoria=isnull(categoria,'NO DEFINIDO') " _
               & ",linea=isnull(linea,'NO DEFINIDO')" _
               & ",sublinea=isnull(sublinea,'NO DEFINIDO') " _
               & ",unidad_medida=d.abreviado " _
               & ",e.marca  " _
               & ",almacen='' " _
               & ",costo_inicial=sum(costo_inicial)+isnull((select isnull(sum(case when m.entrada_salida='E' then costo_movimiento else costo_movimiento*-1 end),0)+sum(isnull(costo_ajuste,0)) " _
               & "from detalle_kardex d with (nolock) " _
               & "inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX " _
               & "inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento " _
               & "where isnull(costo_movimiento,0)<>0 and d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' and c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
               & "and (idalmacen in ( " & idalmacen & " )) and c.FECHA between '" & desde.Year & "0101' and '" & Definiciones.MiFecha(DateAdd(DateInterval.Day, -1, desde)) & "' and codigo_producto=p.codigo_producto ),0) " _
               & ",costo_entrada=sum(costo_entrada) " _
               & ",costo_salida=sum(costo_salida) " _
               & "from ( select d.CODIGO_PRODUCTO,Antes=0 ,Entradas=sum(case when m.ENTRADA_SALIDA ='E' then CANTIDAD else 0 end) ,Salidas=sum(case when m.ENTRADA_SALIDA ='S' then CANTIDAD else 0 end) ,costo_inicial=0,costo_entrada=sum(case when m.entrada_salida='E' then costo_movimiento+isnull(costo_ajuste,0) else 0 end),costo_salida=sum(case when m.entrada_salida='S' then costo_movimiento+isnull(costo_ajuste,0) else 0 end) " _
               & "from detalle_kardex d with (nolock)" _
               & "inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX " _
               & "inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento " _
               & "where isnull(costo_movimiento,0)<>0 and d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' and c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' " _
               & "and (idalmacen in ( " & idalmacen & " )) and c.FECHA between '" & Definiciones.MiFecha(desde) & "' and '" & Definiciones.MiFecha(hasta) & "' group by d.CODIGO_PRODUCTO " _
               & "union all " _
               & "Select d.CODIGO_PRODUCTO ,Antes=sum(CANTIDAD*(case when m.ENTRADA_SALIDA ='E' then 1 else -1 end)) " _
               & ",Entradas=0 " _
               & ",Salidas=0 " _
               & ",costo_inicial=0,costo_entrada=0 " _
               & ",costo_salida=0 " _
               & "from detalle_kardex d with (nolock) " _
               & "inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX " _
               & "inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento " _
               & "where d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' and c.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and (idalmacen in (" & idalmacen & ")) and c.FECHA<'" & Definiciones.MiFecha(desde) & "' and year(c.fecha)=year('" & Definiciones.MiFecha(desde) & "') group by d.CODIGO_PRODUCTO " _
               & "union all " _
               & "Select s.CODIGO_PRODUCTO " _
               & ",Antes=sum(STOCK_INICIAL) " _
               & ",Entradas=0 " _
               & ",Salidas=0 " _
               & ",costo_inicial=sum(isnull(s.costo_mn,0)) " _
               & ",costo_entrada=0 " _
               & ",costo_salida=0 " _
               & "from ALMACENES_SALDO_INICIAL_ANIO s with (nolock) " _
               & "where s.CODIGO_ESTADO<>'05' and s.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  and (idalmacen in (" & idalmacen & ")) and anio=year('" & Definiciones.MiFecha(desde) & "') group by s.CODIGO_PRODUCTO " _
               & ") as Bindcard " _
               & "inner join productos p with (nolock) on p.codigo_producto=Bindcard.codigo_producto " _
               & "left join familia_categorias a  with (nolock) on p.idcategoria=a.idcategoria " _
               & "left join familia_lineas b  with (nolock) on b.idcategoria=p.idcategoria and b.idlinea=p.idlinea " _
               & "left join familia_sublineas c  with (nolock) on p.idcategoria=c.idcategoria and p.idlinea=c.idlinea and p.idsublinea=c.idsublinea " _
               & "left join m_unidadmedida d with (nolock) on p.codigo_unimed=d.codigo_unimed " _
               & "left join m_marcas e with (nolock) on p.codigo_marca=e.codigo_marca " _
               & "where 1=1 "

        ' An empty product code means no restriction. Otherwise the result narrows to that product
        ' through a bound parameter.
        If codigo_producto <> "" Then
            Consulta &= " and p.codigo_producto=@codigo_producto"
        End If
        ' Zero means any category. Any other value is compared with a.idcategoria, so this filter
        ' drops products that have no familia_categorias row, because their left-joined value is
        ' null.
        If idcategoria <> 0 Then Consulta &= " and a.idcategoria='" & idcategoria & "' "

        ' The line condition comes from Definiciones.Concatenar, built over the given codes
        ' against column idlinea of alias b. A null or empty array adds nothing.
        If Not IsNothing(Codigo_Linea) Then
            If Codigo_Linea.Length > 0 Then
                Consulta &= Definiciones.Concatenar(Codigo_Linea, "b", "idlinea", True, "S") & " "
            End If
        End If

        If Filtro <> "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo Then
                Consulta &= "AND (p.codigo_producto LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Descripcion Then
                Consulta &= "AND (p.producto LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Cod_de_Barra Then
                Consulta &= "AND (p.codigo_barras LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Todos Then
                Consulta &= "AND (p.codigo_producto LIKE '%' + @Filtro + '%' OR p.producto LIKE '%' + @Filtro + '%' OR p.codigo_barras LIKE '%' + @Filtro + '%') "
            End If
        End If

        ' Grouping by the descriptive columns as well as the code lets names appear unaggregated
        ' in the select list. almacen is returned as an empty string, since rows of every listed
        ' warehouse are merged per product.
        Consulta &= " group by Bindcard.codigo_producto ,p.CODIGO_PRODUCTO,producto ,categoria ,linea ,sublinea ,d.abreviado ,e.marca "

        Dim cm As DbCommand
        Dim db As SqlDatabase

        Try
            db = New SqlDatabase(General.Conexion())
            cm = db.GetSqlStringCommand(Consulta)
            ' Parameters are added under the same non-empty tests that put their placeholders into
            ' the text, so text and parameters stay in step.
            If codigo_producto <> "" Then db.AddInParameter(cm, "@codigo_producto", DbType.String, codigo_producto)
            If Filtro <> "" Then db.AddInParameter(cm, "@Filtro", DbType.String, Filtro)
            cm.CommandTimeout = 100000000
            ' Only the first table of the result set is returned. Any failure is rethrown as a
            ' plain Exception that keeps just the message.
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same stock summary as bindCard, but no costo_inicial column is returned. None of the three
    ''' branches restricts by the idempresa app setting, so every stored row of the listed
    ''' warehouses is summed whatever its company. Otherwise the rules match: inicial is the yearly
    ''' balance plus earlier net movement, and stock_final is inicial + entradas - salidas.
    ''' </summary>
    Public Shared Function bindCardLight(ByVal idalmacen As String, ByVal idcategoria As Integer, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal desde As Date, ByVal hasta As Date, ByVal Flag_Stock_Cero_Consultas As String, ByVal codigo_producto As String, ByVal costo As Boolean) As DataTable
        Dim Consulta As String = "select "
        ' costo_inicial is still produced in each branch of the derived table so the union keeps
        ' seven matching columns, but the outer select never reads it.
        Consulta += " Bindcard.codigo_producto,p.producto " _
               & ",SUM(Bindcard.antes) as inicial" _
               & ",SUM(Bindcard.Entradas) as entradas" _
               & ",SUM(Bindcard.Salidas) as salidas " _
               & " ,stock_final=sum(Bindcard.antes)+sum(Bindcard.entradas)-sum(Bindcard.salidas) " _
               & ",categoria=isnull(categoria,'NO DEFINIDO') " _
               & ",linea=isnull(linea,'NO DEFINIDO')" _
               & ",sublinea=isnull(sublinea,'NO DEFINIDO') " _
               & ",unidad_medida=d.abreviado " _
               & ",e.marca  " _
               & ",almacen='' " _
               & ",costo_entrada=sum(costo_entrada) " _
               & ",costo_salida=sum(costo_salida) " _
               & "from ( select d.CODIGO_PRODUCTO,Antes=0 ,Entradas=sum(case when m.ENTRADA_SALIDA ='E' then CANTIDAD else 0 end) ,Salidas=sum(case when m.ENTRADA_SALIDA ='S' then CANTIDAD else 0 end) ,costo_inicial=0,costo_entrada=sum(case when m.entrada_salida='E' then costo_movimiento+isnull(costo_ajuste,0) else 0 end),costo_salida=sum(case when m.entrada_salida='S' then costo_movimiento+isnull(costo_ajuste,0) else 0 end) " _
               & "from detalle_kardex d with (nolock)" _
               & "inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX " _
               & "inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento " _
               & "where isnull(costo_movimiento,0)<>0 and d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' " _
               & "  and (idalmacen in ( " & idalmacen & " )) and c.FECHA between '" & Definiciones.MiFecha(desde) & "' and '" & Definiciones.MiFecha(hasta) & "' group by d.CODIGO_PRODUCTO " _
               & "union all " _
               & "Select d.CODIGO_PRODUCTO ,Antes=sum(CANTIDAD*(case when m.ENTRADA_SALIDA ='E' then 1 else -1 end)) " _
               & ",Entradas=0 " _
               & ",Salidas=0 " _
               & ",costo_inicial=0,costo_entrada=0 " _
               & ",costo_salida=0 " _
               & "from detalle_kardex d with (nolock) " _
               & "inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX " _
               & "inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento " _
               & "where d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' " _
               & "  and (idalmacen in (" & idalmacen & ")) and c.FECHA<'" & Definiciones.MiFecha(desde) & "' and year(c.fecha)=year('" & Definiciones.MiFecha(desde) & "') group by d.CODIGO_PRODUCTO " _
               & "union all " _
               & "Select s.CODIGO_PRODUCTO " _
               & ",Antes=sum(STOCK_INICIAL) " _
               & ",Entradas=0 " _
               & ",Salidas=0 " _
               & ",costo_inicial=sum(isnull(s.costo_mn,0)) " _
               & ",costo_entrada=0 " _
               & ",costo_salida=0 " _
               & "from ALMACENES_SALDO_INICIAL_ANIO s with (nolock) " _
               & "where s.CODIGO_ESTADO<>'05' " _
               & "   and (idalmacen in (" & idalmacen & ")) and anio=year('" & Definiciones.MiFecha(desde) & "') group by s.CODIGO_PRODUCTO " _
               & ") as Bindcard " _
               & "inner join productos p with (nolock) on p.codigo_producto=Bindcard.codigo_producto " _
               & "left join familia_categorias a  with (nolock) on p.idcategoria=a.idcategoria " _
               & "left join familia_lineas b  with (nolock) on b.idcategoria=p.idcategoria and b.idlinea=p.idlinea " _
               & "left join familia_sublineas c  with (nolock) on p.idcategoria=c.idcategoria and p.idlinea=c.idlinea and p.idsublinea=c.idsublinea " _
               & "left join m_unidadmedida d with (nolock) on p.codigo_unimed=d.codigo_unimed " _
               & "left join m_marcas e with (nolock) on p.codigo_marca=e.codigo_marca " _
               & "where 1=1 "

        If codigo_producto <> "" Then
            Consulta &= " and p.codigo_producto=@codigo_producto"
        End If
        ' Category, line and search-text filters behave exactly as in bindCard, including dropping
        ' products without a category row when idcategoria is nonzero.
        If idcategoria <> 0 Then Consulta &= " and a.idcategoria='" & idcategoria & "' "

        If Not IsNothing(Codigo_Linea) Then
            If Codigo_Linea.Length > 0 Then
                Consulta &= Definiciones.Concatenar(Codigo_Linea, "b", "idlinea", True, "S") & " "
            End If
        End If

        If Filtro <> "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo Then
                Consulta &= "AND (p.codigo_producto LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Descripcion Then
                Consulta &= "AND (p.producto LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Cod_de_Barra Then
                Consulta &= "AND (p.codigo_barras LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Todos Then
                Consulta &= "AND (p.codigo_producto LIKE '%' + @Filtro + '%' OR p.producto LIKE '%' + @Filtro + '%' OR p.codigo_barras LIKE '%' + @Filtro + '%') "
            End If
        End If

        ' The grouping matches bindCard's, so both functions return one row per product with the
        ' same descriptive columns.
        Consulta &= " group by Bindcard.codigo_producto ,p.CODIGO_PRODUCTO,producto ,categoria ,linea ,sublinea ,d.abreviado ,e.marca "

        Dim cm As DbCommand
        Dim db As SqlDatabase

        Try
            db = New SqlDatabase(General.Conexion())
            cm = db.GetSqlStringCommand(Consulta)
            ' As in bindCard, each parameter is bound only when its placeholder was appended. The
            ' first table of the result is returned, and errors come back as a plain Exception
            ' holding just the message.
            If codigo_producto <> "" Then db.AddInParameter(cm, "@codigo_producto", DbType.String, codigo_producto)
            If Filtro <> "" Then db.AddInParameter(cm, "@Filtro", DbType.String, Filtro)
            cm.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "Analisis_Movimientos_PtoVta"
    ''' <summary>
    ''' Lists individual movement lines between Fecha_Incio and the end of Fecha_Fin, one row per
    ''' detail line with no aggregation. Each row carries product classification, movement name,
    ''' warehouse, and the warehouse and sale document numbers. ingresos holds the quantity for
    ''' movement type '01' and salidas for type '02'. A line of any other type shows zero in both.
    ''' </summary>
    Public Shared Function Analisis_Movimientos_PtoVta(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        ' doc_alm left-pads the series to 3 digits and the number to 7 with zeros: series 5 and
        ' number 123 become the abbreviation followed by 005-0000123. If a value is longer than
        ' its width, REPLICATE gets a negative count and returns NULL, making doc_alm NULL. The
        ' WHERE conditions on c and i drop lines with no matching header or warehouse row, even
        ' though those tables are left-joined.
        Dim Consulta As String = "select a.codigo_producto,b.producto,isnull(d.categoria,'SIN CATEGORIA') as categoria," _
                                & "isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada," _
                                & "c.fecha,c.glosa,a.codigo_movimiento,h.movimiento_almacen," _
                                & "ingresos=case when h.tipo_movimiento_almacen='01' then a.cantidad else 0 end,salidas=case when h.tipo_movimiento_almacen='02' then a.cantidad else 0 end" _
                                & ",c.documento_pos as guia_ingreso" _
                                & ",i.almacen" _
                                & ",p.abreviado+' '+REPLICATE('0', 3 - DATALENGTH(cast(c.numero_serie as varchar(3)))) + cast(c.numero_serie as varchar(3))+'-'+REPLICATE('0', 7 - DATALENGTH(cast(c.numero_documento  as varchar(7)))) + cast(c.numero_documento  as varchar(7)) " _
                                & " as doc_alm,r.abreviado+' '+q.documento as doc_vta" _
                                & ",a.codigo_almacen" _
                                & ",isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,s.generico" _
                                & " from detalle_kardex a  with(nolock)" _
                                & " left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" _
                                & " left join cabecera_kardex c  with(nolock) on a.codigo_empresa=c.codigo_empresa and a.codigo_guia_almacen=c.codigo_guia_almacen and a.codigo_almacen=c.codigo_almacen" _
                                & " left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria" _
                                & " left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea" _
                                & " left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca" _
                                & " left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada" _
                                & " left join m_movimiento_almacenes h  with(nolock) on a.codigo_movimiento=h.codigo_movimiento" _
                                & " left join m_almacenes i  with(nolock) on a.codigo_almacen=i.codigo_almacen and a.codigo_empresa=i.codigo_empresa" _
                                & " left join documentos p  with(nolock) on c.codigo_documento=p.codigo_documento" _
                                & " left join cabecera_documento_caja q  with(nolock) on a.codigo_empresa=q.codigo_empresa and c.codigo_movimiento_caja=q.codigo_movimiento_caja" _
                                & " left join documentos r  with(nolock) on q.codigo_documento=r.codigo_documento" _
                                & " left join m_generico_productos s  with(nolock) on b.codigo_generico=s.codigo_generico and a.codigo_empresa=s.codigo_empresa" _
                                & " where c.codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and c.codigo_estado<>'05' and i.codigo_estado='01' and c.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and c.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' "
        ' Filtro is appended as raw SQL, so it must be a complete condition using the aliases
        ' defined in this query.
        If Filtro <> "" Then
            Consulta &= "and " & Filtro & " "
        End If
        Dim cm As DbCommand
        Dim db As New SqlDatabase(General.Conexion())

        ' The command is created before the Try, so only execution errors are rewrapped into a
        ' plain Exception carrying the message.
        cm = db.GetSqlStringCommand(Consulta)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


End Class
