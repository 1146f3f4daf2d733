Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class ConsultasStock_DAO

    ''' <summary>
    ''' Produces a stock card for a date range: for each product, the opening stock, entradas,
    ''' salidas and closing stock. Six SQL strings are built with the same optional filters and run
    ''' one after another on one database. Their results are merged in memory. The movement query
    ''' gives the base table, two list queries add products with no movement in the range, and three
    ''' quantity queries are looked up per product to fill stock_inicial and stock_final. Warehouse
    ''' and category are bound as parameters. Line, season, brand and Filtro are pasted in as raw
    ''' predicate text, so each must be a full condition valid in all six queries.
    ''' </summary>
    Public Shared Function Bincard(Codigo_Almacen As String, Codigo_Categoria As String, Codigo_Linea As String, Codigo_Temporada As String, Codigo_Marca As String, Fecha_Incio As Date, Fecha_Fin As Date, Filtro As String) As DataTable
        Dim cadSQL, cadSQL1, cadSQL11, cadSQL2, cadSQL22, cadSQL3, cadsql33 As String
        ' Base table: movement lines from the start day up to, but not including, the day after
        ' the end day, so the whole end day counts whatever its time part. Lines whose detail or
        ' header state is '05' are left out, and the company comes from the idempresa app setting.
        ' A line adds to entradas when its movement type is '01'. Any other type, including a
        ' movement code with no match in m_movimiento_almacenes, adds to salidas.
        cadSQL = "select a.codigo_producto,b.producto,c.abreviado as unidad_medida," & _
        "d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras," & _
        "isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico," & _
        "isnull(sum(case when h.tipo_movimiento_almacen='01' then a.cantidad else 0.0 end),0.0) as entradas," & _
        "isnull(sum(case when h.tipo_movimiento_almacen='01' then 0.0 else a.cantidad end),0.0) as salidas" & _
        " from detalle_kardex a  with(nolock) left join cabecera_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " left join m_unidadmedida c  with(nolock) on b.codigo_unimed=c.codigo_unimed" & _
        " left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria" & _
        " left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea" & _
        " left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca" & _
        " left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada" & _
        " left join m_movimiento_almacenes h  with(nolock) on a.codigo_movimiento=h.codigo_movimiento" & _
        " where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' Only an empty string skips a filter. Warehouse and category become placeholders whose
        ' values are bound later. The other four strings are inserted verbatim after "and ", so
        ' each must be a complete condition on aliases a or b.
        If Codigo_Almacen <> "" Then cadSQL = cadSQL & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL = cadSQL & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL = cadSQL & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL = cadSQL & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL = cadSQL & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL = cadSQL & "and " & Filtro & " "
        ' Grouping by the product code and every descriptive column yields one row per product and
        ' description combination, with entradas and salidas summed over all its lines in the
        ' range.
        cadSQL = cadSQL & "group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"

        'SALDOS_INICIALES

        cadSQL1 = "select a.codigo_producto,isnull(sum(a.cantidad),0.0) as cantidad from saldos_iniciales a  with(nolock)" & _
        " left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.anio='" & Fecha_Incio.Year & "' and a.fecha_inicial between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        ' These are the same filters as in the base query. Any fragment on alias a must also make
        ' sense for saldos_iniciales, because here a is that table rather than detalle_kardex.
        If Codigo_Almacen <> "" Then cadSQL1 = cadSQL1 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL1 = cadSQL1 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL1 = cadSQL1 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL1 = cadSQL1 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL1 = cadSQL1 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL1 = cadSQL1 & "and " & Filtro & " "
        cadSQL1 = cadSQL1 & "group by a.codigo_producto"

        ' Initial balances of the start year dated before the start day. The loop adds them to
        ' stock_inicial in both of its branches.
        cadSQL11 = "select a.codigo_producto,isnull(sum(a.cantidad),0.0) as cantidad from saldos_iniciales a  with(nolock)" & _
        " left join m_productos b with(nolock)  on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.anio='" & Fecha_Incio.Year & "' and a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        If Codigo_Almacen <> "" Then cadSQL11 = cadSQL11 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL11 = cadSQL11 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL11 = cadSQL11 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL11 = cadSQL11 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL11 = cadSQL11 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL11 = cadSQL11 & "and " & Filtro & " "
        cadSQL11 = cadSQL11 & "group by a.codigo_producto"

        ' Net movement per product from the start of the start year to the day before the start:
        ' type '01' adds the quantity and every other type subtracts it. When the range starts on
        ' the first of January, no line dated in that year falls before the start, so this result
        ' is empty.
        cadSQL2 = "select a.codigo_producto,isnull(sum(case when c.tipo_movimiento_almacen='01' then a.cantidad else a.cantidad*-1 end),0.0) as cantidad from detalle_kardex a  with(nolock)" & _
        " left join cabecera_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen" & _
        " left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " left join m_movimiento_almacenes c  with(nolock) on a.codigo_movimiento=c.codigo_movimiento" & _
        " where a.codigo_estado<>'05' and z.codigo_estado<>'05' and year(a.fecha)='" & Fecha_Incio.Year & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If Codigo_Almacen <> "" Then cadSQL2 = cadSQL2 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL2 = cadSQL2 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL2 = cadSQL2 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL2 = cadSQL2 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL2 = cadSQL2 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL2 = cadSQL2 & "and " & Filtro & " "
        cadSQL2 = cadSQL2 & "group by a.codigo_producto"

        ' Products with a nonzero initial balance in the start year and no movement inside the
        ' range. The base table would miss them, so they are copied into it later with zero
        ' entradas and salidas.
        cadSQL3 = "select a.codigo_producto,b.producto,c.abreviado as unidad_medida,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico from saldos_iniciales a  with(nolock) left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " left join m_unidadmedida c  with(nolock) on b.codigo_unimed=c.codigo_unimed" & _
        " left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria" & _
        " left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea" & _
        " left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca" & _
        " left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada" & _
        " where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.cantidad<>0 and a.anio='" & Fecha_Incio.Year & "' and "

        ' Day and Month are integers compared with the string "01" after numeric conversion, so
        ' this holds only for a first-of-January start. In that case the predicate compares two
        ' constant strings instead of a.fecha_inicial, so whether a balance row passes does not
        ' depend on its own date.
        If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
            cadSQL3 = cadSQL3 & "'" & Fecha_Incio.Year - 1 & "1231' < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        Else
            cadSQL3 = cadSQL3 & "a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        End If
        ' The filters are applied here to the balance rows and again inside the subquery below, so
        ' both sides of the NOT IN work on the same filtered product set.
        If Codigo_Almacen <> "" Then cadSQL3 = cadSQL3 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL3 = cadSQL3 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL3 = cadSQL3 & "and " & Filtro & " "

        ' The subquery returns the product codes that move inside the range. It repeats the base
        ' query's date, state, company and filter conditions, so the excluded set is exactly the
        ' products already in the base table. Its aliases a and b shadow the outer ones inside the
        ' parentheses.
        cadSQL3 = cadSQL3 & "and a.codigo_producto not in ( select a.codigo_producto from detalle_kardex a  with(nolock) left join cabecera_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If Codigo_Almacen <> "" Then cadSQL3 = cadSQL3 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadSQL3 = cadSQL3 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadSQL3 = cadSQL3 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadSQL3 = cadSQL3 & "and " & Filtro & " "


        ' The first group by closes the subquery. The outer one has no aggregates, so it reduces
        ' the many balance rows of a product to a single descriptive row.
        cadSQL3 = cadSQL3 & "group by a.codigo_producto ) group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"


        ' Products that moved earlier in the start year, did not move inside the range and have no
        ' qualifying initial balance. With the exclusion in cadSQL3, this keeps the three row
        ' sources of dsK disjoint, so no product is added twice.
        cadsql33 = "select a.codigo_producto,b.producto,c.abreviado as unidad_medida,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico from detalle_kardex a  with(nolock)" & _
        " left join cabecera_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen" & _
        " left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " left join m_unidadmedida c  with(nolock) on b.codigo_unimed=c.codigo_unimed" & _
        " left join m_familia_categorias d  with(nolock) on b.codigo_categoria=d.codigo_categoria" & _
        " left join m_familia_lineas e  with(nolock) on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea" & _
        " left join m_marcas f  with(nolock) on b.codigo_marca=f.codigo_marca" & _
        " left join m_temporadas g  with(nolock) on b.codigotemporada=g.codigotemporada" & _
        " where a.codigo_estado<>'05' and z.codigo_estado<>'05' and year(a.fecha)='" & Fecha_Incio.Year & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If Codigo_Almacen <> "" Then cadsql33 = cadsql33 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadsql33 = cadsql33 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadsql33 = cadsql33 & "and " & Filtro & " "

        cadsql33 = cadsql33 & "and a.codigo_producto not in ( select a.codigo_producto from detalle_kardex a  with(nolock) left join cabecera_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If Codigo_Almacen <> "" Then cadsql33 = cadsql33 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadsql33 = cadsql33 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadsql33 = cadsql33 & "and " & Filtro & " "

        ' The excluded set is the union of products moved in the range and products with a nonzero
        ' initial balance. Those are exactly the products that the base query or cadSQL3 already
        ' return.
        cadsql33 = cadsql33 & "group by a.codigo_producto Union" & _
        " select a.codigo_producto from saldos_iniciales a  with(nolock)" & _
        " left join m_productos b  with(nolock) on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa" & _
        " where a.codigo_empresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.cantidad<>0 and a.anio='" & Fecha_Incio.Year & "' and "

        ' This is the same first-of-January rule as in cadSQL3, kept identical so that the union
        ' matches cadSQL3's product set.
        If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
            cadsql33 = cadsql33 & "'" & Fecha_Incio.Year - 1 & "1231' < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        Else
            cadsql33 = cadsql33 & "a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        End If
        If Codigo_Almacen <> "" Then cadsql33 = cadsql33 & "and a.codigo_almacen=@codigo_almacen "
        If Codigo_Categoria <> "" Then cadsql33 = cadsql33 & "and b.codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Linea & " "
        If Codigo_Temporada <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Temporada & " "
        If Codigo_Marca <> "" Then cadsql33 = cadsql33 & "and " & Codigo_Marca & " "
        If Filtro <> "" Then cadsql33 = cadsql33 & "and " & Filtro & " "

        ' The closing parenthesis ends the NOT IN list. Grouping by the descriptive columns
        ' collapses each product's earlier kardex lines into one row.
        cadsql33 = cadsql33 & ") group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"


        Dim sqlDb As New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand = sqlDb.GetSqlStringCommand(cadSQL)
        Dim dbCmd1 As DbCommand = sqlDb.GetSqlStringCommand(cadSQL1)
        Dim dbCmd11 As DbCommand = sqlDb.GetSqlStringCommand(cadSQL11)
        Dim dbCmd2 As DbCommand = sqlDb.GetSqlStringCommand(cadSQL2)
        Dim dbCmd3 As DbCommand = sqlDb.GetSqlStringCommand(cadSQL3)
        Dim dbCmd33 As DbCommand = sqlDb.GetSqlStringCommand(cadsql33)

        ' One parameter per name is enough even where the text uses a placeholder twice, because
        ' each query and its subqueries run as a single command. Text and parameter depend on the
        ' same non-empty test, so a placeholder never lacks its value.
        For Each cmd As DbCommand In {dbCmd, dbCmd1, dbCmd11, dbCmd2, dbCmd3, dbCmd33}
            If Codigo_Almacen <> "" Then sqlDb.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
            If Codigo_Categoria <> "" Then sqlDb.AddInParameter(cmd, "@codigo_categoria", DbType.String, Codigo_Categoria)
        Next

        Dim dsK As New DataTable
        Dim dsS1 As New DataTable
        Dim dsS11 As New DataTable
        Dim dsS2 As New DataTable
        Dim dsS3 As New DataTable
        Dim dsS33 As New DataTable

        Dim columna As New DataColumn
        Try
            dbCmd.CommandTimeout = 100000000
            dbCmd1.CommandTimeout = 100000000
            dbCmd11.CommandTimeout = 100000000
            dbCmd2.CommandTimeout = 100000000
            dbCmd3.CommandTimeout = 100000000
            dbCmd33.CommandTimeout = 100000000


            ' Only the first table of each result is kept. dsK, the movement result, is the table
            ' that is extended and returned.
            dsK = sqlDb.ExecuteDataSet(dbCmd).Tables(0)
            dsS1 = sqlDb.ExecuteDataSet(dbCmd1).Tables(0)
            dsS11 = sqlDb.ExecuteDataSet(dbCmd11).Tables(0)
            dsS2 = sqlDb.ExecuteDataSet(dbCmd2).Tables(0)
            dsS3 = sqlDb.ExecuteDataSet(dbCmd3).Tables(0)
            dsS33 = sqlDb.ExecuteDataSet(dbCmd33).Tables(0)


            ' The two computed columns are added to the base result. The rows copied from dsS3 and
            ' dsS33 share its descriptive columns but carry no quantities.
            columna = New DataColumn
            columna.DataType = Type.GetType("System.Decimal")
            columna.ColumnName = "stock_inicial"
            dsK.Columns.Add(columna)
            columna = New DataColumn
            columna.DataType = Type.GetType("System.Decimal")
            columna.ColumnName = "stock_final"
            dsK.Columns.Add(columna)
            dsK.AcceptChanges()

            Dim fila As DataRow
            Dim filaP As DataRow
            ' Products with no movement in the range start at zero entradas and salidas. For them
            ' stock_final equals stock_inicial, unless a balance dated inside the range is added
            ' to entradas below.
            For Each filaP In dsS3.Rows
                fila = dsK.NewRow
                fila("codigo_producto") = filaP("codigo_producto")
                fila("producto") = filaP("producto")
                fila("unidad_medida") = filaP("unidad_medida")
                fila("categoria") = filaP("categoria")
                fila("linea") = filaP("linea")
                fila("marca") = filaP("marca")
                fila("temporada") = filaP("temporada")
                fila("codigo_barras") = filaP("codigo_barras")
                fila("codigo_generico") = filaP("codigo_generico")
                fila("entradas") = 0.0
                fila("salidas") = 0.0
                dsK.Rows.Add(fila)
            Next

            For Each filaP In dsS33.Rows
                fila = dsK.NewRow
                fila("codigo_producto") = filaP("codigo_producto")
                fila("producto") = filaP("producto")
                fila("unidad_medida") = filaP("unidad_medida")
                fila("categoria") = filaP("categoria")
                fila("linea") = filaP("linea")
                fila("marca") = filaP("marca")
                fila("temporada") = filaP("temporada")
                fila("codigo_barras") = filaP("codigo_barras")
                fila("codigo_generico") = filaP("codigo_generico")
                fila("entradas") = 0.0
                fila("salidas") = 0.0
                dsK.Rows.Add(fila)
            Next

            Dim filaS1 As DataRow() = {}
            Dim filaS11 As DataRow() = {}
            Dim filaS2 As DataRow() = {}
            Dim stocki As Decimal

            ' For each product, DataTable.Select picks the matching rows of the three quantity
            ' tables by product code. Every quantity query groups by product, so each array holds
            ' at most one row.
            For Each fila1 As DataRow In dsK.Rows
                filaS1 = dsS1.Select("codigo_producto='" & fila1("codigo_producto") & "'")
                filaS11 = dsS11.Select("codigo_producto='" & fila1("codigo_producto") & "'")
                filaS2 = dsS2.Select("codigo_producto='" & fila1("codigo_producto") & "'")

                stocki = 0.0
                ' On a first-of-January start, balances dated inside the range (dsS1) count as
                ' opening stock together with earlier balances and earlier movement. On any other
                ' start day, only earlier balances and earlier net movement make up stock_inicial,
                ' and dsS1 is added to entradas. Example for a mid-year start: dsS11 gives 10,
                ' dsS2 gives -3, dsS1 gives 5, and the row has entradas 20 and salidas 4. Then
                ' stocki is 7, entradas becomes 25 and stock_final is 28.
                If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
                    For Each fila00 As DataRow In filaS1
                        stocki = stocki + fila00("cantidad")
                    Next
                    For Each fila00 As DataRow In filaS11
                        stocki = stocki + fila00("cantidad")
                    Next
                    For Each fila00 As DataRow In filaS2
                        stocki = stocki + fila00("cantidad")
                    Next
                Else
                    For Each fila00 As DataRow In filaS11
                        stocki = stocki + fila00("cantidad")
                    Next
                    For Each fila00 As DataRow In filaS2
                        stocki = stocki + fila00("cantidad")
                    Next
                    For Each fila00 As DataRow In filaS1
                        fila1("entradas") = fila1("entradas") + fila00("cantidad")
                    Next
                End If

                fila1("stock_inicial") = stocki
                ' Closing stock is opening stock plus entradas minus salidas. On a
                ' first-of-January start where dsS1 gives 5 and there is no movement, stock_final
                ' is 5.
                fila1("stock_final") = stocki + fila1("entradas") - fila1("salidas")
            Next

            ' Marks the added rows and computed values as unchanged, so the caller gets a table
            ' with no pending row states.
            dsK.AcceptChanges()

            Return dsK

        Catch ex As Exception
            ' Callers receive a plain Exception with the original message only. The original
            ' exception type and stack trace are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
