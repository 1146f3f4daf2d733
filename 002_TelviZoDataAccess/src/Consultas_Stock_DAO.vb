Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration

''' <summary>
''' Shared, stateless query helpers that build T-SQL text and run it against SQL Server through
''' Enterprise Library's SqlDatabase, returning DataTables of stock, kardex movements, price lists,
''' production orders and inventory differences. Most queries are limited to the company code read
''' from the codigo_empresa app setting, and optional filters are added only when their argument is
''' non-empty; Agregar_Parametros then supplies parameters under the same conditions. Several
''' methods run more than one query and merge the results in memory by codigo_producto with
''' DataTable.Select, adding computed columns afterwards. Listar_Generico_Hijos supplies both the
''' per-generic expansion in Listar_Lista_Precio_Genericos and the product table shape that
''' Listar_Stock_Sucursal expects. Errors are mostly rethrown as a plain Exception carrying only the
''' message, while Kardex_Producto_Recalculo_Inicio reports failure as False.
''' </summary>
Public Class Consultas_Stock_DAO

    Private Shared Sub Agregar_Parametros(ByVal Conexion As Database, ByVal Cmd As DbCommand, ByVal Codigo_Almacen As String, ByVal Codigo_Categoria As String, ByVal Filtro As String)
        If Codigo_Almacen <> "" Then
            Conexion.AddInParameter(Cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
        End If
        If Codigo_Categoria <> "" Then
            Conexion.AddInParameter(Cmd, "@codigo_categoria", DbType.String, Codigo_Categoria)
        End If
        If Filtro <> "" Then
            Conexion.AddInParameter(Cmd, "@filtro", DbType.String, Filtro)
        End If
    End Sub

    Public Shared Function Listar_Generico_Hijos(ByVal Codigo_Generico As String, ByVal Codigo_Producto As String) As DataTable
        ' Every descriptive column is wrapped in ISNULL with a fixed label, so products without a
        ' unit, category, line, brand, season, barcode, generic or design still return a row with
        ' text in each column. The with (nolock) hints let SQL Server read uncommitted rows. The
        ' WHERE clause is left open with a trailing AND, which the following branch completes.
        Dim Sql As String = "SELECT a.codigo_producto,a.producto," & _
            "ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," & _
            "ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.marca,'SIN MARCA') AS marca," & _
            "ISNULL(f.temporada,'SIN TEMPORADA') AS temporada,ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras," & _
            "ISNULL(a.codigo_generico,'NO DEFINIDO') AS codigo_generico,ISNULL(g.generico,'NO DEFINIDO') AS generico," & _
            "ISNULL(h.diseno,'SIN TALLA') AS diseno " & _
            "FROM m_productos a with (nolock) " & _
            "LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed=b.codigo_unimed " & _
            "LEFT JOIN m_familia_categorias c with (nolock) ON a.codigo_categoria=c.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas d with (nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea " & _
            "LEFT JOIN m_marcas e with (nolock) ON a.codigo_marca=e.codigo_marca " & _
            "LEFT JOIN m_temporadas f with (nolock) ON a.codigotemporada=f.codigotemporada " & _
            "LEFT JOIN m_generico_productos g with (nolock) ON a.codigo_generico=g.codigo_generico AND a.codigo_empresa=g.codigo_empresa " & _
            "LEFT JOIN m_disenos h with (nolock) ON a.codigo_diseno=h.codigo_diseno " & _
            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND "
        ' A non-empty generic code takes precedence: Codigo_Producto is then ignored and every
        ' product of that generic for the company is returned.
        If Codigo_Generico <> "" Then
            Sql += "a.codigo_generico=@codigo_generico "
        Else
            Sql += "a.codigo_producto=@codigo_producto "
        End If
        ' Opens against the connection string in General.Conexion; the same source is used by most
        ' methods of this class.
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' Must repeat the exact test used when the WHERE clause was completed, so the one
        ' parameter that is declared is the one the SQL refers to.
        If Codigo_Generico <> "" Then
            Conexion.AddInParameter(Cmd, "@codigo_generico", DbType.String, Codigo_Generico)
        Else
            ' If() turns a Nothing product code into "", so the parameter always has a string
            ' value; an empty code then matches only products whose codigo_producto is empty.
            Conexion.AddInParameter(Cmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        End If
        Try
            Cmd.CommandTimeout = 100000000
            ' The command returns a single result set, so the first table of the DataSet holds all
            ' rows.
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            ' Rethrowing with only the message drops the original exception type, stack trace and
            ' inner exception; callers can rely on the message text alone.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one stock row per product per branch. TB_Prod must carry the columns returned by
    ''' Listar_Generico_Hijos (codigo_producto, producto, unidad_medida, categoria, linea, marca,
    ''' temporada, codigo_barras, codigo_generico, generico, diseno), because each is copied by
    ''' name. Sucursal holds branch codes as text; "0" means the central warehouse on its own
    ''' connection, and any other value is looked up through Sucursal_Empresa_DAO.Obtener.
    ''' Flag_Stock_Cero_Consultas "S" keeps zero-stock and unreachable branches as zero rows, while
    ''' "N" drops them.
    ''' </summary>
    Public Shared Function Listar_Stock_Sucursal(ByVal TB_Prod As DataTable, ByVal Sucursal() As String, ByVal Flag_Stock_Cero_Consultas As String) As DataTable
        Try
            ' Clone copies the schema of TB_Prod without its rows, so the result keeps every
            ' product column, and stock_fecha and sucursal are then added to the cloned schema.
            Dim TB_Resultado_Temporal As DataTable = TB_Prod.Clone
            Dim C_Aux As New DataColumn

            C_Aux = New DataColumn()
            C_Aux.DataType = System.Type.GetType("System.Decimal")
            C_Aux.ColumnName = "stock_fecha"
            TB_Resultado_Temporal.Columns.Add(C_Aux)

            C_Aux = New DataColumn()
            C_Aux.DataType = System.Type.GetType("System.String")
            C_Aux.ColumnName = "sucursal"
            TB_Resultado_Temporal.Columns.Add(C_Aux)
            TB_Resultado_Temporal.AcceptChanges()

            ' Builds one OR list of product codes that is shared by every branch query. For
            ' products P1 and P2 the text is "(a.codigo_producto='P1' OR a.codigo_producto='P2'
            ' )". With an empty TB_Prod it stays "()", which makes each branch query fail into the
            ' catch below, and since that catch loops over TB_Prod, nothing is added.
            Dim Sql_Prod As String = "("
            Dim Item_Aux As Integer = 0
            For Each Item As DataRow In TB_Prod.Rows
                ' Item_Aux only tells the first code, which gets no OR, apart from the rest.
                If Item_Aux = 0 Then
                    Sql_Prod += "a.codigo_producto='" & Item("codigo_producto") & "' "
                Else
                    Sql_Prod += "OR a.codigo_producto='" & Item("codigo_producto") & "' "
                End If
                Item_Aux += 1
            Next
            Sql_Prod += ")"

            ' Sucursal_BE is shared across loop iterations. When a branch fails before it is
            ' reassigned, the catch labels the zero rows with whatever name the previous iteration
            ' left in it.
            Dim Sucursal_BE As New Sucursal_Empresa_BE
            Dim Sql As String = ""
            Dim TB_Aux As New DataTable
            Dim Cmd As DbCommand

            ' Each branch sits in its own Try, so a bad code, an unreachable server or a failing
            ' query affects only that branch's rows and the loop goes on with the next branch.
            For Item_Sucursal As Integer = 0 To Sucursal.Length - 1

                Try
                    ' CInt throws on a non-numeric code, and that exception is handled by the
                    ' branch's catch like a connection failure.
                    If CInt(Sucursal(Item_Sucursal)) = 0 Then
                        Sucursal_BE.Sucursal = "ALMACEN CENTRAL"
                        ' The central warehouse is chosen by joining m_parametros on company and
                        ' matching its codigo_almacen. There is no GROUP BY, so a product may come
                        ' back in several rows, but only the first is used in the merge below.
                        Sql = "SELECT a.codigo_producto,ISNULL(a.stock_fecha,0) AS stock_fecha " & _
                            "FROM saldos_almacen a " & _
                            "LEFT JOIN m_parametros c ON a.codigo_empresa=c.codigo_empresa " & _
                            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "AND a.codigo_almacen=c.codigo_almacen AND " & Sql_Prod & " "
                        ' With "N", products with zero or NULL stock are filtered out in SQL, so
                        ' the merge below finds no row for them and, under the same flag, adds
                        ' nothing.
                        If Flag_Stock_Cero_Consultas = "N" Then
                            Sql += "AND ISNULL(a.stock_fecha,0.0)<>0 "
                        End If
                        ' The central branch reads from the database named by the conexion_central
                        ' app setting, not from General.Conexion.
                        Dim Conexion As New Sql.SqlDatabase(ConfigurationManager.AppSettings("conexion_central"))
                        Cmd = Conexion.GetSqlStringCommand(Sql)
                        Cmd.CommandTimeout = 100000000
                        TB_Aux = Conexion.ExecuteDataSet(Cmd).Tables(0)
                    Else
                        Sucursal_BE = New Sucursal_Empresa_BE
                        Sucursal_BE.Sucursal = Sucursal(Item_Sucursal)
                        ' The object built on the two previous statements is replaced by what
                        ' Obtener returns, so the branch label written into result rows is that
                        ' object's Sucursal, and its Server, DB, Usuario and PWD feed the
                        ' connection string below.
                        Sucursal_BE = Sucursal_Empresa_DAO.Obtener(CInt(Sucursal(Item_Sucursal)), True)
                        ' Same stock query as the central case, except that the warehouse comes
                        ' from m_parametro_puntoventa.
                        Sql = "SELECT a.codigo_producto,ISNULL(a.stock_fecha,0) AS stock_fecha " & _
                            "FROM saldos_almacen a " & _
                            "LEFT JOIN m_parametro_puntoventa c ON a.codigo_empresa=c.codigo_empresa " & _
                            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "AND a.codigo_almacen=c.codigo_almacen AND " & Sql_Prod & " "
                        If Flag_Stock_Cero_Consultas = "N" Then
                            Sql += "AND ISNULL(a.stock_fecha,0.0)<>0 "
                        End If
                        ' IIf evaluates both arguments before choosing one, so the Sucursal_BE
                        ' fields are read and passed through Definiciones.ClaveMostrar even when
                        ' the branch matches codigo_sucursal_central and General.Conexion is used.
                        ' If Obtener returned Nothing, this throws and the branch goes to the
                        ' catch. The setting is compared with the integer branch code through VB's
                        ' implicit conversion.
                        Dim Conexion As New Sql.SqlDatabase(IIf(ConfigurationManager.AppSettings("codigo_sucursal_central") = CInt(Sucursal(Item_Sucursal)), General.Conexion, "Data Source=" & Definiciones.ClaveMostrar(Sucursal_BE.Server) & ";Initial Catalog=" & Definiciones.ClaveMostrar(Sucursal_BE.DB) & ";User Id=" & Definiciones.ClaveMostrar(Sucursal_BE.Usuario) & ";Password=" & Definiciones.ClaveMostrar(Sucursal_BE.PWD) & ";"))
                        Cmd = Conexion.GetSqlStringCommand(Sql)
                        Cmd.CommandTimeout = 100000000
                        TB_Aux = Conexion.ExecuteDataSet(Cmd).Tables(0)
                    End If
                    ' Cmd was assigned in whichever branch ran, so it is always set by this point.
                    Cmd.Dispose()

                    Sql = ""

                    ' The merge walks TB_Prod, not the query result, so output order follows the
                    ' input products within each branch. For products P1 and P2 with branches "0"
                    ' and "3" and flag "S", the result has four rows: P1 and P2 for the central
                    ' warehouse, then P1 and P2 for branch 3.
                    For Each Reg As DataRow In TB_Prod.Rows
                        ' Looks up this product's stock in the branch result. The filter is a
                        ' DataTable expression, so the code sits between single quotes.
                        Dim Rows() As DataRow = TB_Aux.Select("codigo_producto='" & Reg("codigo_producto") & "'")
                        If Rows.Length = 0 Then
                            ' A product with no stock row in this branch appears only under flag
                            ' "S", with stock 0 and the branch name. Under "N" it is left out for
                            ' this branch.
                            If Flag_Stock_Cero_Consultas = "S" Then
                                Dim Fila As DataRow = TB_Resultado_Temporal.NewRow
                                Fila("codigo_producto") = Reg("codigo_producto")
                                Fila("producto") = Reg("producto")
                                Fila("stock_fecha") = 0.0
                                Fila("sucursal") = Sucursal_BE.Sucursal
                                Fila("unidad_medida") = Reg("unidad_medida")
                                Fila("categoria") = Reg("categoria")
                                Fila("linea") = Reg("linea")
                                Fila("marca") = Reg("marca")
                                Fila("temporada") = Reg("temporada")
                                Fila("codigo_barras") = Reg("codigo_barras")
                                Fila("codigo_generico") = Reg("codigo_generico")
                                Fila("generico") = Reg("generico")
                                Fila("diseno") = Reg("diseno")

                                TB_Resultado_Temporal.Rows.Add(Fila)
                            End If
                        Else
                            Dim Fila As DataRow = TB_Resultado_Temporal.NewRow
                            ' Only the first matching stock row is used; any further rows for the
                            ' same product in this branch are ignored.
                            Fila("codigo_producto") = Rows(0)("codigo_producto")
                            Fila("producto") = Reg("producto")
                            Fila("stock_fecha") = Rows(0)("stock_fecha")
                            Fila("sucursal") = Sucursal_BE.Sucursal
                            Fila("unidad_medida") = Reg("unidad_medida")
                            Fila("categoria") = Reg("categoria")
                            Fila("linea") = Reg("linea")
                            Fila("marca") = Reg("marca")
                            Fila("temporada") = Reg("temporada")
                            Fila("codigo_barras") = Reg("codigo_barras")
                            Fila("codigo_generico") = Reg("codigo_generico")
                            Fila("generico") = Reg("generico")
                            Fila("diseno") = Reg("diseno")

                            TB_Resultado_Temporal.Rows.Add(Fila)
                        End If
                    Next
                Catch ex As Exception
                    ' Under "S", every product gets a zero row whose branch label ends in " - Sin
                    ' Conexion", so the caller can see which branch could not be read. Under "N",
                    ' a failed branch adds nothing and leaves no trace in the result.
                    If Flag_Stock_Cero_Consultas = "S" Then
                        For Each Reg As DataRow In TB_Prod.Rows
                            Dim Fila As DataRow = TB_Resultado_Temporal.NewRow
                            Fila("codigo_producto") = Reg("codigo_producto")
                            Fila("producto") = Reg("producto")
                            Fila("stock_fecha") = 0.0
                            Fila("sucursal") = Sucursal_BE.Sucursal & " - Sin Conexion"
                            Fila("unidad_medida") = Reg("unidad_medida")
                            Fila("categoria") = Reg("categoria")
                            Fila("linea") = Reg("linea")
                            Fila("marca") = Reg("marca")
                            Fila("temporada") = Reg("temporada")
                            Fila("codigo_barras") = Reg("codigo_barras")
                            Fila("codigo_generico") = Reg("codigo_generico")
                            Fila("generico") = Reg("generico")
                            Fila("diseno") = Reg("diseno")

                            TB_Resultado_Temporal.Rows.Add(Fila)
                        Next
                    End If
                End Try
            Next

            ' Marks all added rows as unchanged, so the returned table reports no pending changes.
            TB_Resultado_Temporal.AcceptChanges()

            Return TB_Resultado_Temporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the products of a price list with their price in two currencies. Codigo_Lista 0 or
    ''' below means all lists, and Tipo_Busqueda picks which columns Filtro is matched against.
    ''' Three extra columns are added in memory for the caller to fill.
    ''' </summary>
    Public Shared Function Listar_Lista_Precio_Productos(ByVal Codigo_Lista As Integer, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda) As DataTable
        ' The price comes from the database function obtiene_Precio_Lista_ME2 with mode 'P', which
        ' is called twice per row. precio_soles multiplies that price by the tipo_cambio_pos app
        ' setting, which is pasted into the SQL as text and so must be a number literal SQL Server
        ' accepts; with a setting of 3.75 and a price of 10, precio_soles is 37.5.
        Dim Sql As String = "SELECT a.codigo_producto,b.producto," & _
            "ISNULL(DBO.obtiene_Precio_Lista_ME2(a.codigo_empresa,a.codigo_lista,a.codigo_producto,'P'),0.0) AS precio_dolares," & _
            "ISNULL(DBO.obtiene_Precio_Lista_ME2(a.codigo_empresa,a.codigo_lista,a.codigo_producto,'P'),0.0) * " & ConfigurationManager.AppSettings("tipo_cambio_pos") & " AS precio_soles " & _
            "FROM detalle_lista_precios a " & _
            "LEFT JOIN m_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto " & _
            "WHERE a.codigo_producto IS NOT NULL AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' The list code is inserted as a literal, and it is only added when positive, so 0 returns
        ' rows from every list.
        If Codigo_Lista > 0 Then
            Sql += "AND codigo_lista='" & Codigo_Lista & "' "
        End If
        ' The values 1, 2, 5 and 3 select code, name, barcode or all three as the comments mark.
        ' Any other value adds no condition, but @filtro is still declared below when Filtro is
        ' non-empty, and SQL Server accepts a declared parameter that is never used.
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' Empty warehouse and category arguments keep Agregar_Parametros from declaring parameters
        ' that this SQL never uses, so only @filtro can be added.
        Agregar_Parametros(Conexion, Cmd, "", "", Filtro)
        Dim DT As New DataTable
        Dim Col As New DataColumn
        Try
            Cmd.CommandTimeout = 100000000

            DT = Conexion.ExecuteDataSet(Cmd).Tables(0)

            ' The three added columns are not in the query: ok (Boolean), cantidad (Int32) and
            ' item (Int32). They must be added before the loop below writes to them.
            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "cantidad"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "item"
            DT.Columns.Add(Col)

            DT.AcceptChanges()

            Dim Cont_Aux As Integer = 0

            ' Each row starts with ok False and cantidad 1, and item gets a 1-based sequence in
            ' the order the server returned the rows, which this query does not fix with ORDER BY.
            For Each Reg As DataRow In DT.Rows
                Cont_Aux += 1

                Reg("ok") = False
                Reg("cantidad") = 1
                Reg("item") = Cont_Aux
            Next
            ' Commits the filled values, so the table comes back with no pending changes even
            ' though every row was edited.
            DT.AcceptChanges()

            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Price list lookup by generic code that returns one row per child product, with the same
    ''' column names as Listar_Lista_Precio_Productos but with precio_soles before precio_dolares.
    ''' It runs one query for the generics, then one Listar_Generico_Hijos call per generic and one
    ''' Obtener_Precio_ME call per child, so the number of round trips grows with the number of
    ''' children.
    ''' </summary>
    Public Shared Function Listar_Lista_Precio_Genericos(ByVal Codigo_Lista As Integer, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda) As DataTable
        ' codigo_lista is selected so that each child's price can be looked up in the list the
        ' generic row came from.
        Dim Sql As String = "SELECT a.codigo_generico,b.generico,a.codigo_lista " & _
            "FROM detalle_lista_precios a " & _
            "LEFT JOIN m_generico_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_generico=b.codigo_generico " & _
            "WHERE a.codigo_generico IS NOT NULL AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' With Codigo_Lista 0, a generic present in several lists yields one row per list, and its
        ' children are then listed once for each of those rows.
        If Codigo_Lista > 0 Then
            Sql += "AND codigo_lista='" & Codigo_Lista & "' "
        End If
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql += "AND (a.codigo_generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql += "AND (b.generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql += "AND (a.codigo_generico LIKE '%' + @filtro + '%' OR b.generico LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' Only @filtro can be declared, which matches the single placeholder family appended
        ' above.
        Agregar_Parametros(Conexion, Cmd, "", "", Filtro)
        Dim TB_Genericos As New DataTable
        Dim TB_Hijos As New DataTable
        Dim DT As New DataTable
        Dim Col As New DataColumn
        Try
            Cmd.CommandTimeout = 100000000

            TB_Genericos = Conexion.ExecuteDataSet(Cmd).Tables(0)

            ' The result table is built from scratch because rows are produced per child product,
            ' not copied from the generic query.
            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.String")
            Col.ColumnName = "codigo_producto"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.String")
            Col.ColumnName = "producto"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "precio_soles"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "precio_dolares"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "cantidad"
            DT.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "item"
            DT.Columns.Add(Col)

            DT.AcceptChanges()

            ' Cont_Aux is declared outside both loops, so item numbering runs on across all
            ' generics instead of restarting at 1 for each one.
            Dim Cont_Aux As Integer = 0

            For Each Reg_Generico As DataRow In TB_Genericos.Rows
                ' Passing "" as the product code makes Listar_Generico_Hijos filter by generic
                ' code, returning every product of that generic for the company.
                TB_Hijos = Listar_Generico_Hijos(Reg_Generico("codigo_generico"), "")
                For Each Reg_Hijo As DataRow In TB_Hijos.Rows
                    Cont_Aux += 1
                    Dim Fila As DataRow = DT.NewRow
                    Fila("codigo_producto") = Reg_Hijo("codigo_producto")
                    Fila("producto") = Reg_Hijo("producto")
                    ' The dollar price is looked up per child product in the list of the generic
                    ' row, through Lista_Precio_DAO.Obtener_Precio_ME with mode "P".
                    Fila("precio_dolares") = Lista_Precio_DAO.Obtener_Precio_ME(Reg_Generico("codigo_lista"), Reg_Hijo("codigo_producto"), "P")
                    ' The conversion uses the same tipo_cambio_pos setting as the product version,
                    ' here applied in VB through implicit conversion of the setting's text to a
                    ' number.
                    Fila("precio_soles") = Fila("precio_dolares") * ConfigurationManager.AppSettings("tipo_cambio_pos")
                    Fila("ok") = False
                    Fila("cantidad") = 1
                    Fila("item") = Cont_Aux
                    DT.Rows.Add(Fila)
                Next
            Next
            DT.AcceptChanges()

            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Consulta de Saldos"
    ''' <summary>
    ''' Returns the stored stock of each product and warehouse from saldos_almacen together with
    ''' descriptive columns. Codigo_Linea, Codigo_Temporada and Codigo_Marca are arrays turned into
    ''' SQL by Definiciones.Concatenar. Flag_Dias_Estancias adds an estancia column, and
    ''' Flag_Stock_Cero_Consultas "N" hides zero and NULL stock.
    ''' </summary>
    Public Shared Function Listar_Saldos_Almacen(ByVal Codigo_Almacen As String, ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal Flag_Dias_Estancias As Boolean, ByVal Flag_Stock_Cero_Consultas As String) As DataTable
        ' The unit is read through a correlated subquery that only accepts units with
        ' codigo_estado '01', so an inactive unit shows as 'SIN U.M.'.
        Dim Sql As String = "SELECT a.codigo_almacen,a.codigo_producto,b.producto,ISNULL(a.stock_fecha,0) " & _
            "AS stock_fecha,h.almacen,ISNULL((select abreviado from m_unidadmedida where codigo_estado='01' and codigo_unimed=b.codigo_unimed),'SIN U.M.') " & _
            "AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,ISNULL(e.linea,'SIN LINEA') " & _
            "AS linea,ISNULL(f.marca,'SIN MARCA') AS marca,ISNULL(g.temporada,'SIN TEMPORADA') " & _
            "AS temporada,ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,ISNULL(b.codigo_generico,'NO DEFINIDO') " & _
            "AS codigo_generico,ISNULL(i.generico,'NO DEFINIDO') AS generico,ISNULL(j.diseno,'SIN TALLA') " & _
            "AS diseno,ISNULL(k.color,'SIN COLOR') AS color "
        ' estancia is the absolute number of days between today and the latest detalle_kardex date
        ' for the same company, product and warehouse, or, when there is none, the fecha_inicial
        ' of the newest-year saldos_iniciales row. A product last moved 10 days ago gives 10. With
        ' neither source, DATEDIFF gets NULL and estancia is NULL.
        If Flag_Dias_Estancias Then
            Sql += ",ABS(DATEDIFF(DAY,GETDATE(),ISNULL((SELECT TOP 1 fecha FROM detalle_kardex WHERE " & _
                "codigo_empresa=a.codigo_empresa AND codigo_producto=a.codigo_producto AND codigo_almacen=a.codigo_almacen " & _
                "ORDER BY fecha DESC),(SELECT TOP 1 fecha_inicial FROM saldos_iniciales WHERE codigo_empresa=a.codigo_empresa " & _
                "AND codigo_producto=a.codigo_producto AND codigo_almacen=a.codigo_almacen ORDER BY anio DESC)))) AS estancia "
        End If
        ' FROM is appended separately so the optional estancia column can be inserted into the
        ' select list before it.
        Sql += "FROM saldos_almacen a " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "LEFT JOIN m_familia_categorias d ON b.codigo_categoria=d.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas e ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
            "LEFT JOIN m_marcas f ON b.codigo_marca=f.codigo_marca " & _
            "LEFT JOIN m_temporadas g ON b.codigotemporada=g.codigotemporada " & _
            "LEFT JOIN m_almacenes h ON a.codigo_almacen=h.codigo_almacen AND a.codigo_empresa=h.codigo_empresa " & _
            "LEFT JOIN m_generico_productos i ON b.codigo_generico=i.codigo_generico AND a.codigo_empresa=i.codigo_empresa " & _
            "LEFT JOIN m_disenos j ON b.codigo_diseno=j.codigo_diseno " & _
            "LEFT JOIN m_color_productos k ON a.codigo_empresa=k.codigo_empresa AND b.codigo_color=k.codigo_color " & _
            "WHERE  a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' Warehouse and category use placeholders whose parameters are added by Agregar_Parametros
        ' under the same non-empty test.
        If Codigo_Almacen <> "" Then
            Sql += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql += "AND b.codigo_categoria=@codigo_categoria "
        End If
        ' Each Concatenar result is appended as is to the WHERE clause, so it must be either empty
        ' or start with its own connector.
        Sql += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        ' "N" hides products whose stored stock is zero or NULL; any other value keeps them.
        If Flag_Stock_Cero_Consultas = "N" Then
            Sql += "AND ISNULL(a.stock_fecha,0.0)<>0 "
        End If
        ' Sorting by generic first keeps the products of one generic together in the result.
        Sql += "ORDER BY b.codigo_generico,a.codigo_producto "
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' All three parameters go through Agregar_Parametros, which declares only those whose
        ' placeholders were appended above.
        Agregar_Parametros(Conexion, Cmd, Codigo_Almacen, Codigo_Categoria, Filtro)
        Try
            Cmd.CommandTimeout = 100000000
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Stock al Fecha"
    ''' <summary>
    ''' Works out stock up to Fecha within Fecha's year from four queries, all with the same
    ''' filters: net kardex movements, opening balances, the current stored stock, and openings of
    ''' products without kardex movements. These are merged in memory so that stock_fecha equals net
    ''' movements plus openings, and stock carries the current saldos_almacen figure for comparison.
    ''' Without Codigo_Almacen, all warehouses are summed per product.
    ''' </summary>
    Public Shared Function Listar_Stock_Fecha(ByVal Codigo_Almacen As String, ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal Fecha As Date, ByVal Flag_Stock_Cero_Consultas As String) As DataTable
        ' stock_fecha is the signed sum of movement quantities: lines whose type is '01' add and
        ' all others subtract. A product with +10 under '01' and 3 under another type gets 7.
        ' Lines and headers with codigo_estado '05' and lines with zero quantity are excluded.
        Dim Sql As String = "SELECT a.codigo_producto,b.producto," & _
            "c.abreviado AS unidad_medida,d.categoria,e.linea,f.marca,g.temporada," & _
            "ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,ISNULL(b.codigo_generico,'NO DEFINIDO') AS codigo_generico," & _
            "ISNULL(i.generico,'NO DEFINIDO') AS generico,ISNULL(SUM(CASE WHEN h.tipo_movimiento_almacen='01' " & _
            "THEN a.cantidad ELSE a.cantidad*-1 END),0.0) AS stock_fecha " & _
            "FROM detalle_kardex a " & _
            "LEFT JOIN cabecera_kardex z ON a.codigo_empresa=z.codigo_empresa AND a.codigo_guia_almacen=z.codigo_guia_almacen AND a.codigo_almacen=z.codigo_almacen " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "LEFT JOIN m_unidadmedida c ON b.codigo_unimed=c.codigo_unimed " & _
            "LEFT JOIN m_familia_categorias d ON b.codigo_categoria=d.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas e ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
            "LEFT JOIN m_marcas f ON b.codigo_marca=f.codigo_marca " & _
            "LEFT JOIN m_temporadas g ON b.codigotemporada=g.codigotemporada " & _
            "LEFT JOIN m_movimiento_almacenes h ON a.codigo_movimiento=h.codigo_movimiento " & _
            "LEFT JOIN m_generico_productos i ON b.codigo_generico=i.codigo_generico AND a.codigo_empresa=i.codigo_empresa " & _
            "WHERE a.codigo_estado<>'05' AND z.codigo_estado<>'05' AND YEAR(a.fecha)='" & Fecha.Year & "' AND a.fecha <= '" & Definiciones.MiFecha(Fecha.Date) & "' AND ISNULL(a.cantidad,0)<>0 AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' The same filter block is repeated for each of the four queries so that they cover the
        ' same product set; a change to one filter must be made in all four.
        If Codigo_Almacen <> "" Then
            Sql += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql += "AND b.codigo_categoria=@codigo_categoria "
        End If
        Sql += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        ' Grouping on the descriptive columns as well as the product keeps them in the select
        ' list. Because each product joins to a single m_productos row, this still gives one row
        ' per product.
        Sql += "GROUP BY a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,b.codigo_generico,i.generico "
        ' Under "N", products whose net movement is zero are dropped here, but their openings can
        ' still bring them back through the second query during the merge.
        If Flag_Stock_Cero_Consultas = "N" Then
            Sql += "HAVING ISNULL(SUM(CASE WHEN h.tipo_movimiento_almacen='01' " & _
                "THEN a.cantidad ELSE a.cantidad*-1 END),0.0)<>0"
        End If

        ' Opening balances in saldos_iniciales for Fecha's year whose fecha_inicial is on or
        ' before Fecha, summed per product. Rows with zero or NULL cantidad are excluded.
        Dim Sql_Stock_Almacen_Inicial As String = "SELECT a.codigo_producto,ISNULL(SUM(a.cantidad),0.0) AS cantidad,b.producto," & _
            "c.abreviado AS unidad_medida,d.categoria,e.linea,f.marca,g.temporada," & _
            "ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,ISNULL(b.codigo_generico,'NO DEFINIDO') AS codigo_generico," & _
            "ISNULL(i.generico,'NO DEFINIDO') AS generico " & _
            "FROM saldos_iniciales a " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "LEFT JOIN m_unidadmedida c ON b.codigo_unimed=c.codigo_unimed " & _
            "LEFT JOIN m_familia_categorias d ON b.codigo_categoria=d.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas e ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
            "LEFT JOIN m_marcas f ON b.codigo_marca=f.codigo_marca " & _
            "LEFT JOIN m_temporadas g ON b.codigotemporada=g.codigotemporada " & _
            "LEFT JOIN m_generico_productos i ON b.codigo_generico=i.codigo_generico AND a.codigo_empresa=i.codigo_empresa " & _
            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND ISNULL(a.cantidad,0)<>0 AND a.anio='" & Fecha.Year & "' AND a.fecha_inicial <= '" & Definiciones.MiFecha(Fecha.Date) & "' "
        If Codigo_Almacen <> "" Then
            Sql_Stock_Almacen_Inicial += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Stock_Almacen_Inicial += "AND b.codigo_categoria=@codigo_categoria "
        End If
        Sql_Stock_Almacen_Inicial += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql_Stock_Almacen_Inicial += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql_Stock_Almacen_Inicial += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql_Stock_Almacen_Inicial += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql_Stock_Almacen_Inicial += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        Sql_Stock_Almacen_Inicial += "GROUP BY a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,b.codigo_generico,i.generico "
        ' Under "N", products whose summed opening is zero are dropped.
        If Flag_Stock_Cero_Consultas = "N" Then
            Sql_Stock_Almacen_Inicial += "HAVING ISNULL(SUM(a.cantidad),0.0)<>0"
        End If
        ' Current stored stock summed per product across the filtered warehouses. It has no date
        ' condition and only fills the separate stock column.
        Dim Sql_Stock_Fecha_Almacen_Base As String = "SELECT a.codigo_producto,ISNULL(SUM(a.stock_fecha),0.0) AS cantidad " & _
            "FROM saldos_almacen a " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_Stock_Fecha_Almacen_Base += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Stock_Fecha_Almacen_Base += "AND b.codigo_categoria=@codigo_categoria "
        End If
        Sql_Stock_Fecha_Almacen_Base += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql_Stock_Fecha_Almacen_Base += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql_Stock_Fecha_Almacen_Base += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql_Stock_Fecha_Almacen_Base += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql_Stock_Fecha_Almacen_Base += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        Sql_Stock_Fecha_Almacen_Base += "GROUP BY a.codigo_producto "

        ' Openings of products with no non-'05' kardex line in the year up to Fecha. Unlike the
        ' opening query above, this one requires codigo_estado '01' and does not exclude zero
        ' cantidad, so under "S" it can add products whose openings are all zero.
        Dim Sql_Inicial_No_Kardex As String = "SELECT a.codigo_producto,b.producto,c.abreviado AS unidad_medida,d.categoria,e.linea,f.marca,g.temporada," & _
            "ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,ISNULL(b.codigo_generico,'NO DEFINIDO') AS codigo_generico," & _
            "ISNULL(i.generico,'NO DEFINIDO') AS generico,ISNULL(SUM(a.cantidad),0.0) AS cantidad " & _
            "FROM saldos_iniciales a " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "LEFT JOIN m_unidadmedida c ON b.codigo_unimed=c.codigo_unimed " & _
            "LEFT JOIN m_familia_categorias d ON b.codigo_categoria=d.codigo_categoria " & _
            "LEFT JOIN m_familia_lineas e ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
            "LEFT JOIN m_marcas f ON b.codigo_marca=f.codigo_marca " & _
            "LEFT JOIN m_temporadas g ON b.codigotemporada=g.codigotemporada " & _
            "LEFT JOIN m_generico_productos i ON b.codigo_generico=i.codigo_generico AND a.codigo_empresa=i.codigo_empresa " & _
            "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.codigo_estado='01' AND anio='" & Fecha.Year & "' AND a.fecha_inicial <= '" & Definiciones.MiFecha(Fecha.Date) & "' "
        If Codigo_Almacen <> "" Then
            Sql_Inicial_No_Kardex += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Inicial_No_Kardex += "AND b.codigo_categoria=@codigo_categoria "
        End If
        Sql_Inicial_No_Kardex += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql_Inicial_No_Kardex += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql_Inicial_No_Kardex += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql_Inicial_No_Kardex += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql_Inicial_No_Kardex += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        ' The NOT IN subquery repeats the full filter set, so it excludes only products that have
        ' matching kardex lines under the same warehouse, category and search conditions.
        Sql_Inicial_No_Kardex += "AND a.codigo_producto NOT IN ( " & _
            "SELECT a.codigo_producto " & _
            "FROM detalle_kardex a " & _
            "LEFT JOIN cabecera_kardex z ON a.codigo_empresa=z.codigo_empresa AND a.codigo_guia_almacen=z.codigo_guia_almacen AND a.codigo_almacen=z.codigo_almacen " & _
            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
            "WHERE a.codigo_estado<>'05' AND z.codigo_estado<>'05' AND YEAR(a.fecha)='" & Fecha.Year & "' AND a.fecha <= '" & Definiciones.MiFecha(Fecha.Date) & "' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_Inicial_No_Kardex += "AND a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Inicial_No_Kardex += "AND b.codigo_categoria=@codigo_categoria "
        End If
        Sql_Inicial_No_Kardex += Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & _
            " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'CÓDIGO
                Sql_Inicial_No_Kardex += "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then 'PRODUCTO
                Sql_Inicial_No_Kardex += "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then 'COD_BARRAS
                Sql_Inicial_No_Kardex += "AND (b.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then 'TODOS
                Sql_Inicial_No_Kardex += "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%' OR b.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If
        ' The first GROUP BY closes the subquery and the second groups the outer query.
        Sql_Inicial_No_Kardex += "GROUP BY a.codigo_producto) " & _
            "GROUP BY a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,b.codigo_generico,i.generico "
        If Flag_Stock_Cero_Consultas = "N" Then
            Sql_Inicial_No_Kardex += "HAVING ISNULL(SUM(a.cantidad),0.0)<>0 "
        End If

        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand
        Dim Cmd_Stock_Almacen_Inicial As DbCommand
        Dim Cmd_Stock_Fecha_Almacen_Base As DbCommand
        Dim Cmd_Inicial_No_Kardex As DbCommand
        Dim TB_Resultado As New DataTable
        Dim TB_Stock_Almacen_Inicial As New DataTable
        Dim TB_Stock_Fecha_Almacen_Base As New DataTable
        Dim TB_Inicial_No_Kardex As New DataTable

        Dim Col As New DataColumn
        Try
            ' All four commands share one SqlDatabase and each gets its own parameters, because a
            ' DbCommand's parameters cannot be reused across commands.
            Cmd = Conexion.GetSqlStringCommand(Sql)
            Agregar_Parametros(Conexion, Cmd, Codigo_Almacen, Codigo_Categoria, Filtro)
            Cmd.CommandTimeout = 100000000
            TB_Resultado = Conexion.ExecuteDataSet(Cmd).Tables(0)

            Cmd_Stock_Almacen_Inicial = Conexion.GetSqlStringCommand(Sql_Stock_Almacen_Inicial)
            Agregar_Parametros(Conexion, Cmd_Stock_Almacen_Inicial, Codigo_Almacen, Codigo_Categoria, Filtro)
            Cmd_Stock_Almacen_Inicial.CommandTimeout = 100000000
            TB_Stock_Almacen_Inicial = Conexion.ExecuteDataSet(Cmd_Stock_Almacen_Inicial).Tables(0)

            Cmd_Stock_Fecha_Almacen_Base = Conexion.GetSqlStringCommand(Sql_Stock_Fecha_Almacen_Base)
            Agregar_Parametros(Conexion, Cmd_Stock_Fecha_Almacen_Base, Codigo_Almacen, Codigo_Categoria, Filtro)
            Cmd_Stock_Fecha_Almacen_Base.CommandTimeout = 100000000
            TB_Stock_Fecha_Almacen_Base = Conexion.ExecuteDataSet(Cmd_Stock_Fecha_Almacen_Base).Tables(0)

            Cmd_Inicial_No_Kardex = Conexion.GetSqlStringCommand(Sql_Inicial_No_Kardex)
            Agregar_Parametros(Conexion, Cmd_Inicial_No_Kardex, Codigo_Almacen, Codigo_Categoria, Filtro)
            Cmd_Inicial_No_Kardex.CommandTimeout = 100000000
            TB_Inicial_No_Kardex = Conexion.ExecuteDataSet(Cmd_Inicial_No_Kardex).Tables(0)

            ' stock is added after the query, so it stays DBNull for products with no
            ' saldos_almacen row.
            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "stock"
            TB_Resultado.Columns.Add(Col)
            TB_Resultado.AcceptChanges()

            ' Step 1: each product with kardex movements gets its openings added to stock_fecha.
            ' Example: kardex net 7 plus opening 5 gives 12, and a stored stock of 15 puts 15 in
            ' stock.
            For Each Reg_Resp As DataRow In TB_Resultado.Rows
                Dim Stock_Almacen_Inicial As DataRow() = TB_Stock_Almacen_Inicial.Select("codigo_producto='" & Reg_Resp("codigo_producto") & "'")
                Dim Stock_Fecha_Almacen_Base As DataRow() = TB_Stock_Fecha_Almacen_Base.Select("codigo_producto='" & Reg_Resp("codigo_producto") & "'")
                ' The opening query is grouped by product, so at most one row matches and the loop
                ' adds it once.
                For Each Sai As DataRow In Stock_Almacen_Inicial
                    Reg_Resp("stock_fecha") += Sai("cantidad")
                Next
                ' If several rows matched, the last would win; the base query's GROUP BY on
                ' codigo_producto leaves at most one.
                For Each Sfb As DataRow In Stock_Fecha_Almacen_Base
                    Reg_Resp("stock") = Sfb("cantidad")
                Next
            Next
            TB_Resultado.AcceptChanges()

            ' Step 2: products that have openings but no kardex row in the result are added with
            ' the opening as stock_fecha.
            For Each Reg_Stock_Almacen_Inicial As DataRow In TB_Stock_Almacen_Inicial.Rows
                Dim Rows() As DataRow = TB_Resultado.Select("codigo_producto='" & Reg_Stock_Almacen_Inicial("codigo_producto") & "'")
                ' The Select runs against TB_Resultado as it grows, so a product is never added
                ' twice by this loop or the next one.
                If Rows.Length <= 0 Then
                    Dim Stock_Fecha_Almacen_Base As DataRow() = TB_Stock_Fecha_Almacen_Base.Select("codigo_producto='" & Reg_Stock_Almacen_Inicial("codigo_producto") & "'")
                    Dim fila As DataRow = TB_Resultado.NewRow
                    fila("codigo_producto") = Reg_Stock_Almacen_Inicial("codigo_producto")
                    fila("producto") = Reg_Stock_Almacen_Inicial("producto")
                    fila("unidad_medida") = Reg_Stock_Almacen_Inicial("unidad_medida")
                    fila("categoria") = Reg_Stock_Almacen_Inicial("categoria")
                    fila("linea") = Reg_Stock_Almacen_Inicial("linea")
                    fila("marca") = Reg_Stock_Almacen_Inicial("marca")
                    fila("temporada") = Reg_Stock_Almacen_Inicial("temporada")
                    fila("codigo_barras") = Reg_Stock_Almacen_Inicial("codigo_barras")
                    fila("codigo_generico") = Reg_Stock_Almacen_Inicial("codigo_generico")
                    fila("generico") = Reg_Stock_Almacen_Inicial("generico")
                    fila("stock_fecha") = Reg_Stock_Almacen_Inicial("cantidad")
                    For Each Sfb As DataRow In Stock_Fecha_Almacen_Base
                        fila("stock") = Sfb("cantidad")
                    Next
                    TB_Resultado.Rows.Add(fila)
                End If
            Next
            TB_Resultado.AcceptChanges()

            ' Step 3: products from the no-kardex query that are still missing after steps 1 and 2
            ' are added with their opening sum.
            For Each Reg_Producto_Nuevos As DataRow In TB_Inicial_No_Kardex.Rows
                Dim Rows() As DataRow = TB_Resultado.Select("codigo_producto='" & Reg_Producto_Nuevos("codigo_producto") & "'")
                If Rows.Length <= 0 Then
                    Dim Stock_Fecha_Almacen_Base As DataRow() = TB_Stock_Fecha_Almacen_Base.Select("codigo_producto='" & Reg_Producto_Nuevos("codigo_producto") & "'")
                    Dim fila As DataRow = TB_Resultado.NewRow
                    fila("codigo_producto") = Reg_Producto_Nuevos("codigo_producto")
                    fila("producto") = Reg_Producto_Nuevos("producto")
                    fila("unidad_medida") = Reg_Producto_Nuevos("unidad_medida")
                    fila("categoria") = Reg_Producto_Nuevos("categoria")
                    fila("linea") = Reg_Producto_Nuevos("linea")
                    fila("marca") = Reg_Producto_Nuevos("marca")
                    fila("temporada") = Reg_Producto_Nuevos("temporada")
                    fila("codigo_barras") = Reg_Producto_Nuevos("codigo_barras")
                    fila("codigo_generico") = Reg_Producto_Nuevos("codigo_generico")
                    fila("generico") = Reg_Producto_Nuevos("generico")
                    fila("stock_fecha") = Reg_Producto_Nuevos("cantidad")
                    For Each Sfb As DataRow In Stock_Fecha_Almacen_Base
                        fila("stock") = Sfb("cantidad")
                    Next
                    TB_Resultado.Rows.Add(fila)
                End If
            Next
            TB_Resultado.AcceptChanges()

            ' Under "N", a final pass removes products whose combined stock_fecha is zero, such as
            ' kardex net -5 with an opening of 5, which the per-query HAVING clauses could not
            ' see. Rows with DBNull stock_fecha do not match the filter and stay.
            If Flag_Stock_Cero_Consultas = "N" Then
                ' Deleting the rows returned by Select does not disturb a loop over
                ' TB_Resultado.Rows, and the AcceptChanges below removes the deleted rows from the
                ' table.
                Dim Rows As DataRow() = TB_Resultado.Select("stock_fecha=0.0")
                For Each Fila As DataRow In Rows
                    Fila.Delete()
                Next
                TB_Resultado.AcceptChanges()
            End If

            Return TB_Resultado

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "Analisis de Movimientos Pto Vta"
    ''' <summary>
    ''' Lists kardex movement lines for a date range with product and document details. Filtro is
    ''' appended as raw SQL, so the caller must pass a valid boolean expression that uses this
    ''' query's table aliases.
    ''' </summary>
    Public Shared Function Analisis_Movimientos_PtoVta(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        ' Type '01' quantities go to ingresos and '02' to salidas, and any other type shows 0 in
        ' both. doc_alm pads the series to 3 and the number to 7 digits with zeros: series 1 and
        ' number 45 give "<abbreviation> 001-0000045". DATALENGTH of a varchar counts characters,
        ' which sets the padding width. doc_vta comes from cabecera_documento_caja through
        ' codigo_movimiento_caja.
        Dim Sql As String = "select a.codigo_producto,b.producto,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada," & _
            "c.fecha,c.glosa,a.codigo_movimiento,h.movimiento_almacen,ingresos=case when h.tipo_movimiento_almacen='01' then a.cantidad else 0 end,salidas=case when h.tipo_movimiento_almacen='02' then a.cantidad else 0 end," & _
            "c.documento_pos as guia_ingreso,i.almacen,p.abreviado+' '+REPLICATE('0', 3 - DATALENGTH(cast(c.numero_serie as varchar(3)))) + cast(c.numero_serie as varchar(3))+'-'+REPLICATE('0', 7 - DATALENGTH(cast(c.numero_documento  as varchar(7)))) + cast(c.numero_documento  as varchar(7))  as doc_alm,r.abreviado+' '+q.documento as doc_vta,a.codigo_almacen,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,s.generico " & _
            "from detalle_kardex a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join cabecera_kardex c on a.codigo_empresa=c.codigo_empresa and a.codigo_guia_almacen=c.codigo_guia_almacen and a.codigo_almacen=c.codigo_almacen " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "left join m_movimiento_almacenes h on a.codigo_movimiento=h.codigo_movimiento " & _
            "left join m_almacenes i on a.codigo_almacen=i.codigo_almacen and a.codigo_empresa=i.codigo_empresa " & _
            "left join documentos p on c.codigo_documento=p.codigo_documento " & _
            "left join cabecera_documento_caja q on a.codigo_empresa=q.codigo_empresa and c.codigo_movimiento_caja=q.codigo_movimiento_caja " & _
            "left join documentos r on q.codigo_documento=r.codigo_documento " & _
            "left join m_generico_productos s on b.codigo_generico=s.codigo_generico and a.codigo_empresa=s.codigo_empresa " & _
            "where c.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and c.codigo_estado<>'05' and i.codigo_estado='01' and c.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and c.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' "
        ' A non-empty Filtro is inserted into the SQL text as it stands.
        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If
        ' The end date gets one day added and is compared with <, so every time on the last day is
        ' included: 1 March to 31 March becomes fecha >= 1 March and < 1 April. Because
        ' i.codigo_estado='01' sits in WHERE, movements without a matching warehouse are excluded
        ' despite the LEFT JOIN.
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        Try
            Cmd.CommandTimeout = 100000000
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Analisis de Movimientos Logistica"
    ''' <summary>
    ''' Same movement listing as Analisis_Movimientos_PtoVta, except that doc_vta is taken from
    ''' cabecera_documento through codigo_transaccion_destino and padded like doc_alm, and
    ''' codigo_almacen comes earlier in the select list.
    ''' </summary>
    Public Shared Function Analisis_Movimientos_Logistica(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        ' Both document numbers are formatted as an abbreviation followed by a 3-digit series and
        ' a 7-digit number, each left-padded with zeros. Type '01' feeds ingresos and '02' feeds
        ' salidas.
        Dim Sql As String = "select a.codigo_producto,b.producto,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada," & _
            "c.fecha,c.glosa,a.codigo_movimiento,h.movimiento_almacen,ingresos=case when h.tipo_movimiento_almacen='01' then a.cantidad else 0 end,salidas=case when h.tipo_movimiento_almacen='02' then a.cantidad else 0 end," & _
            "c.documento_pos as guia_ingreso,i.almacen,a.codigo_almacen,p.abreviado+' '+REPLICATE('0', 3 - DATALENGTH(cast(c.numero_serie as varchar(3)))) + cast(c.numero_serie as varchar(3))+'-'+REPLICATE('0', 7 - DATALENGTH(cast(c.numero_documento  as varchar(7)))) + cast(c.numero_documento  as varchar(7))  as doc_alm,r.abreviado+' '+REPLICATE('0', 3 - DATALENGTH(cast(q.numero_serie as varchar(3)))) + cast(q.numero_serie as varchar(3))+'-'+REPLICATE('0', 7 - DATALENGTH(cast(q.numero_documento  as varchar(7)))) + cast(q.numero_documento  as varchar(7))  as doc_vta,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,s.generico " & _
            "from detalle_kardex a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join cabecera_kardex c on a.codigo_empresa=c.codigo_empresa and a.codigo_guia_almacen=c.codigo_guia_almacen and a.codigo_almacen=c.codigo_almacen " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "left join m_movimiento_almacenes h on a.codigo_movimiento=h.codigo_movimiento " & _
            "left join m_almacenes i on a.codigo_almacen=i.codigo_almacen and a.codigo_empresa=i.codigo_empresa " & _
            "left join documentos p on c.codigo_documento=p.codigo_documento " & _
            "left join cabecera_documento q on a.codigo_empresa=q.codigo_empresa and c.codigo_transaccion_destino=q.codigo_transaccion " & _
            "left join documentos r on q.codigo_documento=r.codigo_documento " & _
            "left join m_generico_productos s on b.codigo_generico=s.codigo_generico and a.codigo_empresa=s.codigo_empresa " & _
            "where c.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and c.codigo_estado<>'05' and i.codigo_estado='01' and c.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and c.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' "
        ' As in the point-of-sale version, Filtro is appended as raw SQL after an "and".
        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        Try
            Cmd.CommandTimeout = 100000000
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Orden de Producción"
    ''' <summary>
    ''' Lists production order products with the total quantity delivered. Only Codigo_Categoria is
    ''' passed as a parameter; Codigo_Linea, Codigo_Temporada, Codigo_Marca and Filtro are complete
    ''' SQL conditions inserted as text.
    ''' </summary>
    Public Shared Function Orden_Produccion(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_Temporada As String, ByVal Codigo_Marca As String, ByVal Filtro As String) As DataTable
        ' cant_entregada is SUM over produccion_entregas. It is NULL for a product with no
        ' deliveries, and grouping gives one row per product per production order.
        Dim Sql As String = "select a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada,h.estado, sum(c.cantidad) As cant_entregada from produccion_productos a " & _
            "left join cabecera_produccion z on a.codigo_produccion=z.codigo_produccion and a.codigo_empresa=z.codigo_empresa " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join produccion_entregas c on a.codigo_producto=c.codigo_producto and a.codigo_produccion=c.codigo_produccion and a.codigo_empresa=c.codigo_empresa " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "left join m_estados h on z.codigo_estado=h.codigo_estado " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Categoria <> "" Then
            Sql += "and b.codigo_categoria=@codigo_categoria "
        End If
        ' Here line, season and brand are ready-made SQL predicates passed as strings, unlike the
        ' array form used by the stock queries.
        If Codigo_Linea <> "" Then
            Sql += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql += "and " & Filtro & " "
        End If
        ' The GROUP BY lists every non-aggregated column so that the delivered quantity can be
        ' summed per product and order.
        Sql += "group by a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,b.codigo_barras,b.codigo_generico,d.categoria,e.linea,f.marca,g.temporada,h.estado"

        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' Only @codigo_categoria can be declared, matching the single placeholder this query may
        ' contain.
        Agregar_Parametros(Conexion, Cmd, "", Codigo_Categoria, "")
        Try
            Cmd.CommandTimeout = 100000000
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds the products that Codigo_Producto was converted into, using the distinct non-empty
    ''' codigo_producto_conversion values in its kardex lines, and returns the production order rows
    ''' for those products. It returns Nothing, not an empty table, when there are no conversions,
    ''' so callers must check for Nothing.
    ''' </summary>
    Public Shared Function Orden_Produccion_Detalle(ByVal Codigo_Producto As String) As DataTable
        Dim Sql As String = "select codigo_producto_conversion from detalle_kardex where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and isnull(codigo_producto_conversion,'')<>'' and codigo_producto=@codigo_producto group by codigo_producto_conversion"
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        Conexion.AddInParameter(Cmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Try
            Cmd.CommandTimeout = 100000000
            Dim TB As DataTable = Conexion.ExecuteDataSet(Cmd).Tables(0)
            ' The second query runs only when at least one conversion code exists; otherwise
            ' control falls through to Return Nothing.
            If TB.Rows.Count > 0 Then
                Dim Sql_Productos As String = "("
                For Each Reg As DataRow In TB.Rows
                    ' Comparing with "(" detects the first code, which needs no "or". For codes C1
                    ' and C2 the text becomes "(a.codigo_producto='C1' or a.codigo_producto='C2'
                    ' )".
                    If Sql_Productos = "(" Then
                        Sql_Productos += "a.codigo_producto='" & Reg("codigo_producto_conversion") & "' "
                    Else
                        Sql_Productos += "or a.codigo_producto='" & Reg("codigo_producto_conversion") & "' "
                    End If
                Next
                Sql_Productos += ")"

                ' Same production query and grouping as Orden_Produccion, restricted to the
                ' conversion products.
                Sql = "select a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,isnull(d.categoria,'SIN CATEGORIA') as categoria,isnull(e.linea,'SIN LINEA') as linea,isnull(f.marca,'SIN MARCA') as marca,isnull(g.temporada,'SIN TEMPORADA') as temporada,h.estado, sum(c.cantidad) As cant_entregada from produccion_productos a " & _
                    "left join cabecera_produccion z on a.codigo_produccion=z.codigo_produccion and a.codigo_empresa=z.codigo_empresa " & _
                    "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
                    "left join produccion_entregas c on a.codigo_producto=c.codigo_producto and a.codigo_produccion=c.codigo_produccion and a.codigo_empresa=c.codigo_empresa " & _
                    "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
                    "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
                    "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
                    "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
                    "left join m_estados h on z.codigo_estado=h.codigo_estado " & _
                    "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & Sql_Productos & " group by a.codigo_producto,a.codigo_produccion,a.produccion,b.producto,b.codigo_barras,b.codigo_generico,d.categoria,e.linea,f.marca,g.temporada,h.estado"
                ' The product codes are already in the SQL text, so this command needs no
                ' parameters.
                Dim Cmd_Aux As DbCommand = Conexion.GetSqlStringCommand(Sql)
                Cmd_Aux.CommandTimeout = 100000000
                Return Conexion.ExecuteDataSet(Cmd_Aux).Tables(0)
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Bincard"
    ''' <summary>
    ''' Builds a stock card per product for a date range: stock_inicial, entradas, salidas and
    ''' stock_final = stock_inicial + entradas - salidas. Six queries provide in-range movements,
    ''' openings inside the range, openings before the range, net kardex before the range, and two
    ''' lists of products with no movement in the range, so these still appear. Line, season, brand
    ''' and Filtro are raw SQL predicates, and only warehouse and category are parameters.
    ''' </summary>
    Public Shared Function Bincard(ByVal Codigo_Almacen As String, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_Temporada As String, ByVal Codigo_Marca As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable

        ' Reset for each product before its sums are added up.
        Dim Stock_Inicial As Decimal

        ' entradas sums type '01' quantities and salidas sums all others as positive numbers, so a
        ' line whose movement type has no match in m_movimiento_almacenes counts as a salida.
        Dim Sql_Entradas As String = "select a.codigo_producto,b.producto,c.abreviado as unidad_medida,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras," & _
            "isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico,isnull(sum(case when h.tipo_movimiento_almacen='01' then a.cantidad " & _
            "else 0.0 end),0.0) as entradas,isnull(sum(case when h.tipo_movimiento_almacen='01' then 0.0 else a.cantidad " & _
            "end),0.0) as salidas from detalle_kardex a " & _
            "left join cabecera_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "left join m_movimiento_almacenes h on a.codigo_movimiento=h.codigo_movimiento " & _
            "where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_Entradas += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Entradas += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_Entradas += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_Entradas += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_Entradas += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_Entradas += "and " & Filtro & " "
        End If
        ' The GROUP BY repeats the ISNULL expression so that it matches the computed
        ' codigo_generico column.
        Sql_Entradas += "group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"

        ' Openings whose fecha_inicial falls within the range in the start date's year. The end
        ' bound is pushed to 23:59 of the last day so that openings on that day are included.
        Dim Sql_Stock_Inicial_Actual As String = "select a.codigo_producto,isnull(sum(a.cantidad),0.0) as cantidad from saldos_iniciales a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.anio='" & Fecha_Incio.Year & "' and a.fecha_inicial between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        If Codigo_Almacen <> "" Then
            Sql_Stock_Inicial_Actual += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Stock_Inicial_Actual += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_Stock_Inicial_Actual += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_Stock_Inicial_Actual += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_Stock_Inicial_Actual += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_Stock_Inicial_Actual += "and " & Filtro & " "
        End If
        Sql_Stock_Inicial_Actual += "group by a.codigo_producto"

        ' Openings in the start date's year dated strictly before the range.
        Dim Sql_Stock_Inicial_Anterior As String = "select a.codigo_producto,isnull(sum(a.cantidad),0.0) as cantidad from saldos_iniciales a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.anio='" & Fecha_Incio.Year & "' and a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        If Codigo_Almacen <> "" Then
            Sql_Stock_Inicial_Anterior += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Stock_Inicial_Anterior += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_Stock_Inicial_Anterior += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_Stock_Inicial_Anterior += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_Stock_Inicial_Anterior += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_Stock_Inicial_Anterior += "and " & Filtro & " "
        End If
        Sql_Stock_Inicial_Anterior += "group by a.codigo_producto"

        ' Net kardex quantity before the range within the start year, signed the same way as in
        ' Listar_Stock_Fecha ('01' adds, others subtract).
        Dim Sql_Stock_Inicial_Final As String = "select a.codigo_producto,isnull(sum(case when c.tipo_movimiento_almacen='01' then a.cantidad else a.cantidad*-1 end),0.0) as cantidad from detalle_kardex a " & _
            "left join cabecera_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join m_movimiento_almacenes c on a.codigo_movimiento=c.codigo_movimiento " & _
            "where a.codigo_estado<>'05' and z.codigo_estado<>'05' and year(a.fecha)='" & Fecha_Incio.Year & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_Stock_Inicial_Final += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_Stock_Inicial_Final += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_Stock_Inicial_Final += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_Stock_Inicial_Final += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_Stock_Inicial_Final += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_Stock_Inicial_Final += "and " & Filtro & " "
        End If
        Sql_Stock_Inicial_Final += "group by a.codigo_producto"

        ' Products with a non-zero opening before the range and no kardex line inside it. They
        ' join the result with zero movement so their stock still shows.
        Dim Sql_No_Kardex_Inicial As String = "select a.codigo_producto,b.producto,c.abreviado as unidad_medida,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') as codigo_generico from saldos_iniciales a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.cantidad<>0 and a.anio='" & Fecha_Incio.Year & "' and "
        ' The comparison with the string "01" goes through VB's implicit conversion, so this is
        ' true only on January 1. In that case the fecha_inicial test is replaced by a comparison
        ' of two literals that does not involve fecha_inicial, so which openings match depends
        ' only on the other conditions and on the text MiFecha produces.
        If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
            Sql_No_Kardex_Inicial += "'" & Fecha_Incio.Year - 1 & "1231' < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        Else
            Sql_No_Kardex_Inicial += "a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        End If
        If Codigo_Almacen <> "" Then
            Sql_No_Kardex_Inicial += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_No_Kardex_Inicial += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_No_Kardex_Inicial += "and " & Filtro & " "
        End If
        ' The NOT IN subquery applies the same filters to kardex lines inside the range, so only
        ' products without movement in the range remain.
        Sql_No_Kardex_Inicial += "and a.codigo_producto not in ( " & _
            "select a.codigo_producto from detalle_kardex a " & _
            "left join cabecera_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_No_Kardex_Inicial += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_No_Kardex_Inicial += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_No_Kardex_Inicial += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_No_Kardex_Inicial += "and " & Filtro & " "
        End If
        Sql_No_Kardex_Inicial += "group by a.codigo_producto ) " & _
            "group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"

        ' Products that moved in the kardex before the range, or that have qualifying openings
        ' (joined by UNION), and that have no kardex line inside the range.
        Dim Sql_No_Kardex_Final As String = "select a.codigo_producto,b.producto,c.abreviado " & _
            "as unidad_medida,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO') " & _
            "as codigo_generico from detalle_kardex a " & _
            "left join cabecera_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
            "left join m_familia_categorias d on b.codigo_categoria=d.codigo_categoria " & _
            "left join m_familia_lineas e on b.codigo_categoria=e.codigo_categoria and b.codigo_linea=e.codigo_linea " & _
            "left join m_marcas f on b.codigo_marca=f.codigo_marca " & _
            "left join m_temporadas g on b.codigotemporada=g.codigotemporada " & _
            "where a.codigo_estado<>'05' and z.codigo_estado<>'05' and year(a.fecha)='" & Fecha_Incio.Year & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_No_Kardex_Final += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_No_Kardex_Final += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_No_Kardex_Final += "and " & Filtro & " "
        End If
        ' This NOT IN wraps both the earlier-kardex select and the opening select through the
        ' UNION, and the closing parenthesis follows the opening branch.
        Sql_No_Kardex_Final += "and a.codigo_producto not in ( " & _
            "select a.codigo_producto from detalle_kardex a " & _
            "left join cabecera_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen=z.codigo_guia_almacen and a.codigo_almacen=z.codigo_almacen " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "where a.codigo_estado<>'05' and z.codigo_estado<>'05' and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Almacen <> "" Then
            Sql_No_Kardex_Final += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_No_Kardex_Final += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_No_Kardex_Final += "and " & Filtro & " "
        End If
        Sql_No_Kardex_Final += "group by a.codigo_producto " & _
            "Union " & _
            "select a.codigo_producto from saldos_iniciales a " & _
            "left join m_productos b on a.codigo_producto=b.codigo_producto and a.codigo_empresa=b.codigo_empresa " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.cantidad<>0 and a.anio='" & Fecha_Incio.Year & "' and "
        ' The same January 1 replacement as in the first no-kardex query, applied to the opening
        ' branch of the UNION.
        If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
            Sql_No_Kardex_Final += "'" & Fecha_Incio.Year - 1 & "1231' < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        Else
            Sql_No_Kardex_Final += "a.fecha_inicial < '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' "
        End If
        If Codigo_Almacen <> "" Then
            Sql_No_Kardex_Final += "and a.codigo_almacen=@codigo_almacen "
        End If
        If Codigo_Categoria <> "" Then
            Sql_No_Kardex_Final += "and b.codigo_categoria=@codigo_categoria "
        End If
        If Codigo_Linea <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Linea & " "
        End If
        If Codigo_Temporada <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Temporada & " "
        End If
        If Codigo_Marca <> "" Then
            Sql_No_Kardex_Final += "and " & Codigo_Marca & " "
        End If
        If Filtro <> "" Then
            Sql_No_Kardex_Final += "and " & Filtro & " "
        End If
        ' The closing parenthesis ends the NOT IN subquery started above, and the GROUP BY makes
        ' the outer result one row per product.
        Sql_No_Kardex_Final += ") group by a.codigo_producto,b.producto,c.abreviado,d.categoria,e.linea,f.marca,g.temporada,b.codigo_barras,isnull(b.codigo_generico,'NO DEFINIDO')"

        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd_Entradas As DbCommand = Conexion.GetSqlStringCommand(Sql_Entradas)
        Dim Cmd_Stock_Inicial_Actual As DbCommand = Conexion.GetSqlStringCommand(Sql_Stock_Inicial_Actual)
        Dim Cmd_Stock_Inicial_Anterior As DbCommand = Conexion.GetSqlStringCommand(Sql_Stock_Inicial_Anterior)
        Dim Cmd_Stock_Inicial_Final As DbCommand = Conexion.GetSqlStringCommand(Sql_Stock_Inicial_Final)
        Dim Cmd_No_Kardex_Inicial As DbCommand = Conexion.GetSqlStringCommand(Sql_No_Kardex_Inicial)
        Dim Cmd_No_Kardex_Final As DbCommand = Conexion.GetSqlStringCommand(Sql_No_Kardex_Final)
        ' Filtro is passed as "" because in this method it is inserted as raw SQL, not through
        ' @filtro.
        Agregar_Parametros(Conexion, Cmd_Entradas, Codigo_Almacen, Codigo_Categoria, "")
        Agregar_Parametros(Conexion, Cmd_Stock_Inicial_Actual, Codigo_Almacen, Codigo_Categoria, "")
        Agregar_Parametros(Conexion, Cmd_Stock_Inicial_Anterior, Codigo_Almacen, Codigo_Categoria, "")
        Agregar_Parametros(Conexion, Cmd_Stock_Inicial_Final, Codigo_Almacen, Codigo_Categoria, "")
        Agregar_Parametros(Conexion, Cmd_No_Kardex_Inicial, Codigo_Almacen, Codigo_Categoria, "")
        Agregar_Parametros(Conexion, Cmd_No_Kardex_Final, Codigo_Almacen, Codigo_Categoria, "")
        Dim TB_Entradas As New DataTable
        Dim TB_Stock_Inicial_Actual As New DataTable
        Dim TB_Stock_Inicial_Anterior As New DataTable
        Dim TB_Stock_Inicial_Final As New DataTable
        Dim TB_No_Kardex_Inicial As New DataTable
        Dim TB_No_Kardex_Final As New DataTable
        Dim Col As New DataColumn

        Try
            Cmd_Entradas.CommandTimeout = 100000000
            Cmd_Stock_Inicial_Actual.CommandTimeout = 100000000
            Cmd_Stock_Inicial_Anterior.CommandTimeout = 100000000
            Cmd_Stock_Inicial_Final.CommandTimeout = 100000000
            Cmd_No_Kardex_Inicial.CommandTimeout = 100000000
            Cmd_No_Kardex_Final.CommandTimeout = 100000000

            ' The six queries run one after another on the same SqlDatabase, and every table must
            ' be loaded before the merge below.
            TB_Entradas = Conexion.ExecuteDataSet(Cmd_Entradas).Tables(0)
            TB_Stock_Inicial_Actual = Conexion.ExecuteDataSet(Cmd_Stock_Inicial_Actual).Tables(0)
            TB_Stock_Inicial_Anterior = Conexion.ExecuteDataSet(Cmd_Stock_Inicial_Anterior).Tables(0)
            TB_Stock_Inicial_Final = Conexion.ExecuteDataSet(Cmd_Stock_Inicial_Final).Tables(0)
            TB_No_Kardex_Inicial = Conexion.ExecuteDataSet(Cmd_No_Kardex_Inicial).Tables(0)
            TB_No_Kardex_Final = Conexion.ExecuteDataSet(Cmd_No_Kardex_Final).Tables(0)

            ' stock_inicial and stock_final are computed in memory, so they are added to the
            ' movement table that becomes the result.
            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "stock_inicial"
            TB_Entradas.Columns.Add(Col)

            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "stock_final"
            TB_Entradas.Columns.Add(Col)

            TB_Entradas.AcceptChanges()

            ' No-movement products are added with 0 in and 0 out, so their stock is computed the
            ' same way as for moving products.
            For Each Reg_No_Kardex_Inicial As DataRow In TB_No_Kardex_Inicial.Rows
                Dim Fila As DataRow = TB_Entradas.NewRow
                Fila("codigo_producto") = Reg_No_Kardex_Inicial("codigo_producto")
                Fila("producto") = Reg_No_Kardex_Inicial("producto")
                Fila("unidad_medida") = Reg_No_Kardex_Inicial("unidad_medida")
                Fila("categoria") = Reg_No_Kardex_Inicial("categoria")
                Fila("linea") = Reg_No_Kardex_Inicial("linea")
                Fila("marca") = Reg_No_Kardex_Inicial("marca")
                Fila("temporada") = Reg_No_Kardex_Inicial("temporada")
                Fila("codigo_barras") = Reg_No_Kardex_Inicial("codigo_barras")
                Fila("codigo_generico") = Reg_No_Kardex_Inicial("codigo_generico")
                Fila("entradas") = 0.0
                Fila("salidas") = 0.0
                TB_Entradas.Rows.Add(Fila)
            Next

            For Each Reg_No_Kardex_Final As DataRow In TB_No_Kardex_Final.Rows
                Dim Fila As DataRow = TB_Entradas.NewRow
                Fila("codigo_producto") = Reg_No_Kardex_Final("codigo_producto")
                Fila("producto") = Reg_No_Kardex_Final("producto")
                Fila("unidad_medida") = Reg_No_Kardex_Final("unidad_medida")
                Fila("categoria") = Reg_No_Kardex_Final("categoria")
                Fila("linea") = Reg_No_Kardex_Final("linea")
                Fila("marca") = Reg_No_Kardex_Final("marca")
                Fila("temporada") = Reg_No_Kardex_Final("temporada")
                Fila("codigo_barras") = Reg_No_Kardex_Final("codigo_barras")
                Fila("codigo_generico") = Reg_No_Kardex_Final("codigo_generico")
                Fila("entradas") = 0.0
                Fila("salidas") = 0.0
                TB_Entradas.Rows.Add(Fila)
            Next

            ' The merge covers moving and no-movement products alike, since both are now rows of
            ' TB_Entradas.
            For Each Reg_Entrada As DataRow In TB_Entradas.Rows
                Dim Rows_Inicial() As DataRow = TB_Stock_Inicial_Actual.Select("codigo_producto='" & Reg_Entrada("codigo_producto") & "'")
                Dim Rows_Inicial_No_Kardex() As DataRow = TB_Stock_Inicial_Anterior.Select("codigo_producto='" & Reg_Entrada("codigo_producto") & "'")
                Dim Rows_Inicial_Kardex() As DataRow = TB_Stock_Inicial_Final.Select("codigo_producto='" & Reg_Entrada("codigo_producto") & "'")
                Stock_Inicial = 0.0
                ' On January 1, openings dated inside the range count as initial stock together
                ' with the earlier openings and kardex. Example: an opening of 20 dated 1 January,
                ' then 8 in and 3 out, gives stock_inicial 20 and stock_final 25.
                If Fecha_Incio.Day = "01" And Fecha_Incio.Month = "01" Then
                    For Each Inicial As DataRow In Rows_Inicial
                        Stock_Inicial += Inicial("cantidad")
                    Next
                    For Each Inicial As DataRow In Rows_Inicial_No_Kardex
                        Stock_Inicial += Inicial("cantidad")
                    Next
                    For Each Inicial As DataRow In Rows_Inicial_Kardex
                        Stock_Inicial += Inicial("cantidad")
                    Next
                Else
                    ' On any other start date, initial stock is the earlier openings plus earlier
                    ' net kardex, and openings dated inside the range are added to entradas.
                    ' Example: start 15 March, opening 20 on 1 January, net +5 before 15 March,
                    ' then 8 in and 3 out, gives stock_inicial 25, entradas 8 and stock_final 30.
                    For Each Inicial As DataRow In Rows_Inicial_No_Kardex
                        Stock_Inicial += Inicial("cantidad")
                    Next
                    For Each Inicial As DataRow In Rows_Inicial_Kardex
                        Stock_Inicial += Inicial("cantidad")
                    Next
                    For Each Entradas As DataRow In Rows_Inicial
                        Reg_Entrada("entradas") += Entradas("cantidad")
                    Next
                End If
                Reg_Entrada("stock_inicial") = Stock_Inicial
                ' Both values are written to every row, including the rows added for products with
                ' no movement.
                Reg_Entrada("stock_final") = Stock_Inicial + Reg_Entrada("entradas") - Reg_Entrada("salidas")
            Next
            TB_Entradas.AcceptChanges()

            Return TB_Entradas

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Kardex por Producto"
    ''' <summary>
    ''' Runs the sp_visor_kardex_Detallado procedure for one product and warehouse over a date range
    ''' and adds a campo_calculado column holding each row's Ingresos minus Salidas. The procedure
    ''' must return columns named Ingresos and Salidas.
    ''' </summary>
    Public Shared Function Kardex_Producto(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Codigo_Almacen As String, ByVal Codigo_Producto As String, ByVal Codigo_Moneda As String) As DataTable
        Dim sql As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = sql.GetStoredProcCommand("sp_visor_kardex_Detallado")
        Dim DT As New DataTable
        Dim Col As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            sql.AddInParameter(cmd, "@empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
            sql.AddInParameter(cmd, "@fecini", DbType.String, Definiciones.MiFecha(Fecha_Incio.Date))
            sql.AddInParameter(cmd, "@fecfin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date))
            sql.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
            ' The category parameter is always sent as the fixed value "00", whatever the caller
            ' passes.
            sql.AddInParameter(cmd, "@codigo_categoria", DbType.String, "00")
            sql.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
            sql.AddInParameter(cmd, "@codigo_moneda", DbType.String, Codigo_Moneda)
            sql.AddInParameter(cmd, "@USUARIO", DbType.String, ConfigurationManager.AppSettings("usuario_id"))
            sql.AddInParameter(cmd, "@MAQUINA", DbType.String, Definiciones.Maquina)
            ' @SESION joins the machine name with the current date and time, which VB turns into
            ' text using the current culture.
            sql.AddInParameter(cmd, "@SESION", DbType.String, Definiciones.Maquina & Now)
            DT = sql.ExecuteDataSet(cmd).Tables(0)
            Col = New DataColumn()
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "campo_calculado"
            DT.Columns.Add(Col)
            For Each Reg As DataRow In DT.Rows
                ' DBNull counts as 0 on either side, so Ingresos 10 with a NULL Salidas gives 10.
                ' IIf evaluates both branches, which is harmless here because reading a column has
                ' no side effects.
                Reg("campo_calculado") = IIf(IsDBNull(Reg("Ingresos")), 0.0, Reg("Ingresos")) - IIf(IsDBNull(Reg("Salidas")), 0.0, Reg("Salidas"))
            Next
            DT.AcceptChanges()
            Return DT

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs four maintenance statements in order: delete stored stock rows with no activity in
    ''' Anio, copy header dates onto detail lines, fill missing exchange rates, and copy
    ''' codigo_estado '05' from headers to their lines. Each runs as a separate statement with no
    ''' transaction around them, so a failure returns False with the earlier statements already
    ''' applied.
    ''' </summary>
    Public Shared Function Kardex_Producto_Recalculo_Inicio(ByVal Anio As Integer) As Boolean
        ' Copies the header date onto every detail line whose date differs or is NULL. There is no
        ' company filter, so lines of every company are updated.
        Dim Sql_Fechas As String = "update detalle_kardex set fecha=c.fecha from detalle_kardex d inner join cabecera_kardex c " & _
            "on c.codigo_guia_almacen=d.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen and " & _
            "c.codigo_empresa=d.codigo_empresa Where d.Fecha <> c.Fecha or d.fecha is null "
        ' Fills tipo_cambio on lines where it is NULL or 0, skipping codigo_estado '05', with the
        ' latest tc_venta for currency '02' dated on or before the line's date. This runs after
        ' the date copy, so it uses the corrected line dates.
        Dim Sql_Tipo_Cambio As String = "Update detalle_kardex set tipo_cambio=(select top 1 tc_venta from tipo_cambio where fecha<=d.fecha and codigo_moneda='02' order by fecha desc) " & _
            "from detalle_kardex d Where IsNull(tipo_cambio, 0) = 0 and codigo_estado<>'05'"
        ' Lines still not '05' whose header is '05' take the header's state, limited to the
        ' configured company.
        Dim Sql_Estados As String = "Update detalle_kardex set codigo_estado='05' from detalle_kardex  d inner join cabecera_kardex c " & _
            "on d.codigo_guia_almacen=c.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen and c.codigo_empresa=d.codigo_empresa " & _
            "where d.codigo_estado<>'05' and c.codigo_estado='05' and c.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"

        ' Deletes saldos_almacen rows of the company with non-zero stock when the same product and
        ' warehouse has neither a non-'05' kardex line in Anio nor a '01' opening in Anio.
        Dim Sql_Saldos_Almacen_Cero As String = "Delete saldos_almacen from saldos_almacen s Where IsNull(stock_fecha, 0) <> 0 " & _
            "and codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and not exists " & _
            "(select codigo_producto,d.codigo_almacen from detalle_kardex d inner join cabecera_kardex c on c.codigo_empresa=d.codigo_empresa " & _
            "and c.codigo_guia_almacen=d.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen " & _
            "where c.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
            "c.codigo_estado<>'05' and year(c.fecha)= '" & Anio & "' and codigo_producto=s.codigo_producto and " & _
            "d.codigo_almacen=s.codigo_almacen group by codigo_producto,d.codigo_almacen Union select " & _
            "codigo_producto,codigo_almacen from saldos_iniciales where codigo_estado='01' and " & _
            "anio='" & Anio & "' and codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
            "codigo_producto=s.codigo_producto and codigo_almacen=s.codigo_almacen)"

        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd_Sql_Fechas As DbCommand = Conexion.GetSqlStringCommand(Sql_Fechas)
        Dim Cmd_Sql_Tipo_Cambio As DbCommand = Conexion.GetSqlStringCommand(Sql_Tipo_Cambio)
        Dim Cmd_Sql_Estados As DbCommand = Conexion.GetSqlStringCommand(Sql_Estados)

        Dim Cmd_Sql_Saldos_Almacen_Cero As DbCommand = Conexion.GetSqlStringCommand(Sql_Saldos_Almacen_Cero)
        Try
            Cmd_Sql_Saldos_Almacen_Cero.CommandTimeout = 100000000
            Cmd_Sql_Fechas.CommandTimeout = 100000000
            Cmd_Sql_Tipo_Cambio.CommandTimeout = 100000000
            Cmd_Sql_Estados.CommandTimeout = 100000000
            ' The delete runs before the other three updates, so its year test relies on the
            ' header date c.fecha, not on detail dates that have not been corrected yet.
            Conexion.ExecuteNonQuery(Cmd_Sql_Saldos_Almacen_Cero)
            Conexion.ExecuteNonQuery(Cmd_Sql_Fechas)
            Conexion.ExecuteNonQuery(Cmd_Sql_Tipo_Cambio)
            Conexion.ExecuteNonQuery(Cmd_Sql_Estados)
        Catch ex As Exception
            ' Any exception becomes False with no message, unlike the other methods, which
            ' rethrow.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Calls sp_reg_kardex_producto for one product and warehouse over a date range and asks it to
    ''' update balances only when the start date is in the current year.
    ''' </summary>
    Public Shared Function Kardex_Producto_Recalculo(ByVal Codigo_Producto As String, ByVal Codigo_Almacen As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As Boolean
        Dim sql As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = sql.GetStoredProcCommand("sp_reg_kardex_producto")
        Try
            cmd.CommandTimeout = 100000000
            sql.AddInParameter(cmd, "@empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
            sql.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
            sql.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
            sql.AddInParameter(cmd, "@fechaIni", DbType.String, Definiciones.MiFecha(Fecha_Incio.Date))
            sql.AddInParameter(cmd, "@fechafin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date))
            ' The year is compared with Now, so the same call made after a year change sends "N"
            ' for the year that has just ended.
            If Fecha_Incio.Year = Now.Year Then
                sql.AddInParameter(cmd, "@actualiza_saldos", DbType.String, "S")
            Else
                sql.AddInParameter(cmd, "@actualiza_saldos", DbType.String, "N")
            End If
            ' ExecuteNonQuery returns an Integer that VB converts to Boolean, so any non-zero
            ' count is True, including the -1 ADO.NET returns when the procedure reports no
            ' affected rows. Only a count of exactly 0 gives False.
            If sql.ExecuteNonQuery(cmd) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Partes de Almacen"
    ''' <summary>
    ''' Lists warehouse documents (cabecera_kardex headers) for one warehouse and date range with
    ''' their summed line quantity. Tipo_Mov_I_S "I" keeps type '01' lines and "S" keeps type '02'
    ''' lines.
    ''' </summary>
    Public Shared Function PartesAlmacen(ByVal Codigo_Almacen As String, ByVal Tipo_Mov_I_S As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' numero_documento is prefixed "PE 001-" for type '01' and "PS 001-" for type '02'.
        ' documento prefixes the cash document with "FT ", "BV " or "NC " for document codes
        ' '001', '002' and '003' and is NULL for any other code. cantidad is 0 for headers in
        ' state '05'.
        Dim Sql As String = "select a.codigo_guia_almacen,a.fecha,b.auxiliar,a.glosa,a.codigo_estado,e.estado,z.codigo_movimiento,a.numero_documento as nro,numero_documento=case when c.tipo_movimiento_almacen='01' then 'PE 001-' + cast(a.numero_documento as varchar) when c.tipo_movimiento_almacen='02' then 'PS 001-' + cast(a.numero_documento as varchar) end,documento=case when d.codigo_documento='001' then 'FT ' + d.documento when d.codigo_documento='002' then 'BV ' + d.documento when d.codigo_documento='003' then 'NC ' + d.documento END," & _
            "cantidad=case when a.codigo_estado='05' then 0.0 else sum(z.cantidad) end " & _
            "from cabecera_kardex a " & _
            "left join detalle_kardex z on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen = z.codigo_guia_almacen And a.codigo_almacen = z.codigo_almacen " & _
            "left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar = b.tipo_auxiliar And a.codigo_auxiliar = b.codigo_auxiliar " & _
            "left join m_movimiento_almacenes c on z.codigo_movimiento=c.codigo_movimiento " & _
            "left join cabecera_documento_caja d on a.codigo_empresa=d.codigo_empresa and a.codigo_movimiento_caja = d.codigo_movimiento_caja " & _
            "left join m_estados e on a.codigo_estado=e.codigo_estado " & _
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.Codigo_Almacen=@codigo_almacen and a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and "
        ' The WHERE clause ends in "and ", so Tipo_Mov_I_S must be "I" or "S" to complete it
        ' before the GROUP BY.
        If Tipo_Mov_I_S = "I" Then
            Sql += "c.tipo_movimiento_almacen='01' "
        ElseIf Tipo_Mov_I_S = "S" Then
            Sql += "c.tipo_movimiento_almacen='02' "
        End If
        ' Grouping includes the line's movement code and type, so a document whose lines use
        ' several movement codes shows one row per code.
        Sql += "group by a.codigo_guia_almacen,a.fecha,b.auxiliar,a.glosa,a.codigo_estado,e.estado,z.codigo_movimiento, c.tipo_movimiento_almacen, " & _
            "a.numero_documento, d.codigo_documento, d.documento"

        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' If() turns a Nothing warehouse code into "", and this command uses the default timeout
        ' because none is set.
        Conexion.AddInParameter(Cmd, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
        Try
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Ajuste de Inventario"
    ''' <summary>
    ''' Compares system stock with a physical count for one warehouse and date. The inner UNION ALL
    ''' builds three kinds of rows: kardex net plus openings for products with movements, openings
    ''' alone for products without movements, and counted quantities from detalle_inventario for
    ''' Codigo_Inventario. These are summed per product into sistema and inventario, and ingresos or
    ''' salidas holds the positive gap. Example: sistema 12 and inventario 9 give salidas 3 and
    ''' ingresos 0.
    ''' </summary>
    Public Shared Function Ajuste_Inventario(ByVal Codigo_Inventario As String, ByVal Codigo_Almacen As String, ByVal Flag_Diferecias As Boolean, ByVal Fecha As Date) As DataTable
        'Sistema
        Dim Sql As String = "select codigo_producto,(select producto from m_productos where codigo_empresa=ajuste.codigo_empresa and codigo_producto=ajuste.codigo_producto) as producto,(select isnull(codigo_unimed,'') from m_productos where codigo_empresa=ajuste.codigo_empresa and codigo_producto=ajuste.codigo_producto) as codigo_unimed,(select isnull(flag_no_kardex,'') from m_productos where codigo_empresa=ajuste.codigo_empresa and codigo_producto=ajuste.codigo_producto) as flag_no_kardex,sistema,inventario,ingresos=case when sistema<inventario then inventario-sistema else 0 end,salidas=case when sistema>inventario then sistema-inventario else 0 end from ( " & _
            "select codigo_empresa,codigo_producto,sum(cantidad) as sistema,sum(inventario) as inventario " & _
            "FROM ( " & _
            "SELECT d.codigo_empresa,d.CODIGO_PRODUCTO ,SUM(CASE WHEN M.TIPO_MOVIMIENTO_ALMACEN='01' THEN CANTIDAD ELSE CANTIDAD*-1 END)+isnull((SELECT SUM(CANTIDAD) FROM SALDOS_INICIALES WHERE ANIO=" & Fecha.Year & " AND CODIGO_PRODUCTO=d.CODIGO_PRODUCTO AND CODIGO_EMPRESA=d.CODIGO_EMPRESA AND CODIGO_ALMACEN=d.codigo_almacen AND FECHA_INICIAL<='" & Definiciones.MiFecha(Fecha.Date) & "') ,0) AS CANTIDAD,0 as inventario " & _
            "FROM DETALLE_KARDEX D     with (nolock) " & _
            "INNER JOIN CABECERA_KARDEX C  with (nolock)  ON C.CODIGO_GUIA_ALMACEN=D.CODIGO_GUIA_ALMACEN AND C.CODIGO_EMPRESA=D.CODIGO_EMPRESA and c.codigo_almacen=d.codigo_almacen " & _
            "inner join m_productos p with (nolock) on p.codigo_empresa=d.codigo_empresa and p.codigo_producto=d.codigo_producto " & _
            "INNER JOIN M_MOVIMIENTO_ALMACENes M  with (nolock)  ON M.CODIGO_MOVIMIENTO=D.CODIGO_MOVIMIENTO " & _
            "WHERE D.CODIGO_ESTADO NOT IN ('05') AND C.CODIGO_ESTADO NOT IN ('05') AND YEAR(D.FECHA)=" & Fecha.Year & " AND D.FECHA<='" & Definiciones.MiFecha(Fecha.Date) & "' AND D.CODIGO_EMPRESA='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND isnull(D.CODIGO_ALMACEN,'00')=@codigo_almacen " & _
            "GROUP BY D.CODIGO_EMPRESA,d.CODIGO_PRODUCTO ,d.codigo_almacen " & _
            "Union All " & _
            "select s.codigo_empresa,s.codigo_producto,sum(cantidad) as cantidad,0 as inventario " & _
            "from SALDOS_INICIALES S with (nolock) " & _
            "where s.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'  and isnull(s.codigo_estado,'01')='01' AND ANIO=" & Fecha.Year & " AND CODIGO_ALMACEN=@codigo_almacen and fecha_inicial<='" & Definiciones.MiFecha(Fecha.Date) & "' and not exists ( " & _
            "select top 1 codigo_producto from detalle_kardex d  with (nolock) inner join cabecera_kardex c  with (nolock)  on c.codigo_empresa=d.codigo_empresa and c.codigo_guia_almacen=d.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen Where C.codigo_empresa = s.codigo_empresa And d.codigo_producto = s.codigo_producto AND c.CODIGO_ALMACEN=s.codigo_almacen and c.codigo_estado<>'05' and year(c.fecha)=s.anio and c.fecha<='" & Definiciones.MiFecha(Fecha.Date) & "') " & _
            "group by s.codigo_producto,s.codigo_empresa,anio,s.codigo_almacen " & _
            "Union All " & _
            "select codigo_empresa,codigo_producto,0 as sistema,sum(cantidad) From detalle_inventario with (nolock)  where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_inventario=@codigo_inventario and codigo_almacen=@codigo_almacen " & _
            "group by codigo_empresa,codigo_producto,codigo_almacen ) as inv group by codigo_empresa,codigo_producto ) as ajuste"
        ' The condition goes after the outer alias ajuste, so it filters the final rows and keeps
        ' only products where the system figure and the count differ.
        If Flag_Diferecias Then
            Sql += " where sistema<>inventario"
        End If
        Dim Conexion As New Sql.SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Conexion.GetSqlStringCommand(Sql)
        ' The kardex branch compares isnull(codigo_almacen,'00') with this parameter, so passing
        ' "00" also matches kardex lines that have no warehouse.
        Conexion.AddInParameter(Cmd, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
        Conexion.AddInParameter(Cmd, "@codigo_inventario", DbType.String, Codigo_Inventario)
        Try
            Cmd.CommandTimeout = 100000000
            ' The same two parameters serve every branch of the UNION, including the correlated
            ' subqueries.
            Return Conexion.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
