Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration
Partial Public Class Lista_Precio_DAO
#Region "Operaciones"

    ''' <summary>
    ''' Returns one row per price-list header for the company named by the codigo_empresa app
    ''' setting. Each row carries the list code, name, short name, active flag and, as "mon", the
    ''' currency abbreviation. The LEFT JOIN keeps lists whose currency code has no match in
    ''' m_moneda, leaving "mon" as DBNull for them.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable

        ' The company code is written into the SQL text as a quoted literal rather than passed as
        ' a parameter, so the query text changes with the configured value.
        Dim SQL_SELECT As String = "SELECT a.codigo_lista,a.lista,a.abreviado,b.abreviado as mon,a.flag_vigente " & _
                                   "FROM cabecera_lista_precios a LEFT JOIN m_moneda b ON a.codigo_moneda=b.codigo_moneda " & _
                                   "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL_SELECT)
        Try
            ' CommandTimeout is measured in seconds, so with this value a slow query keeps waiting
            ' instead of timing out.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is carried into the new exception; callers lose the original
            ' exception type, inner exception and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail rows of one price list joined to product, category, line, subline and
    ''' brand data, plus an unchecked "ok" column. When Flag_SC is true, both the connection string
    ''' and the company code come from the central settings. Otherwise it uses General.Conexion()
    ''' and a company code built as "0" followed by the idempresa setting, which is a different key
    ''' from the codigo_empresa used by the other methods.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Productos(ByVal Codigo_Lista As Integer, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String(), ByVal Codigo_Temporada As String(), ByVal Codigo_Marca As String(), ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Flag_SC As Boolean) As DataTable

        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim SQL_SELECT As String
        ' NULL prices and percentages read as 0.0 and NULL flags as 'N'. precio_pub is the offer
        ' price when flag_precio_oferta is 'S'; otherwise it is precio_publico less
        ' porc_descuento_publico percent, e.g. 200 with 15 gives 200-30=170. precio_dist applies
        ' the same rule to the distributor offer, e.g. precio_unitario 80 with porc_descuento 10
        ' gives 72. Products are matched on b.codigo_generico, and color or talla become 'NO
        ' DEFINIDO' when no row is found. simbolo_moneda is looked up per row from this list's
        ' header.
        SQL_SELECT = "SELECT a.secuencia,b.codigo_producto,b.producto,ISNULL(a.precio_unitario,0.0) AS precio_unitario,ISNULL(a.porc_descuento,0.0) as porc_descuento," & _
        "ISNULL(a.flag_precio_editable,'N') AS flag_precio_editable,ISNULL(a.flag_descuento_editable,'N') AS flag_descuento_editable,ISNULL(a.precio_unitario_me,0.0) AS precio_unitario_me,ISNULL(a.precio_unitario_mn,0.0) as precio_unitario_mn" & _
        ",ISNULL(a.precio_publico,0.0) AS precio,ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico,ISNULL(a.flag_precio_oferta,'N') AS flag_precio_oferta,ISNULL(a.precio_oferta,0.0) AS precio_oferta," & _
        "precio_pub=CASE WHEN ISNULL(a.flag_precio_oferta,'N')='S' THEN ISNULL(a.precio_oferta,0.0) ELSE (ISNULL(a.precio_publico,0.0)-(ISNULL(a.precio_publico,0.0)*(ISNULL(a.porc_descuento_publico,0.0)/100))) END" & _
        ",ISNULL(a.precio_oferta_me,0.0) AS precio_oferta_me,ISNULL(a.precio_publico_me,0.0) AS precio_publico_me," & _
        "ISNULL(a.flag_oferta_distribuidor,'N') AS flag_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor,0.0) AS precio_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor_me,0.0) AS precio_oferta_distribuidor_me," & _
        "precio_dist=CASE WHEN ISNULL(a.flag_oferta_distribuidor,'N')='S' THEN ISNULL(a.precio_oferta_distribuidor,0.0) ELSE (ISNULL(a.precio_unitario,0.0)-(ISNULL(a.precio_unitario,0.0)*(ISNULL(a.porc_descuento,0.0)/100))) END " & _
        ",c.categoria,d.linea,e.sublinea,f.marca,b.codigo_barras " & _
        ",color=isnull((select color from m_color_productos where codigo_color = b.codigo_color and codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), "0" & ConfigurationManager.AppSettings("idempresa")) & "'),'NO DEFINIDO') " & _
        ",talla=isnull((select diseno from m_diseno_productos where codigo_diseno = b.codigo_diseno and codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), "0" & ConfigurationManager.AppSettings("idempresa")) & "'),'NO DEFINIDO') " & _
        ",simbolo_moneda=(select abreviado from m_moneda where codigo_moneda = (select codigo_moneda from cabecera_lista_precios where codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), "0" & ConfigurationManager.AppSettings("idempresa")) & "' and codigo_lista='" & Codigo_Lista & "')) " & _
        "FROM detalle_lista_precios a LEFT JOIN m_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_generico " & _
        "LEFT join m_familia_categorias c on c.codigo_categoria=b.codigo_categoria  " & _
        "LEFT join m_familia_lineas d on d.codigo_categoria=b.codigo_categoria and d.codigo_linea=b.codigo_linea " & _
        "LEFT join m_familia_sublineas e on e.codigo_categoria=b.codigo_categoria and e.codigo_linea=b.codigo_linea and e.codigo_sublinea=b.codigo_sublinea " & _
        "LEFT join m_marcas f on b.codigo_marca=f.codigo_marca WHERE a.codigo_lista='" & Codigo_Lista & "' AND  a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), "0" & ConfigurationManager.AppSettings("idempresa")) & "' "
        ' The category condition and its parameter binding below are guarded by the same test; if
        ' only one of them changes, the query would reference an undeclared @Codigo_Categoria.
        If Codigo_Categoria <> "" Then
            SQL_SELECT = SQL_SELECT & "AND b.codigo_categoria=@Codigo_Categoria "
        End If
        ' Concatenar's output for the line, season and brand arrays is appended in that order,
        ' each followed by a space, with all three applied to product columns of alias b.
        SQL_SELECT = SQL_SELECT & Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & " " & Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & " " & Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        ' Tipo_Busqueda is compared against plain numbers. 1 is a prefix match on the product
        ' code, 2 a substring match on the name, 5 a substring match on the barcode, and 3 matches
        ' any of the three. Any other value adds no condition, although @Filtro is still bound
        ' below.
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then
                SQL_SELECT = SQL_SELECT & "AND (a.codigo_producto LIKE @Filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then
                SQL_SELECT = SQL_SELECT & "AND (b.producto LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then
                SQL_SELECT = SQL_SELECT & "AND (b.codigo_barras LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then
                SQL_SELECT = SQL_SELECT & "AND (a.codigo_producto LIKE @Filtro + '%' OR b.producto LIKE '%' + @Filtro + '%' OR b.codigo_barras LIKE '%' + @Filtro + '%') "
            End If
        End If
        ' The command is built only after the SQL text is final, because parameters are attached
        ' to this command object.
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL_SELECT)
        If Codigo_Categoria <> "" Then
            db.AddInParameter(dbCommand, "@Codigo_Categoria", DbType.String, Codigo_Categoria)
        End If
        If Filtro <> "" Then
            db.AddInParameter(dbCommand, "@Filtro", DbType.String, Filtro)
        End If
        ' Both initial instances are replaced inside the Try, so their only role is to give the
        ' variables a value beforehand.
        Dim Datos As New DataTable
        Dim Columna As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            Datos = db.ExecuteDataSet(dbCommand).Tables(0)
            ' A Boolean "ok" column is appended to the result, presumably as a per-row selection
            ' marker for callers.
            Columna = New DataColumn()
            Columna.DataType = System.Type.GetType("System.Boolean")
            Columna.ColumnName = "ok"
            Datos.Columns.Add(Columna)
            ' Each row is set to False because a new column starts as DBNull in existing rows.
            For Each col As DataRow In Datos.Rows
                col("ok") = False
            Next
            ' AcceptChanges marks every row Unchanged, so these False assignments do not appear as
            ' modifications to code that inspects row state or GetChanges.
            Datos.AcceptChanges()
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Works like the product query, but reads generic items from m_generico_productos and keeps
    ''' only detail rows whose codigo_generico is not NULL. It exposes the code and name as "codigo"
    ''' and "descripcion" and returns precio_publico under its own name. When Flag_SC is false, the
    ''' company comes from the codigo_empresa setting with no "0" prefix. It adds no color, size,
    ''' barcode column or currency symbol.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Genericos(ByVal Codigo_Lista As Integer, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String(), ByVal Codigo_Temporada As String(), ByVal Codigo_Marca As String(), ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Flag_SC As Boolean) As DataTable

        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim SQL_SELECT As String
        ' precio_pub and precio_dist follow the same offer-or-discount rule as in the product
        ' query, e.g. precio_publico 50 with 10 percent gives 45 when the offer flag is not 'S'.
        SQL_SELECT = "SELECT a.secuencia,a.codigo_generico AS codigo,b.generico as descripcion,ISNULL(a.precio_unitario,0.0) AS precio_unitario,ISNULL(a.porc_descuento,0.0) as porc_descuento," & _
        "ISNULL(a.flag_precio_editable,'N') AS flag_precio_editable,ISNULL(a.flag_descuento_editable,'N') AS flag_descuento_editable,ISNULL(a.precio_unitario_me,0.0) AS precio_unitario_me,ISNULL(a.precio_unitario_mn,0.0) as precio_unitario_mn" & _
        ",ISNULL(a.precio_publico,0.0) AS precio_publico,ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico,ISNULL(a.flag_precio_oferta,'N') AS flag_precio_oferta,ISNULL(a.precio_oferta,0.0) AS precio_oferta," & _
        "precio_pub=CASE WHEN ISNULL(a.flag_precio_oferta,'N')='S' THEN ISNULL(a.precio_oferta,0.0) ELSE (ISNULL(a.precio_publico,0.0)-(ISNULL(a.precio_publico,0.0)*(ISNULL(a.porc_descuento_publico,0.0)/100))) END" & _
        ",ISNULL(a.precio_oferta_me,0.0) AS precio_oferta_me,ISNULL(a.precio_publico_me,0.0) AS precio_publico_me," & _
        "ISNULL(a.flag_oferta_distribuidor,'N') AS flag_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor,0.0) AS precio_oferta_distribuidor,ISNULL(a.precio_oferta_distribuidor_me,0.0) AS precio_oferta_distribuidor_me," & _
        "precio_dist=CASE WHEN ISNULL(a.flag_oferta_distribuidor,'N')='S' THEN ISNULL(a.precio_oferta_distribuidor,0.0) ELSE (ISNULL(a.precio_unitario,0.0)-(ISNULL(a.precio_unitario,0.0)*(ISNULL(a.porc_descuento,0.0)/100))) END " & _
        "FROM detalle_lista_precios a LEFT JOIN m_generico_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_generico=b.codigo_generico WHERE a.codigo_lista='" & Codigo_Lista & "' AND a.codigo_generico IS NOT NULL AND " & _
        "a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "' "
        If Codigo_Categoria <> "" Then
            SQL_SELECT = SQL_SELECT & "AND b.codigo_categoria=@Codigo_Categoria "
        End If
        SQL_SELECT = SQL_SELECT & Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & " " & Concatenar(Codigo_Temporada, "b", "codigotemporada", True, "S") & " " & Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        If Filtro <> "" Then
            ' Unlike the product query, search type 1 here is a substring match on the code rather
            ' than a prefix match.
            If Tipo_Busqueda = 1 Then
                SQL_SELECT = SQL_SELECT & "AND (a.codigo_generico LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then
                SQL_SELECT = SQL_SELECT & "AND (b.generico LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = 5 Then
                ' b.codigo_barras belongs to the generic-products table in this query, not to
                ' m_productos.
                SQL_SELECT = SQL_SELECT & "AND (b.codigo_barras LIKE '%' + @Filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then
                SQL_SELECT = SQL_SELECT & "AND (a.codigo_generico LIKE '%' + @Filtro + '%' OR b.generico LIKE '%' + @Filtro + '%' OR b.codigo_barras LIKE '%' + @Filtro + '%') "
            End If
        End If
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL_SELECT)
        If Codigo_Categoria <> "" Then
            db.AddInParameter(dbCommand, "@Codigo_Categoria", DbType.String, Codigo_Categoria)
        End If
        If Filtro <> "" Then
            db.AddInParameter(dbCommand, "@Filtro", DbType.String, Filtro)
        End If
        Dim Datos As New DataTable
        Dim Columna As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            Datos = db.ExecuteDataSet(dbCommand).Tables(0)
            Columna = New DataColumn()
            Columna.DataType = System.Type.GetType("System.Boolean")
            Columna.ColumnName = "ok"
            Datos.Columns.Add(Columna)
            For Each col As DataRow In Datos.Rows
                col("ok") = False
            Next
            Datos.AcceptChanges()
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the per-line discount percentages of one price list, with category and line names
    ''' from LEFT JOINs, so names are DBNull where no master row matches. The category filter is
    ''' parameterised, while the line array filter comes from Concatenar on alias a.
    ''' </summary>
    Public Shared Function Listar_Todos_Descuentos_Linea(ByVal Codigo_Lista As Integer, ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String(), ByVal Flag_SC As Boolean) As DataTable

        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim SQL_SELECT As String
        SQL_SELECT = "SELECT a.codigo_categoria,a.codigo_linea,b.categoria,c.linea,ISNULL(a.porc_descuento,0.0) AS porc_descuento" & _
        ",ISNULL(a.porc_descuento_publico,0.0) AS porc_descuento_publico " & _
        "FROM lista_precios_descuentos_linea a LEFT JOIN m_familia_categorias b ON a.codigo_categoria=b.codigo_categoria LEFT JOIN m_familia_lineas c ON a.codigo_categoria=c.codigo_categoria AND a.codigo_linea=c.codigo_linea WHERE a.codigo_lista='" & Codigo_Lista & "' AND " & _
        "a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "' "
        ' The same guard is repeated when binding the parameter, so the condition and the
        ' parameter are always present together.
        If Codigo_Categoria <> "" Then
            SQL_SELECT = SQL_SELECT & "AND a.codigo_categoria=@Codigo_Categoria "
        End If
        SQL_SELECT = SQL_SELECT & Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL_SELECT)
        If Codigo_Categoria <> "" Then
            db.AddInParameter(dbCommand, "@Codigo_Categoria", DbType.String, Codigo_Categoria)
        End If
        Dim Datos As New DataTable
        Dim Columna As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            Datos = db.ExecuteDataSet(dbCommand).Tables(0)
            Columna = New DataColumn()
            Columna.DataType = System.Type.GetType("System.Boolean")
            Columna.ColumnName = "ok"
            Datos.Columns.Add(Columna)
            For Each col As DataRow In Datos.Rows
                col("ok") = False
            Next
            Datos.AcceptChanges()
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the seasons attached to one price list, with each season name from m_temporadas. The
    ''' season filter from Concatenar is appended straight into the WHERE clause, and no parameters
    ''' are bound. Like the other detail queries, the result gains an "ok" column set to False and
    ''' is then accepted.
    ''' </summary>
    Public Shared Function Listar_Todos_Descuentos_Temporada(ByVal Codigo_Lista As Integer, ByVal Codigo_Temporada As String(), ByVal Flag_SC As Boolean) As DataTable

        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim SQL_SELECT As String
        SQL_SELECT = "SELECT a.codigotemporada,b.temporada FROM lista_precios_descuentos_temporada a LEFT JOIN m_temporadas b ON a.codigotemporada=b.codigotemporada WHERE a.codigo_lista='" & Codigo_Lista & "' AND " & _
        "a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "' " & Concatenar(Codigo_Temporada, "a", "codigotemporada", True, "S") & " "
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL_SELECT)
        Dim Datos As New DataTable
        Dim Columna As New DataColumn
        Try
            dbCommand.CommandTimeout = 100000000
            Datos = db.ExecuteDataSet(dbCommand).Tables(0)
            Columna = New DataColumn()
            Columna.DataType = System.Type.GetType("System.Boolean")
            Columna.ColumnName = "ok"
            Datos.Columns.Add(Columna)
            For Each col As DataRow In Datos.Rows
                col("ok") = False
            Next
            Datos.AcceptChanges()
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
End Class
