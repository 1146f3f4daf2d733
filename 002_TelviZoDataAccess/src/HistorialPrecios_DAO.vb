Imports System.Data.SqlClient
Imports System.Configuration
Imports TelviZo.BusinessEntities

Public Class HistorialPrecios_DAO
    ''' <summary>
    ''' Each of these Shared fields is ThreadStatic, so every thread has its own copy, and each call
    ''' overwrites the copy left by the previous call on that thread.
    ''' </summary>
    <System.ThreadStatic()> Private Shared sql As String
    <System.ThreadStatic()> Private Shared tb As DataTable
    <System.ThreadStatic()> Private Shared cmd As System.Data.Common.DbCommand
    <System.ThreadStatic()> Private Shared db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

    ''' <summary>
    ''' Has no As clause, so callers get the DataTable typed as Object. Reads stored price-history
    ''' rows for one product within a date range, restricted to the company id configured in
    ''' AppSettings.
    ''' </summary>
    Public Function HistorialPreciosPorProductoPorFecha(ByVal codigo_producto As String, ByVal desde As Date, ByVal hasta As Date)
        ' The filters on columns of the order header alias a turn that left join into an effective
        ' inner join. When the header is null, codigo_estado NOT IN (...) is unknown, so history
        ' rows without a matching order are dropped. The detail join also matches @codigo, so an
        ' order holding that product on two detail lines returns the history row twice. Only the
        ' first eight characters of each MiFecha string are placed inline as date literals, and
        ' the company id is appended as raw text.
        sql = "select p.idOrden,('OC ' + dbo.FormatNum(a.numero_orden,'000000')) AS documento,fecha,p.codigo_producto ,g.descripcion_articulo,p.importe as precio_unitario,p.porc_descuento ,b.persona,m.abreviado,c.codigo_producto" & _
                " " & _
                "from compras_historial_precios p " & _
                "left join productos c on p.codigo_producto=c.codigo_producto " & _
                "left join compras_orden_cabecera  a on p.idorden=a.idorden " & _
                "left join compras_orden_detalle g on a.idorden=g.idorden  and g.codigo_producto = @codigo " & _
                "left join m_personas b on a.idpersona = b.idpersona " & _
                "left join m_moneda m on a.codigo_moneda = m.codigo_moneda where a.codigo_estado not in ('05','03','26')  and p.codigo_producto = @codigo" & _
                " and fecha between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "'  and a.idempresa = " & ConfigurationManager.AppSettings("idempresa")
        ' A new SqlDatabase is built from General.Conexion on every call and stored in the
        ' thread's shared field.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds. 100000000 seconds is about 1157 days, so the query
            ' effectively runs until it finishes.
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@codigo", SqlDbType.VarChar))
            ' A Nothing product code becomes an empty string rather than DBNull, so the query
            ' still runs and returns rows whose code is empty.
            cmd.Parameters("@codigo").Value = If(codigo_producto, "")
            ' ExecuteDataSet fills a DataSet, and only its first table, the result of the single
            ' SELECT, is returned.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message; the original exception
            ' type and stack trace are not kept.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Like the history query, but it reads straight from the order detail lines, so it also
    ''' returns quantity, line total, tax flag and project. Results are sorted by order number.
    ''' </summary>
    Public Function HistorialPreciosPorProductoPorFechaMostrarTodo(ByVal codigo_producto As String, ByVal desde As Date, ByVal hasta As Date)
        ' The date range here applies to the header's fecha_emision. As in the history query, the
        ' header filters exclude detail lines whose order header is missing.
        sql = "select g.idorden ,('OC ' + dbo.FormatNum(a.numero_orden,'000000')) AS documento,a.fecha_emision as fecha,g.codigo_producto ,g.descripcion_articulo,g.precio_unitario as precio_unitario ,g.porc_descuento ,b.persona ,m.abreviado ,c.codigo_producto ,a.incluye_impuesto ,n.proyecto ,g.cantidad ,g.precio_total from compras_orden_detalle g " & _
                "left join compras_orden_cabecera  a on g.idorden=a.idorden " & _
                "left join productos c on g.codigo_producto=c.codigo_producto " & _
                "left join m_personas b on a.idpersona = b.idpersona " & _
                "left join m_moneda m on a.codigo_moneda = m.codigo_moneda " & _
                "left join proyectos n on a.idproyecto=n.idproyecto  where a.codigo_estado not in ('05','03','26') and g.codigo_producto=@codigo" & _
                " and fecha_emision between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "' and a.idempresa=" & ConfigurationManager.AppSettings("idempresa") & "order by numero_orden "
        ' Same per-call connection setup as the history query.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@codigo", SqlDbType.VarChar))
            ' Nothing maps to an empty code, exactly as in the history query.
            cmd.Parameters("@codigo").Value = If(codigo_producto, "")
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per product bought in the given currency and date range, showing its first
    ''' and last order, price, supplier and date. An idpersona of 0 means all suppliers.
    ''' </summary>
    Public Function TendenciaPrecios(ByVal desde As Date, ByVal hasta As Date, ByVal idpersona As Integer, ByVal codigo_producto As String, ByVal codigo_moneda As String, ByVal filtro As String) As DataTable
        ' Each correlated subquery takes TOP 1 by numero_orden, descending for the ultimo_*
        ' columns and ascending for the inicial_* columns. For example, if a product appears on
        ' orders 120, 135 and 150 in range, ultimo_precio comes from 150 and inicial_precio from
        ' 120. The ordering uses order numbers, not dates. precio_promedio is always 0. The outer
        ' joins produce one row per detail line, and DISTINCT collapses them because every
        ' selected value depends only on the product, given the fixed currency. A nonzero
        ' idpersona is written inline into every subquery.
        sql = "select distinct " & _
                " a.codigo_producto ,b.descripcion_articulo " & _
                ",ultima_fecha=(select top 1 CONVERT(datetime,fecha_emision,103) " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden desc) " & _
                ",ultimo_precio=(select top 1 precio_unitario " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden desc) " & _
                ",ultimo_proveedor=(select top 1 x3.persona  " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "left join m_personas x3 on x1.idpersona = x3.idpersona " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden desc) " & _
                ",ultima_orden=(select top 1 x1.numero_orden  " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden desc) " & _
                ",inicial_precio=(select top 1 precio_unitario " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden asc) " & _
                ",inicial_proveedor=(select top 1 x3.persona  " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "left join m_personas x3 on x1.idpersona = x3.idpersona " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden asc) " & _
                ",inicial_orden=(select top 1 x1.numero_orden  " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden asc) " & _
                ",inicial_fecha=(select top 1 CONVERT(datetime,fecha_emision,103)  " & _
                " from compras_orden_cabecera x1 " & _
                "left join compras_orden_detalle x2 on x1.idorden = x2.idorden " & _
                "where " & IIf(idpersona = 0, "", "x1.idpersona=" & idpersona & " and ") & " x1.fecha_emision between @1 and @2 " & _
                " and x1.idempresa=@3 and x1.codigo_moneda=@4" & _
                " and x2.codigo_producto=a.codigo_producto order by numero_orden asc) " & _
                ",precio_promedio=0" & _
                ",moneda=e.abreviado " & _
                ",unidad=f.abreviado " & _
                "from productos a " & _
                "left join compras_orden_detalle b on a.codigo_producto=b.codigo_producto " & _
                "left join compras_orden_cabecera c on b.idorden=c.idorden " & _
                "left join m_personas d on c.idpersona = d.idpersona " & _
                "left join m_moneda e on c.codigo_moneda = e.codigo_moneda " & _
                "left join m_unidadmedida f on a.codigo_unimed = f.codigo_unimed " & _
                "where a.codigo_estado not in ('05','03','26') " & _
                "and c.fecha_emision between @1 and @2 " & _
                " and c.idempresa=@3 and c.codigo_moneda=@4"
        ' filtro is appended verbatim as SQL, so it must be a valid condition over the outer
        ' aliases a through f.
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If
        ' This check uses > 0 while the subqueries use = 0, so a negative idpersona narrows only
        ' the subqueries and not the outer rows.
        If idpersona > 0 Then
            sql = sql & " and c.idpersona=" & idpersona
        End If
        ' In VB, Nothing <> "" is False, so a Nothing code is treated the same as an empty one and
        ' selects all products.
        If codigo_producto <> "" Then
            sql = sql & " and b.codigo_producto=@5"
        End If

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' @1 and @2 receive the full MiFecha strings, unlike the other two queries, which cut
            ' them to eight characters.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = TelviZo.BusinessEntities.Definiciones.MiFecha(desde)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = TelviZo.BusinessEntities.Definiciones.MiFecha(hasta)
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            ' The AppSettings value is a string; the Int parameter converts it when the command
            ' executes.
            cmd.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")
            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
            cmd.Parameters("@4").Value = codigo_moneda
            ' This must use the same condition as the check that added @5 to the SQL, so the
            ' parameter exists only when the text references it.
            If codigo_producto <> "" Then
                cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                cmd.Parameters("@5").Value = codigo_producto
            End If
            ' Returns the first table, or an empty table when no product has orders matching the
            ' filters.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' As in the other methods, only the message of the original exception is passed on.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
End Class
