' Reads and writes product master rows in the m_productos table through Enterprise Library's
' SqlDatabase. Every function is Shared and builds its own SqlDatabase, usually from
' General.Conexion; some use a central connection string picked by a flag or passed in. The SQL
' queries embed a company code read from AppSettings and pass user values as named string
' parameters. Results come back as DataTables for grids or as a Producto_POS_BE filled column by
' column. Failures are rethrown as a plain Exception that carries the message text.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Configuration
Imports System.Windows.Forms
Imports Newtonsoft.Json

''' <summary>
''' Holds no fields, so calls share nothing except configuration and the database itself, and they
''' can be made in any order.
''' </summary>
Public Class Producto_POS_DAO

    ''' <summary>
    ''' Runs the USP_SINCRONIZA_MAESTROS_SEDE_CENTRAL stored procedure and turns its affected-row
    ''' count into a Boolean through VB's implicit conversion: zero gives False and any other value
    ''' gives True. For example, -1, which SQL Server reports when the procedure sets NOCOUNT ON,
    ''' still gives True.
    ''' </summary>
    Public Shared Function Importar_Nuevos() As Boolean
        Dim SQLStringCommand As DbCommand
        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetStoredProcCommand("USP_SINCRONIZA_MAESTROS_SEDE_CENTRAL")
        Try
            ' CommandTimeout is measured in seconds. Setting it this high lets the procedure run
            ' for as long as it needs instead of stopping at the 30-second ADO.NET default.
            SQLStringCommand.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(SQLStringCommand)
        Catch ex As Exception
            ' Callers receive a new Exception built from the message alone, so the original
            ' exception type and the inner exception are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a product search for the grid. A non-empty Codigo_Producto turns the search into an
    ''' exact lookup and skips Filtro, category, line, season and brand entirely. Codigo_Estado
    ''' applies in both cases. Empty strings and zero values switch their filters off. The returned
    ''' table gets an extra Boolean "ok" column that starts as False on every row.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal Codigo_Categoria As String, _
                                        ByVal Codigo_Linea As String, ByVal CodigoTemporada As Integer, ByVal Codigo_Marca As Integer, ByVal Codigo_Producto As String, _
                                        ByVal Codigo_Estado As String) As DataTable

        Dim SQLStringCommand As DbCommand
        Dim MiColumna As DataColumn
        Dim DR As DataRow
        ' The LEFT JOINs keep products that have no matching lookup row. ISNULL then gives a
        ' readable placeholder, so a product with no brand shows 'SIN MARCA' instead of NULL. Each
        ' fragment ends with a space so the AND clauses appended below join the text correctly.
        Dim SQL_String As String = "SELECT a.codigo_producto," &
                                            "a.producto," &
                                            "a.codigo_estado," &
                                            "ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," &
                                            "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," &
                                            "ISNULL(d.linea,'SIN LINEA') AS linea," &
                                            "ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea," &
                                            "ISNULL(f.marca,'SIN MARCA') AS marca," &
                                            "ISNULL(g.modelo,'SIN MODELO') AS modelo," &
                                            "ISNULL(i.temporada,'SIN TEMPORADA') AS temporada," &
                                            "ISNULL(j.color,'SIN COLOR') AS color," &
                                            "ISNULL(k.diseno,'SIN TALLA') AS diseno," &
                                            "ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras," &
                                            "ISNULL(a.codigo_generico,'NO DEFINIDO') AS codigo_generico," &
                                            "ISNULL(a.codigo_unimed,'') AS codigo_unimed," &
                                            "ISNULL(a.flag_inafecto,'N') AS flag_inafecto " &
                                     "FROM m_productos a with (nolock) " &
                                     "LEFT JOIN m_unidadmedida b with (nolock) ON a.codigo_unimed=b.codigo_unimed " &
                                     "LEFT JOIN m_familia_categorias c with (nolock) ON a.codigo_categoria=c.codigo_categoria " &
                                     "LEFT JOIN m_familia_lineas d with (nolock) ON a.codigo_categoria=d.codigo_categoria AND a.codigo_linea=d.codigo_linea " &
                                     "LEFT JOIN m_familia_sublineas e with (nolock) ON a.codigo_categoria=e.codigo_categoria AND a.codigo_linea=e.codigo_linea AND a.codigo_sublinea=e.codigo_sublinea " &
                                     "LEFT JOIN m_marcas f with (nolock) ON a.codigo_marca=f.codigo_marca " &
                                     "LEFT JOIN m_modelos g with (nolock) ON a.codigo_modelo=g.codigo_modelo " &
                                     "LEFT JOIN m_temporadas i with (nolock) ON a.codigotemporada=i.codigotemporada " &
                                     "LEFT JOIN m_color_productos j with (nolock) ON a.codigo_empresa=j.codigo_empresa AND a.codigo_color=j.codigo_color " &
                                     "LEFT JOIN m_disenos k with (nolock) ON a.codigo_diseno=k.codigo_diseno " &
                                     "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' ISNULL(a.codigo_estado,'01') counts a product with a NULL state as state '01'. For
        ' example, passing "01" also returns rows whose state was never set.
        If Codigo_Estado <> "" Then SQL_String &= "AND ISNULL(a.codigo_estado,'01')=@codigo_estado "
        If Codigo_Producto <> "" Then
            ' This fragment has no trailing space. That works because it is the last clause in
            ' this branch, but anything appended after it would need a leading space.
            SQL_String &= "AND a.codigo_producto=@codigo_producto"
        Else
            If Filtro <> "" Then
                If Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo_Producto Then
                    SQL_String &= "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
                ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Descripcion Then
                    SQL_String &= "AND (a.producto LIKE '%' + @filtro + '%') "
                ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo_de_Barra Then
                    SQL_String &= "AND (a.codigo_barras LIKE '%' + @filtro + '%') "
                ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.TODOS Then
                    SQL_String &= "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR a.producto LIKE '%' + @filtro + '%' OR a.codigo_barras LIKE '%' + @filtro + '%') "
                End If
            End If
            If Codigo_Categoria <> "" Then SQL_String &= "AND a.codigo_categoria=@codigo_categoria "
            If Codigo_Linea <> "" Then SQL_String &= "AND a.codigo_linea=@codigo_linea "
            ' Season and brand are integers written straight into the text as quoted literals
            ' rather than parameters. A value of 0 means no filter.
            If CodigoTemporada <> 0 Then SQL_String &= "AND a.codigotemporada='" & CodigoTemporada & "' "
            If Codigo_Marca <> 0 Then SQL_String &= "AND a.codigo_marca='" & Codigo_Marca & "' "
        End If

        ' All five parameters are added even when the text does not use them, and SQL Server
        ' ignores the unused ones. If(x, "") turns Nothing into "" so that no parameter value is
        ' null.
        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_estado", DbType.String, If(Codigo_Estado, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        DB.AddInParameter(SQLStringCommand, "@filtro", DbType.String, If(Filtro, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))

        Dim DT_Datos As New DataTable
        MiColumna = New DataColumn

        Try
            SQLStringCommand.CommandTimeout = 100000000
            ' ExecuteDataSet returns a DataSet, and the query has a single result set, so
            ' Tables(0) holds all matching rows.
            DT_Datos = DB.ExecuteDataSet(SQLStringCommand).Tables(0)

            ' "ok" is a selection flag for the caller's grid. It is added after loading, so it is
            ' not part of the query.
            MiColumna = New DataColumn
            MiColumna.DataType = Type.GetType("System.Boolean")
            MiColumna.ColumnName = "ok"
            DT_Datos.Columns.Add(MiColumna)
            DT_Datos.AcceptChanges()
            For Each DR In DT_Datos.Rows
                DR.Item("ok") = False
            Next
            ' The second AcceptChanges marks the False values as original data, leaving every row
            ' Unchanged. After that, GetChanges or RowState shows only the edits the user makes to
            ' "ok" or any other column.
            DT_Datos.AcceptChanges()
            Return DT_Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one product by code for the current company, including the names of its unit,
    ''' category, line, sub-line, brand, season, color and design. It also returns codigo_ubicacion
    ''' from the category (0 when missing) and producto2. If no row matches, the returned object has
    ''' Codigo_Producto set to "", which is how callers recognise "not found".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Producto As String) As Producto_POS_BE
        Dim SQLStringCommand As DbCommand
        Dim SQL_String As String = "select " &
                                            "a.codigo_producto," &
                                            "a.producto," &
                                            "a.codigo_estado," &
                                            "a.codigo_unimed," &
                                            "a.codigo_barras," &
                                            "a.codigo_generico," &
                                            "a.codigo_categoria," &
                                            "a.codigo_linea," &
                                            "a.codigo_sublinea," &
                                            "a.codigo_marca," &
                                            "a.medida_peso," &
                                            "a.codigotemporada," &
                                            "a.codigo_color," &
                                            "a.codigo_diseno," &
                                            "a.flag_inafecto," &
                                            "a.flag_percepcion," &
                                            "a.flag_no_kardex," &
                                            "a.stock_minimo," &
                                            "a.stock_maximo," &
                                            "b.unidad_medida," &
                                            "c.categoria," &
                                            "d.linea," &
                                            "e.sublinea," &
                                            "f.marca," &
                                            "i.temporada," &
                                            "j.color," &
                                            "k.diseno," &
                                            "isnull(c.codigo_ubicacion,0) as codigo_ubicacion," &
                                            "a.producto2 " &
                                     "from m_productos a WITH (NOLOCK) " &
                                     "left join m_unidadmedida b WITH (NOLOCK) on a.codigo_unimed=b.codigo_unimed " &
                                     "left join m_familia_categorias c WITH (NOLOCK) on a.codigo_categoria=c.codigo_categoria " &
                                     "left join m_familia_lineas d WITH (NOLOCK) on a.codigo_categoria=d.codigo_categoria and a.codigo_linea=d.codigo_linea " &
                                     "left join m_familia_sublineas e WITH (NOLOCK) on a.codigo_categoria=e.codigo_categoria and a.codigo_linea=e.codigo_linea and a.codigo_sublinea=e.codigo_sublinea " &
                                     "left join m_marcas f WITH (NOLOCK) on a.codigo_marca=f.codigo_marca " &
                                     "left join m_temporadas i WITH (NOLOCK) on a.codigotemporada=i.codigotemporada " &
                                     "left join m_color_productos j WITH (NOLOCK) on a.codigo_empresa=j.codigo_empresa and a.codigo_color=j.codigo_color " &
                                     "left join m_disenos k WITH (NOLOCK) on a.codigo_diseno=k.codigo_diseno " &
                                     "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_producto=@codigo_producto "

        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))

        Dim DR As DbDataReader
        Dim BE As New Producto_POS_BE
        Try
            SQLStringCommand.CommandTimeout = 100000000
            ' The reader is wrapped in Using, so it is closed on the normal return, on the
            ' not-found path and when an exception is thrown.
            DR = DB.ExecuteReader(SQLStringCommand)
            Using DR
                If DR.HasRows Then
                    ' If the reader somehow held several rows, each pass would overwrite the same
                    ' BE and the last row would win. The company and code filter normally gives at
                    ' most one row.
                    While DR.Read
                        ' IIf evaluates both branches and returns Object, and the assignment then
                        ' converts that Object to the property's type. NULL text columns become ""
                        ' and NULL numeric columns become 0, so a NULL cannot be told apart from
                        ' an empty string or a real zero afterwards.
                        BE.Codigo_Producto = IIf(IsDBNull(DR.Item("codigo_producto")), "", DR.Item("codigo_producto"))
                        BE.Producto = IIf(IsDBNull(DR.Item("producto")), "", DR.Item("producto"))
                        BE.Codigo_Estado = IIf(IsDBNull(DR.Item("codigo_estado")), "", DR.Item("codigo_estado"))
                        BE.Codigo_UniMed = IIf(IsDBNull(DR.Item("codigo_unimed")), "", DR.Item("codigo_unimed"))
                        BE.Codigo_Barras = IIf(IsDBNull(DR.Item("codigo_barras")), "", DR.Item("codigo_barras"))
                        BE.Codigo_Generico = IIf(IsDBNull(DR.Item("codigo_generico")), "", DR.Item("codigo_generico"))
                        BE.Codigo_Categoria = IIf(IsDBNull(DR.Item("codigo_categoria")), "", DR.Item("codigo_categoria"))
                        BE.Codigo_Linea = IIf(IsDBNull(DR.Item("codigo_linea")), "", DR.Item("codigo_linea"))
                        BE.Codigo_SubLinea = IIf(IsDBNull(DR.Item("codigo_sublinea")), "", DR.Item("codigo_sublinea"))
                        BE.Codigo_Marca = IIf(IsDBNull(DR.Item("codigo_marca")), 0, DR.Item("codigo_marca"))
                        BE.Medida_Peso = IIf(IsDBNull(DR.Item("medida_peso")), 0, DR.Item("medida_peso"))
                        BE.CodigoTemporada = IIf(IsDBNull(DR.Item("codigotemporada")), 0, DR.Item("codigotemporada"))
                        BE.Codigo_Color = IIf(IsDBNull(DR.Item("codigo_color")), "", DR.Item("codigo_color"))
                        BE.Codigo_Diseno = IIf(IsDBNull(DR.Item("codigo_diseno")), "", DR.Item("codigo_diseno"))
                        BE.Flag_Inafecto = IIf(IsDBNull(DR.Item("flag_inafecto")), "", DR.Item("flag_inafecto"))
                        BE.Flag_Percepcion = IIf(IsDBNull(DR.Item("flag_percepcion")), "", DR.Item("flag_percepcion"))
                        BE.Flag_No_Kardex = IIf(IsDBNull(DR.Item("flag_no_kardex")), "", DR.Item("flag_no_kardex"))
                        BE.Stock_Minimo = IIf(IsDBNull(DR.Item("stock_minimo")), 0, DR.Item("stock_minimo"))
                        BE.Stock_Maximo = IIf(IsDBNull(DR.Item("stock_maximo")), 0, DR.Item("stock_maximo"))
                        BE.UniMed = IIf(IsDBNull(DR.Item("unidad_medida")), "", DR.Item("unidad_medida"))
                        BE.Categoria = IIf(IsDBNull(DR.Item("categoria")), "", DR.Item("categoria"))
                        BE.Linea = IIf(IsDBNull(DR.Item("linea")), "", DR.Item("linea"))
                        BE.SubLinea = IIf(IsDBNull(DR.Item("sublinea")), "", DR.Item("sublinea"))
                        BE.Marca = IIf(IsDBNull(DR.Item("marca")), "", DR.Item("marca"))
                        BE.Temporada = IIf(IsDBNull(DR.Item("temporada")), "", DR.Item("temporada"))
                        BE.Color = IIf(IsDBNull(DR.Item("color")), "", DR.Item("color"))
                        BE.Diseno = IIf(IsDBNull(DR.Item("diseno")), "", DR.Item("diseno"))
                        ' codigo_ubicacion comes from the category join and is already turned into
                        ' 0 by ISNULL in the SQL, so the DBNull check here is a second layer of
                        ' the same default.
                        BE.Codigo_Ubicacion = IIf(IsDBNull(DR.Item("codigo_ubicacion")), 0, DR.Item("codigo_ubicacion"))
                        BE.Producto2 = IIf(IsDBNull(DR.Item("producto2")), "", DR.Item("producto2"))
                    End While
                    ' Returning inside the Using still disposes the reader before control leaves
                    ' the function.
                    Return BE
                End If
            End Using
            ' This line is reached only when HasRows is False. Setting the code to "" here is the
            ' not-found marker that callers test.
            BE.Codigo_Producto = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates every editable column of one product, identified by company and code. Returns True
    ''' when exactly one row changed; a code missing for this company affects 0 rows and returns
    ''' False. The audit columns record the time from Definiciones.MiFecha(Now), the user from
    ''' AppSettings "usuario_id" and Definiciones.Maquina.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Producto_POS_BE) As Boolean

        Dim SQLStringCommand As DbCommand
        Dim SQL_String As String = "UPDATE m_productos SET " &
            "producto=@producto," &
            "codigo_estado=@codigo_estado," &
            "codigo_unimed=" & IIf(BE.Codigo_UniMed = "", "NULL", "@codigo_unimed") & "," &
            "codigo_barras=@codigo_barras," &
            "codigo_generico=" & IIf(BE.Codigo_Generico = "", "NULL", "@codigo_generico") & "," &
            "codigo_categoria=" & IIf(BE.Codigo_Categoria = "", "NULL", "@codigo_categoria") & "," &
            "codigo_linea=" & IIf(BE.Codigo_Linea = "", "NULL", "@codigo_linea") & "," &
            "codigo_sublinea=" & IIf(BE.Codigo_SubLinea = "", "NULL", "@codigo_sublinea") & "," &
            "codigo_marca=" & IIf(BE.Codigo_Marca = 0, "NULL", "'" & BE.Codigo_Marca & "'") & "," &
            "medida_peso='" & BE.Medida_Peso & "'," &
            "codigotemporada=" & IIf(BE.CodigoTemporada = 0, "NULL", "'" & BE.CodigoTemporada & "'") & "," &
            "codigo_color=" & IIf(BE.Codigo_Color = "", "NULL", "@codigo_color") & "," &
            "codigo_diseno=" & IIf(BE.Codigo_Diseno = "", "NULL", "@codigo_diseno") & "," &
            "flag_inafecto=@flag_inafecto," &
            "flag_percepcion=@flag_percepcion," &
            "flag_no_kardex=@flag_no_kardex," &
            "stock_minimo='" & BE.Stock_Minimo & "'," &
            "stock_maximo='" & BE.Stock_Maximo & "'," &
            "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," &
            "usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'," &
            "maquina_actualiza='" & Definiciones.Maquina & "'," &
            "producto2=@producto2 " &
            "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " &
            "codigo_producto=@codigo_producto"

        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        ' Parameters are added for every optional code even when the text uses NULL for that
        ' column instead. Those parameters are sent but not referenced.
        DB.AddInParameter(SQLStringCommand, "@producto", DbType.String, If(BE.Producto, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_unimed", DbType.String, If(BE.Codigo_UniMed, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_barras", DbType.String, If(BE.Codigo_Barras, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_generico", DbType.String, If(BE.Codigo_Generico, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_sublinea", DbType.String, If(BE.Codigo_SubLinea, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_color", DbType.String, If(BE.Codigo_Color, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_diseno", DbType.String, If(BE.Codigo_Diseno, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_inafecto", DbType.String, If(BE.Flag_Inafecto, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_percepcion", DbType.String, If(BE.Flag_Percepcion, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_no_kardex", DbType.String, If(BE.Flag_No_Kardex, ""))
        DB.AddInParameter(SQLStringCommand, "@producto2", DbType.String, If(BE.Producto2, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
        Try
            SQLStringCommand.CommandTimeout = 100000000
            ' Any affected-row count other than exactly 1 gives False, including 0 for a missing
            ' product.
            If DB.ExecuteNonQuery(SQLStringCommand) = 1 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new product row. When Flag_SC is True, it writes to the central database named by
    ''' AppSettings "conexion_central" under "codigo_empresa_central"; otherwise it writes locally
    ''' through General.Conexion under "codigo_empresa". Empty or zero optional values become NULL
    ''' as in Actualiza. It returns True when one row is inserted. ContarRegistro with the same flag
    ''' counts rows with a given code in the same target.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Producto_POS_BE, ByVal Flag_SC As Boolean) As Boolean

        ' IIf returns Object, so the chosen connection string is converted back to String for the
        ' SqlDatabase constructor.
        Dim DB As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim SQLStringCommand As DbCommand
        Dim SQL_String As String = "insert into m_productos (" &
            "codigo_empresa," &
            "codigo_producto," &
            "producto," &
            "codigo_estado," &
            "codigo_unimed," &
            "codigo_barras," &
            "codigo_generico," &
            "codigo_categoria," &
            "codigo_linea," &
            "codigo_sublinea," &
            "codigo_marca," &
            "medida_peso," &
            "codigotemporada," &
            "codigo_color," &
            "codigo_diseno," &
            "flag_inafecto," &
            "secuencia_producto," &
            "flag_percepcion," &
            "flag_no_kardex," &
            "stock_minimo," &
            "stock_maximo," &
            "fecha_creacion," &
            "usuario_creacion," &
            "maquina_creacion," &
            "producto2) values ('" &
            ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'," &
            "@codigo_producto," &
            "@producto," &
            "@codigo_estado," &
            "" & IIf(BE.Codigo_UniMed = "", "NULL", "@codigo_unimed") & "," &
            "@codigo_barras," &
            "" & IIf(BE.Codigo_Generico = "", "NULL", "@codigo_generico") & "," &
            "" & IIf(BE.Codigo_Categoria = "", "NULL", "@codigo_categoria") & "," &
            "" & IIf(BE.Codigo_Linea = "", "NULL", "@codigo_linea") & "," &
            "" & IIf(BE.Codigo_SubLinea = "", "NULL", "@codigo_sublinea") & "," &
            "" & IIf(BE.Codigo_Marca = 0, "NULL", "'" & BE.Codigo_Marca & "'") & "," &
            "'" & BE.Medida_Peso & "'," &
            "" & IIf(BE.CodigoTemporada = 0, "NULL", "'" & BE.CodigoTemporada & "'") & "," &
            "" & IIf(BE.Codigo_Color = "", "NULL", "@codigo_color") & "," &
            "" & IIf(BE.Codigo_Diseno = "", "NULL", "@codigo_diseno") & "," &
            "@flag_inafecto," &
            "'" & BE.Secuencia_Producto & "'," &
            "@flag_percepcion," &
            "@flag_no_kardex," &
            "'" & BE.Stock_Minimo & "'," &
            "'" & BE.Stock_Maximo & "'," &
            "'" & Definiciones.MiFecha(Now) & "'," &
            "'" & ConfigurationManager.AppSettings("usuario_id") & "'," &
            "'" & Definiciones.Maquina & "'," &
            "@producto2)"

        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
        DB.AddInParameter(SQLStringCommand, "@producto", DbType.String, If(BE.Producto, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_unimed", DbType.String, If(BE.Codigo_UniMed, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_barras", DbType.String, If(BE.Codigo_Barras, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_generico", DbType.String, If(BE.Codigo_Generico, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_sublinea", DbType.String, If(BE.Codigo_SubLinea, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_color", DbType.String, If(BE.Codigo_Color, ""))
        DB.AddInParameter(SQLStringCommand, "@codigo_diseno", DbType.String, If(BE.Codigo_Diseno, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_inafecto", DbType.String, If(BE.Flag_Inafecto, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_percepcion", DbType.String, If(BE.Flag_Percepcion, ""))
        DB.AddInParameter(SQLStringCommand, "@flag_no_kardex", DbType.String, If(BE.Flag_No_Kardex, ""))
        DB.AddInParameter(SQLStringCommand, "@producto2", DbType.String, If(BE.Producto2, ""))

        Try
            SQLStringCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery reports how many rows were inserted; anything other than 1 returns
            ' False.
            Return DB.ExecuteNonQuery(SQLStringCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts rows with the given code for the company, against the local or central database
    ''' chosen by Flag_SC, using the same key pair as Nuevo. COUNT always returns a number, so a
    ''' missing product gives 0, not Nothing. The Object from ExecuteScalar is converted to Integer
    ''' on return.
    ''' </summary>
    Public Shared Function ContarRegistro(ByVal Codigo_Producto As String, ByVal Flag_SC As Boolean) As Integer
        Dim SQLStringCommand As DbCommand
        Dim DB As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim SQL_String As String = "select count(codigo_producto) from m_productos where codigo_empresa='" & ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' and " &
                                         "codigo_producto=@codigo_producto "

        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Try
            SQLStringCommand.CommandTimeout = 100000000
            Return DB.ExecuteScalar(SQLStringCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Searches products for price-list work and returns code and description under the aliases
    ''' "codigo" and "descripcion", plus category, line and season names. Category is an exact
    ''' match. Line, season and brand come as arrays turned into conditions by
    ''' Definiciones.Concatenar, and Filtro behaves as in Listar_Todos. No "ok" column is added.
    ''' </summary>
    Public Shared Function ListarTodos_ListaPrecio(ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, _
                                                   ByVal Filtro As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda) As DataTable  'busqueda de productos

        Dim SQLStringCommand As DbCommand
        Dim MiColumna As DataColumn
        Dim SQL_String As String = "select " &
                                            "a.codigo_producto as codigo," &
                                            "a.producto as descripcion," &
                                            "c.categoria," &
                                            "d.linea," &
                                            "i.temporada " &
                                     "from m_productos a with (nolock) " &
                                     "left join m_familia_categorias c with (nolock) on a.codigo_categoria=c.codigo_categoria " &
                                     "left join m_familia_lineas d with (nolock) on a.codigo_categoria=d.codigo_categoria and a.codigo_linea=d.codigo_linea " &
                                     "left join m_temporadas i with (nolock) on a.codigotemporada=i.codigotemporada " &
                                     "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Categoria <> "" Then SQL_String &= "AND a.codigo_categoria=@codigo_categoria "


        ' Whatever text Definiciones.Concatenar builds from each array is appended as is, followed
        ' by a space, so the next fragment starts cleanly.
        SQL_String &= Definiciones.Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "
        SQL_String &= Definiciones.Concatenar(Codigo_Temporada, "a", "codigotemporada", True, "S") & " "
        SQL_String &= Definiciones.Concatenar(Codigo_Marca, "a", "codigo_marca", True, "S") & " "

        ' The Filtro handling mirrors Listar_Todos: a substring match on code, description,
        ' barcode or all three. A Tipo_Busqueda value not listed adds nothing.
        If Filtro <> "" Then
            If Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo_Producto Then
                SQL_String &= "AND (a.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Descripcion Then
                SQL_String &= "AND (a.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.Codigo_de_Barra Then
                SQL_String &= "AND (a.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = Definiciones.eTipoBusqueda.TODOS Then
                SQL_String &= "AND (a.codigo_producto LIKE '%' + @filtro + '%' OR a.producto LIKE '%' + @filtro + '%' OR a.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If


        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        DB.AddInParameter(SQLStringCommand, "@filtro", DbType.String, If(Filtro, ""))

        Dim DT_Datos As New DataTable
        MiColumna = New DataColumn
        Try
            ' CommandTimeout is not set in this function, so the command keeps its default
            ' timeout, unlike the other queries in this class.
            DT_Datos = DB.ExecuteDataSet(SQLStringCommand).Tables(0)

            Return DT_Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one product from the database named by the caller's connection string Con, under the
    ''' company key "codigo_empresa_central". The query does not select codigo_ubicacion or
    ''' producto2, so those BE fields keep the values New gave them. On no match it returns the same
    ''' "" code marker as Obtener.
    ''' </summary>
    Public Shared Function Obetener_SedeCentral(ByVal Codigo_Producto As String, ByVal Con As String) As Producto_POS_BE
        Dim SQLStringCommand As DbCommand
        Dim SQL_String As String = "select " &
                                             "a.codigo_producto," &
                                            "a.producto," &
                                            "a.codigo_estado," &
                                            "a.codigo_unimed," &
                                            "a.codigo_barras," &
                                            "a.codigo_generico," &
                                            "a.codigo_categoria," &
                                            "a.codigo_linea," &
                                            "a.codigo_sublinea," &
                                            "a.codigo_marca," &
                                            "a.medida_peso," &
                                            "a.codigotemporada," &
                                            "a.codigo_color," &
                                            "a.codigo_diseno," &
                                            "a.flag_inafecto," &
                                            "a.flag_percepcion," &
                                            "a.flag_no_kardex," &
                                            "a.stock_minimo," &
                                            "a.stock_maximo," &
                                            "b.unidad_medida," &
                                            "c.categoria," &
                                            "d.linea," &
                                            "e.sublinea," &
                                            "f.marca," &
                                            "i.temporada," &
                                            "j.color," &
                                            "k.diseno " &
                                     "from m_productos a WITH (NOLOCK) " &
                                     "left join m_unidadmedida b with (nolock) on a.codigo_unimed=b.codigo_unimed " &
                                     "left join m_familia_categorias c with (nolock) on a.codigo_categoria=c.codigo_categoria " &
                                     "left join m_familia_lineas d with (nolock) on a.codigo_categoria=d.codigo_categoria and a.codigo_linea=d.codigo_linea " &
                                     "left join m_familia_sublineas e with (nolock) on a.codigo_categoria=e.codigo_categoria and a.codigo_linea=e.codigo_linea and a.codigo_sublinea=e.codigo_sublinea " &
                                     "left join m_marcas f with (nolock) on a.codigo_marca=f.codigo_marca " &
                                     "left join m_temporadas i with (nolock) on a.codigotemporada=i.codigotemporada " &
                                     "left join m_color_productos j with (nolock) on a.codigo_empresa=j.codigo_empresa and a.codigo_color=j.codigo_color " &
                                     "left join m_disenos k with (nolock) on a.codigo_diseno=k.codigo_diseno " &
                                     "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and a.codigo_producto=@codigo_producto "

        Dim DB As New SqlDatabase(Con)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))

        Dim DR As DbDataReader
        Dim BE As New Producto_POS_BE
        ' Entra records which field is being mapped, so a failure message names it. For example, a
        ' conversion error on stock_maximo becomes "Stock_Maximo-<message>". A failure before the
        ' loop, such as a connection error, leaves Entra at "" and gives "-<message>".
        Dim Entra As String = ""
        Try
            SQLStringCommand.CommandTimeout = 100000000
            DR = DB.ExecuteReader(SQLStringCommand)
            Using DR
                If DR.HasRows Then
                    While DR.Read
                        Entra = "Codigo_Producto "
                        BE.Codigo_Producto = IIf(IsDBNull(DR.Item("codigo_producto")), "", DR.Item("codigo_producto"))
                        Entra = "Producto"
                        BE.Producto = IIf(IsDBNull(DR.Item("producto")), "", DR.Item("producto"))
                        Entra = "Codigo_Estado"
                        BE.Codigo_Estado = IIf(IsDBNull(DR.Item("codigo_estado")), "", DR.Item("codigo_estado"))
                        Entra = "Codigo_UniMed"
                        BE.Codigo_UniMed = IIf(IsDBNull(DR.Item("codigo_unimed")), "", DR.Item("codigo_unimed"))
                        Entra = "Codigo_Barras"
                        BE.Codigo_Barras = IIf(IsDBNull(DR.Item("codigo_barras")), "", DR.Item("codigo_barras"))
                        Entra = "Codigo_Generico"
                        BE.Codigo_Generico = IIf(IsDBNull(DR.Item("codigo_generico")), "", DR.Item("codigo_generico"))
                        Entra = "Codigo_Categoria"
                        BE.Codigo_Categoria = IIf(IsDBNull(DR.Item("codigo_categoria")), "", DR.Item("codigo_categoria"))
                        Entra = "Codigo_Linea"
                        BE.Codigo_Linea = IIf(IsDBNull(DR.Item("codigo_linea")), "", DR.Item("codigo_linea"))
                        Entra = "Codigo_SubLinea"
                        BE.Codigo_SubLinea = IIf(IsDBNull(DR.Item("codigo_sublinea")), "", DR.Item("codigo_sublinea"))
                        Entra = "Codigo_Marca"
                        BE.Codigo_Marca = IIf(IsDBNull(DR.Item("codigo_marca")), 0, DR.Item("codigo_marca"))
                        Entra = "Medida_Peso"
                        BE.Medida_Peso = IIf(IsDBNull(DR.Item("medida_peso")), 0, DR.Item("medida_peso"))
                        Entra = "CodigoTemporada"
                        BE.CodigoTemporada = IIf(IsDBNull(DR.Item("codigotemporada")), 0, DR.Item("codigotemporada"))
                        Entra = "Codigo_Color"
                        BE.Codigo_Color = IIf(IsDBNull(DR.Item("codigo_color")), "", DR.Item("codigo_color"))
                        Entra = "Codigo_Diseno"
                        BE.Codigo_Diseno = IIf(IsDBNull(DR.Item("codigo_diseno")), "", DR.Item("codigo_diseno"))
                        Entra = "Flag_Inafecto"
                        BE.Flag_Inafecto = IIf(IsDBNull(DR.Item("flag_inafecto")), "", DR.Item("flag_inafecto"))
                        Entra = "Flag_Percepcion"
                        BE.Flag_Percepcion = IIf(IsDBNull(DR.Item("flag_percepcion")), "", DR.Item("flag_percepcion"))
                        Entra = "Flag_No_Kardex"
                        BE.Flag_No_Kardex = IIf(IsDBNull(DR.Item("flag_no_kardex")), "", DR.Item("flag_no_kardex"))
                        Entra = "Stock_Minimo"
                        BE.Stock_Minimo = IIf(IsDBNull(DR.Item("stock_minimo")), 0, DR.Item("stock_minimo"))
                        Entra = "Stock_Maximo"
                        BE.Stock_Maximo = IIf(IsDBNull(DR.Item("stock_maximo")), 0, DR.Item("stock_maximo"))
                        Entra = "UniMed"
                        BE.UniMed = IIf(IsDBNull(DR.Item("unidad_medida")), "", DR.Item("unidad_medida"))
                        Entra = "Categoria"
                        BE.Categoria = IIf(IsDBNull(DR.Item("categoria")), "", DR.Item("categoria"))
                        Entra = "Linea"
                        BE.Linea = IIf(IsDBNull(DR.Item("linea")), "", DR.Item("linea"))
                        Entra = "SubLinea"
                        BE.SubLinea = IIf(IsDBNull(DR.Item("sublinea")), "", DR.Item("sublinea"))
                        Entra = "Marca"
                        BE.Marca = IIf(IsDBNull(DR.Item("marca")), "", DR.Item("marca"))
                        Entra = "Temporada"
                        BE.Temporada = IIf(IsDBNull(DR.Item("temporada")), "", DR.Item("temporada"))
                        Entra = "Color"
                        BE.Color = IIf(IsDBNull(DR.Item("color")), "", DR.Item("color"))
                        Entra = "Diseno"
                        BE.Diseno = IIf(IsDBNull(DR.Item("diseno")), "", DR.Item("diseno"))
                    End While
                    ' Returning inside the Using disposes the reader before leaving the function.
                    ' If several rows matched, the last one read fills BE.
                    Return BE
                End If
            End Using
            BE.Codigo_Producto = ""
            Return BE
        Catch ex As Exception
            ' This is the one handler in the class that adds context: the last field name set in
            ' Entra, a hyphen, then the original message.
            Throw New Exception(Entra & "-" & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the codigo_producto of every product for the company whose barcode exactly equals
    ''' Codigo_Barras. The table may have no rows, one row, or several if more than one product
    ''' shares the barcode. The caller decides how to treat each case.
    ''' </summary>
    Public Shared Function ListarProd_CodBarras(ByVal Codigo_Barras As String) As DataTable
        Dim SQLStringCommand As DbCommand
        Dim DB As SqlDatabase
        Dim SQL_String As String

        SQL_String = "select codigo_producto from m_productos WITH (NOLOCK) where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and Codigo_Barras=@codigo_barras"
        DB = New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_barras", DbType.String, If(Codigo_Barras, ""))
        Try
            SQLStringCommand.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(SQLStringCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists products in state '01' within one category, ordered by name, with code and name
    ''' columns only. An Object column "imagen" is then added with DBNull on every row, for the
    ''' caller to fill. A Nothing category becomes "" through If, which matches only products whose
    ''' category is ''.
    ''' </summary>
    Public Shared Function ListaProductos(ByVal Codigo_Categoria As String) As DataTable
        Dim SQLStringCommand As DbCommand
        Dim MiColumna As DataColumn
        Dim SQL_String As String = "select codigo_producto,producto from m_productos WITH (NOLOCK) where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_estado='01' and codigo_categoria=@codigo_categoria order by producto"
        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))

        Dim DT_Datos As New DataTable
        MiColumna = New DataColumn
        Try
            SQLStringCommand.CommandTimeout = 100000000
            DT_Datos = DB.ExecuteDataSet(SQLStringCommand).Tables(0)

            MiColumna = New DataColumn
            ' An Object column can hold any value the caller assigns, such as an image, and a
            ' newly added column leaves each existing row at DBNull.
            MiColumna.DataType = Type.GetType("System.Object")
            MiColumna.ColumnName = "imagen"
            DT_Datos.Columns.Add(MiColumna)

            Return DT_Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lighter lookup than Obtener: it fills only code, name, barcode, flag_no_kardex and unit
    ''' code, and leaves every other BE field at its New default. On no match it returns the "" code
    ''' marker, like the other single-product readers.
    ''' </summary>
    Public Shared Function Obtener_Producto(ByVal Codigo_Producto As String) As Producto_POS_BE
        Dim SQLStringCommand As DbCommand
        Dim SQL_String As String = "select " & _
                                            "a.codigo_producto," & _
                                            "a.producto," & _
                                            "a.codigo_barras," & _
                                            "a.flag_no_kardex," & _
                                            "a.codigo_unimed " & _
                                     "from m_productos a with (nolock) " & _
                                     "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_producto=@codigo_producto "

        Dim DB As New SqlDatabase(General.Conexion)
        SQLStringCommand = DB.GetSqlStringCommand(SQL_String)
        DB.AddInParameter(SQLStringCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))

        Dim DR As DbDataReader
        Dim BE As New Producto_POS_BE
        Try
            SQLStringCommand.CommandTimeout = 100000000
            DR = DB.ExecuteReader(SQLStringCommand)
            Using DR
                If DR.HasRows Then
                    ' A NULL text column becomes "" as in Obtener. If several rows matched, the
                    ' last one read fills BE.
                    While DR.Read
                        BE.Codigo_Producto = IIf(IsDBNull(DR.Item("codigo_producto")), "", DR.Item("codigo_producto"))
                        BE.Producto = IIf(IsDBNull(DR.Item("producto")), "", DR.Item("producto"))
                        BE.Codigo_Barras = IIf(IsDBNull(DR.Item("codigo_barras")), "", DR.Item("codigo_barras"))
                        BE.Flag_No_Kardex = IIf(IsDBNull(DR.Item("flag_no_kardex")), "", DR.Item("flag_no_kardex"))
                        BE.Codigo_UniMed = IIf(IsDBNull(DR.Item("codigo_unimed")), "", DR.Item("codigo_unimed"))
                    End While
                    Return BE
                End If
            End Using
            ' This line is reached only when the reader had no rows. The empty code is the
            ' not-found marker.
            BE.Codigo_Producto = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
