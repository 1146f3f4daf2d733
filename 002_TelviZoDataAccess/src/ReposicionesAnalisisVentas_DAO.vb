Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class ReposicionesAnalisisVentas_DAO

    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim sqlstring As String = "" & _
            "select b.marca as marca_tienda, a.codigo_tienda, c.local, d.linea, b1.marca, e.item, a.coleccion, a.codigo_producto, " & _
            " f.producto, a.venta_s0, a.venta_s1, a.venta_s2, a.venta_s3, a.venta_s4, a.parametro_venta , g.categoria," & _
            " fecha_registro=convert(char(16),a.fecha_registro ,120) " & _
            "   from REPOSICIONES_ANALISIS_VENTA a  with(nolock) " & _
            " left join M_MARCAS b  with(nolock) on a.CODIGO_MARCA_TIENDA=b.CODIGO_MARCA " & _
            " left join M_MARCAS b1  with(nolock) on a.CODIGO_MARCA_PRODUCTO=b1.CODIGO_MARCA " & _
            "  left join reposiciones_local c  with(nolock) on a.IDLOCAL = c.IDLOCAL " & _
            " left join FAMILIA_LINEAS d  with(nolock) on a.IDLINEA = d.IDLINEA " & _
            " left join CARACTERISTICAS_ITEMS e  with(nolock) on a.IDITEM_TEMPORADA = e.IDITEM " & _
            " left join PRODUCTOS f with(nolock)  on a.CODIGO_PRODUCTO = f.CODIGO_PRODUCTO " & _
            " left join FAMILIA_CATEGORIAS g  with(nolock) ON a.IDCATEGORIA =g.IDCATEGORIA " & _
            " where 1=1 "

        If Filtro <> "" Then
            sqlstring = sqlstring & " and  " & Filtro
        End If
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd = db.GetSqlStringCommand(sqlstring)
        Try
            ' CommandTimeout is measured in seconds, so this value lets the query run with
            ' practically no time limit.
            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the message text of the original
            ' failure.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
