Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Producto_DAO


    ''' <summary>
    ''' Builds ad hoc SQL Server queries over the productos table and its catalogue joins, returning
    ''' product listings as DataTables, a product count, or a product code looked up by barcode. The
    ''' two listing functions work the same way: a fixed SELECT with correlated subqueries, then
    ''' optional AND clauses chosen by search text, search type, category, line and a raw extra
    ''' filter, then parameters added under the same conditions. After loading, each listing gets an
    ''' extra Boolean column "ok" that is set to False on every row. The company id in the stock
    ''' subqueries comes from the "idempresa" app setting, and database errors are rethrown as a
    ''' plain Exception carrying only the original message.
    ''' </summary>
    Public Shared Function Listar_Todos3(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As BusinessEntities.Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Filtro As String, ByVal idpersona As Integer) As DataTable
        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' Importe uses the newest supplier-agreement amount with codigo_estado '01' when it is
        ' above zero, and otherwise the newest compras_historial_precios row. For example, if the
        ' latest agreement amount is 0 or there is no agreement, the NULL or 0 fails "> 0" and the
        ' history price is used. Stock_fecha sums every VW_STOCKALAFECHA row for the configured
        ' company and is 0.0 when there are none. Each cuenta_* subquery expects at most one
        ' FAMILIA_SUBLINEAS_PLANCONTABLE row per category, line and sub-line, because scalar
        ' subqueries error on more.
        Dim Consulta As String = "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0 AS cantidad,ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g WHERE g.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto),0.0) AS stock_fecha,a.flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,g.marca ,a.codigo_barras ,importe=(select case when (select top 1 importe from  acuerdo_proveedor_cabecera ac left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo where codigo_estado = '01'  and codigo_producto =  a.codigo_producto order by ad.idacuerdo desc) > 0 then (select top 1 importe from acuerdo_proveedor_cabecera ac left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo where codigo_estado = '01'  and codigo_producto =  a.codigo_producto order by ad.idacuerdo desc)  else (select top 1 importe from compras_historial_precios where codigo_producto =  a.codigo_producto order by idhistorial desc) end) " &
        ",cuenta_activo=(select cuenta_activo from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",cuenta_gasto=(select cuenta_gasto from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",cuenta_costo=(select cuenta_costo from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",comprador=(select nombre from sys_usuarios where codigo_usuario = e.usuario_comprador) " &
        "FROM productos a LEFT JOIN m_unidadmedida b ON a.codigo_unimed=b.codigo_unimed LEFT JOIN familia_categorias c ON a.idcategoria=c.idcategoria " &
        "LEFT JOIN familia_lineas d ON a.idcategoria=d.idcategoria AND a.idlinea=d.idlinea LEFT JOIN familia_sublineas e ON a.idcategoria=e.idcategoria AND a.idlinea=e.idlinea AND a.idsublinea=e.idsublinea LEFT JOIN productos_compras f ON a.codigo_producto=f.codigo_producto LEFT JOIN m_marcas g ON a.codigo_marca=g.codigo_marca WHERE NOT a.codigo_producto IS NULL "
        ' An empty search text adds no clause. A Tipo_Busqueda outside the four handled values
        ' also adds none, even though @filtro is still bound below. For example, CODIGO with "123"
        ' keeps rows whose product code or barcode contains 123.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.CODIGO Then
                Consulta = Consulta & "AND (a.codigo_producto LIKE '%' + @filtro + '%' or a.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.DESCRIPCION Then
                Consulta = Consulta & "AND (a.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.CODIGO_COMPRA Then
                Consulta = Consulta & "AND (f.codigo_compra LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.TODOS Then
                Consulta = Consulta & "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR f.codigo_compra LIKE '%' + @filtro + '%' OR a.producto LIKE '%' + @filtro + '%' or a.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        If Codigo_Categoria <> "" Then
            Consulta = Consulta & "AND a.idcategoria=@categoria "
        End If

        If Codigo_Linea <> "" Then
            Consulta = Consulta & "AND a.idlinea=@linea "
        End If

        ' Filtro is appended verbatim after AND, so callers must pass a complete SQL predicate
        ' written against the aliases used in the FROM clause.
        If Filtro <> "" Then
            Consulta = Consulta & "AND " & Filtro
        End If

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Consulta)

        ' These conditions mirror the ones above, so every placeholder in the text gets a value
        ' and no unused category or line parameter is sent.
        If Filtro_Busqueda <> "" Then
            db.AddInParameter(cmd, "@filtro", DbType.String, Filtro_Busqueda)
        End If
        If Codigo_Categoria <> "" Then
            db.AddInParameter(cmd, "@categoria", DbType.String, Codigo_Categoria)
        End If
        If Codigo_Linea <> "" Then
            db.AddInParameter(cmd, "@linea", DbType.String, Codigo_Linea)
        End If

        Dim table As New DataTable
        Dim columna As New DataColumn

        Try
            cmd.CommandTimeout = 100000000
            table = db.ExecuteDataSet(cmd).Tables(0)

            ' "ok" is not produced by the query. It is added to the loaded table so callers get a
            ' Boolean column starting at False.
            columna = New DataColumn
            columna.DataType = System.Type.GetType("System.Boolean")
            columna.ColumnName = "ok"
            table.Columns.Add(columna)

            ' The first AcceptChanges commits the freshly loaded rows. The second commits the
            ' False values, so the rows report Unchanged rather than Modified to later change
            ' tracking.
            table.AcceptChanges()


            For Each dr As DataRow In table.Rows
                dr("ok") = False
            Next dr
            table.AcceptChanges()

            Return table

        Catch ex As Exception
            ' The original exception type and stack are not kept; only the message reaches the
            ' caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the same kind of listing as Listar_Todos3, with stock limited to one warehouse,
    ''' colour and size characteristics, and price and discount taken from a price list. Reads use
    ''' NOLOCK hints. When idalmacen is left at 0, the stock subquery compares g.idalmacen with '0'.
    ''' </summary>
    Public Shared Function TraerProductosConPrecios(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As BusinessEntities.Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Filtro As String, ByVal idlista As Integer, ByVal idprecio As Integer, Optional ByVal idalmacen As Integer = 0) As DataTable
        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' Price and discount match rows for either the product itself or its codigo_padre. With
        ' idlista 0 the CASE short-circuits to 0.00. With idlista 5 and idprecio 2, the first
        ' matching lista_precios_detalle_item row supplies the value, or 0.0 when none exists.
        ' Colour and size take the first characteristic item under the identifiers 'COLORES PT'
        ' and 'TALLAS PT'.
        Dim Consulta As String = "SELECT a.codigo_producto,a.producto,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria,0.0 AS cantidad,0.0 as stock_cajas,0.0 as stock_botellas,stock_fecha=ISNULL((SELECT SUM(ISNULL(g.stock_fecha,0.0)) FROM VW_STOCKALAFECHA g WHERE g.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_producto=g.codigo_producto and g.idalmacen='" & idalmacen & "'),0.0),a.flag_no_kardex,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,isnull(g.marca,'NO DEFINIDO') as marca ,isnull(a.codigo_botella,'') as codigo_botella,isnull(a.codigo_caja,'') as codigo_caja,isnull(flag_retornable,'N') as flag_retornable" &
        ",cuenta_gasto=(select cuenta_gasto from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",cuenta_costo=(select cuenta_costo from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",cuenta_activo=(select cuenta_activo from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) " &
        ",isnull(codigo_padre,'NO DEFINIDO') as codigo_padre " &
        ",a.idcategoria " &
        ",color=(select top 1 item from productos_caracteristicas ax left join caracteristicas_items bx on ax.iditem = bx.iditem where codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador ='COLORES PT')) " &
        ",talla=(select top 1 item from productos_caracteristicas ax left join caracteristicas_items bx on ax.iditem = bx.iditem where codigo_producto=a.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas where identificador ='TALLAS PT')) " &
        ",precio=(case when " & idlista & "=0 then 0.00 else isnull((select top 1 precio from lista_precios_detalle_item where (codigo_producto=a.codigo_padre or codigo_producto=a.codigo_producto) and idlista='" & idlista & "' and idprecio='" & idprecio & "'),0.0) end) " &
        ",porc_descuento=(case when " & idlista & "=0 then 0.00 else isnull((select top 1 porc_descuento from lista_precios_detalle_item where (codigo_producto=a.codigo_padre or codigo_producto=a.codigo_producto)  and idlista='" & idlista & "' and idprecio='" & idprecio & "'),0.0) end )" &
        ",flag_inafecto=isnull(a.flag_inafecto,'N') " &
        "FROM productos a WITH (NOLOCK) " &
        "LEFT JOIN m_unidadmedida b WITH (NOLOCK) ON a.codigo_unimed=b.codigo_unimed " &
        "LEFT JOIN familia_categorias c WITH (NOLOCK) ON a.idcategoria=c.idcategoria " &
        "LEFT JOIN familia_lineas d WITH (NOLOCK) ON c.idcategoria=d.idcategoria AND a.idlinea=d.idlinea " &
        "LEFT JOIN familia_sublineas e WITH (NOLOCK) ON c.idcategoria=e.idcategoria AND d.idlinea=e.idlinea AND a.idsublinea=e.idsublinea " &
        "LEFT JOIN productos_compras f WITH (NOLOCK) ON a.codigo_producto=f.codigo_producto " &
        "LEFT JOIN m_marcas g WITH (NOLOCK) ON a.codigo_marca=g.codigo_marca " &
        "left join m_personas p WITH (NOLOCK) on a.idpersona=p.idpersona " &
        "WHERE  NOT a.codigo_producto IS NULL "
        ' Unlike Listar_Todos3, CODIGO here matches only codigo_producto and not the barcode.
        If Filtro_Busqueda <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.CODIGO Then
                Consulta = Consulta & "AND (a.codigo_producto LIKE '%' + @filtro + '%')  "
            ElseIf Tipo_Busqueda = eTipoBusqueda.DESCRIPCION Then
                Consulta = Consulta & "AND (a.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.CODIGO_COMPRA Then
                Consulta = Consulta & "AND (f.codigo_compra LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.TODOS Then
                Consulta = Consulta & "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR f.codigo_compra LIKE '%' + @filtro + '%' OR a.producto LIKE '%' + @filtro + '%' or a.codigo_barras LIKE '%' + @filtro + '%' )  "
            End If
        End If

        If Codigo_Categoria <> "" Then
            Consulta = Consulta & " AND a.idcategoria=@categoria "
        End If

        If Codigo_Linea <> "" Then
            Consulta = Consulta & " AND a.idlinea=@linea "
        End If

        If Filtro <> "" Then
            Consulta = Consulta & " AND " & Filtro
        End If

        ' An ORDER BY is appended only for this credential, so rows otherwise come back in
        ' whatever order the server returns them. Because it is appended after Filtro, a Filtro
        ' containing its own ORDER BY would clash.
        If General.CredencialSistema = eCredencial.Dalremex Then
            Consulta = Consulta & " order by " & OrdenCodigoBarras("a.codigo_barras") & ",a.codigo_producto asc"
        End If

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Consulta)

        ' Parameters are bound under the same conditions used to build the text, so each
        ' placeholder has a matching value.
        If Filtro_Busqueda <> "" Then
            db.AddInParameter(cmd, "@filtro", DbType.String, Filtro_Busqueda)
        End If
        If Codigo_Categoria <> "" Then
            db.AddInParameter(cmd, "@categoria", DbType.String, Codigo_Categoria)
        End If
        If Codigo_Linea <> "" Then
            db.AddInParameter(cmd, "@linea", DbType.String, Codigo_Linea)
        End If

        Dim table As New DataTable
        Dim columna As New DataColumn

        Try
            cmd.CommandTimeout = 100000000
            table = db.ExecuteDataSet(cmd).Tables(0)

            ' As in Listar_Todos3, "ok" is added after loading, set to False on every row, and
            ' accepted so rows end up Unchanged.
            columna = New DataColumn
            columna.DataType = System.Type.GetType("System.Boolean")
            columna.ColumnName = "ok"
            table.Columns.Add(columna)

            table.AcceptChanges()

            For Each dr As DataRow In table.Rows
                dr("ok") = False
            Next dr
            table.AcceptChanges()

            Return table

        Catch ex As Exception
            ' Only the message of the database error is passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts products matching the given code, category, line, sub-line and group. A value of 0
    ''' (or an empty code) skips that filter, so all defaults count every product with a non-null
    ''' code. Only the product code is parameterised; the integer ids are written into the text as
    ''' quoted literals.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Producto As String, ByVal Codigo_Categoria As Integer, ByVal Codigo_Linea As Integer, ByVal Codigo_SubLinea As Integer, Optional ByVal idgrupo As Integer = 0) As Integer
        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim Consulta As String = "SELECT COUNT(codigo_producto) FROM productos WITH (NOLOCK)WHERE NOT codigo_producto IS NULL "

        If Codigo_Producto <> "" Then
            Consulta = Consulta & "AND codigo_producto=@codigo_producto "
        End If

        If Codigo_Categoria <> 0 Then
            Consulta = Consulta & "AND idcategoria='" & Codigo_Categoria & "' "
        End If

        If Codigo_Linea <> 0 Then
            Consulta = Consulta & "AND idlinea='" & Codigo_Linea & "' "
        End If

        If Codigo_SubLinea <> 0 Then
            Consulta = Consulta & "AND idsublinea='" & Codigo_SubLinea & "'"
        End If

        If idgrupo <> 0 Then
            Consulta = Consulta & "AND idgrupo='" & idgrupo & "'"
        End If

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Consulta)

        If Codigo_Producto <> "" Then
            db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        End If

        Try
            cmd.CommandTimeout = 100000000
            ' COUNT always yields one row, 0 when nothing matches, and the Object result is
            ' converted implicitly to Integer.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the product code of the first product whose barcode equals codigo_barra exactly.
    ''' With no ORDER BY, when several products share a barcode any one of them may be returned.
    ''' </summary>
    Public Shared Function buscarBarra(codigo_barra As String) As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim Consulta As String = "select top 1 codigo_producto from productos where codigo_barras=@1"
        Dim codigo_producto As String = ""
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Consulta)


        ' This binds to the (name, value) constructor, so the Type object briefly becomes the
        ' Value. The next line replaces it with the barcode string, from which the parameter type
        ' is inferred.
        cmd.Parameters.Add(New SqlParameter("@1", GetType(String)))
        cmd.Parameters("@1").Value = codigo_barra
        Try
            cmd.CommandTimeout = 100000000
            ' With no matching row ExecuteScalar returns Nothing, which overwrites the "" default,
            ' so callers receive Nothing rather than an empty string.
            codigo_producto = db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return codigo_producto

    End Function

End Class
