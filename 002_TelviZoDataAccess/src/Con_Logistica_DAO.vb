Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

Public Class Con_Logistica_DAO
    Public Shared Function Listar_Almacen_Saldo(ByVal Filtro_Busqueda As String, ByVal Tipo_Busqueda As Definiciones.eTipoBusqueda, ByVal IdAlmacen As Integer, ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Marca() As String, ByVal Flag_Stock_Cero_Consultas As String) As DataTable
        ' stock_fecha and cantidad_requerida are subqueries run for each product. The first reads
        ' almacenes_saldos for IdAlmacen and gives 0 when there is no row. The second sums the
        ' requirement detail quantities of that warehouse. The warehouse join uses a constant id,
        ' so every product pairs with the same almacenes row. The WHERE keeps rows only when that
        ' row's codigo_estado is '01' or null, so a warehouse in any other state yields an empty
        ' table.
        Dim Sql As String = "SELECT b.codigo_producto,b.producto, ISNULL(c.abreviado,'SIN U.M.') AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,ISNULL(e.linea,'SIN LINEA') AS linea,ISNULL(f.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(g.marca,'SIN MARCA') AS marca,stock_fecha=isnull((select ISNULL(ax.stock_fecha,0) from almacenes_saldos ax where ax.codigo_producto=b.codigo_producto and ax.idalmacen='" & IdAlmacen & "' ),0) ,h.almacen ,ISNULL(k.codigo_compra,'NO DEFINIDO') AS codigo_compra,cantidad_requerida=(select isnull(sum(cantidad),0.00) from requerimiento_kardex_cabecera ax left join REQUERIMIENTO_KARDEX_DETALLE bx on ax.idrequerimiento=bx.idrequerimiento where ax.idalmacen='" & IdAlmacen & "' and bx.codigo_producto=b.codigo_producto),0.0 AS cantidad_solicitada,0.0 AS cantidad_orden_compra,0.0 AS saldo,ISNULL(b.flag_inafecto,'N') AS flag_inafecto,ISNULL(b.codigo_unimed,'') AS codigo_unimed " & _
        "FROM productos b LEFT JOIN m_unidadmedida c ON b.codigo_unimed=c.codigo_unimed " & _
        "LEFT JOIN familia_categorias d ON b.idcategoria=d.idcategoria " & _
        "LEFT JOIN familia_lineas e ON b.idcategoria=e.idcategoria AND b.idlinea=e.idlinea " & _
        "LEFT JOIN familia_sublineas f ON b.idcategoria=f.idcategoria AND b.idlinea=f.idlinea AND b.idsublinea=f.idsublinea " & _
        "LEFT JOIN m_marcas g ON b.codigo_marca=g.codigo_marca " & _
        "LEFT JOIN almacenes h ON h.idalmacen='" & IdAlmacen & "' left join almacenes_empresas i on h.idalmacen=i.idalmacen and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' LEFT JOIN productos_compras k ON b.codigo_producto=k.codigo_producto " & _
        "WHERE ISNULL(h.codigo_estado,'01')='01'  "
        If Filtro_Busqueda <> "" Then
            ' Tipo_Busqueda 1 matches on code, 2 on name and 3 on either. Any other value appends
            ' no text condition, even when Filtro_Busqueda is set.
            If Tipo_Busqueda = 1 Then
                Sql &= "AND (b.codigo_producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 2 Then
                Sql &= "AND (b.producto LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = 3 Then
                Sql &= "AND (b.codigo_producto LIKE '%' + @filtro + '%' OR b.producto LIKE '%' + @filtro + '%') "
            End If
        End If
        If Codigo_Categoria <> "" Then
            Sql &= "AND b.idcategoria=@idcategoria "
        End If
        ' The line and brand arrays are turned into SQL text by Definiciones.Concatenar against
        ' b.codigo_linea and b.codigo_marca, after all other conditions.
        Sql &= Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") & " " & Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "S") & " "
        Dim ObjetoDatos As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand
        Dim dt As DataTable
        Dim dcc As New DataColumn
        Try
            cmd = ObjetoDatos.GetSqlStringCommand(Sql)
            ' Parameters are added under the same tests that put @filtro and @idcategoria into the
            ' SQL text, so the two sets of checks must stay in step.
            If Filtro_Busqueda <> "" Then
                ObjetoDatos.AddInParameter(cmd, "@filtro", DbType.String, Filtro_Busqueda)
            End If
            If Codigo_Categoria <> "" Then
                ObjetoDatos.AddInParameter(cmd, "@idcategoria", DbType.String, Codigo_Categoria)
            End If
            cmd.CommandTimeout = 100000000
            dt = ObjetoDatos.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            ' As in the payables listing, "ok" is filled with False on every row and accepted, so
            ' the rows start as Unchanged.
            dcc = New DataColumn
            dcc.DataType = Type.GetType("System.Boolean")
            dcc.ColumnName = "ok"
            dt.Columns.Add(dcc)
            dt.AcceptChanges()
            Dim dr As DataRow
            For Each dr In dt.Rows
                dr("ok") = False
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            ' The caller receives a new Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
