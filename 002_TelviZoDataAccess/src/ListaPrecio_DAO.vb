' Reads and writes price lists in SQL Server through Enterprise Library SqlDatabase objects. Each
' method builds a new database object on General.Conexion, or on the conexion_central setting when
' Flag_SC is set. The read methods build SQL text, run it and return a DataTable, a
' ListaPrecio_BE, a Hashtable or a single Decimal; four of the listings add an ok column set to
' False on every row. nuevo and Actualiza save a header and two detail tables in one transaction
' that also records an audit movement through Auditoria_DAO, writing the detail rows by bulk copy.
' Only after commit do they fill the shared General.ListaPrecioMQ list, which they clear at the
' start of every call. Failures inside each Try block are rethrown as a plain Exception that
' carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common


''' <summary>
''' Holds only Shared functions and no fields, so calls share nothing except General.Conexion,
''' appSettings and General.ListaPrecioMQ.
''' </summary>
Public Class ListaPrecio_DAO

    Public Shared Function Listar_Todos_Cabecera() As DataTable

        ' Returns every header, master or not. The left joins keep lists whose currency or state
        ' code has no match in m_moneda or m_estados; those rows come back with a null moneda or
        ' estado. With with(nolock) the read can include rows from transactions that have not
        ' committed yet.
        Dim Sql As String = "SELECT idlista,b.moneda,a.codigo_moneda,a.idauditoria,lista,a." + _
                            "codigo_estado,c.estado, a.flag_maestro " + _
                            "FROM lista_precios_cabecera a  with(nolock) LEFT JOIN m_moneda b  with(nolock) " + _
                            "ON a.codigo_moneda=b.codigo_moneda left join m_estados c  with(nolock) on a.codigo_estado = c.codigo_estado"
        Dim db As New Sql.SqlDatabase(General.Conexion)

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Try
            ' CommandTimeout is in seconds. The same 100000000 value is set on every command in
            ' this class, which amounts to more than three years.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' Wrapping the error in a new Exception keeps only its message, so the caller gets
            ' neither the original exception type nor its stack trace. Every method below repeats
            ' this pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Todos_Cabecera_maestros() As DataTable

        ' Returns only headers whose flag_maestro is exactly 'S'.
        ' traerListaPreciosDetalleItemMaestros uses the same rule to choose master lists. No
        ' currency or state names are joined here.
        Dim Sql As String = "SELECT idlista,a.codigo_moneda, a.lista, a.idauditoria,a.codigo_estado, a.flag_maestro FROM lista_precios_cabecera a  with(nolock) where flag_maestro = 'S'"
        Dim db As New Sql.SqlDatabase(General.Conexion)

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the idlista and codigo_producto pairs in lista_precios_detalle, the per-product
    ''' table that nuevo and Actualiza rebuild from TBDet. idlista is an Integer, so the value
    ''' concatenated into the text is always a number; an unknown id gives an empty table.
    ''' </summary>
    Public Shared Function traerListaPreciosDetalle(idlista As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim Sql As String = "select idlista,codigo_producto from lista_precios_detalle  with(nolock) where idlista = " & idlista
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dtr = db.ExecuteDataSet(cmd).Tables(0)
            Return dtr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds one row for each item row of any master list (flag_maestro='S'), starting from
    ''' productos. The WHERE clause tests the joined item's idlista, so products with no item in a
    ''' master list drop out even though the join is a LEFT JOIN. A product priced in two master
    ''' lists appears twice.
    ''' </summary>
    Public Shared Function traerListaPreciosDetalleItemMaestros(idlista As Integer, idprecio As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        ' Each price column is a correlated TOP 1 subquery against the row's own list. idprecio,
        ' porc_descuento, precio_oferta, flag_precio_oferta and tipo_precio accept an item stored
        ' under either the product's own code or its codigo_padre. precio matches the product's
        ' own code only. When both rows exist, nothing in the subquery (no ORDER BY) decides which
        ' one TOP 1 returns.
        Dim Sql As String = "select  idlista,c.codigo_producto,idprecio=(select top 1 idprecio from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista=l.idlista)," & _
                            "idauditoria=0,precio=(select top 1 precio from lista_precios_Detalle_item x  with(nolock) where x.codigo_producto=c.codigo_producto and idlista=l.idlista) ," & _
                            "porc_descuento=(select top 1 porc_descuento from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista=l.idlista ) ," & _
                            "precio_oferta=(select top 1 precio_oferta from lista_precios_Detalle_item x with(nolock)  where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista=l.idlista ) ," & _
                            "flag_precio_oferta=(select top 1 flag_precio_oferta from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista=l.idlista ) ," & _
                            "c.producto as descripcion ," & _
                            "descripcion_padre=isnull((select top 1 producto from m_productos with(nolock)  where codigo_producto = c.codigo_padre),'CÓDIGO PADRE NO DEFINIDO') ," & _
                            "producto ," & _
                            "tipo_precio = (select top 1 descripcion from m_precios with (nolock) where idprecio=(select top 1 idprecio from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista=l.idlista)) ," & _
                            "codigo_moneda=(select top 1 codigo_moneda from lista_precios_cabecera with(nolock)  where idlista=l.idlista)," & _
                            "simbolo_moneda=(select top 1 (select top 1 abreviado from m_moneda  with(nolock) where codigo_moneda=z.codigo_moneda) from lista_precios_cabecera z  with(nolock) where idlista=l.idlista)," & _
                            "f.categoria ," & _
                            "g.linea ," & _
                            "h.sublinea ," & _
                            "color=(select top 1 b.item  from productos_caracteristicas a WITH (nolock) " & _
                              "left join caracteristicas_items b WITH (nolock) on a.iditem = b.iditem " & _
                              " left join caracteristicas ca WITH (nolock) on b.idcaracteristica = ca.idcaracteristica " & _
                              " where a.codigo_producto=c.codigo_producto and ca.idcaracteristica = 17),talla =(select top 1 b.item  from productos_caracteristicas a WITH (nolock) " & _
                               "left join caracteristicas_items b WITH (nolock) on a.iditem = b.iditem " & _
                               " left join caracteristicas ca WITH (nolock) on b.idcaracteristica = ca.idcaracteristica " & _
                               " where a.codigo_producto=c.codigo_producto and ca.idcaracteristica = 18 ),c.producto2 as 'descripcion_complementaria',orden_produccion = ( select top 1 codigo_produccion from produccion_productos  with(nolock) where CODIGO_PRODUCTO = c.codigo_producto order by codigo_produccion desc ),codigo_barras=isnull(c.codigo_barras,'') ,temporada=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " & _
                            "left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " & _
                               "where ax.codigo_producto=c.codigo_producto " & _
                               "and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='TEMPORADAS')) from productos c " & _
                                "LEFT JOIN familia_categorias f  with(nolock) ON c.idcategoria=f.idcategoria " & _
                                "LEFT JOIN familia_lineas g  with(nolock) ON c.idcategoria=g.idcategoria AND c.idlinea=g.idlinea " & _
                                "LEFT JOIN familia_sublineas h  with(nolock) ON c.idcategoria=h.idcategoria AND c.idlinea=h.idlinea " & _
                                "AND c.idsublinea=h.idsublinea left join lista_precios_detalle_item l  with(nolock) on l.CODIGO_PRODUCTO = c.CODIGO_PRODUCTO  where 1=1 and  idlista  in (select IDLISTA  from LISTA_PRECIOS_CABECERA with(nolock)  where flag_maestro='S') "
        ' Other rules in the query: descripcion_padre is read from m_productos and falls back to
        ' 'CÓDIGO PADRE NO DEFINIDO' when there is no match. color and talla take the first item
        ' of characteristics 17 and 18 linked to the product. temporada takes the first item of
        ' the characteristic whose identificador is 'TEMPORADAS', and that lookup must return at
        ' most one row or the query fails. orden_produccion is the highest codigo_produccion for
        ' the product, and a null codigo_barras becomes an empty string.
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dtr = db.ExecuteDataSet(cmd).Tables(0)
            Return dtr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the products on purchase orders of idempresa 1, each with its parent's name, the
    ''' parent's prices from lista_precios_detalle_item and the supplier name. All joins are inner,
    ''' so products with no parent, parents with no price item, and orders with no m_personas match
    ''' are left out. A parent priced in three lists yields three rows per ordered product.
    ''' </summary>
    Public Shared Function traerListaPreciosDetalleItemOC(numero_orden As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim Sql As String = "select  c.codigo_producto, d.producto, e.precio, f.persona as 'proveedor' from compras_orden_cabecera a with (nolock) " & _
                            "inner join compras_orden_detalle b with (nolock) on a.idorden = b.idorden " & _
                            "inner join productos c with (nolock) on b.codigo_producto = c.codigo_producto " & _
                            "inner join productos d with (nolock) on c.codigo_padre = d.codigo_producto " & _
                            "inner join lista_precios_detalle_item e with (nolock) on d.codigo_producto = e.codigo_producto " & _
                            "inner join m_personas f with (nolock) on a.idpersona = f.idpersona " & _
                            "where a.idempresa = 1 "
        ' A numero_orden of 0 means no order filter, so every order of idempresa 1 is returned.
        ' Any other value, such as 1532, appends ' and a.numero_orden=1532'.
        If Not numero_orden = 0 Then
            Sql &= " and a.numero_orden=" & numero_orden & ""
        End If
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dtr = db.ExecuteDataSet(cmd).Tables(0)
            Return dtr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the item grid of one list in 23 columns. The first eight are idlista,
    ''' codigo_producto, idprecio, idauditoria, precio, porc_descuento, precio_oferta and
    ''' flag_precio_oferta; descriptive columns follow, from descripcion to temporada. The
    ''' descriptive columns follow the same rules as the master version, except that color and talla
    ''' are always empty strings here.
    ''' </summary>
    Public Shared Function traerListaPreciosDetalleItem(idlista As Integer, idprecio As Integer, Optional filtro As String = "") As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        ' idlista is written as a quoted literal, for example '7', and SQL Server converts it to
        ' the column's type. idauditoria is the constant 0 on every row. The final IN gives one
        ' row per product that has its own item row in this list, even when the list holds several
        ' rows for it.
        Dim Sql As String = "select  idlista='" & idlista & "',c.codigo_producto,idprecio=(select top 1 idprecio from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista='" & idlista & "')," & _
                            "idauditoria=0," & _
                            "precio=(select top 1 precio from lista_precios_Detalle_item x  with(nolock) where x.codigo_producto=c.codigo_producto and idlista='" & idlista & "' ) ," & _
                            "porc_descuento=(select top 1 porc_descuento from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista='" & idlista & "' ) ," & _
                            "precio_oferta=(select top 1 precio_oferta from lista_precios_Detalle_item x with(nolock)  where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista='" & idlista & "' ) ," & _
                            "flag_precio_oferta=(select top 1 flag_precio_oferta from lista_precios_Detalle_item x with(nolock)  where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista='" & idlista & "' ) ," & _
                            "c.producto as descripcion ," & _
                            "descripcion_padre=isnull((select top 1 producto from m_productos  with(nolock) where codigo_producto = c.codigo_padre),'CÓDIGO PADRE NO DEFINIDO') ," & _
                            "producto ," & _
                            "tipo_precio = (select top 1 descripcion from m_precios with(nolock)  where idprecio=(select top 1 idprecio from lista_precios_Detalle_item x  with(nolock) where (x.codigo_producto=c.codigo_producto or x.codigo_producto=c.codigo_padre) and idlista='" & idlista & "')) ," & _
                            "codigo_moneda=(select top 1 codigo_moneda from lista_precios_cabecera with(nolock)  where idlista='" & idlista & "')," & _
                            "simbolo_moneda=(select top 1 (select top 1 abreviado from m_moneda  with(nolock) where codigo_moneda=z.codigo_moneda) from lista_precios_cabecera z with(nolock)  where idlista='" & idlista & "')," & _
                            "f.categoria ," & _
                            "g.linea ," & _
                            "h.sublinea ," & _
                            "color='' ,talla ='' ,c.producto2 as 'descripcion_complementaria',orden_produccion = ( select top 1 codigo_produccion from produccion_productos  with(nolock) where CODIGO_PRODUCTO = c.codigo_producto order by codigo_produccion desc ),codigo_barras=isnull(c.codigo_barras,'') ,temporada=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) " & _
                                    "left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem " & _
                                    "where ax.codigo_producto=c.codigo_producto " & _
                                    "and idcaracteristica=(select idcaracteristica from caracteristicas where identificador='TEMPORADAS')) from productos c " & _
                                    "LEFT JOIN familia_categorias f  with(nolock) ON c.idcategoria=f.idcategoria " & _
                                    "LEFT JOIN familia_lineas g  with(nolock) ON c.idcategoria=g.idcategoria AND c.idlinea=g.idlinea " & _
                                    "LEFT JOIN familia_sublineas h  with(nolock) ON c.idcategoria=h.idcategoria AND c.idlinea=h.idlinea " & _
                                    "AND c.idsublinea=h.idsublinea " & _
                            "where 1=1 and c.codigo_producto in (select codigo_producto from lista_precios_detalle_item  with(nolock) where idlista='" & idlista & "') "
        ' A non-empty filtro keeps only product codes that contain it anywhere: 'AB1' matches
        ' 'XAB12'. Because the value is sent as @filtro, quotes inside it do not change the SQL
        ' text, but % and _ inside it still act as LIKE wildcards.
        If filtro <> "" Then
            Sql &= " and c.codigo_producto like '%' + @filtro + '%'"
        End If
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        ' The parameter is added under the same test that put @filtro into the text, so the two
        ' stay in step.
        If filtro <> "" Then db.AddInParameter(cmd, "@filtro", DbType.AnsiString, filtro)

        Dim dtr As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dtr = db.ExecuteDataSet(cmd).Tables(0)
            Return dtr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row for each item of the given product across every list, with its price type,
    ''' list name and currency symbol. Only the product's own code is matched, not its parent's. A
    ''' null precio becomes 0 and a null flag_precio_oferta becomes 'N', while porc_descuento and
    ''' precio_oferta pass nulls through.
    ''' </summary>
    Public Shared Function traerPreciosPorProducto(codigo_producto As String) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim Sql As String = "select a.idlista ," & _
                            "a.codigo_producto," & _
                            "a.idprecio," & _
                            "a.idauditoria," & _
                            "isnull(precio,0) as precio," & _
                            "porc_descuento," & _
                            "precio_oferta," & _
                            "isnull(flag_precio_oferta,'N') as flag_precio_oferta," & _
                            "c.producto as descripcion," & _
                            "tipo_precio = b.descripcion ," & _
                            "d.codigo_moneda,simbolo_moneda=e.abreviado,d.lista " & _
                            " from lista_precios_detalle_item a  with(nolock)" & _
                            " left join m_precios b  with(nolock) on a.idprecio = b.idprecio" & _
                            " left join productos c  with(nolock) on a.codigo_producto = c.codigo_producto" & _
                            " left join lista_precios_cabecera d  with(nolock) on a.idlista=d.idlista" & _
                            " left join m_moneda e  with(nolock) on d.codigo_moneda=e.codigo_moneda" & _
                            " where a.codigo_producto=@1"
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = codigo_producto
            dtr = db.ExecuteDataSet(cmd).Tables(0)
            Return dtr
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the product rows of one list from detalle_lista_precios for the configured company.
    ''' The rows can be narrowed by category, line, season, brand and a text filter, and are
    ''' returned with an added ok column.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Productos(ByVal Codigo_Lista As Integer,
                                                           ByVal Codigo_Categoria As String,
                                                           ByVal Codigo_Linea() As String,
                                                           ByVal Codigo_Temporada() As String,
                                                           ByVal Codigo_Marca() As String,
                                                           ByVal Filtro As String,
                                                           ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda,
                                                           ByVal Flag_SC As Boolean) As DataTable

        ' Flag_SC switches two things together: the connection (conexion_central instead of
        ' General.Conexion) and the appSettings key for the company code below
        ' (codigo_empresa_central instead of codigo_empresa).
        Dim db As New Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion()))

        ' Each nullable price or percent becomes 0.0 and each flag becomes 'N'. precio_pub is
        ' precio_oferta when flag_precio_oferta is 'S'; otherwise it is precio_publico less
        ' porc_descuento_publico percent, so 200 with 15 gives 200 - 200*15/100 = 170. precio_dist
        ' applies the same rule to flag_oferta_distribuidor, precio_oferta_distribuidor,
        ' precio_unitario and porc_descuento, so 80 with 10 gives 72.
        Dim Sql As String = "SELECT a.secuencia,a.codigo_producto AS codigo,b.producto AS descripcion," & _
        "ISNULL(a.precio_unitario,0.0) AS precio_unitario,ISNULL(a.porc_descuento,0.0) as porc_descuento,ISNULL(a.flag_precio_editable,'N') AS flag_precio_editable," & _
        "ISNULL(a.flag_descuento_editable,'N') AS flag_descuento_editable,ISNULL(a.precio_unitario_me,0.0) AS precio_unitario_me,ISNULL(a.precio_unitario_mn,0.0) as precio_unitario_mn," & _
        "ISNULL(a.precio_publico,0.0) AS precio_publico,ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico," & _
        "ISNULL(a.flag_precio_oferta,'N') AS flag_precio_oferta,ISNULL(a.precio_oferta,0.0) AS precio_oferta," & _
        "precio_pub=CASE WHEN ISNULL(a.flag_precio_oferta,'N')='S' THEN ISNULL(a.precio_oferta,0.0) ELSE (ISNULL(a.precio_publico,0.0)-(ISNULL(a.precio_publico,0.0)*(ISNULL(a.porc_descuento_publico,0.0)/100))) END," & _
        "ISNULL(a.precio_oferta_me,0.0) AS precio_oferta_me," & _
        "ISNULL(a.precio_publico_me,0.0) AS precio_publico_me," & _
        "ISNULL(a.flag_oferta_distribuidor,'N') AS flag_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor,0.0) AS precio_oferta_distribuidor," & _
        "ISNULL(a.precio_oferta_distribuidor_me,0.0) AS precio_oferta_distribuidor_me," & _
        "precio_dist=CASE WHEN ISNULL(a.flag_oferta_distribuidor,'N')='S' THEN ISNULL(a.precio_oferta_distribuidor,0.0) ELSE (ISNULL(a.precio_unitario,0.0)-(ISNULL(a.precio_unitario,0.0)*(ISNULL(a.porc_descuento,0.0)/100))) END" & _
        " FROM detalle_lista_precios a  with(nolock)" & _
        " LEFT JOIN m_productos b  with(nolock) ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto" & _
        " WHERE a.codigo_lista='" & Codigo_Lista & "' AND a.codigo_producto IS NOT NULL AND " & _
        "a.codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' "

        ' An empty Codigo_Categoria means all categories. Otherwise the category is compared
        ' through @categoria, which is added to the command further down under the same test.
        If Codigo_Categoria <> "" Then
            Sql &= "AND b.codigo_categoria=@categoria "
        End If

        ' The Definiciones.Concatenar fragments for the line, season and brand arrays are appended
        ' in that order, each followed by a space, against columns of alias b.
        Sql &= Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "

        ' The filter applies only when Filtro is non-empty. Tipo_Busqueda picks the column
        ' searched: product code, description, barcode, or all three joined by OR for Mixto. Any
        ' other Tipo_Busqueda value adds no condition.
        If Filtro <> "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Codigo_Producto Then
                Sql &= "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Descripcion_Producto Then
                Sql &= "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Codigo_EAN13 Then
                Sql &= "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Mixto Then
                Sql &= "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        If Codigo_Categoria <> "" Then db.AddInParameter(cmd, "@categoria", DbType.AnsiString, Codigo_Categoria)
        If Filtro <> "" Then db.AddInParameter(cmd, "@filtro", DbType.AnsiString, Filtro)

        Dim dtr As New DataTable
        Dim col As New DataColumn

        Try
            cmd.CommandTimeout = 100000000

            dtr = db.ExecuteDataSet(cmd).Tables(0)

            'Add dtr Check
            col = New DataColumn
            ' The ok column is added after the fill, so it exists only in the returned table and
            ' not in the query's result.
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            dtr.Columns.Add(col)

            For Each rw As DataRow In dtr.Rows
                rw("ok") = False
            Next

            ' Setting ok on each row marks the row Modified. AcceptChanges returns every row to
            ' Unchanged, so later row-state checks or GetChanges show only edits made after this
            ' call.
            dtr.AcceptChanges()

            Return dtr

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Listar_Todos_Detalles_Productos for generic items. It reads rows with a non-null
    ''' codigo_generico, joins m_generico_productos, and returns the same price columns, precio_pub
    ''' and precio_dist rules, filters and ok column.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Genericos(ByVal Codigo_Lista As Integer,
                                                           ByVal Codigo_Categoria As String,
                                                           ByVal Codigo_Linea() As String,
                                                           ByVal Codigo_Temporada() As String,
                                                           ByVal Codigo_Marca() As String,
                                                           ByVal Filtro As String,
                                                           ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda,
                                                           ByVal Flag_SC As Boolean) As DataTable

        Dim db As New Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion()))

        ' The WHERE keeps only rows that carry a codigo_generico, while the product listing keeps
        ' rows that carry a codigo_producto. A detalle_lista_precios row therefore appears in
        ' whichever listing matches the code it holds, and in both if it holds both.
        Dim Sql As String = "SELECT a.secuencia,a.codigo_generico AS codigo,b.generico as descripcion," & _
        "ISNULL(a.precio_unitario,0.0) AS precio_unitario,ISNULL(a.porc_descuento,0.0) as porc_descuento,ISNULL(a.flag_precio_editable,'N') AS flag_precio_editable," & _
        "ISNULL(a.flag_descuento_editable,'N') AS flag_descuento_editable,ISNULL(a.precio_unitario_me,0.0) AS precio_unitario_me,ISNULL(a.precio_unitario_mn,0.0) as precio_unitario_mn," & _
        "ISNULL(a.precio_publico,0.0) AS precio_publico,ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico," & _
        "ISNULL(a.flag_precio_oferta,'N') AS flag_precio_oferta,ISNULL(a.precio_oferta,0.0) AS precio_oferta," & _
        "precio_pub=CASE WHEN ISNULL(a.flag_precio_oferta,'N')='S' THEN ISNULL(a.precio_oferta,0.0)" & _
        " ELSE (ISNULL(a.precio_publico,0.0)-(ISNULL(a.precio_publico,0.0)*(ISNULL(a.porc_descuento_publico,0.0)/100))) END," & _
        "ISNULL(a.precio_oferta_me,0.0) AS precio_oferta_me," & _
        "ISNULL(a.precio_publico_me,0.0) AS precio_publico_me," & _
        "ISNULL(a.flag_oferta_distribuidor,'N') AS flag_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor,0.0) AS precio_oferta_distribuidor," & _
        "ISNULL(a.precio_oferta_distribuidor_me,0.0) AS precio_oferta_distribuidor_me," & _
        "precio_dist=CASE WHEN ISNULL(a.flag_oferta_distribuidor,'N')='S' THEN ISNULL(a.precio_oferta_distribuidor,0.0) ELSE" & _
        " (ISNULL(a.precio_unitario,0.0)-(ISNULL(a.precio_unitario,0.0)*(ISNULL(a.porc_descuento,0.0)/100))) END" & _
        " FROM detalle_lista_precios a  with(nolock) LEFT JOIN m_generico_productos b  with(nolock) ON a.codigo_empresa=b.codigo_empresa AND a.codigo_generico=b.codigo_generico" & _
        " WHERE a.codigo_lista='" & Codigo_Lista & "' AND a.codigo_generico IS NOT NULL AND " & _
        "a.codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' "

        If Codigo_Categoria <> "" Then
            Sql &= "AND b.codigo_categoria=@categoria "
        End If

        Sql &= Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "

        ' Same four search modes as the product listing, applied to codigo_generico, generico and
        ' the barcode of m_generico_productos.
        If Filtro <> "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Codigo_Producto Then
                Sql &= "AND (a.codigo_generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Descripcion_Producto Then
                Sql &= "AND (b.generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Por_Codigo_EAN13 Then
                Sql &= "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Mixto Then
                Sql &= "AND (a.codigo_generico LIKE '%' + @filtro + '%' OR b.generico LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        If Codigo_Categoria <> "" Then db.AddInParameter(cmd, "@categoria", DbType.AnsiString, Codigo_Categoria)
        If Filtro <> "" Then db.AddInParameter(cmd, "@filtro", DbType.AnsiString, Filtro)

        Dim dtr As New DataTable
        Dim col As New DataColumn

        Try
            cmd.CommandTimeout = 100000000

            dtr = db.ExecuteDataSet(cmd).Tables(0)

            'Add dtr Check
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            dtr.Columns.Add(col)

            For Each rw As DataRow In dtr.Rows
                rw("ok") = False
            Next

            ' As in the product listing, AcceptChanges leaves every row Unchanged after ok is set.
            dtr.AcceptChanges()

            Return dtr

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the per-line discount rows of one list, with category and line names joined in. The
    ''' rows can be narrowed to one category and a set of lines. Both percentages default to 0.0
    ''' when null, and the same Unchanged ok column is appended.
    ''' </summary>
    Public Shared Function Listar_Todos_Descuentos_Linea(ByVal Codigo_Lista As Integer,
                                                         ByVal Codigo_Categoria As String,
                                                         ByVal Codigo_Linea() As String,
                                                         ByVal Flag_SC As Boolean) As DataTable

        Dim db As New Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion()))

        Dim Sql As String = "SELECT a.codigo_categoria,a.codigo_linea,b.categoria,c.linea,ISNULL(a.porc_descuento,0.0) AS porc_descuento,ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico" & _
        " FROM lista_precios_descuentos_linea a with(nolock)LEFT JOIN m_familia_categorias b  with(nolock) ON a.codigo_categoria=b.codigo_categoria" & _
        " LEFT JOIN m_familia_lineas c  with(nolock) ON a.codigo_categoria=c.codigo_categoria AND a.codigo_linea=c.codigo_linea" & _
        " WHERE a.codigo_lista='" & Codigo_Lista & "' AND " & _
        "a.codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' "

        If Codigo_Categoria <> "" Then
            Sql &= "AND a.codigo_categoria=@categoria "
        End If

        ' Unlike the detail listings, the line filter targets a.codigo_linea in the discount table
        ' itself, so it applies even when m_familia_lineas has no matching line.
        Sql &= Definiciones.Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        If Codigo_Categoria <> "" Then db.AddInParameter(cmd, "@categoria", DbType.AnsiString, Codigo_Categoria)

        Dim dtr As New DataTable
        Dim col As New DataColumn

        Try
            cmd.CommandTimeout = 100000000

            dtr = db.ExecuteDataSet(cmd).Tables(0)

            'Add dtr Check
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            dtr.Columns.Add(col)

            For Each rw As DataRow In dtr.Rows
                rw("ok") = False
            Next

            ' AcceptChanges clears the Modified state that setting ok put on each row.
            dtr.AcceptChanges()

            Return dtr

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the season codes attached to one list, with the season name from m_temporadas. The
    ''' left join leaves temporada null for codes missing there.
    ''' </summary>
    Public Shared Function Listar_Todos_Descuentos_Temporada(ByVal Codigo_Lista As Integer,
                                                            ByVal Codigo_Temporada() As String,
                                                            ByVal Flag_SC As Boolean) As DataTable

        Dim db As New Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion()))

        ' No parameters are used here: the list id, the company code and the Concatenar fragment
        ' for a.codigotemporada all go straight into the text.
        Dim Sql As String = "SELECT a.codigotemporada,b.temporada FROM lista_precios_descuentos_temporada a  with(nolock) LEFT JOIN m_temporadas b  with(nolock)" & _
                            " ON a.codigotemporada=b.codigotemporada WHERE a.codigo_lista='" & Codigo_Lista & "' AND " & _
                            "a.codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' " & Definiciones.Concatenar(Codigo_Temporada, "a", "codigotemporada", True, "S") & " "

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable
        Dim col As New DataColumn

        Try
            cmd.CommandTimeout = 100000000

            dtr = db.ExecuteDataSet(cmd).Tables(0)

            'Add dtr Check
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            dtr.Columns.Add(col)

            For Each rw As DataRow In dtr.Rows
                rw("ok") = False
            Next

            dtr.AcceptChanges()

            Return dtr

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a new list in one transaction: the audit record and movement, a header with a fresh
    ''' idlista, lista_precios_detalle rows from TBDet and lista_precios_detalle_item rows from TB.
    ''' It returns True only after Commit. It returns False, with nothing committed, when no audit
    ''' id is obtained, the movement call returns False, or the header insert does not affect
    ''' exactly one row. TB and TBDet are changed in place: idlista is overwritten on their rows and
    ''' TB loses columns.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As ListaPrecio_BE, ByVal TB As DataTable, ByVal TBDet As DataTable) As Boolean

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        Dim idnuevo As Integer = 0
        Dim Sql As String
        Dim Tran As Boolean = False

        ' The shared list is cleared before any work. After a failure or a False return it is
        ' empty instead of holding the previous save's items.
        General.ListaPrecioMQ.Clear()

        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim Rpta As Common.DbTransaction = cn.BeginTransaction

                Try
                    ' An Idauditoria of 0 asks Auditoria_DAO for a new audit id inside the same
                    ' transaction; an id already set on BE is reused. The new id is written back
                    ' to BE and stays there even if the transaction later rolls back.
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("lista_precios_cabecera", Rpta)
                    End If
                    If BE.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, Definiciones.eMovimiento_Auditoria.Ingresado, BE.Lista, Rpta) Then
                            ' UPDLOCK with HOLDLOCK keeps the lock on the highest idlista until
                            ' the transaction ends, so a concurrent nuevo waits here instead of
                            ' reading the same maximum. For example, a highest idlista of 41 gives
                            ' idnuevo 42, and an empty table gives 1. TOP 1 limits the loop to one
                            ' row.
                            Sql = "SELECT TOP 1 idlista FROM lista_precios_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idlista DESC"
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            Using dtr As DbDataReader = db.ExecuteReader(cmd, Rpta)
                                If dtr.HasRows Then
                                    While dtr.Read
                                        idnuevo = dtr("idlista") + 1
                                    End While
                                Else
                                    idnuevo = 1
                                End If
                                dtr.Close()
                            End Using

                            cmd.Dispose()

                            Sql = ""
                            ' A new header always starts with codigo_estado '01', the value
                            ' Lista_CB filters on, so the new list appears there. Nothing string
                            ' properties of BE are sent as empty strings, not NULL.
                            Sql = "INSERT INTO lista_precios_cabecera (idlista,lista,codigo_estado,flag_precio_editable,flag_descuento_editable,codigo_moneda , flag_maestro ) VALUES (" & idnuevo & ",@lista,'01',@flag_precio_editable,@flag_descuento_editable,@codigo_moneda,@flag_maestro)"
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@lista", DbType.AnsiString, If(BE.Lista, ""))
                            db.AddInParameter(cmd, "@flag_precio_editable", DbType.AnsiString, If(BE.Flag_Precio_Editable, ""))
                            db.AddInParameter(cmd, "@flag_descuento_editable", DbType.AnsiString, If(BE.Flag_Descuento_Editable, ""))
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.AnsiString, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(cmd, "@flag_maestro", DbType.AnsiString, If(BE.Flag_Maestro, ""))
                            cmd.CommandTimeout = 100000000
                            ' The detail inserts run only when exactly one header row was
                            ' inserted; any other count skips them and leaves Tran False.
                            If db.ExecuteNonQuery(cmd, Rpta) = 1 Then
                                ' Each detail row gets the new id before the bulk copy, replacing
                                ' whatever idlista the caller had set.
                                For Each rw As DataRow In TBDet.Rows
                                    rw("idlista") = idnuevo
                                Next
                                TBDet.AcceptChanges()
                                ' The bulk copy joins the open transaction through Rpta, so a
                                ' later failure also rolls back these rows. With no column
                                ' mappings, SqlBulkCopy pairs columns by position, so TBDet's
                                ' column order must match lista_precios_detalle.
                                Using bk As New SqlClient.SqlBulkCopy(cn, SqlClient.SqlBulkCopyOptions.Default, Rpta)
                                    bk.BatchSize = 1000
                                    bk.BulkCopyTimeout = 999999999
                                    bk.DestinationTableName = "lista_precios_detalle"
                                    bk.WriteToServer(TBDet)
                                End Using


                                For Each rw As DataRow In TB.Rows
                                    rw("idlista") = idnuevo
                                Next
                                TB.AcceptChanges()

                                ' Eleven removals at index 8 drop the columns at positions 8
                                ' through 18, because each removal shifts the next column down
                                ' into index 8. A TB with fewer than 19 columns makes RemoveAt
                                ' throw, which rolls back the transaction. The remaining columns
                                ' are bulk copied by position, so they must line up with
                                ' lista_precios_detalle_item.
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)
                                TB.Columns.RemoveAt(8)

                                Using bk As New SqlClient.SqlBulkCopy(cn, SqlClient.SqlBulkCopyOptions.Default, Rpta)
                                    bk.BatchSize = 1000
                                    bk.BulkCopyTimeout = 999999999
                                    bk.DestinationTableName = "lista_precios_detalle_item"
                                    bk.WriteToServer(TB)
                                End Using
                                ' Commit happens before the queue entries are built, so
                                ' General.ListaPrecioMQ only ever describes committed rows.
                                Rpta.Commit()
                                Tran = True
                                ' Adds one entry per saved item row. codigo_padre takes the row's
                                ' codigo_producto, and precio and porc_descuento become text with
                                ' the ##,##0.00 pattern, so 1234.5 becomes 1,234.50 in a culture
                                ' with comma grouping.
                                For Each row As DataRow In TB.Rows

                                    Dim detallecola As RabbitMQ_BE.DetalleColaListaPrecioBE = New RabbitMQ_BE.DetalleColaListaPrecioBE

                                    detallecola.codigo_padre = row("codigo_producto")
                                    detallecola.precio = Format(row("precio"), "##,##0.00")
                                    detallecola.porc_descuento = Format(row("porc_descuento"), "##,##0.00")

                                    General.ListaPrecioMQ.Add(detallecola)
                                Next

                            End If

                        End If
                    End If
                Catch ex As Exception
                    ' Rolls back the audit rows, the header and both detail tables together before
                    ' rethrowing. BE.Idauditoria keeps any id assigned above.
                    Rpta.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Tran
    End Function

    ''' <summary>
    ''' Loads one header into a new ListaPrecio_BE. An unknown id returns a BE with IdLista 0 rather
    ''' than Nothing, so callers must test IdLista. Null columns become defaults: empty strings for
    ''' text, 'S' for both editable flags and 'N' for flag_maestro.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Lista As Integer) As ListaPrecio_BE

        Dim Sql As String = "SELECT idlista,lista,codigo_estado,codigo_moneda,idauditoria,flag_precio_editable,flag_descuento_editable, flag_maestro" & _
        " FROM lista_precios_cabecera with(nolock) WHERE idlista='" & Codigo_Lista & "' "

        Dim db As New Sql.SqlDatabase(General.Conexion)

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim BE As New ListaPrecio_BE

        Try
            cmd.CommandTimeout = 100000000
            Using dtr As DbDataReader = db.ExecuteReader(cmd)
                'Si hay datos
                If dtr.HasRows Then
                    While dtr.Read

                        ' If several rows matched, each Read would overwrite the same BE and the
                        ' last row read would win.
                        BE.IdLista = IIf(IsDBNull(dtr.Item("idlista")), 0, dtr.Item("idlista"))
                        BE.Lista = IIf(IsDBNull(dtr.Item("lista")), "", dtr.Item("lista"))
                        BE.Codigo_Estado = IIf(IsDBNull(dtr.Item("codigo_estado")), "", dtr.Item("codigo_estado"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dtr.Item("codigo_moneda")), "", dtr.Item("codigo_moneda"))
                        BE.Flag_Precio_Editable = IIf(IsDBNull(dtr.Item("flag_precio_editable")), "S", dtr.Item("flag_precio_editable"))
                        BE.Flag_Descuento_Editable = IIf(IsDBNull(dtr.Item("flag_descuento_editable")), "S", dtr.Item("flag_descuento_editable"))
                        BE.Flag_Maestro = IIf(IsDBNull(dtr.Item("flag_maestro")), "N", dtr.Item("flag_maestro"))
                    End While
                    Return BE
                Else
                    BE.IdLista = 0
                    Return BE
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets a price from the database function obtiene_Precio_Lista2. It passes the local company
    ''' code from appSettings (never the central one), the list id as a quoted literal, and the
    ''' product and price type as parameters; Nothing for either is sent as an empty string. A
    ''' SELECT of a scalar function yields one row, so the result is the function's value, or 0 when
    ''' it returns NULL.
    ''' </summary>
    Public Shared Function Obtener_Precio_MN(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String, tipo_precio As String) As Decimal

        Dim Sql As String = "SELECT DBO.obtiene_Precio_Lista2 ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & Codigo_Lista & "',@codigo_producto,@tipo_precio) AS precio "

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(Codigo_Producto, ""))
        db.AddInParameter(cmd, "@tipo_precio", DbType.AnsiString, If(tipo_precio, ""))
        Dim Precio As Decimal = 0.0

        Try
            cmd.CommandTimeout = 100000000

            Using dtr As DbDataReader = db.ExecuteReader(cmd)

                ' Precio starts at 0 and is returned either inside this branch or by the final
                ' Return, so when no row is read the result is 0.
                If dtr.HasRows Then

                    While dtr.Read

                        Precio = IIf(IsDBNull(dtr.Item("precio")), 0.0, dtr.Item("precio"))

                    End While

                    Return Precio

                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Precio
    End Function

    ''' <summary>
    ''' Same call shape and NULL-to-0 rule as Obtener_Precio_MN, but against
    ''' obtiene_Precio_Lista_ME2.
    ''' </summary>
    Public Shared Function Obtener_Precio_ME(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String, tipo_precio As String) As Decimal

        Dim Sql As String = "SELECT DBO.obtiene_Precio_Lista_ME2 ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & Codigo_Lista & "',@codigo_producto,@tipo_precio) AS precio "

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(Codigo_Producto, ""))
        db.AddInParameter(cmd, "@tipo_precio", DbType.AnsiString, If(tipo_precio, ""))
        Dim Precio As Decimal = 0.0

        Try
            cmd.CommandTimeout = 100000000

            Using dtr As DbDataReader = db.ExecuteReader(cmd)

                If dtr.HasRows Then

                    While dtr.Read

                        Precio = IIf(IsDBNull(dtr.Item("precio")), 0.0, dtr.Item("precio"))

                    End While

                    Return Precio

                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Precio
    End Function

    ''' <summary>
    ''' Returns a Hashtable that always has the keys moneda, codigo_moneda, precio and
    ''' porc_descuento. Rows are limited to one list and price type, and to items stored under the
    ''' product's code or under its codigo_padre from PRODUCTOS. With no row, the keys hold '' and
    ''' 0.0; null columns in a row get the same defaults.
    ''' </summary>
    Public Shared Function traerPrecioPorProducto(idlista As Integer, idprecio As Integer, codigo_producto As String) As Hashtable
        Dim Sql As String = "select c.abreviado as moneda,b.codigo_moneda,a.precio,a.porc_descuento from lista_precios_detalle_item a with(nolock) inner join lista_precios_cabecera b  with(nolock) on a.idlista=b.idlista inner join m_moneda c  with(nolock) on b.codigo_moneda=c.codigo_moneda " & _
                            "where a.idlista='" & idlista & "' and a.idprecio='" & idprecio & "' and (a.codigo_producto=@codigo_producto or a.codigo_producto=(select top 1 codigo_padre from PRODUCTOS with(nolock) where CODIGO_PRODUCTO=@codigo_producto)) " & _
                            "order by case when a.codigo_producto=@codigo_producto then 1 else 0 end"

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(codigo_producto, ""))
        Dim dt As New Hashtable

        Try
            cmd.CommandTimeout = 100000000

            Using dtr As DbDataReader = db.ExecuteReader(cmd)

                If dtr.HasRows Then
                    While dtr.Read
                        ' Each row overwrites the keys. If both the product and its parent are
                        ' priced in this list, the product's own row is read last and kept.
                        dt("moneda") = IIf(IsDBNull(dtr.Item("moneda")), "", dtr.Item("moneda"))
                        dt("codigo_moneda") = IIf(IsDBNull(dtr.Item("codigo_moneda")), "", dtr.Item("codigo_moneda"))
                        dt("precio") = IIf(IsDBNull(dtr.Item("precio")), 0.0, dtr.Item("precio"))
                        dt("porc_descuento") = IIf(IsDBNull(dtr.Item("porc_descuento")), 0.0, dtr.Item("porc_descuento"))
                    End While
                Else
                    ' Add is used on a still-empty table, so no key collides. These 0.0 defaults
                    ' are Double, while values read from a row have whatever type the provider
                    ' returns for those columns.
                    dt.Add("moneda", "")
                    dt.Add("codigo_moneda", "")
                    dt.Add("precio", 0.0)
                    dt.Add("porc_descuento", 0.0)
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a discount percent from the database function obtiene_Descuento_Lista2. It is called
    ''' with the local company code, the list id, the product as a parameter and the fixed fourth
    ''' argument 'P'. A NULL result comes back as 0.
    ''' </summary>
    Public Shared Function Obener_Dscto(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String) As Decimal

        Dim Sql As String = "SELECT DBO.obtiene_Descuento_Lista2 ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & Codigo_Lista & "',@codigo_producto,'P') AS porc_dcto "

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_producto", DbType.AnsiString, If(Codigo_Producto, ""))
        Dim Porc_dcto As Decimal = 0.0

        Try
            cmd.CommandTimeout = 100000000

            Using dtr As DbDataReader = db.ExecuteReader(cmd)

                If dtr.HasRows Then

                    '<-- Obtenemos el porcentaje de descuento definido 
                    While dtr.Read

                        Porc_dcto = IIf(IsDBNull(dtr.Item("porc_dcto")), 0.0, dtr.Item("porc_dcto"))

                    End While

                    Return Porc_dcto

                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Porc_dcto
    End Function

    ''' <summary>
    ''' Saves an existing list. It updates the header, deletes both detail tables for BE.IdLista and
    ''' refills them from TBDet and TB by bulk copy, all in one transaction with an Editado audit
    ''' movement. It returns True only after Commit. It returns False, with nothing committed, when
    ''' no audit id is obtained, the movement returns False, or the update does not affect exactly
    ''' one row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ListaPrecio_BE, ByVal TB As DataTable, ByVal TBDet As DataTable) As Boolean

        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand
        Dim Sql As String
        Dim Tran As Boolean = False

        ' Cleared first for the same reason as in nuevo: after a failed or skipped save the shared
        ' list holds nothing.
        General.ListaPrecioMQ.Clear()

        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim rpta As Common.DbTransaction = cn.BeginTransaction
                Try
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("lista_precios_cabecera", rpta)
                    End If
                    If BE.Idauditoria > 0 Then
                        ' The audit text joins the list name and BE.Obs with ' - '. With VB string
                        ' concatenation, an Obs of Nothing leaves the text ending in ' - '.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, Definiciones.eMovimiento_Auditoria.Editado, BE.Lista & " - " & BE.Obs, rpta) Then
                            ' BE.IdLista is an Integer concatenated into the text. An id with no
                            ' header updates zero rows, and the method then returns False without
                            ' touching the details.
                            Sql = "update lista_precios_cabecera set lista=@lista, codigo_moneda=@codigo_moneda,flag_precio_editable=@flag_precio_editable,flag_descuento_editable=@flag_descuento_editable ,flag_maestro=@flag_maestro where idlista=" & BE.IdLista
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@lista", DbType.AnsiString, If(BE.Lista, ""))
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.AnsiString, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(cmd, "@flag_precio_editable", DbType.AnsiString, If(BE.Flag_Precio_Editable, ""))
                            db.AddInParameter(cmd, "@flag_descuento_editable", DbType.AnsiString, If(BE.Flag_Descuento_Editable, ""))
                            db.AddInParameter(cmd, "@flag_maestro", DbType.AnsiString, If(BE.Flag_Maestro, ""))
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, rpta) = 1 Then
                                cmd.Dispose()
                                ' Items are deleted before details. Neither delete checks its row
                                ' count, so a list that has no detail rows yet is still rebuilt.
                                Sql = "delete from lista_precios_detalle_item where idlista=" & BE.IdLista
                                cmd = db.GetSqlStringCommand(Sql)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, rpta)

                                cmd.Dispose()
                                Sql = "delete from lista_precios_detalle where idlista=" & BE.IdLista
                                cmd = db.GetSqlStringCommand(Sql)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, rpta)

                                'Eliminamos los detalles vacios en la tabla lista_Precios_Detalle

                                Dim TBDelDet As New DataTable

                                ' TBDet rows get BE.IdLista before the distinct projection below,
                                ' so every pair carries this list's id.
                                For Each rw As DataRow In TBDet.Rows
                                    rw("idlista") = BE.IdLista
                                Next
                                TBDet.AcceptChanges()

                                ' Builds distinct (idlista, codigo_producto) pairs from the
                                ' stamped TBDet and drops pairs whose idlista is null or 0.
                                TBDelDet = TBDet.DefaultView.ToTable(True, "idlista", "codigo_producto")
                                Dim rows As DataRow() = TBDelDet.Select("isnull(idlista,0)=0")

                                ' Rows are removed by walking the array that Select returned, not
                                ' the Rows collection, so the collection can shrink safely during
                                ' the loop.
                                For i As Integer = 0 To rows.Length - 1
                                    Dim row As DataRow = rows(i)
                                    TBDelDet.Rows.Remove(row)
                                Next

                                TBDelDet.AcceptChanges()

                                ' TBDelDet is copied, not TBDet. Its two columns go to the first
                                ' two positions of lista_precios_detalle, once per distinct
                                ' product, so TBDet may hold repeated products and extra columns.
                                Using bk As New SqlClient.SqlBulkCopy(cn, SqlClient.SqlBulkCopyOptions.Default, rpta)
                                    bk.BatchSize = 1000
                                    bk.BulkCopyTimeout = 999999999
                                    bk.DestinationTableName = "lista_precios_detalle"
                                    bk.WriteToServer(TBDelDet)
                                End Using


                                ' idauditoria is reset to 0 on every item, the same constant
                                ' traerListaPreciosDetalleItem returns. AcceptChanges comes after
                                ' the column removals rather than here.
                                For Each rw As DataRow In TB.Rows
                                    rw("idlista") = BE.IdLista
                                    rw("idauditoria") = 0
                                Next

                                ' Fourteen removals at index 9 drop positions 9 through 22; the
                                ' one at index 8 then drops position 8, leaving positions 0 to 7.
                                ' In the 23-column layout of traerListaPreciosDetalleItem those
                                ' are idlista through flag_precio_oferta, which the bulk copy maps
                                ' by position. A table with fewer than 23 columns throws here and
                                ' everything rolls back.
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(9)
                                TB.Columns.RemoveAt(8)
                                TB.AcceptChanges()
                                Using bk As New SqlClient.SqlBulkCopy(cn, SqlClient.SqlBulkCopyOptions.Default, rpta)
                                    bk.BatchSize = 1000
                                    bk.BulkCopyTimeout = 999999999
                                    bk.DestinationTableName = "lista_precios_detalle_item"
                                    bk.WriteToServer(TB)
                                End Using
                                rpta.Commit()
                                Tran = True
                                ' Queue entries are built from the trimmed TB, so precio and
                                ' porc_descuento must be among the eight kept columns. DBNull
                                ' values are sent as 0.00.
                                For Each row As DataRow In TB.Rows

                                    Dim detallecola As RabbitMQ_BE.DetalleColaListaPrecioBE = New RabbitMQ_BE.DetalleColaListaPrecioBE

                                    detallecola.codigo_padre = row("codigo_producto")
                                    detallecola.precio = Format(IIf(IsDBNull(row("precio")), 0.0, row("precio")), "##,##0.00")
                                    detallecola.porc_descuento = Format(IIf(IsDBNull(row("porc_descuento")), 0.0, row("porc_descuento")), "##,##0.00")

                                    General.ListaPrecioMQ.Add(detallecola)

                                Next

                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Clearing Idauditoria makes a retry with the same BE ask Auditoria_DAO.Nuevo
                    ' for a new id instead of reusing one created inside the rolled-back
                    ' transaction.
                    BE.Idauditoria = 0
                    rpta.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Tran
    End Function

    ''' <summary>
    ''' Returns the idlista and lista pairs of lists whose codigo_estado is '01', the state nuevo
    ''' assigns, ordered by name. No return type is declared, so the DataTable is returned typed as
    ''' Object.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim Sql As String = "SELECT idlista,lista FROM lista_precios_cabecera with(nolock) WHERE codigo_estado='01' ORDER BY lista"

        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(Sql)

        Dim dtr As New DataTable

        Try

            cmd.CommandTimeout = 100000000
            dtr = db.ExecuteDataSet(cmd).Tables(0)

            Return dtr

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
