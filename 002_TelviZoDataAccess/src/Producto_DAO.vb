' Reads product data from SQL Server through the Enterprise Library SqlDatabase wrapper and
' returns it as a single category id or as DataTables. Each list method builds a SELECT whose IN
' clause is produced by ParametrosLista. That helper splits a comma-separated, optionally quoted
' list into named parameters and stores the name-value pairs in a dictionary, which the method
' then binds to the command. Every method creates its own database object per call, keeps no state
' between calls, sets a very long command timeout, and rethrows any failure as a plain Exception
' that carries only the original message. The wide SELECTs return fixed column aliases, many of
' them constants, so callers that read columns by name depend on those aliases staying exactly as
' written.
Imports System.Collections.Generic
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Producto_DAO


    ''' <summary>
    ''' Returns the idcategoria of the product whose codigo_producto equals the argument, which is
    ''' sent as a bound parameter rather than spliced into the SQL. When no row matches, or the
    ''' column is NULL, the result is 0. When several rows match, the loop overwrites lista on each
    ''' row, so the last row read wins.
    ''' </summary>
    Public Shared Function ObtenerCategoria(Codigo_Producto As String) As Int32
        ' General.Conexion is passed to SqlDatabase as its connection string; a fresh instance per
        ' call means nothing is shared with the other methods.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim sqlCommand As String = "select a.idcategoria from productos a where codigo_producto = @Codigo_Producto"
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        db.AddInParameter(dbCommand, "@Codigo_Producto", DbType.String, Codigo_Producto)
        Dim lista As Int32 = 0
        Try
            ' CommandTimeout is measured in seconds; 100000000 seconds is about 1157 days, so in
            ' practice the client never cuts the query off. The same value is used by every method
            ' below.
            dbCommand.CommandTimeout = 100000000
            Using oDataReader As Common.DbDataReader = db.ExecuteReader(dbCommand)
                ' HasRows only guards the loop; the Read loop alone would also leave lista at 0
                ' when nothing comes back.
                If oDataReader.HasRows = True Then
                    Do While oDataReader.Read
                        ' IIf evaluates both branches, so the column is read even when it is NULL.
                        ' The Object result is converted implicitly to Int32, and that conversion
                        ' throws if the stored value cannot become an integer.
                        lista = IIf(IsDBNull(oDataReader("idcategoria")) = True, 0, oDataReader("idcategoria"))
                    Loop
                End If
            End Using
            Return lista
        Catch ex As Exception
            ' Callers receive a System.Exception whose Message matches the original. The original
            ' exception is not attached as InnerException, so its type (for example SqlException)
            ' and its stack are not available to the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns codigo_producto and url from productos_imagenes for the codes in the filter. The
    ''' filter is wrapped in single quotes before parsing. A plain code such as P1 becomes the
    ''' single token 'P1', while P1','P2 becomes 'P1','P2' and yields two values, P1 and P2. A lone
    ''' quote inside, as in O'X, makes ParametrosLista throw.
    ''' </summary>
    Public Shared Function Listar_Todos_Json_Img(Filtro_Busqueda As String) As DataTable
        ' Filled by ParametrosLista while the SQL text is being concatenated, so it holds every
        ' placeholder name before the binding loop below runs.
        Dim valores As New Dictionary(Of String, String)
        Dim sqlCommand As String = "SELECT   codigo_producto,  url     " &
                                   "from productos_imagenes   " &
                                   "where codigo_producto in (" & ParametrosLista("'" & Filtro_Busqueda & "'", "Filtro", valores) & ") "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        ' Each placeholder in the IN list gets a string parameter with the same name. A name
        ' present in the SQL but missing here would make the command fail at execution.
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            ' Tables(0) is the first result set; the single SELECT produces only that one.
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns rows of PRODUCTOS_PADRE_VTEX whose codigo_producto is in the filter, leaving out
    ''' those whose CODIGO_PRODUCTO_VTEX2 already appears in PRODUCTOS_CARGA_VTEX. The filter is
    ''' wrapped in quotes exactly as in Listar_Todos_Json_Img.
    ''' </summary>
    Public Shared Function Listar_Padre_VTEX(Filtro_Busqueda As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        ' NOT IN against a subquery matches nothing once that subquery returns any NULL. A NULL
        ' CODIGO_PRODUCTO in PRODUCTOS_CARGA_VTEX therefore makes this method return no rows at
        ' all.
        Dim sqlCommand As String = "SELECT * FROM (SELECT *     FROM PRODUCTOS_PADRE_VTEX A      WHERE A.CODIGO_PRODUCTO_VTEX2  NOT IN (SELECT CODIGO_PRODUCTO FROM PRODUCTOS_CARGA_VTEX)) B      WHERE B.codigo_producto in (" & ParametrosLista("'" & Filtro_Busqueda & "'", "Filtro", valores) & ") "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        ' Binds the @Filtro0, @Filtro1, … names that ParametrosLista placed in the IN list, all as
        ' strings.
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Precios_VTEX(Filtro_Busqueda As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        Dim sqlCommand As String = " SELECT  * FROM VW_PRECIOS_VTEX " &
                                  "WHERE CODIGO_PADRE IN   " &
                                  " (" & ParametrosLista(Filtro_Busqueda, "Filtro", valores) & ") "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per product in the filter, using fixed aliases. Product fields come from
    ''' productos a, BrandId and CategoryId from m_marcas g and familia_lineas d, and most other
    ''' columns are constants: dimensions 1, flags 'YES'/'NO', and fixed department, category and
    ''' brand values. A row is returned only if its code is 15 characters long, its codigo_estado is
    ''' not '05', and its codigo_padre exists in PRODUCTOS_PADRE_VTEX, because that last join is an
    ''' INNER JOIN.
    ''' </summary>
    Public Shared Function Listar_Todos_Json_con_Img(Filtro_Busqueda As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        ' DISTINCT collapses the copies that one-to-many left joins such as productos_compras can
        ' produce, since only columns of a, g and d and constants are selected. _ProductName uses
        ' the parent product's name when a productos row with code codigo_padre exists, otherwise
        ' the row's own name. _CaptionLink does the same with spaces turned into hyphens, so 'Polo
        ' Azul' becomes 'Polo-Azul'. _ProductLaunchDate is the server's current date in style 103,
        ' dd/mm/yyyy.
        Dim sqlCommand As String = "SELECT DISTINCT  " &
                                   "'' As '_SkuId (Not changeable)',  " &
                                   "a.producto As _SkuName, " &
                                   "  " &
                                   "'YES' As '_ActivateSkuIfPossible',  " &
                                   "'YES' As '_SkuIsActive (Not changeable)',  " &
                                   "  " &
                                   "  " &
                                   "a.codigo_padre, " &
                                   "g.CODIGO_VTEX as BrandId,  " &
                                   "d.CODIGO_VTEX_LIN as CategoryId,  " &
                                   " " &
                                   "0 As _SkuEan,  " &
                                   "1 As _Height,  " &
                                   "1 As _ActualHeight,  " &
                                   "1 As _Width,  " &
                                   "1 As _ActualWidth,  " &
                                   "1 As _Length,  " &
                                   " 1 As _ActualLength,  " &
                                   " 1 As _Weight,  " &
                                   "1 As _ActualWeight,  " &
                                   "'un' As _MeasurementUnit,	  1 As	_UnitMultiplier,  " &
                                   "a.codigo_producto As _SKUReferenceCode,  " &
                                   "'' As _RewardValue,  " &
                                   "'' As	_EstimatedDateArrival,  " &
                                   "'' As	_ManufacturerCode,  " &
                                   "'' As	'_ProductId (Not changeable)',  " &
                                   "ISNULL((SELECT PRODUCTO FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),a.producto) As '_ProductName (Required)',  " &
                                   " '' As _ProductShortDescription,  " &
                                   "'YES' As '_ProductIsActive (Not changeable)',  " &
                                   "a.CODIGO_PRODUCTO As _ProductReferenceCodeId,  " &
                                   "'YES' As _ShowOnSite,  " &
                                   "isnull((SELECT REPLACE(PRODUCTO,' ','-') FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),REPLACE(a.producto,' ','-')) As '_CaptionLink (Not changeable)',  " &
                                   "a.producto As _ProductDescription,  " &
                                   "CONVERT(VARCHAR(10),GETDATE(),103) AS _ProductLaunchDate,  " &
                                   "'' As _Keywords,  " &
                                   "  " &
                                   "a.producto As _SiteTitle,  " &
                                   "'' As _MetaTagDescription,  " &
                                   "'' As _SupplierId,  " &
                                   "'YES' As _ShowOutOfStock,  " &
                                   "'NO' As '_Kit (Not changeable)',  " &
                                   " " &
                                   "1 As '_DepartamentId (Not changeable)',  " &
                                   "  " &
                                   "'Tops' As _DepartamentName,  " &
                                   "  " &
                                   "17 As _CategoryId,  " &
                                   "  " &
                                   "'Polo' As _CategoryName,  " &
                                   "  " &
                                   "2000003 As _BrandId,  " &
                                   "  " &
                                   "'Exit' As _Brand,  " &
                                   "  " &
                                   "1 As _CubicWeight,  " &
                                   "  " &
                                   "'Padrão' As _CommercialCondition,  " &
                                   "  " &
                                   "1 As _Stores,  " &
                                   "  " &
                                   "'' As _Accessories,  " &
                                   "  " &
                                   "'' As _Similar,  " &
                                   "  " &
                                   "'' As _Suggestions,  " &
                                   "  " &
                                   "'' As _ShowTogether,  " &
                                   "  " &
                                   "'' As _Attachment," &
                                   "ISNULL(a.Precio_VTEX,0) As Precio_VTEX, IsNull(a.Stock_VTEX,0) As Stock_VTEX  " &
                                   "  " &
                                   "FROM  " &
                                   " productos a with (nolock) " &
                                   " LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed = b.codigo_unimed " &
                                   " LEFT JOIN familia_categorias c with (nolock) ON a.idcategoria = c.idcategoria " &
                                   " LEFT JOIN familia_lineas d with (nolock) ON a.idcategoria = d.idcategoria " &
                                   " AND a.idlinea = d.idlinea " &
                                   " LEFT JOIN familia_sublineas e with (nolock) ON a.idcategoria = e.idcategoria " &
                                   " AND a.idlinea = e.idlinea  " &
                                   " AND a.idsublinea = e.idsublinea " &
                                   " LEFT JOIN familia_grupos i with (nolock) ON a.idcategoria = i.idcategoria " &
                                   " AND a.idlinea = i.idlinea  " &
                                   " AND a.idsublinea = i.idsublinea " &
                                   " and a.idgrupo = i.idgrupo " &
                                   " LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto = f.codigo_producto " &
                                   " LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca = g.codigo_marca " &
                                   " Left join auditoria_movimientos h with (nolock) on a.idauditoria = h.idauditoria " &
                                   " and idestado = 1 " &
                                   " left join m_tipo_producto j with (nolock) on j.tipo_producto = a.tipo_producto " &
                                   " inner join PRODUCTOS_PADRE_VTEX l with(nolock) on l.codigo_producto = a.codigo_padre " &
                                   " where a.codigo_producto in (" & ParametrosLista(Filtro_Busqueda, "Filtro", valores) & ") and len(a.CODIGO_PRODUCTO) = 15 and a.codigo_estado <> '05' "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        ' The condition idestado = 1 sits in the ON clause of a LEFT JOIN, so it only limits which
        ' audit rows attach. It never removes products from the result.
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            ' NULL prices and stock already come back as 0 from ISNULL, so readers of Precio_VTEX
            ' and Stock_VTEX do not need to handle DBNull.
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overload keyed by parent codes and warehouse ids, with several differences from the
    ''' one-argument version. It reads PRODUCTOS_VTEX instead of productos and filters on
    ''' a.CODIGO_PADRE rather than codigo_producto. It also requires CODIGO_VTEX_LIN to be set, and
    ''' it takes category id, category name, brand id and brand name from columns of a instead of
    ''' constants. Price comes from a.PRECIO (0 when NULL), Stock_VTEX is always 0, and CARGA_VTEX
    ''' is added as an extra column. There is no inner join to PRODUCTOS_PADRE_VTEX.
    ''' </summary>
    Public Shared Function Listar_Todos_Json_con_Img(Filtro_Busqueda As String, IDALMACEN As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        ' Two lists feed one dictionary. IDALMACEN registers @Almacen0, @Almacen1, … and
        ' Filtro_Busqueda registers @Filtro0, …; the different prefixes keep the keys apart, since
        ' Dictionary.Add throws on a repeated name. Both lists are parsed as given, without extra
        ' quote wrapping.
        Dim sqlCommand As String = "SELECT DISTINCT  " &
                                   "'' As '_SkuId (Not changeable)',  " &
                                   "a.producto As _SkuName, " &
                                   "  " &
                                   "'YES' As '_ActivateSkuIfPossible',  " &
                                   "'YES' As '_SkuIsActive (Not changeable)',  " &
                                   "  " &
                                   "  " &
                                   "a.codigo_padre, " &
                                   "g.CODIGO_VTEX as BrandId,  " &
                                   "d.CODIGO_VTEX_LIN as CategoryId,  " &
                                   " " &
                                   "0 As _SkuEan,  " &
                                   "1 As _Height,  " &
                                   "1 As _ActualHeight,  " &
                                   "1 As _Width,  " &
                                   "1 As _ActualWidth,  " &
                                   "1 As _Length,  " &
                                   " 1 As _ActualLength,  " &
                                   " 1 As _Weight,  " &
                                   "1 As _ActualWeight,  " &
                                   "'un' As _MeasurementUnit,	  1 As	_UnitMultiplier,  " &
                                   "a.codigo_producto As _SKUReferenceCode,  " &
                                   "'' As _RewardValue,  " &
                                   "'' As	_EstimatedDateArrival,  " &
                                   "'' As	_ManufacturerCode,  " &
                                   "'' As	'_ProductId (Not changeable)',  " &
                                   "ISNULL((SELECT PRODUCTO FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),a.producto) As '_ProductName (Required)',  " &
                                   " '' As _ProductShortDescription,  " &
                                   "'YES' As '_ProductIsActive (Not changeable)',  " &
                                   "a.CODIGO_PRODUCTO As _ProductReferenceCodeId,  " &
                                   "'YES' As _ShowOnSite,  " &
                                   "isnull((SELECT REPLACE(PRODUCTO,' ','-') FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),REPLACE(a.producto,' ','-')) As '_CaptionLink (Not changeable)',  " &
                                   "a.producto As _ProductDescription,  " &
                                   "CONVERT(VARCHAR(10),GETDATE(),103) AS _ProductLaunchDate,  " &
                                   "'' As _Keywords,  " &
                                   "  " &
                                   "a.producto As _SiteTitle,  " &
                                   "'' As _MetaTagDescription,  " &
                                   "'' As _SupplierId,  " &
                                   "'YES' As _ShowOutOfStock,  " &
                                   "'NO' As '_Kit (Not changeable)',  " &
                                   " " &
                                   "1 As '_DepartamentId (Not changeable)',  " &
                                   "  " &
                                   "'Tops' As _DepartamentName,  " &
                                   "  " &
                                   "A.CODIGO_VTEX_LIN As _CategoryId,  " &
                                   "  " &
                                   "A.LINEA As _CategoryName,  " &
                                   "  " &
                                   "A.CODIGO_MARCA_VTEX As _BrandId,  " &
                                   "  " &
                                   "A.MARCA As _Brand,  " &
                                   "  " &
                                   "1 As _CubicWeight,  " &
                                   "  " &
                                   "'Padrão' As _CommercialCondition,  " &
                                   "  " &
                                   "1 As _Stores,  " &
                                   "  " &
                                   "'' As _Accessories,  " &
                                   "  " &
                                   "'' As _Similar,  " &
                                   "  " &
                                   "'' As _Suggestions,  " &
                                   "  " &
                                   "'' As _ShowTogether,  " &
                                   "  " &
                                   "'' As _Attachment," &
                                   "  ISNULL(A.PRECIO, 0) AS Precio_VTEX, 0 AS Stock_VTEX   ,a.CARGA_VTEX" &
                                   "  " &
                                   "FROM  " &
                                   " PRODUCTOS_VTEX a with (nolock) " &
                                   " LEFT JOIN VW_VTEX M WITH (NOLOCK) ON M.codigo_producto = a.codigo_producto " &
                                   " AND M.IDALMACEN IN ( " & ParametrosLista(IDALMACEN, "Almacen", valores) & ") " &
                                   " AND M.CODIGO_PADRE=a.CODIGO_PADRE " &
                                   " LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed = b.codigo_unimed " &
                                   " LEFT JOIN familia_categorias c with (nolock) ON a.idcategoria = c.idcategoria " &
                                   " LEFT JOIN familia_lineas d with (nolock) ON a.idcategoria = d.idcategoria " &
                                   " AND a.idlinea = d.idlinea " &
                                   " LEFT JOIN familia_sublineas e with (nolock) ON a.idcategoria = e.idcategoria " &
                                   " AND a.idlinea = e.idlinea  " &
                                   " AND a.idsublinea = e.idsublinea " &
                                   " LEFT JOIN familia_grupos i with (nolock) ON a.idcategoria = i.idcategoria " &
                                   " AND a.idlinea = i.idlinea  " &
                                   " AND a.idsublinea = i.idsublinea " &
                                   " and a.idgrupo = i.idgrupo " &
                                   " LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto = f.codigo_producto " &
                                   " LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca = g.codigo_marca " &
                                   " Left join auditoria_movimientos h with (nolock) on a.idauditoria = h.idauditoria " &
                                   " and idestado = 1 " &
                                   " left join m_tipo_producto j with (nolock) on j.tipo_producto = a.tipo_producto " &
                                   " where a.CODIGO_PADRE in (" & ParametrosLista(Filtro_Busqueda, "Filtro", valores) & ") and len(a.CODIGO_PRODUCTO) = 15 and a.codigo_estado <> '05' " &
                                       "  AND a.CODIGO_VTEX_LIN IS NOT NULL"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        ' Binds the warehouse names and the filter names in one pass; every value is sent as a
        ' string, including warehouse ids.
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same column layout as the one-argument Listar_Todos_Json_con_Img, including Precio_VTEX and
    ''' Stock_VTEX, but with two differences. It has no DISTINCT, so a product matching several rows
    ''' of a left-joined table appears once per match. It also has no inner join to
    ''' PRODUCTOS_PADRE_VTEX, so products whose parent is not listed there are still returned.
    ''' </summary>
    Public Shared Function Listar_Todos_Json(Filtro_Busqueda As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        Dim sqlCommand As String = "SELECT  " &
                                   "'' As '_SkuId (Not changeable)',  " &
                                   "a.producto As _SkuName, " &
                                   "  " &
                                   "'YES' As '_ActivateSkuIfPossible',  " &
                                   "'YES' As '_SkuIsActive (Not changeable)',  " &
                                   "  " &
                                   "  " &
                                   "a.codigo_padre, " &
                                   "g.CODIGO_VTEX as BrandId,  " &
                                   "d.CODIGO_VTEX_LIN as CategoryId,  " &
                                   " " &
                                   "0 As _SkuEan,  " &
                                   "1 As _Height,  " &
                                   "1 As _ActualHeight,  " &
                                   "1 As _Width,  " &
                                   "1 As _ActualWidth,  " &
                                   "1 As _Length,  " &
                                   " 1 As _ActualLength,  " &
                                   " 1 As _Weight,  " &
                                   "1 As _ActualWeight,  " &
                                   "'un' As _MeasurementUnit,	  1 As	_UnitMultiplier,  " &
                                   "a.codigo_producto As _SKUReferenceCode,  " &
                                   "'' As _RewardValue,  " &
                                   "'' As	_EstimatedDateArrival,  " &
                                   "'' As	_ManufacturerCode,  " &
                                   "'' As	'_ProductId (Not changeable)',  " &
                                   "ISNULL((SELECT PRODUCTO FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),a.producto) As '_ProductName (Required)',  " &
                                   " '' As _ProductShortDescription,  " &
                                   "'YES' As '_ProductIsActive (Not changeable)',  " &
                                   "a.CODIGO_PRODUCTO As _ProductReferenceCodeId,  " &
                                   "'YES' As _ShowOnSite,  " &
                                   "isnull((SELECT REPLACE(PRODUCTO,' ','-') FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),REPLACE(a.producto,' ','-')) As '_CaptionLink (Not changeable)',  " &
                                   "a.producto As _ProductDescription,  " &
                                   "CONVERT(VARCHAR(10),GETDATE(),103) AS _ProductLaunchDate,  " &
                                   "'' As _Keywords,  " &
                                   "  " &
                                   "a.producto As _SiteTitle,  " &
                                   "'' As _MetaTagDescription,  " &
                                   "'' As _SupplierId,  " &
                                   "'YES' As _ShowOutOfStock,  " &
                                   "'NO' As '_Kit (Not changeable)',  " &
                                   " " &
                                   "1 As '_DepartamentId (Not changeable)',  " &
                                   "  " &
                                   "'Tops' As _DepartamentName,  " &
                                   "  " &
                                   "17 As _CategoryId,  " &
                                   "  " &
                                   "'Polo' As _CategoryName,  " &
                                   "  " &
                                   "2000003 As _BrandId,  " &
                                   "  " &
                                   "'Exit' As _Brand,  " &
                                   "  " &
                                   "1 As _CubicWeight,  " &
                                   "  " &
                                   "'Padrão' As _CommercialCondition,  " &
                                   "  " &
                                   "1 As _Stores,  " &
                                   "  " &
                                   "'' As _Accessories,  " &
                                   "  " &
                                   "'' As _Similar,  " &
                                   "  " &
                                   "'' As _Suggestions,  " &
                                   "  " &
                                   "'' As _ShowTogether,  " &
                                   "  " &
                                   "'' As _Attachment," &
                                   "ISNULL(a.Precio_VTEX,0) As Precio_VTEX, IsNull(a.Stock_VTEX,0) As Stock_VTEX  " &
                                   "  " &
                                   "FROM  " &
                                   " productos a with (nolock) " &
                                   " LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed = b.codigo_unimed " &
                                   " LEFT JOIN familia_categorias c with (nolock) ON a.idcategoria = c.idcategoria " &
                                   " LEFT JOIN familia_lineas d with (nolock) ON a.idcategoria = d.idcategoria " &
                                   " AND a.idlinea = d.idlinea " &
                                   " LEFT JOIN familia_sublineas e with (nolock) ON a.idcategoria = e.idcategoria " &
                                   " AND a.idlinea = e.idlinea  " &
                                   " AND a.idsublinea = e.idsublinea " &
                                   " LEFT JOIN familia_grupos i with (nolock) ON a.idcategoria = i.idcategoria " &
                                   " AND a.idlinea = i.idlinea  " &
                                   " AND a.idsublinea = i.idsublinea " &
                                   " and a.idgrupo = i.idgrupo " &
                                   " LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto = f.codigo_producto " &
                                   " LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca = g.codigo_marca " &
                                   " Left join auditoria_movimientos h with (nolock) on a.idauditoria = h.idauditoria " &
                                   " and idestado = 1 " &
                                   " left join m_tipo_producto j with (nolock) on j.tipo_producto = a.tipo_producto " &
                                   " where a.codigo_producto in (" & ParametrosLista(Filtro_Busqueda, "Filtro", valores) & ") and len(a.CODIGO_PRODUCTO) = 15 and a.codigo_estado <> '05' "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        ' The placeholder names exist only after the SQL string has been built, which is why
        ' binding follows it.
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as Listar_Todos_Json but without the Precio_VTEX and Stock_VTEX columns and without the
    ''' codigo_estado &lt;&gt; '05' condition. Only the filter and the 15-character length test
    ''' restrict the rows.
    ''' </summary>
    Public Shared Function Listar_Todos_Json_WL(Filtro_Busqueda As String) As DataTable
        Dim valores As New Dictionary(Of String, String)
        Dim sqlCommand As String = "SELECT  " &
                                   "'' As '_SkuId (Not changeable)',  " &
                                   "a.producto As _SkuName, " &
                                   "  " &
                                   "'YES' As '_ActivateSkuIfPossible',  " &
                                   "'YES' As '_SkuIsActive (Not changeable)',  " &
                                   "  " &
                                   "  " &
                                   "a.codigo_padre, " &
                                   "g.CODIGO_VTEX as BrandId,  " &
                                   "d.CODIGO_VTEX_LIN as CategoryId,  " &
                                   " " &
                                   "0 As _SkuEan,  " &
                                   "1 As _Height,  " &
                                   "1 As _ActualHeight,  " &
                                   "1 As _Width,  " &
                                   "1 As _ActualWidth,  " &
                                   "1 As _Length,  " &
                                   " 1 As _ActualLength,  " &
                                   " 1 As _Weight,  " &
                                   "1 As _ActualWeight,  " &
                                   "'un' As _MeasurementUnit,	  1 As	_UnitMultiplier,  " &
                                   "a.codigo_producto As _SKUReferenceCode,  " &
                                   "'' As _RewardValue,  " &
                                   "'' As	_EstimatedDateArrival,  " &
                                   "'' As	_ManufacturerCode,  " &
                                   "'' As	'_ProductId (Not changeable)',  " &
                                   "ISNULL((SELECT PRODUCTO FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),a.producto) As '_ProductName (Required)',  " &
                                   " '' As _ProductShortDescription,  " &
                                   "'YES' As '_ProductIsActive (Not changeable)',  " &
                                   "a.CODIGO_PRODUCTO As _ProductReferenceCodeId,  " &
                                   "'YES' As _ShowOnSite,  " &
                                   "isnull((SELECT REPLACE(PRODUCTO,' ','-') FROM PRODUCTOS WITH(NOLOCK) WHERE CODIGO_PRODUCTO = a.codigo_padre),REPLACE(a.producto,' ','-')) As '_CaptionLink (Not changeable)',  " &
                                   "a.producto As _ProductDescription,  " &
                                   "CONVERT(VARCHAR(10),GETDATE(),103) AS _ProductLaunchDate,  " &
                                   "'' As _Keywords,  " &
                                   "  " &
                                   "a.producto As _SiteTitle,  " &
                                   "'' As _MetaTagDescription,  " &
                                   "'' As _SupplierId,  " &
                                   "'YES' As _ShowOutOfStock,  " &
                                   "'NO' As '_Kit (Not changeable)',  " &
                                   " " &
                                   "1 As '_DepartamentId (Not changeable)',  " &
                                   "  " &
                                   "'Tops' As _DepartamentName,  " &
                                   "  " &
                                   "17 As _CategoryId,  " &
                                   "  " &
                                   "'Polo' As _CategoryName,  " &
                                   "  " &
                                   "2000003 As _BrandId,  " &
                                   "  " &
                                   "'Exit' As _Brand,  " &
                                   "  " &
                                   "1 As _CubicWeight,  " &
                                   "  " &
                                   "'Padrão' As _CommercialCondition,  " &
                                   "  " &
                                   "1 As _Stores,  " &
                                   "  " &
                                   "'' As _Accessories,  " &
                                   "  " &
                                   "'' As _Similar,  " &
                                   "  " &
                                   "'' As _Suggestions,  " &
                                   "  " &
                                   "'' As _ShowTogether,  " &
                                   "  " &
                                   "'' As _Attachment" &
                                   "  " &
                                   "FROM  " &
                                   " productos a with (nolock) " &
                                   " LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed = b.codigo_unimed " &
                                   " LEFT JOIN familia_categorias c with (nolock) ON a.idcategoria = c.idcategoria " &
                                   " LEFT JOIN familia_lineas d with (nolock) ON a.idcategoria = d.idcategoria " &
                                   " AND a.idlinea = d.idlinea " &
                                   " LEFT JOIN familia_sublineas e with (nolock) ON a.idcategoria = e.idcategoria " &
                                   " AND a.idlinea = e.idlinea  " &
                                   " AND a.idsublinea = e.idsublinea " &
                                   " LEFT JOIN familia_grupos i with (nolock) ON a.idcategoria = i.idcategoria " &
                                   " AND a.idlinea = i.idlinea  " &
                                   " AND a.idsublinea = i.idsublinea " &
                                   " and a.idgrupo = i.idgrupo " &
                                   " LEFT JOIN productos_compras f with (nolock) ON a.codigo_producto = f.codigo_producto " &
                                   " LEFT JOIN m_marcas g with (nolock) ON a.codigo_marca = g.codigo_marca " &
                                   " Left join auditoria_movimientos h with (nolock) on a.idauditoria = h.idauditoria " &
                                   " and idestado = 1 " &
                                   " left join m_tipo_producto j with (nolock) on j.tipo_producto = a.tipo_producto " &
                                   " where a.codigo_producto in (" & ParametrosLista(Filtro_Busqueda, "Filtro", valores) & ") and len(a.CODIGO_PRODUCTO) = 15 "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sqlCommand)
        For Each parametro As KeyValuePair(Of String, String) In valores
            db.AddInParameter(dbCommand, parametro.Key, DbType.String, parametro.Value)
        Next
        Dim dtLista As New DataTable
        Dim dcLista As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            ' Column order follows the SELECT list, with _Attachment last because no price or
            ' stock columns follow it.
            dtLista = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Shared Function ParametrosLista(lista As String, prefijo As String, valores As Dictionary(Of String, String)) As String
        Dim nombres As New List(Of String)
        ' Nothing is treated as empty. An empty or blank list registers no names and returns an
        ' empty string, which leaves the caller's IN () empty, and SQL Server rejects that text
        ' when the command runs.
        Dim texto As String = If(lista, String.Empty)
        Dim i As Integer = 0
        While i < texto.Length
            ' Skips whitespace before each value; if only whitespace remains, the loop ends
            ' without adding anything.
            While i < texto.Length AndAlso Char.IsWhiteSpace(texto(i))
                i += 1
            End While
            If i >= texto.Length Then Exit While
            Dim valor As String
            ' An N or n is dropped only when a quote follows it directly. Otherwise it is simply
            ' the first character of an unquoted value, as in Nike.
            If (texto(i) = "N"c OrElse texto(i) = "n"c) AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then i += 1
            If texto(i) = "'"c Then
                Dim sb As New System.Text.StringBuilder()
                Dim cerrado As Boolean = False
                ' Steps past the opening quote; the builder collects only the content between the
                ' quotes.
                i += 1
                While i < texto.Length
                    If texto(i) = "'"c Then
                        ' Inside quotes, a doubled quote is an escaped quote: one ' is kept and
                        ' both characters are consumed, so 'B''C' yields B'C.
                        If i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                        Else
                            ' A single quote ends the value, and i is left just past it.
                            i += 1
                            cerrado = True
                            Exit While
                        End If
                    Else
                        sb.Append(texto(i))
                        i += 1
                    End If
                End While
                ' Reaching the end without a closing quote, as in 'abc, raises ArgumentException
                ' with prefijo as the parameter name.
                If Not cerrado Then Throw New ArgumentException("Lista de valores mal formada.", prefijo)
                While i < texto.Length AndAlso Char.IsWhiteSpace(texto(i))
                    i += 1
                End While
                ' After a closing quote, only whitespace followed by a comma or the end of the
                ' text may appear. 'a'b and 'a' 'b' are both rejected.
                If i < texto.Length AndAlso texto(i) <> ","c Then Throw New ArgumentException("Lista de valores mal formada.", prefijo)
                valor = sb.ToString()
            Else
                ' Unquoted values run to the next comma, so they cannot contain one, and a quote
                ' inside them is kept literally, as in ab'c. Two commas in a row produce an
                ' empty-string value.
                Dim fin As Integer = texto.IndexOf(","c, i)
                If fin < 0 Then fin = texto.Length
                valor = texto.Substring(i, fin - i).Trim()
                i = fin
            End If
            ' Steps over the separating comma, or past the end. A trailing comma, as in A, or A,
            ' followed by spaces, therefore ends the list without adding an empty value.
            i += 1
            ' The number comes from this call's own count, not from the dictionary's size. Calling
            ' twice with the same prefix on one dictionary would repeat @Filtro0, and
            ' Dictionary.Add would throw.
            Dim nombre As String = "@" & prefijo & nombres.Count.ToString()
            valores.Add(nombre, valor)
            nombres.Add(nombre)
        End While
        ' Names appear in the same order as their values, so the placeholders line up with the
        ' input list.
        Return String.Join(", ", nombres)
    End Function

End Class
