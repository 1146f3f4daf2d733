' Reads product, stock and price-list data from SQL Server through Enterprise Library's
' SqlDatabase and returns DataTables shaped for stock and price screens. Listar_Generico_Hijos
' fetches product rows with readable attribute labels, and Listar_Stock_Sucursal takes rows of
' that shape and adds stock per branch by querying each branch's warehouse balance.
' Listar_Lista_Precio_Genericos expands each generic in a price list into its child products by
' calling Listar_Generico_Hijos, then prices each child through Lista_Precio_DAO. Every query is
' scoped to the company id from the "idempresa" appSetting, with an empty string used when the key
' is absent. Failures are rethrown as a plain Exception carrying only the message, except
' per-branch failures in Listar_Stock_Sucursal, which become placeholder rows.
Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class ConsultasStock_DAO

#Region "Lectura"

    ''' <summary>
    ''' Returns one row per product of the configured company, matched either by generic code or by
    ''' product code. The ISNULL fallbacks give every label column a text value even when a joined
    ''' master row is missing. Listar_Stock_Sucursal copies these exact column names, so renaming or
    ''' dropping one here breaks it.
    ''' </summary>
    Public Shared Function Listar_Generico_Hijos(ByVal Codigo_Generico As String, ByVal Codigo_Producto As String) As DataTable
        ' The WHERE clause ends in "AND ", so exactly one condition must be appended after this,
        ' which the If below guarantees.
        Dim Sql_Command As String = "SELECT a.codigo_producto,a.producto," & _
                "ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," & _
                "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," & _
                "ISNULL(d.linea,'SIN LINEA') AS linea," & _
                "ISNULL(e.marca,'SIN MARCA') AS marca," & _
                "ISNULL(f.temporada,'SIN TEMPORADA') AS temporada," & _
                "ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras," & _
                "ISNULL(a.codigo_generico,'NO DEFINIDO') AS codigo_generico," & _
                "ISNULL(g.generico,'NO DEFINIDO') AS generico," & _
                "ISNULL(h.diseno,'SIN TALLA') AS diseno " & _
                "FROM m_productos a  with(nolock) " & _
                "LEFT JOIN m_unidadmedida b  with(nolock) ON a.codigo_unimed=b.codigo_unimed " & _
                "LEFT JOIN m_familia_categorias c  with(nolock)  ON a.codigo_categoria=c.codigo_categoria " & _
                "LEFT JOIN m_familia_lineas d  with(nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea " & _
                "LEFT JOIN m_marcas e  with(nolock) ON a.codigo_marca=e.codigo_marca " & _
                "LEFT JOIN m_temporadas f  with(nolock) ON a.codigotemporada=f.codigotemporada " & _
                "LEFT JOIN m_generico_productos g  with(nolock) ON a.codigo_generico=g.codigo_generico AND a.codigo_empresa=g.codigo_empresa " & _
                "LEFT JOIN m_disenos h with(nolock)  ON a.codigo_diseno=h.codigo_diseno " & _
                "WHERE a.codigo_empresa=@idempresa AND "

        Dim Codigo As String
        ' The generic code wins when non-empty. For example, ("G01","P99") filters by generic G01
        ' and ignores P99, while ("","P99") filters by product P99. Because Nothing = "" is True
        ' in VB, a Nothing generic code also takes the product branch, and a Nothing product code
        ' is then matched as "".
        If Not Codigo_Generico = "" Then
            Sql_Command += "a.codigo_generico=@codigo "
            Codigo = Codigo_Generico
        Else
            Sql_Command += "a.codigo_producto=@codigo "
            Codigo = If(Codigo_Producto, "")
        End If

        ' Runs against General.Conexion, not the "conexion_central" setting used for the central
        ' warehouse below.
        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = New SqlDatabase(General.Conexion)
        Dim Sql_DbCommand As DbCommand = Database.GetSqlStringCommand(Sql_Command)
        Database.AddInParameter(Sql_DbCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Database.AddInParameter(Sql_DbCommand, "@codigo", DbType.String, Codigo)
        Try
            ' CommandTimeout is measured in seconds.
            Sql_DbCommand.CommandTimeout = 100000000
            's Retorno DataTable
            Return Database.ExecuteDataSet(Sql_DbCommand).Tables(0)
        Catch ex As Exception
            ' Rethrowing a new Exception drops the original exception type and stack trace, so
            ' callers only see the message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' TB_Prod must have the column set produced by Listar_Generico_Hijos. Sucursal holds numeric
    ''' branch codes as strings, with "0" meaning the central warehouse. Flag "S" adds zero-stock
    ''' rows for products a branch does not hold, while "N" filters zero stock out in SQL. Any other
    ''' value does neither. Output rows are grouped by branch in array order and, within a branch,
    ''' follow TB_Prod order.
    ''' </summary>
    Public Shared Function Listar_Stock_Sucursal(ByVal TB_Prod As DataTable, ByVal Sucursal As String(), ByVal Flag_Stock_Cero_Consultas As String) As DataTable
        Try
            ' Clone copies only the schema, so TB_Return starts empty with TB_Prod's columns, and
            ' stock_fecha and sucursal are added after them.
            Dim TB_Return As DataTable = TB_Prod.Clone
            Dim TB_Col As New DataColumn
            TB_Col = New DataColumn
            TB_Col.DataType = System.Type.GetType("System.Decimal")
            TB_Col.ColumnName = "stock_fecha"
            TB_Return.Columns.Add(TB_Col)
            TB_Col = New DataColumn
            TB_Col.DataType = System.Type.GetType("System.String")
            TB_Col.ColumnName = "sucursal"
            TB_Return.Columns.Add(TB_Col)
            TB_Return.AcceptChanges()

            'Cada Item: Consultado para cada sucursal
            Dim Sucursales As String = "("
            ' Builds one shared OR-group of product placeholders. For example, three rows give
            ' "(a.codigo_producto=@cp0 OR a.codigo_producto=@cp1 OR a.codigo_producto=@cp2 )". The
            ' @cpk parameters are bound later in the same row order. With no rows the fragment is
            ' "()", so each branch query fails and lands in the inner Catch. That Catch also walks
            ' the empty TB_Prod, so an empty table is returned.
            Dim i As Integer = 0
            For Each Fila As DataRow In TB_Prod.Rows
                If i = 0 Then
                    Sucursales += "a.codigo_producto=@cp" & i & " "
                Else
                    Sucursales += "OR a.codigo_producto=@cp" & i & " "
                End If
                i = i + 1
            Next
            Sucursales += ")"

            ' One Sucursal_BE instance is shared across iterations. The central branch only
            ' overwrites its Sucursal name, and a store branch replaces the whole object. The
            ' Catch reads whatever name it holds at that moment.
            Dim Sucursal_BE As New Sucursal_Empresa_BE
            Dim Command As DbCommand
            Dim Command_Aux As String = ""
            Dim TB_Sucursal As New DataTable
            ' Each branch has its own Try, so one unreachable branch does not stop the others from
            ' being queried.
            For Fila As Integer = 0 To Sucursal.Length - 1
                Try
                    ' CInt on a non-numeric code throws here, and that entry is reported through
                    ' the Catch as a "Sin Conexion" branch.
                    If CInt(Sucursal(Fila)) = 0 Then
                        'Almacen Central
                        Sucursal_BE.Sucursal = "ALMACEN CENTRAL"
                        ' The central warehouse is the codigo_almacen stored in m_parametros for
                        ' the company, queried through the "conexion_central" connection string.
                        Command_Aux = "SELECT a.codigo_producto,ISNULL(a.stock_fecha,0) AS stock_fecha FROM saldos_almacen a  with(nolock) " & _
                        "LEFT JOIN m_parametros c  with(nolock) ON a.codigo_empresa=c.codigo_empresa " & _
                        "WHERE a.codigo_empresa=@idempresa AND a.codigo_almacen=c.codigo_almacen AND " & _
                        Sucursales & " "
                        ' With "N", zero or null balances are excluded in SQL, so those products
                        ' have no match in the merge below and get no row.
                        If Flag_Stock_Cero_Consultas = "N" Then
                            Command_Aux += "AND ISNULL(a.stock_fecha,0.0)<>0 "
                        End If
                        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = New SqlDatabase(ConfigurationManager.AppSettings("conexion_central"))
                        Command = Database.GetSqlStringCommand(Command_Aux)
                        Database.AddInParameter(Command, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                        ' Binds @cp0..@cpN-1 positionally to TB_Prod rows, matching the names
                        ' generated in the OR-group above.
                        For k As Integer = 0 To TB_Prod.Rows.Count - 1
                            Database.AddInParameter(Command, "@cp" & k, DbType.String, TB_Prod.Rows(k)("codigo_producto"))
                        Next
                        Command.CommandTimeout = 100000000
                        TB_Sucursal = Database.ExecuteDataSet(Command).Tables(0)
                    Else
                        'Tienda Especifica
                        Sucursal_BE = Sucursal_Empresa_DAO.Obtener(CInt(Sucursal(Fila)), True)
                        ' Same query as the central case, except that the warehouse comes from
                        ' m_parametro_puntoventa in whichever database this branch connects to.
                        Command_Aux = "SELECT a.codigo_producto,ISNULL(a.stock_fecha,0) AS stock_fecha FROM saldos_almacen a with(nolock)  " & _
                        "LEFT JOIN m_parametro_puntoventa c  with(nolock) ON a.codigo_empresa=c.codigo_empresa " & _
                        "WHERE a.codigo_empresa=@idempresa AND a.codigo_almacen=c.codigo_almacen AND " & _
                        Sucursales & " "
                        If Flag_Stock_Cero_Consultas = "N" Then
                            Command_Aux += "AND ISNULL(a.stock_fecha,0.0)<>0 "
                        End If
                        ' True when this branch code equals the "codigo_sucursal_central"
                        ' appSetting. That branch is queried on General.Conexion instead of its
                        ' own server. For example, with the setting "1", branch "1" uses
                        ' General.Conexion and branch "3" uses the connection built from its
                        ' record.
                        Dim Bo_Flag As Boolean = CType(ConfigurationManager.AppSettings("codigo_sucursal_central"), Double) = CInt(Sucursal(Fila))
                        Dim Sucursal_Sql_Server_Central As String = General.Conexion
                        ' The connection string is assembled from the branch record's Server, DB,
                        ' Usuario and PWD, each passed through Definiciones.ClaveMostrar. IIf
                        ' evaluates both arguments, so this string is built even when Bo_Flag
                        ' selects the central connection.
                        Dim Sucursal_Sql_Server_Sucursal As String = _
                            "Data Source=" & Definiciones.ClaveMostrar(Sucursal_BE.Server) & ";" & _
                            "Initial Catalog=" & Definiciones.ClaveMostrar(Sucursal_BE.DB) & ";" & _
                            "User Id=" & Definiciones.ClaveMostrar(Sucursal_BE.Usuario) & ";" & _
                            "Password=" & Definiciones.ClaveMostrar(Sucursal_BE.PWD) & ";"
                        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = New SqlDatabase(IIf(Bo_Flag, Sucursal_Sql_Server_Central, Sucursal_Sql_Server_Sucursal))
                        Command = Database.GetSqlStringCommand(Command_Aux)
                        Database.AddInParameter(Command, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                        For k As Integer = 0 To TB_Prod.Rows.Count - 1
                            Database.AddInParameter(Command, "@cp" & k, DbType.String, TB_Prod.Rows(k)("codigo_producto"))
                        Next
                        Command.CommandTimeout = 100000000
                        TB_Sucursal = Database.ExecuteDataSet(Command).Tables(0)
                    End If
                    ' The command is disposed once its result is filled, and Command_Aux is
                    ' cleared before the next branch rebuilds it.
                    Command.Dispose()
                    Command_Aux = ""

                    ' Merges the branch result into the output by looking up each input product by
                    ' code. Only the first match is used, and the descriptive columns always come
                    ' from TB_Prod. The product code is placed inside a quoted DataTable filter
                    ' expression.
                    For Each fx As DataRow In TB_Prod.Rows
                        Dim drr() As DataRow = TB_Sucursal.Select("codigo_producto='" & fx("codigo_producto") & "'")
                        ' A product absent from this branch's result gets a zero-stock row only
                        ' when the flag is "S". With "N" it is omitted, consistent with the SQL
                        ' filter.
                        If drr.Length = 0 Then
                            If Flag_Stock_Cero_Consultas = "S" Then
                                Dim Fxx As DataRow = TB_Return.NewRow
                                Fxx("codigo_producto") = fx("codigo_producto")
                                Fxx("producto") = fx("producto")
                                Fxx("stock_fecha") = 0.0
                                Fxx("sucursal") = Sucursal_BE.Sucursal
                                Fxx("unidad_medida") = fx("unidad_medida")
                                Fxx("categoria") = fx("categoria")
                                Fxx("linea") = fx("linea")
                                Fxx("marca") = fx("marca")
                                Fxx("temporada") = fx("temporada")
                                Fxx("codigo_barras") = fx("codigo_barras")
                                Fxx("codigo_generico") = fx("codigo_generico")
                                Fxx("generico") = fx("generico")

                                Fxx("diseno") = fx("diseno")
                                TB_Return.Rows.Add(Fxx)
                            End If
                        Else
                            ' Stock comes from the branch query, and every other attribute comes
                            ' from the TB_Prod row, so labels stay identical across branches.
                            Dim Fxx As DataRow = TB_Return.NewRow
                            Fxx("codigo_producto") = drr(0)("codigo_producto")
                            Fxx("producto") = fx("producto")
                            Fxx("stock_fecha") = drr(0)("stock_fecha")
                            Fxx("sucursal") = Sucursal_BE.Sucursal
                            Fxx("unidad_medida") = fx("unidad_medida")
                            Fxx("categoria") = fx("categoria")
                            Fxx("linea") = fx("linea")
                            Fxx("marca") = fx("marca")
                            Fxx("temporada") = fx("temporada")
                            Fxx("codigo_barras") = fx("codigo_barras")
                            Fxx("codigo_generico") = fx("codigo_generico")
                            Fxx("generico") = fx("generico")

                            Fxx("diseno") = fx("diseno")
                            TB_Return.Rows.Add(Fxx)
                        End If
                    Next
                Catch ex As Exception
                    ' Any failure for this branch leads here, including a conversion, lookup,
                    ' connection, query or merge error. It adds one zero-stock row per product
                    ' labelled with the branch name plus " - Sin Conexion", regardless of the
                    ' flag. Rows already added for this branch before a mid-merge failure are
                    ' kept.
                    For Each fx As DataRow In TB_Prod.Rows
                        Dim Fxx As DataRow = TB_Return.NewRow
                        Fxx("codigo_producto") = fx("codigo_producto")
                        Fxx("producto") = fx("producto")
                        Fxx("stock_fecha") = 0.0
                        Fxx("sucursal") = Sucursal_BE.Sucursal & " - Sin Conexion"
                        Fxx("unidad_medida") = fx("unidad_medida")
                        Fxx("categoria") = fx("categoria")
                        Fxx("linea") = fx("linea")
                        Fxx("marca") = fx("marca")
                        Fxx("temporada") = fx("temporada")
                        Fxx("codigo_barras") = fx("codigo_barras")
                        Fxx("codigo_generico") = fx("codigo_generico")
                        Fxx("generico") = fx("generico")

                        Fxx("diseno") = fx("diseno")

                        TB_Return.Rows.Add(Fxx)
                    Next
                End Try
            Next

            ' Marks all added rows as unchanged, so the caller receives a table with no pending
            ' row states.
            TB_Return.AcceptChanges()
            Return TB_Return
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Pestaña Lista de Precios
    Public Shared Function Listar_Lista_Precio_Productos(ByVal Codigo_Lista As Integer, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda) As DataTable
        ' Builds price rows per product for the company's price lists. precio_dolares comes from
        ' the database function obtiene_Precio_Lista_ME2 with 'P', and a null result becomes 0.0.
        ' precio_soles multiplies that value by the "tipo_cambio_pos" appSetting, whose text is
        ' placed directly into the SQL. For example, a price of 10 with the setting "3.75" gives
        ' 37.5. If the setting is missing or not a SQL numeric literal, the query fails.
        Dim Sql_Command As String = "SELECT a.codigo_producto,b.producto," & _
            "ISNULL(DBO.obtiene_Precio_Lista_ME2(a.codigo_empresa,a.codigo_lista,a.codigo_producto,'P'),0.0) AS precio_dolares," & _
            "ISNULL(DBO.obtiene_Precio_Lista_ME2(a.codigo_empresa,a.codigo_lista,a.codigo_producto,'P'),0.0) * " & _
            ConfigurationManager.AppSettings("tipo_cambio_pos") & " AS precio_soles " & _
            "FROM detalle_lista_precios a  with(nolock) " & _
            "LEFT JOIN m_productos b  with(nolock) ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto " & _
            "WHERE a.codigo_producto IS NOT NULL AND a.codigo_empresa=@idempresa "

        ' Zero or a negative value means no list filter, so rows from every list of the company
        ' are returned.
        If Codigo_Lista > 0 Then
            Sql_Command += "AND codigo_lista='" & Codigo_Lista & "' "
        End If

        If Not Filtro = "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.CodigoProducto Then
                Sql_Command += "AND (a.codigo_producto LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Producto Then
                Sql_Command += "AND (b.producto LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.CodigoBarras Then
                Sql_Command += "AND (b.codigo_barras LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Todo Then
                Sql_Command += "AND (a.codigo_producto LIKE @filtro OR b.producto LIKE @filtro OR b.codigo_barras LIKE @filtro) "
            End If
        End If

        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = New SqlDatabase(General.Conexion)
        Dim Sql_DbCommand As DbCommand = Database.GetSqlStringCommand(Sql_Command)
        Database.AddInParameter(Sql_DbCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        If Not Filtro = "" Then
            Database.AddInParameter(Sql_DbCommand, "@filtro", DbType.String, "%" & Filtro & "%")
        End If
        Dim Tb_Detalle As New DataTable
        Dim Col As New DataColumn
        Try
            Sql_DbCommand.CommandTimeout = 100000000
            's Retorno DataTable
            Tb_Detalle = Database.ExecuteDataSet(Sql_DbCommand).Tables(0)

            ' Adds the selection columns ok, cantidad and item after the query, because they are
            ' not part of the result set.
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            Tb_Detalle.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "cantidad"
            Tb_Detalle.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "item"
            Tb_Detalle.Columns.Add(Col)

            Tb_Detalle.AcceptChanges()

            ' Sets defaults for each row and numbers them from 1. For example, three rows get
            ' items 1, 2 and 3, each with ok False and cantidad 1.
            Dim Correlativo As Integer = 0
            For Each Fx As DataRow In Tb_Detalle.Rows
                Correlativo += 1
                Fx("ok") = False
                Fx("cantidad") = 1
                Fx("item") = Correlativo
            Next
            Tb_Detalle.AcceptChanges()

            Return Tb_Detalle
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Price-list entries here are generics rather than products. Each generic is expanded into its
    ''' child products and each child is priced individually. The result uses the same column names
    ''' as Listar_Lista_Precio_Productos.
    ''' </summary>
    Public Shared Function Listar_Lista_Precio_Genericos(ByVal Codigo_Lista As Integer, ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda) As DataTable
        ' codigo_lista is selected so each child is priced against its own generic's list, which
        ' also works when Codigo_Lista is 0 and several lists are returned.
        Dim Sql_Command As String = "SELECT a.codigo_generico,b.generico,a.codigo_lista " & _
            "FROM detalle_lista_precios a  with(nolock) " & _
            "LEFT JOIN m_generico_productos b  with(nolock) ON a.codigo_empresa=b.codigo_empresa AND a.codigo_generico=b.codigo_generico " & _
            "WHERE a.codigo_generico IS NOT NULL AND a.codigo_empresa=@idempresa "

        ' Same list and text filters as Listar_Lista_Precio_Productos, applied to the generic code
        ' and name instead of the product's.
        If Codigo_Lista > 0 Then
            Sql_Command += "AND codigo_lista='" & Codigo_Lista & "' "
        End If

        If Not Filtro = "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.CodigoProducto Then
                Sql_Command += "AND (a.codigo_generico LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Producto Then
                Sql_Command += "AND (b.generico LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.CodigoBarras Then
                Sql_Command += "AND (b.codigo_barras LIKE @filtro) "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Todo Then
                Sql_Command += "AND (a.codigo_generico LIKE @filtro OR b.generico LIKE @filtro OR b.codigo_barras LIKE @filtro) "
            End If
        End If

        Dim Database As Microsoft.Practices.EnterpriseLibrary.Data.Database = New SqlDatabase(General.Conexion)
        Dim Sql_DbCommand As DbCommand = Database.GetSqlStringCommand(Sql_Command)
        Database.AddInParameter(Sql_DbCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        If Not Filtro = "" Then
            Database.AddInParameter(Sql_DbCommand, "@filtro", DbType.String, "%" & Filtro & "%")
        End If
        Dim Tb_Detalle As New DataTable
        Dim Tb_Detalle_Hijos As New DataTable
        Dim Tb_Detalle_Return As New DataTable
        Dim Col As New DataColumn
        Try
            Sql_DbCommand.CommandTimeout = 100000000
            's Retorno DataTable
            Tb_Detalle = Database.ExecuteDataSet(Sql_DbCommand).Tables(0)


            ' The return schema is built by hand because its rows come from separate per-generic
            ' queries rather than from one result set.
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.String")
            Col.ColumnName = "codigo_producto"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.String")
            Col.ColumnName = "producto"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "precio_soles"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Decimal")
            Col.ColumnName = "precio_dolares"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Boolean")
            Col.ColumnName = "ok"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "cantidad"
            Tb_Detalle_Return.Columns.Add(Col)
            Col = New DataColumn
            Col.DataType = System.Type.GetType("System.Int32")
            Col.ColumnName = "item"
            Tb_Detalle_Return.Columns.Add(Col)
            Tb_Detalle_Return.AcceptChanges()

            Dim Fila_Aux As DataRow
            Dim Correlativo As Integer = 0
            For Each Fx As DataRow In Tb_Detalle.Rows
                ' Each generic costs one extra query through Listar_Generico_Hijos, plus one price
                ' lookup per child product. The generic code is non-empty here, so the lookup
                ' matches by generic and not by product code.
                Tb_Detalle_Hijos = Listar_Generico_Hijos(Fx("codigo_generico"), "")
                For Each Fx2 As DataRow In Tb_Detalle_Hijos.Rows
                    ' Correlativo runs across all generics. For example, a generic with 2 children
                    ' followed by one with 3 gives items 1 to 5.
                    Correlativo += 1
                    Fila_Aux = Tb_Detalle_Return.NewRow
                    Fila_Aux("codigo_producto") = Fx2("codigo_producto")
                    Fila_Aux("producto") = Fx2("producto")
                    ' The price is read per child product from the generic's own list, using price
                    ' type "P".
                    Fila_Aux("precio_dolares") = Lista_Precio_DAO.Obtener_Precio_ME(Fx("codigo_lista"), Fx2("codigo_producto"), "P")
                    ' The appSetting string is converted to a number by VB's implicit conversion,
                    ' which follows the current culture. For example, 10 × "3.75" gives 37.5.
                    ' Missing or non-numeric text throws, and the outer Catch rethrows it.
                    Fila_Aux("precio_soles") = Fila_Aux("precio_dolares") * ConfigurationManager.AppSettings("tipo_cambio_pos")
                    Fila_Aux("ok") = False
                    Fila_Aux("cantidad") = 1
                    Fila_Aux("item") = Correlativo
                    Tb_Detalle_Return.Rows.Add(Fila_Aux)
                Next
            Next

            ' Marks the built rows as unchanged before returning, as the product variant does.
            Tb_Detalle_Return.AcceptChanges()
            Return Tb_Detalle_Return
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
