Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Stateless data-access class whose shared methods each create their own SqlDatabase from
''' General.Conexion(), so no connection or state is shared between calls. Only Nuevo and Actualiza
''' group several statements in one transaction. Every method rethrows failures as a plain
''' System.Exception that carries only the message, so callers never see the original exception
''' type.
''' </summary>
Public Class ProductoNuevo_DAO

#Region " Metodos "
    ''' <summary>
    ''' Returns the product catalog as a DataTable for selection grids, with an added Boolean "ok"
    ''' column preset to False. mostrar_acuerdo switches between the full set of supplier-agreement
    ''' columns and a single importe column of 0. Search text, category and line are bound as
    ''' parameters. Filtro is spliced in as raw SQL after an AND, so it must be a complete predicate
    ''' written against the aliases used in this query (a through h).
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As BusinessEntities.Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Filtro As String, ByVal mostrar_acuerdo As Boolean) As DataTable

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Col As DataColumn
        Dim _Dt_Resultado As DataTable
        Dim Row As DataRow
        Dim Db As SqlDatabase
        ' Each ISNULL turns a missing lookup into display text such as 'SIN CATEGORIA', so these
        ' grid columns never hold DBNull. stock_fecha sums the view's stock for the company id
        ' read from AppSettings. Inside that subquery the alias g means the view; outside it, g is
        ' the brand table joined below. cantidad is a fixed 0.0 column the caller can fill in.
        Dim SQL As String = "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(a.codigo_unimed,'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0.0 AS cantidad,ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g with (nolock) WHERE g.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto),0.0) AS stock_fecha,a.flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,g.marca, comprador=(select nombre from sys_usuarios where codigo_usuario = e.usuario_comprador ) "

        ' Each agreement column is its own correlated subquery limited to header state '01'. These
        ' TOP 1 subqueries have no ORDER BY, so when a product sits in several active agreements
        ' the server decides which row each column reports. Listar_Todos3 and buscarPrecioAcuerdo
        ' instead take the highest idacuerdo. flag_acuerdo is 'S' only when the agreement's
        ' supplier has a non-empty name.
        If mostrar_acuerdo = True Then
            SQL = SQL & ",porc_descuento=(select top 1 isnull(porc_descuento,0) from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx  on acx.idacuerdo = adx.idacuerdo where acx.codigo_estado='01' and codigo_producto=a.codigo_producto) " &
                        ",importe=(select top 1 isnull(importe,0) from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo where acx.codigo_estado='01' and adx.codigo_producto=a.codigo_producto) " &
                        ",proveedor_acuerdo=(select top 1 p.persona from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto) " &
                        ",flag_acuerdo=(select top 1 case when p.persona<>'' then 'S' else 'N' end from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto) " &
                        ",documento=(select top 1 (dbo.FormatNum(acx.idacuerdo,'0000000')) AS documento from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto) " &
                        ",moneda_abreviado=(select top 1 mx.abreviado from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona left join m_moneda mx on acx.codigo_moneda=mx.codigo_moneda where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto) " &
                        ",codigo_moneda=(select top 1 acx.codigo_moneda from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto) "
        Else
            ' Keeps an importe column present in both branches, so callers that read it work
            ' whether or not agreements were requested.
            SQL = SQL & ",importe=0"
        End If

        ' a.codigo_barras is selected a second time here. When the adapter fills the table it
        ' gives the duplicate a numeric suffix (codigo_barras1), so the ISNULL-ed column keeps the
        ' plain name. The left join to auditoria_movimientos with idestado=1 supplies
        ' fecha_registro and usuario_creacion. If more than one such movement exists for an audit
        ' id, the product appears once per movement.
        SQL = SQL &
        ",a.codigo_barras,h.fecha as fecha_registro,usuario_creacion=(select nombre from sys_usuarios where codigo_usuario = h.usuario) FROM productos a with (nolock) LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed=b.codigo_unimed LEFT JOIN m_familia_categorias c with (nolock) ON a.codigo_categoria=c.codigo_categoria LEFT JOIN m_familia_lineas d with (nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea LEFT JOIN m_familia_sublineas e with (nolock) ON a.codigo_categoria=e.codigo_categoria AND a.codigo_linea=e.codigo_linea AND a.codigo_sublinea=e.codigo_sublinea LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto=f.codigo_producto LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca=g.codigo_marca " &
        "Left join auditoria_movimientos h with (nolock) on a.idauditoria = h.idauditoria and idestado=1 " &
        "WHERE NOT a.codigo_producto IS NULL "
        ' A non-empty search text adds a contains match of '%' + text + '%', so "AB" finds "XAB1".
        ' Characters such as % or _ in the text keep their LIKE meaning. Any Tipo_Busqueda value
        ' not listed adds no condition, although the parameter is still bound below.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Producto Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Descripcion Then
                SQL &= "AND (a.producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Compra Then
                SQL &= "AND (f.codigo_compra LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Todos Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%' OR f.codigo_compra LIKE '%' + @filtro_busqueda + '%' OR a.producto LIKE '%' + @filtro_busqueda + '%') "
            End If
        End If
        ' Category and line are exact matches on the product's own codes, not on the joined lookup
        ' tables.
        If Codigo_Categoria <> "" Then
            SQL &= "AND a.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            SQL &= "AND a.codigo_linea=@codigo_linea "
        End If
        ' Appended last and without a trailing space, so nothing else may be concatenated after
        ' it.
        If Filtro <> "" Then
            SQL &= "AND " & Filtro
        End If
        ' Each parameter is bound only under the same non-empty test that added its placeholder. A
        ' placeholder added under a new condition needs an AddInParameter with the same test, or
        ' the command fails on an undeclared variable.
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        If Filtro_Busqueda <> "" Then Db.AddInParameter(SQLCommand, "@filtro_busqueda", DbType.String, Filtro_Busqueda)
        If Codigo_Categoria <> "" Then Db.AddInParameter(SQLCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then Db.AddInParameter(SQLCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        _Dt_Resultado = New DataTable
        Col = New DataColumn
        Try
            ' CommandTimeout is in seconds, so this value lets the query run practically without a
            ' limit.
            SQLCommand.CommandTimeout = 100000000
            ' Only the first result table is used, since the statement returns a single result
            ' set.
            _Dt_Resultado = Db.ExecuteDataSet(SQLCommand).Tables(0)
            ' The ok column does not come from SQL. It is added on the client so the grid can show
            ' a tick box on each row.
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            _Dt_Resultado.Columns.Add(Col)
            _Dt_Resultado.AcceptChanges()
            For Each Row In _Dt_Resultado.Rows
                Row("ok") = False
            Next
            ' Filled rows start Unchanged. Writing False into every row marks them Modified, so
            ' this second AcceptChanges resets them. After that, only the user's own ticks show up
            ' in RowState or GetChanges.
            _Dt_Resultado.AcceptChanges()
            Return _Dt_Resultado
        Catch ex As System.Exception
            ' Only the message survives; the original exception type and inner exception are
            ' dropped.
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Runs the same catalog query as Listar_Todos, but the agreement columns are always present
    ''' and limited to agreements whose header belongs to supplier idpersona. It adds
    ''' codigo_botella, codigo_caja and flag_retornable, and leaves out the buyer, registration date
    ''' and creating-user columns. Search, category, line and Filtro behave exactly as in
    ''' Listar_Todos.
    ''' </summary>
    Public Shared Function Listar_Todos2(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As BusinessEntities.Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Filtro As String, ByVal idpersona As Integer) As DataTable

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Col As DataColumn
        Dim _Dt_Resultado As DataTable
        Dim Row As DataRow
        Dim Db As SqlDatabase
        ' idpersona is written into the text as an integer literal in five subqueries. For a
        ' product with no active agreement from that supplier, porc_descuento, importe,
        ' codigo_moneda, moneda_abreviado and flag_acuerdo come back DBNull, because the isnull
        ' inside each subquery only applies to a row it finds. Example: supplier 15 with an active
        ' agreement at 4.50 gives importe 4.50; a supplier without one gives DBNull.
        Dim SQL As String = "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(a.codigo_unimed,'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0.0 AS cantidad,ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g with (nolock) WHERE g.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto),0.0) AS stock_fecha,a.flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,g.marca" &
        ", (select top 1 isnull(ad.porc_descuento,0) from acuerdo_proveedor_detalle ad left join acuerdo_proveedor_cabecera ac on ac.idacuerdo = ad.idacuerdo where codigo_estado='01' and ad.codigo_producto=a.codigo_producto and ac.idpersona=" & idpersona & ") as porc_descuento" &
        ", (select top 1 isnull(ad.importe,0) from acuerdo_proveedor_detalle ad left join acuerdo_proveedor_cabecera ac on ac.idacuerdo = ad.idacuerdo where codigo_estado='01' and ad.codigo_producto=a.codigo_producto and ac.idpersona=" & idpersona & ") as importe " &
        ",codigo_moneda=(select top 1 acx.codigo_moneda from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & ") " &
        ",moneda_abreviado=(select top 1 mx.abreviado from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona left join m_moneda mx on acx.codigo_moneda=mx.codigo_moneda where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & ") " &
        ",flag_acuerdo=(select top 1 case when p.persona<>'' then 'S' else 'N' end from acuerdo_proveedor_cabecera acx left join acuerdo_proveedor_detalle adx on acx.idacuerdo = adx.idacuerdo left join m_personas p on p.idpersona = acx.idpersona where acx.codigo_estado='01' and adx.codigo_producto = a.codigo_producto and acx.idpersona=" & idpersona & ") " &
        ",a.codigo_barras,isnull(a.codigo_botella,'') as codigo_botella,isnull(a.codigo_caja,'') as codigo_caja,isnull(flag_retornable,'N') as flag_retornable" &
        " FROM productos a with (nolock) LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed=b.codigo_unimed LEFT JOIN m_familia_categorias c with (nolock) ON a.codigo_categoria=c.codigo_categoria LEFT JOIN m_familia_lineas d with (nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea LEFT JOIN m_familia_sublineas e with (nolock) ON a.codigo_categoria=e.codigo_categoria AND a.codigo_linea=e.codigo_linea AND a.codigo_sublinea=e.codigo_sublinea LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto=f.codigo_producto LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca=g.codigo_marca " &
        "WHERE NOT a.codigo_producto IS NULL "

        ' Same four search modes as Listar_Todos. An unlisted mode binds the parameter but filters
        ' nothing.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Producto Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Descripcion Then
                SQL &= "AND (a.producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Compra Then
                SQL &= "AND (f.codigo_compra LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Todos Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%' OR f.codigo_compra LIKE '%' + @filtro_busqueda + '%' OR a.producto LIKE '%' + @filtro_busqueda + '%') "
            End If
        End If
        If Codigo_Categoria <> "" Then
            SQL &= "AND a.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            SQL &= "AND a.codigo_linea=@codigo_linea "
        End If
        ' Raw predicate appended last, under the same alias rules as Listar_Todos.
        If Filtro <> "" Then
            SQL &= "AND " & Filtro
        End If
        ' Parameter binding mirrors the placeholder conditions above, exactly as in Listar_Todos.
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        If Filtro_Busqueda <> "" Then Db.AddInParameter(SQLCommand, "@filtro_busqueda", DbType.String, Filtro_Busqueda)
        If Codigo_Categoria <> "" Then Db.AddInParameter(SQLCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then Db.AddInParameter(SQLCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        _Dt_Resultado = New DataTable
        Col = New DataColumn
        Try
            SQLCommand.CommandTimeout = 100000000
            _Dt_Resultado = Db.ExecuteDataSet(SQLCommand).Tables(0)
            ' Same client-side ok column, set to False and accepted so every row starts Unchanged.
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            _Dt_Resultado.Columns.Add(Col)
            _Dt_Resultado.AcceptChanges()
            For Each Row In _Dt_Resultado.Rows
                Row("ok") = False
            Next
            _Dt_Resultado.AcceptChanges()
            Return _Dt_Resultado
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Catalog query that returns one chosen price per product in importe, without the agreement
    ''' detail columns. Here cantidad is the integer 0, so that column comes back with an integer
    ''' type rather than a decimal one. Search, category, line and Filtro work as in Listar_Todos.
    ''' </summary>
    Public Shared Function Listar_Todos3(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As BusinessEntities.Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Filtro As String, ByVal idpersona As Integer) As DataTable

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Col As DataColumn
        Dim _Dt_Resultado As DataTable
        Dim Row As DataRow
        Dim Db As SqlDatabase
        ' importe first takes the importe of the active ('01') agreement with the highest
        ' idacuerdo and uses it if it is greater than 0. Otherwise it uses the latest
        ' compras_historial_precios entry by idhistorial; a NULL importe or no agreement also
        ' falls to that branch, since NULL > 0 is not true. Example: agreement 12.50 gives 12.50;
        ' agreement 0 with last history 11.80 gives 11.80; neither gives NULL.
        Dim SQL As String = "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(a.codigo_unimed,'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0 AS cantidad,ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g with(nolock) WHERE g.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto),0.0) AS stock_fecha,a.flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,g.marca ,a.codigo_barras " &
        ",importe=(select case when (select top 1 importe from  acuerdo_proveedor_cabecera ac left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo where codigo_estado = '01'  and codigo_producto =  a.codigo_producto order by ad.idacuerdo desc) > 0 then (select top 1 importe from acuerdo_proveedor_cabecera ac left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo where codigo_estado = '01'  and codigo_producto =  a.codigo_producto order by ad.idacuerdo desc)  else (select top 1 importe from compras_historial_precios where codigo_producto =  a.codigo_producto order by idhistorial desc) end) " &
        "FROM productos a with(nolock) LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed=b.codigo_unimed LEFT JOIN m_familia_categorias c with (nolock) ON a.codigo_categoria=c.codigo_categoria LEFT JOIN m_familia_lineas d with (nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea LEFT JOIN m_familia_sublineas e with (nolock) ON a.codigo_categoria=e.codigo_categoria AND a.codigo_linea=e.codigo_linea AND a.codigo_sublinea=e.codigo_sublinea LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto=f.codigo_producto LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca=g.codigo_marca " &
        "WHERE NOT a.codigo_producto IS NULL "
        ' Same four search modes as Listar_Todos; an unlisted mode filters nothing.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Producto Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Descripcion Then
                SQL &= "AND (a.producto LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Codigo_Compra Then
                SQL &= "AND (f.codigo_compra LIKE '%' + @filtro_busqueda + '%') "
            ElseIf Tipo_Busqueda = BusinessEntities.Definiciones.eTipoBusqueda.Todos Then
                SQL &= "AND (a.codigo_producto LIKE '%' + @filtro_busqueda + '%' OR f.codigo_compra LIKE '%' + @filtro_busqueda + '%' OR a.producto LIKE '%' + @filtro_busqueda + '%') "
            End If
        End If
        If Codigo_Categoria <> "" Then
            SQL &= "AND a.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            SQL &= "AND a.codigo_linea=@codigo_linea "
        End If
        If Filtro <> "" Then
            SQL &= "AND " & Filtro
        End If
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        If Filtro_Busqueda <> "" Then Db.AddInParameter(SQLCommand, "@filtro_busqueda", DbType.String, Filtro_Busqueda)
        If Codigo_Categoria <> "" Then Db.AddInParameter(SQLCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then Db.AddInParameter(SQLCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        _Dt_Resultado = New DataTable
        Col = New DataColumn
        Try
            SQLCommand.CommandTimeout = 100000000
            _Dt_Resultado = Db.ExecuteDataSet(SQLCommand).Tables(0)
            ' Same ok column handling: added on the client, set to False, then accepted.
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            _Dt_Resultado.Columns.Add(Col)
            _Dt_Resultado.AcceptChanges()
            For Each Row In _Dt_Resultado.Rows
                Row("ok") = False
            Next
            _Dt_Resultado.AcceptChanges()
            Return _Dt_Resultado
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Counts products that match every non-empty code given, each as an exact match; with all four
    ''' empty it counts every product that has a code. With only Codigo_Producto set, the result is
    ''' the number of rows holding that code, typically 0 or 1.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Producto As String, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_SubLinea As String) As Integer

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "SELECT COUNT(codigo_producto) FROM productos WHERE NOT codigo_producto IS NULL "
        If Codigo_Producto <> "" Then
            SQL &= "AND codigo_producto=@codigo_producto "
        End If
        If Codigo_Categoria <> "" Then
            SQL &= "AND codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            SQL &= "AND codigo_linea=@codigo_linea "
        End If
        If Codigo_SubLinea <> "" Then
            ' No trailing space is needed, because this clause is always the last one appended.
            SQL &= "AND codigo_sublinea=@codigo_sublinea"
        End If
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        If Codigo_Producto <> "" Then Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, Codigo_Producto)
        If Codigo_Categoria <> "" Then Db.AddInParameter(SQLCommand, "@codigo_categoria", DbType.String, Codigo_Categoria)
        If Codigo_Linea <> "" Then Db.AddInParameter(SQLCommand, "@codigo_linea", DbType.String, Codigo_Linea)
        If Codigo_SubLinea <> "" Then Db.AddInParameter(SQLCommand, "@codigo_sublinea", DbType.String, Codigo_SubLinea)
        Try
            SQLCommand.CommandTimeout = 100000000
            ' COUNT always yields exactly one non-NULL value, so CInt gets 0 rather than an empty
            ' result when nothing matches.
            Return CInt(Db.ExecuteScalar(SQLCommand))
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Inserts a product and its purchase codes, together with an audit movement of type Creacion,
    ''' in one transaction, and returns True only after commit. The audit id must exist before the
    ''' INSERT because it is stored in productos.idauditoria. Any step that reports failure rolls
    ''' everything back and returns False. An exception also rolls back and is rethrown with its
    ''' message only.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Producto_BE) As Boolean

        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim Transaction As System.Data.Common.DbTransaction
        Dim SQLCommand As System.Data.Common.DbCommand
        Dim SQL As String
        Dim SQLCommand3 As System.Data.Common.DbCommand
        Dim SQL3 As String
        Dim Resultado As Integer
        Dim Compra As New BusinessEntities.Producto_BE.CompraBE
        Try
            '-----------------------------------------------------------------------------
            Using Conexion As Data.Common.DbConnection = Db.CreateConnection
                ' The transaction belongs to this connection, and every statement below passes it,
                ' so the audit rows, the product and its purchase codes commit or roll back
                ' together.
                Conexion.Open()
                Transaction = Conexion.BeginTransaction
                Try
                    ' When BE arrives with IdAuditoria 0, a new audit header is created inside the
                    ' same transaction and its id is written back into BE before the insert.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = DataAccess.Auditoria_DAO.Nuevo("PRODUCTOS", Transaction)
                    End If
                    ' A non-positive audit id, or False from Nuevo_Movimientos, skips straight to
                    ' the rollback below.
                    If BE.IdAuditoria > 0 Then
                        If DataAccess.Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, BusinessEntities.Definiciones.eAccionAuditoria.Creacion, BE.Producto, Transaction) = True Then
                            ' Values are built into the SQL text, with Texto_Sql doubling single
                            ' quotes in each string. Empty optional codes become NULL:
                            ' Codigo_UniMed "" gives NULL and "UND" gives 'UND'. Numeric codes use
                            ' 0 for absent, so Codigo_Marca 0 gives NULL and 7 gives '7', and
                            ' Factor 0 gives NULL. idempresa comes from AppSettings, and
                            ' flag_consignacion and flag_padre are always inserted as 'N'.
                            SQL = "INSERT INTO productos (codigo_producto,producto,codigo_estado,codigo_unimed,codigo_categoria,codigo_linea,codigo_sublinea,codigo_padre,codigo_marca,tipo_producto,flag_inafecto,flag_percepcion,secuencia_producto,flag_no_kardex,idempresa,flag_consignacion,flag_padre,idauditoria,producto2,codigo_barras,flag_planificacion,codigo_botella,codigo_caja,flag_retornable,factor) VALUES ('" & Texto_Sql(BE.Codigo_Producto) & "','" & Texto_Sql(BE.Producto) & "'," & "'" & Texto_Sql(BE.Codigo_Estado) & "'," & "" & IIf(BE.Codigo_UniMed = "", "NULL", "'" & Texto_Sql(BE.Codigo_UniMed) & "'") & "," & "" & IIf(BE.Codigo_Categoria = "", "NULL", "'" & Texto_Sql(BE.Codigo_Categoria) & "'") & "," & "" & IIf(BE.Codigo_Linea = "", "NULL", "'" & Texto_Sql(BE.Codigo_Linea) & "'") & "," & "" & IIf(BE.Codigo_SubLinea = "", "NULL", "'" & Texto_Sql(BE.Codigo_SubLinea) & "'") & "," & "" & IIf(BE.Codigo_Padre = "", "NULL", "'" & Texto_Sql(BE.Codigo_Padre) & "'") & "," & "" & IIf(BE.Codigo_Marca = 0, "NULL", "'" & BE.Codigo_Marca & "'") & "," & "" & IIf(BE.Tipo_Producto = 0, "NULL", "'" & BE.Tipo_Producto & "'") & "," & "'" & Texto_Sql(BE.Flag_Inafecto) & "'," & "'" & Texto_Sql(BE.Flag_Percepcion) & "'," & "'" & BE.Secuencia_Producto & "','" & Texto_Sql(BE.Flag_No_Kardex) & "'," & "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & "'N','N'," & BE.IdAuditoria & "," & "'" & Texto_Sql(BE.Producto2) & "'," & "" & IIf(BE.Codigo_Barras = "", "NULL", "'" & Texto_Sql(BE.Codigo_Barras) & "'") & "," & "'" & Texto_Sql(BE.Flag_planificacion) & "'," & "" & IIf(BE.Codigo_botella = "", "NULL", "'" & Texto_Sql(BE.Codigo_botella) & "'") & "," & "" & IIf(BE.Codigo_caja = "", "NULL", "'" & Texto_Sql(BE.Codigo_caja) & "'") & "," & "" & IIf(BE.Flag_retornable = "", "NULL", "'" & Texto_Sql(BE.Flag_retornable) & "'") & "," & "" & IIf(BE.Factor = 0, "NULL", BE.Factor) & ")"
                            SQLCommand = Db.GetSqlStringCommand(SQL)
                            SQLCommand.CommandTimeout = 100000000
                            ' Exactly one inserted row is required to continue; any other count
                            ' leads to the rollback.
                            If Db.ExecuteNonQuery(SQLCommand, Transaction) = 1 Then
                                SQL3 = ""
                                ' Purchase codes are collected into one semicolon-separated batch,
                                ' so a single ExecuteNonQuery runs them all inside the
                                ' transaction. An empty Codigo_Compra is stored as NULL.
                                If Not IsNothing(BE.Compras) Then
                                    For Each Compra In BE.Compras
                                        SQL3 = SQL3 & "INSERT INTO productos_compras (codigo_producto,codigo_compra) VALUES ('" & Texto_Sql(BE.Codigo_Producto) & "'," & "" & IIf(Compra.Codigo_Compra = "", "NULL", "'" & Texto_Sql(Compra.Codigo_Compra) & "'") & "); "
                                    Next
                                End If
                                ' Resultado starts at 1 so that a product without purchase codes
                                ' (Compras Nothing or empty) still commits. With codes, the batch
                                ' must report at least one affected row.
                                Resultado = 1
                                If SQL3 <> "" Then
                                    SQLCommand3 = Db.GetSqlStringCommand(SQL3)
                                    SQLCommand3.CommandTimeout = 100000000
                                    Resultado = Db.ExecuteNonQuery(SQLCommand3, Transaction)
                                End If
                                If Resultado >= 1 Then
                                    Transaction.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a check above fails; nothing is kept, including the audit
                    ' rows written earlier in the transaction.
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing, while the connection opened by the Using block
                    ' is still open.
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Loads one product by exact code into a Producto_BE, replacing DBNull with defaults. Texts
    ''' default to "", marca, tipo, idauditoria and factor to 0, the inafecto, percepcion and
    ''' no-kardex flags to "N", and codigo_estado to "01". When no row matches, the object comes
    ''' back with Codigo_Producto "", which is how callers detect a missing product. Compras is not
    ''' filled here; Obtener_Compra reads purchase codes separately.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Producto As String) As BusinessEntities.Producto_BE

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "SELECT codigo_producto,producto,codigo_barras,codigo_estado,codigo_unimed,codigo_categoria,codigo_linea,codigo_sublinea,codigo_padre,codigo_marca,tipo_producto,flag_inafecto,flag_percepcion,flag_no_kardex,idauditoria,producto2,flag_planificacion,codigo_botella,codigo_caja,flag_retornable,factor " &
        "FROM productos WHERE codigo_producto=@codigo_producto"
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, Codigo_Producto)
        Dim _Producto_BE As New BusinessEntities.Producto_BE
        Dim Dr As Data.Common.DbDataReader
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        ' Most text fields are trimmed. Codigo_Producto, Codigo_Linea,
                        ' Codigo_SubLinea, Codigo_Padre and Flag_No_Kardex are copied as stored,
                        ' including any trailing padding.
                        _Producto_BE.Codigo_Producto = IIf(IsDBNull(Dr.Item("codigo_producto")), "", Dr.Item("codigo_producto"))
                        _Producto_BE.Producto = Trim(IIf(IsDBNull(Dr.Item("producto")), "", Dr.Item("producto")))
                        _Producto_BE.Codigo_Barras = Trim(IIf(IsDBNull(Dr.Item("codigo_barras")), "", Dr.Item("codigo_barras")))
                        _Producto_BE.Codigo_Estado = Trim(IIf(IsDBNull(Dr.Item("codigo_estado")), "01", Dr.Item("codigo_estado")))
                        _Producto_BE.Codigo_UniMed = Trim(IIf(IsDBNull(Dr.Item("codigo_unimed")), "", Dr.Item("codigo_unimed")))
                        _Producto_BE.Codigo_Categoria = Trim(IIf(IsDBNull(Dr.Item("codigo_categoria")), "", Dr.Item("codigo_categoria")))
                        _Producto_BE.Codigo_Linea = IIf(IsDBNull(Dr.Item("codigo_linea")), "", Dr.Item("codigo_linea"))
                        _Producto_BE.Codigo_SubLinea = IIf(IsDBNull(Dr.Item("codigo_sublinea")), "", Dr.Item("codigo_sublinea"))
                        _Producto_BE.Codigo_Padre = IIf(IsDBNull(Dr.Item("codigo_padre")), "", Dr.Item("codigo_padre"))
                        ' Codigo_Marca and Tipo_Producto use 0 for absent, matching the
                        ' 0-means-NULL rule Nuevo and Actualiza apply when writing.
                        _Producto_BE.Codigo_Marca = IIf(IsDBNull(Dr.Item("codigo_marca")), 0, Dr.Item("codigo_marca"))
                        _Producto_BE.Tipo_Producto = IIf(IsDBNull(Dr.Item("tipo_producto")), 0, Dr.Item("tipo_producto"))
                        _Producto_BE.Flag_Inafecto = Trim(IIf(IsDBNull(Dr.Item("flag_inafecto")), "N", Dr.Item("flag_inafecto")))
                        _Producto_BE.Flag_Percepcion = Trim(IIf(IsDBNull(Dr.Item("flag_percepcion")), "N", Dr.Item("flag_percepcion")))
                        _Producto_BE.Flag_No_Kardex = IIf(IsDBNull(Dr.Item("flag_no_kardex")), "N", Dr.Item("flag_no_kardex"))
                        _Producto_BE.IdAuditoria = IIf(IsDBNull(Dr.Item("idauditoria")), 0, Dr.Item("idauditoria"))
                        _Producto_BE.Producto2 = Trim(IIf(IsDBNull(Dr.Item("producto2")), "", Dr.Item("producto2")))
                        _Producto_BE.Codigo_botella = Trim(IIf(IsDBNull(Dr.Item("codigo_botella")), "", Dr.Item("codigo_botella")))
                        _Producto_BE.Codigo_caja = Trim(IIf(IsDBNull(Dr.Item("codigo_caja")), "", Dr.Item("codigo_caja")))
                        _Producto_BE.Flag_retornable = Trim(IIf(IsDBNull(Dr.Item("flag_retornable")), "", Dr.Item("flag_retornable")))
                        ' Factor goes through Trim to text and back to Decimal, so a NULL factor
                        ' ends up as 0.
                        _Producto_BE.Factor = CDec(Trim(IIf(IsDBNull(Dr.Item("factor")), 0, Dr.Item("factor"))))
                    End While
                    ' Returning inside the Using block still disposes the reader.
                    Return _Producto_BE
                End If
            End Using
            ' Reached only when the reader had no rows; the empty code marks "not found" for
            ' callers.
            _Producto_BE.Codigo_Producto = ""
            Return _Producto_BE
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Computes the next product sequence as the highest secuencia_producto among products matching
    ''' the optional raw Filtro predicate, plus 1. Example: highest 41 gives 42; no matching product
    ''' gives 1. NULL sequences sort last under DESC, so ISNULL only turns a NULL into 0 (result 1)
    ''' when every matching row is NULL.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Top(ByVal Filtro As String) As Integer

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "SELECT TOP 1 ISNULL(secuencia_producto,0) AS secuencia_producto FROM productos WHERE NOT codigo_producto IS NULL "
        If Filtro <> "" Then
            ' Filtro is raw SQL text and must be a complete predicate on productos columns; a
            ' trailing space is added so ORDER BY can follow.
            SQL &= "AND " & Filtro & " "
        End If
        SQL &= "ORDER BY secuencia_producto DESC"
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        Dim Codigo As Integer = 0
        Dim Dr As Data.Common.DbDataReader
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        ' TOP 1 means at most one row is read, so this runs once and adds 1 to the
                        ' highest sequence.
                        Codigo = Dr.Item("secuencia_producto") + 1
                    End While
                Else
                    Codigo = 1
                End If
                Dr.Close()
            End Using
            Return Codigo
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Reads a product's purchase codes but keeps only one. Each row overwrites the previous value,
    ''' so with several codes the last row read is returned. No rows, or a NULL code, gives
    ''' Codigo_Compra "".
    ''' </summary>
    Public Shared Function Obtener_Compra(ByVal Codigo_Producto As String) As BusinessEntities.Producto_BE.CompraBE

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "SELECT codigo_compra FROM productos_compras WHERE codigo_producto=@codigo_producto"
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, Codigo_Producto)
        Dim _Compra As New BusinessEntities.Producto_BE.CompraBE
        Dim Dr As Data.Common.DbDataReader
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        _Compra.Codigo_Compra = IIf(IsDBNull(Dr.Item("codigo_compra")), "", Dr.Item("codigo_compra"))
                    End While
                    Return _Compra
                End If
            End Using
            _Compra.Codigo_Compra = ""
            Return _Compra
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Updates a product and, when Compras is set, replaces its purchase codes, all in one
    ''' transaction with an audit movement of type Modificacion. Audit handling matches Nuevo,
    ''' including creating a header when IdAuditoria is 0. Returns False and rolls back when the
    ''' code matches no product, because the UPDATE must affect exactly one row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Producto_BE) As Boolean

        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim Transaction As System.Data.Common.DbTransaction
        Dim SQLCommand As System.Data.Common.DbCommand
        Dim SQL As String
        Dim SQLCommand3 As System.Data.Common.DbCommand
        Dim SQL3 As String
        Dim Resultado As Integer
        Dim Compra As New BusinessEntities.Producto_BE.CompraBE
        Try '-----------------------------------------------------------------------------
            Using Conexion As Data.Common.DbConnection = Db.CreateConnection
                Conexion.Open()
                Transaction = Conexion.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = DataAccess.Auditoria_DAO.Nuevo("PRODUCTOS", Transaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If DataAccess.Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, BusinessEntities.Definiciones.eAccionAuditoria.Modificacion, BE.Producto, Transaction) = True Then
                            ' Builds the full UPDATE with Texto_Sql on each string. As in Nuevo,
                            ' empty optional codes and zero marca or tipo become NULL.
                            ' codigo_botella, codigo_caja and flag_retornable, however, are always
                            ' written as quoted text, so an empty value stores '' here where Nuevo
                            ' stores NULL. factor is written as a bare number, so 0 stays 0.
                            SQL = "UPDATE productos SET producto='" & Texto_Sql(BE.Producto) & "'," & "codigo_barras=" & "" & IIf(BE.Codigo_Barras = "", "NULL", "'" & Texto_Sql(BE.Codigo_Barras) & "'") & "," & "codigo_estado='" & Texto_Sql(BE.Codigo_Estado) & "'," & "codigo_unimed=" & "" & IIf(BE.Codigo_UniMed = "", "NULL", "'" & Texto_Sql(BE.Codigo_UniMed) & "'") & "," & "codigo_categoria=" & "" & IIf(BE.Codigo_Categoria = "", "NULL", "'" & Texto_Sql(BE.Codigo_Categoria) & "'") & "," & "codigo_linea=" & "" & IIf(BE.Codigo_Linea = "", "NULL", "'" & Texto_Sql(BE.Codigo_Linea) & "'") & "," & "codigo_sublinea=" & "" & IIf(BE.Codigo_SubLinea = "", "NULL", "'" & Texto_Sql(BE.Codigo_SubLinea) & "'") & "," & "codigo_padre=" & "" & IIf(BE.Codigo_Padre = "", "NULL", "'" & Texto_Sql(BE.Codigo_Padre) & "'") & "," & "codigo_marca=" & "" & IIf(BE.Codigo_Marca = 0, "NULL", "'" & BE.Codigo_Marca & "'") & "," & "tipo_producto=" & "" & IIf(BE.Tipo_Producto = 0, "NULL", "'" & BE.Tipo_Producto & "'") & "," & "flag_inafecto='" & Texto_Sql(BE.Flag_Inafecto) & "'," & "flag_percepcion='" & Texto_Sql(BE.Flag_Percepcion) & "'," & "flag_no_kardex='" & Texto_Sql(BE.Flag_No_Kardex) & "'," & "idauditoria='" & BE.IdAuditoria & "'," & "producto2='" & Texto_Sql(BE.Producto2) & "', " & "flag_planificacion='" & Texto_Sql(BE.Flag_planificacion) & "', " & "codigo_botella='" & Texto_Sql(BE.Codigo_botella) & "', " & "codigo_caja='" & Texto_Sql(BE.Codigo_caja) & "', " & "flag_retornable='" & Texto_Sql(BE.Flag_retornable) & "', " & "factor=" & BE.Factor & " " & "WHERE codigo_producto='" & Texto_Sql(BE.Codigo_Producto) & "'"
                            SQLCommand = Db.GetSqlStringCommand(SQL)
                            SQLCommand.CommandTimeout = 100000000
                            ' Exactly one updated row is required; an unknown product code gives 0
                            ' and ends in rollback.
                            If Db.ExecuteNonQuery(SQLCommand, Transaction) = 1 Then
                                SQL3 = ""
                                ' Compras Nothing leaves the existing purchase codes untouched. A
                                ' list, even an empty one, first deletes all of the product's
                                ' codes, so an empty list clears them. The DELETE's row count is
                                ' not checked, and zero deleted rows is accepted.
                                If Not IsNothing(BE.Compras) Then
                                    SQL3 = "DELETE FROM productos_compras WHERE codigo_producto='" & Texto_Sql(BE.Codigo_Producto) & "'"
                                    SQLCommand3 = Db.GetSqlStringCommand(SQL3)
                                    SQLCommand3.CommandTimeout = 100000000
                                    Db.ExecuteNonQuery(SQLCommand3, Transaction)
                                    SQL3 = ""
                                    SQLCommand3.Dispose()
                                    ' SQL3 was reset to "" so that only the INSERT batch runs
                                    ' next. With an empty list it stays "", Resultado keeps 1, and
                                    ' the cleared state is committed.
                                    For Each Compra In BE.Compras
                                        SQL3 = SQL3 & "INSERT INTO productos_compras (codigo_producto,codigo_compra) VALUES ('" & Texto_Sql(BE.Codigo_Producto) & "'," & "" & IIf(Compra.Codigo_Compra = "", "NULL", "'" & Texto_Sql(Compra.Codigo_Compra) & "'") & "); "
                                    Next
                                End If
                                Resultado = 1
                                If SQL3 <> "" Then
                                    SQLCommand3 = Db.GetSqlStringCommand(SQL3)
                                    SQLCommand3.CommandTimeout = 100000000
                                    Resultado = Db.ExecuteNonQuery(SQLCommand3, Transaction)
                                End If
                                ' Commit only when the INSERT batch, if any, reports at least one
                                ' row.
                                If Resultado >= 1 Then
                                    Transaction.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Returns the sales account for a category and line pair from PLAN_CONTABLE_FAMILIA_LINEAS, or
    ''' "" when no row matches or the account is NULL. Both codes take part as exact matches, and if
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Shared Function obtenerCuentaVentaPorCategoriaYLinea(ByVal codigo_categoria As String, ByVal codigo_linea As String) As String

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "select cuenta_venta from PLAN_CONTABLE_FAMILIA_LINEAS where codigo_categoria = @codigo_categoria and codigo_linea=@codigo_linea"
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        Db.AddInParameter(SQLCommand, "@codigo_categoria", DbType.String, codigo_categoria)
        Db.AddInParameter(SQLCommand, "@codigo_linea", DbType.String, codigo_linea)
        Dim cuenta_venta As String = ""
        Dim Dr As Data.Common.DbDataReader
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        cuenta_venta = IIf(IsDBNull(Dr.Item("cuenta_venta")), "", Dr.Item("cuenta_venta"))
                    End While
                End If
            End Using
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
        ' The Return sits after the Try, so every path that does not throw, including one with no
        ' rows, returns the current value, "" by default.
        Return cuenta_venta
    End Function
    ''' <summary>
    ''' Returns at most one row: importe (0 when NULL), currency abbreviation and supplier name of
    ''' the product's active ('01') agreement with the highest idacuerdo. A product without an
    ''' active agreement gives an empty table rather than Nothing, so callers check Rows.Count.
    ''' moneda and proveedor may be DBNull when their lookups find nothing.
    ''' </summary>
    Public Shared Function buscarPrecioAcuerdo(ByVal codigo_producto As String) As DataTable

        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "select top 1 isnull(importe,0) as importe,m.abreviado as moneda,p.persona as proveedor from acuerdo_proveedor_cabecera ac left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo left join m_moneda m on ac.codigo_moneda = m.codigo_moneda left join m_personas p on ac.idpersona = p.idpersona where ac.codigo_estado = '01'  and codigo_producto =  @codigo_producto order by ad.idacuerdo desc"
        Try
            Db = New SqlDatabase(BusinessEntities.General.Conexion())
            SQLCommand = Db.GetSqlStringCommand(SQL)
            Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, codigo_producto)
            SQLCommand.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(SQLCommand).Tables(0)
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Next sequence over all products with no filter: the highest secuencia_producto plus 1, or 1
    ''' when the table is empty. Example: highest 120 gives 121.
    ''' </summary>
    Public Shared Function obtenerUltimoCorrelativo() As Integer
        Dim SQLCommand As System.Data.Common.DbCommand
        Dim Db As SqlDatabase
        Dim SQL As String = "select top 1 secuencia_producto from productos order by secuencia_producto desc"
        Db = New SqlDatabase(BusinessEntities.General.Conexion())
        SQLCommand = Db.GetSqlStringCommand(SQL)
        Dim Codigo As Integer = 0
        Dim Dr As Data.Common.DbDataReader
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        Codigo = Dr.Item("secuencia_producto") + 1
                    End While
                Else
                    Codigo = 1
                End If
                Dr.Close()
            End Using
            Return Codigo
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Looks up a product's container in two steps. First it reads the product's bottle code
    ''' (envase "B") or box code (envase "C") from productos; then it loads that container product's
    ''' code, name and unit into a new Producto_BE. Only those three fields are set, and the rest
    ''' keep their defaults. If the container code is empty or not found, the object comes back with
    ''' all defaults.
    ''' </summary>
    Public Shared Function buscarCodigoEnvase(ByVal codigo_producto As String, ByVal envase As String) As BusinessEntities.Producto_BE
        ' Any envase other than "B" selects codigo_caja. The read loop below only handles "B" and
        ' "C", so any other letter leaves the container code "" and the second query searches for
        ' an empty code.
        Dim SQL As String = "select " & IIf(envase = "B", "codigo_botella", "codigo_caja") & " from productos where codigo_producto=@codigo_producto"
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim SQLCommand As System.Data.Common.DbCommand = Db.GetSqlStringCommand(SQL)
        Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, codigo_producto)
        Dim Dr As Data.Common.DbDataReader
        Dim codigo_producto_envase = ""
        Dim be As New BusinessEntities.Producto_BE
        Try
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        If envase = "B" Then
                            codigo_producto_envase = IIf(IsDBNull(Dr.Item("codigo_botella")), "", Dr.Item("codigo_botella"))
                        ElseIf envase = "C" Then
                            codigo_producto_envase = IIf(IsDBNull(Dr.Item("codigo_caja")), "", Dr.Item("codigo_caja"))
                        End If
                    End While
                End If
            End Using
            ' The first command is disposed and a new one is built, because the second query binds
            ' the container code under the same parameter name.
            SQLCommand.Dispose()
            SQL = "select codigo_unimed,producto from productos where codigo_producto=@codigo_producto"
            SQLCommand = Db.GetSqlStringCommand(SQL)
            Db.AddInParameter(SQLCommand, "@codigo_producto", DbType.String, codigo_producto_envase)
            SQLCommand.CommandTimeout = 100000000
            Dr = Db.ExecuteReader(SQLCommand)
            Using Dr
                If Dr.HasRows = True Then
                    While Dr.Read
                        ' Codigo_Producto is set only when the container row exists, so an empty
                        ' Codigo_Producto on the result means no container was found.
                        be.Codigo_Producto = codigo_producto_envase
                        be.Producto = IIf(IsDBNull(Dr.Item("producto")), "", Dr.Item("producto"))
                        be.Codigo_UniMed = IIf(IsDBNull(Dr.Item("codigo_unimed")), "", Dr.Item("codigo_unimed"))
                    End While
                End If
            End Using
        Catch ex As System.Exception
            Throw (New System.Exception(ex.Message))
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' literal in the statements built
    ''' by Nuevo and Actualiza; for example, "it's" becomes "it''s". A Nothing value comes back as
    ''' Nothing, which concatenates as an empty string.
    ''' </summary>
    Private Shared Function Texto_Sql(ByVal Valor As String) As String
        If Valor Is Nothing Then Return Valor
        Return Valor.Replace("'", "''")
    End Function

#End Region


End Class
