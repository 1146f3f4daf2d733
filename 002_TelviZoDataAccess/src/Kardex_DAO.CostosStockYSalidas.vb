Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Kardex_DAO
    ''' <summary>
    ''' Asks the database function OBTIENECOSTOFECHA for a product's cost at the current date, for
    ''' the company in the "idempresa" app setting and the given warehouse, with the last argument
    ''' fixed as '01'. Company and warehouse go into the SQL text and the product code goes in as a
    ''' parameter. The function returns 0 when the database returns NULL, and any failure is
    ''' rethrown with only its message.
    ''' </summary>
    Public Shared Function buscarCostoPorProducto(ByVal codigo_producto As String, ByVal idalmacen As Integer) As Decimal
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Decimal
        Try
            sql = "(select dbo.OBTIENECOSTOFECHA(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "," & idalmacen & ",GETDATE(),@codigo_producto,'01'))"
            command = db.GetSqlStringCommand(sql)
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_producto", SqlDbType.VarChar))
            command.Parameters("@codigo_producto").Value = If(codigo_producto, "")
            ' ExecuteScalar runs twice, once for the DBNull test and once for the value, so the
            ' function is evaluated in two round trips. The value is then converted to Decimal.
            result = IIf(IsDBNull(db.ExecuteScalar(command)), 0, db.ExecuteScalar(command))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Works like buscarCostoPorProducto but calls ObtieneCostoKardex. It passes the current year,
    ''' the current date, the warehouse, the product and the requested currency. A null result
    ''' becomes 0.
    ''' </summary>
    Public Shared Function buscarCostoPorProductoMoneda(ByVal codigo_producto As String, ByVal idalmacen As Integer, ByVal codigo_moneda As String) As Decimal
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Decimal
        Try
            sql = "(select dbo.ObtieneCostoKardex(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ",YEAR(GETDATE()),GETDATE(),"
            ' The integer warehouse id is joined into the SQL text as a number; product and
            ' currency stay parameters, and a Nothing argument for either is sent as an empty
            ' string.
            sql += idalmacen & ",@codigo_producto,@codigo_moneda))"
            command = db.GetSqlStringCommand(sql)
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_producto", SqlDbType.VarChar))
            command.Parameters("@codigo_producto").Value = If(codigo_producto, "")
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_moneda", SqlDbType.VarChar))
            command.Parameters("@codigo_moneda").Value = If(codigo_moneda, "")
            result = IIf(IsDBNull(db.ExecuteScalar(command)), 0, db.ExecuteScalar(command))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Reads stock_fecha for one warehouse, product and company from almacenes_saldos. isnull turns
    ''' a null stock into 0, and when no row matches, ExecuteScalar returns Nothing, which VB
    ''' converts to 0 on assignment to the Decimal.
    ''' </summary>
    Public Shared Function buscarStock(ByVal codigo_producto As String, ByVal idalmacen As Integer) As Decimal
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Decimal = 0.0

        Try
            command = db.GetSqlStringCommand("select isnull(stock_fecha,0) from almacenes_saldos  with(nolock) where idalmacen=@1 and codigo_producto=@2 and idempresa=@3")
            command.CommandTimeout = 100000000

            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            command.Parameters("@1").Value = idalmacen

            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            command.Parameters("@2").Value = codigo_producto

            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.Int))
            ' The company id is an app-setting string placed into an Int parameter, so it must
            ' hold a whole number or the command fails when it runs.
            command.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")

            result = db.ExecuteScalar(command)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result

    End Function
    ''' <summary>
    ''' Returns one row for each saldo of the product, with quantity, warehouse name and company
    ''' name. The left joins keep a saldo whose warehouse or company is not found and leave those
    ''' names null. When flag_corporativo is False the rows are limited to the configured company;
    ''' when it is True every company is included.
    ''' </summary>
    Public Shared Function buscarStockPorEmpresa(ByVal codigo_producto As String, ByVal flag_corporativo As Boolean) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim dt As DataTable
        Try
            sql = "select cantidad=isnull(stock_fecha,0),almacen,c.empresa" & _
                " from almacenes_saldos a  with(nolock)" & _
                " left join almacenes b  with(nolock) on a.idalmacen = b.idalmacen" & _
                " left join empresas c  with(nolock) on a.idempresa = c.idempresa" & _
                " where codigo_producto=@codigo_producto"

            If Not flag_corporativo Then
                ' The company id is written into the SQL text as a quoted literal.
                sql = sql & " and a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"
            End If
            command = db.GetSqlStringCommand(sql)
            command.CommandTimeout = 100000000
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_producto", SqlDbType.VarChar))
            command.Parameters("@codigo_producto").Value = If(codigo_producto, "")
            dt = db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Computes available stock as the stock at date minus the quantity held in separations minus
    ''' the quantity already dispatched. Held stock is the separated quantity less the returned
    ''' quantity, for separations in this warehouse and company whose state is not '05'. Dispatched
    ''' stock counts SEPARACIONES_DESPACHO rows whose kardex state is not '05', for separations in
    ''' this warehouse. Example: stock 100, separated 30 with 5 returned, dispatched 10 gives 100 −
    ''' 25 − 10 = 65. No stock row makes the difference NULL, and a product missing from productos
    ''' gives no row; both return 0.
    ''' </summary>
    Public Shared Function buscarStockDisponible(ByVal codigo_producto As String, ByVal idalmacen As Integer) As Decimal
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand

        Dim sql As String
        Dim result As Decimal = 0.0

        Try
            sql = "select disponible=(select stock_fecha from VW_STOCKALAFECHA_COSTOS  with(nolock) where idalmacen='" & idalmacen & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and codigo_producto=a.codigo_producto)-" & _
                "(isnull(( select sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0)  from separaciones_cabecera ax  with(nolock)" & _
                " left join separaciones_Detalle bx  with(nolock) on ax.idseparacion=bx.idseparacion" & _
                " left join SEPARACIONES_DEVOLUCION dx  with(nolock) on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO " & _
                " where ax.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' " & _
                " and ax.idalmacen='" & idalmacen & "' " & _
                " and ax.codigo_estado<>'05' " & _
                " and bx.codigo_producto=a.codigo_producto),0)" & _
                " - isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1  with(nolock) left join cabecera_kardex x2  with(nolock) on x1.idkardex=x2.idkardex left join separaciones_cabecera x3  with(nolock) on x1.idseparacion=x3.idseparacion where x2.codigo_estado<>'05' and x1.codigo_producto = a.codigo_producto  and x3.idalmacen='" & idalmacen & "' ),0)" & _
                 ") FROM productos a  with(nolock) where codigo_producto=@2 "

            command = db.GetSqlStringCommand(sql)
            command.CommandTimeout = 100000000

            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            command.Parameters("@1").Value = idalmacen

            ' @2 carries the product code for the outer WHERE on productos.
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            command.Parameters("@2").Value = codigo_producto

            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.Int))
            command.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")

            ' A NULL result becomes 0.0. As in the cost lookups, the query runs twice.
            result = IIf(IsDBNull(db.ExecuteScalar(command)), 0.0, db.ExecuteScalar(command))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Sets codigo_estado on one cabecera_kardex row. When the caller passes a transaction, the
    ''' update runs inside it and committing or rolling back is left to the caller. Otherwise the
    ''' function opens its own transaction on a new connection and commits only when exactly one row
    ''' changed. It returns True only in that one-row case.
    ''' </summary>
    Public Shared Function cambiaEstado(ByVal idkardex As Integer, ByVal codigo_estado As String, ByVal glosa As String, Optional ByVal transaccion As System.Data.Common.DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim correcto As Boolean = False
        Dim cant As Integer
        cambiaEstado = False
        Using conn As System.Data.Common.DbConnection = db.CreateConnection
            conn.Open()
            Dim tx As System.Data.Common.DbTransaction
            If Not IsNothing(transaccion) Then
                tx = transaccion
            Else
                tx = conn.BeginTransaction()
            End If
            Try
                cant = 0
                ' The integer idkardex is written into the SQL text; the state code is a
                ' parameter, and Nothing is sent as an empty string.
                sql = "update cabecera_kardex set codigo_estado = @codigo_estado where idkardex=" & idkardex
                command = db.GetSqlStringCommand(sql)
                command.CommandTimeout = 100000000
                command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_estado", SqlDbType.VarChar))
                command.Parameters("@codigo_estado").Value = If(codigo_estado, "")
                ' Exactly one affected row counts as success, so an unknown id (0 rows) gives
                ' False and rolls back the function's own transaction.
                If db.ExecuteNonQuery(command, tx) = 1 Then
                    correcto = True
                    If IsNothing(transaccion) Then
                        tx.Commit()
                    End If
                Else
                    correcto = False
                    If IsNothing(transaccion) Then
                        tx.Rollback()
                    End If
                End If
            Catch ex As Exception
                ' Only a transaction this function started is rolled back here; a caller's
                ' transaction is left for the caller. The error is rethrown with only its message.
                If IsNothing(transaccion) Then
                    tx.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return correcto
    End Function
    ''' <summary>
    ''' Lists every kardex header of the configured company with person, currency, state, movement
    ''' and warehouse names, ordered by numero_documento. documento joins the document abbreviation
    ''' with a number formatted by dbo.FormatNum using mask '0000000'. For document '005' a series
    ''' part with mask '000' and a dash is added in between. The query does not use idorden.
    ''' </summary>
    Public Shared Function traerCabeceraPorOC(ByVal idorden As Integer) As DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim command As System.Data.Common.DbCommand

        ' For document '005', cantidad sums detalle_kardex by idkardex, or by idguia when
        ' flag_consignacion is not 'N'. For other documents it is 0.0 in state '05' and the
        ' idkardex sum otherwise. almacen_origen and almacen_destino come from the warehouse of
        ' the linked origin or destination kardex, and almacen_destino2 comes straight from
        ' idalmacen_destino when it is above 0. Each CASE without ELSE yields NULL.
        sql = "SELECT a.idkardex,b.persona,a.fecha,d.abreviado AS mon,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento," & _
            "ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado," & _
            "cantidad=(case when a.codigo_documento='005' then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idguia) end else case when a.codigo_estado='05'  then 0.0  else (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex)end end ) ," & _
            "numero_documento_factura ," & _
            "a.codigo_documento ," & _
            "documento_referencia=(select documento from documentos dx  with(nolock) where dx.codigo_documento = a.codigo_documento_factura) ," & _
            "glosa," & _
            "flag_separacion=isnull(flag_separacion,'N')," & _
            "flag_consignacion=isnull(a.flag_consignacion,'N') ," & _
            "a.idalmacen ," & _
            "a.idkardex_consignacion ," & _
            "idkardex_destino=isnull(a.idkardex_destino,0) " & _
            " ,idkardex_origen=isnull(a.idkardex_origen,0) " & _
            " ,idalmacen_destino," & _
            "almacen_origen=case when isnull(a.idkardex_origen,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_origen)) end ," & _
            "almacen_destino=case when isnull(a.idkardex_destino,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_destino)) end ," & _
            "almacen_destino2=case when isnull(a.idalmacen_destino,0)>0 then (select almacen from almacenes  with(nolock) where idalmacen=a.idalmacen_destino)  end" & _
            " FROM cabecera_kardex a  with(nolock)" & _
            " LEFT JOIN m_personas b  with(nolock) ON a.idpersona=b.idpersona" & _
            " LEFT JOIN documentos c  with(nolock) ON a.codigo_documento=c.codigo_documento" & _
            " LEFT JOIN m_moneda d  with(nolock) ON a.codigo_moneda=d.codigo_moneda" & _
            " LEFT JOIN m_estados e  with(nolock) ON a.codigo_estado=e.codigo_estado" & _
            " LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento=g.idmovimiento" & _
            " LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen " & _
            " WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "

        sql = sql & " order by numero_documento "
        command = db.GetSqlStringCommand(sql)
        Try
            command.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Runs everything in one transaction. It creates an audit header with Auditoria_DAO.Nuevo when
    ''' idauditoria is 0, logs a modification movement, then updates costo_movimiento,
    ''' costo_movimientod and precio_unitario in detalle_kardex for each TBPE row, keyed by product
    ''' and kardex. TBPE must have those five columns.
    ''' </summary>
    Public Shared Function recalculaCostosPorImportacion(ByVal TBPE As System.Data.DataTable, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String = ""
        Dim correcto As Boolean = False
        recalculaCostosPorImportacion = False
        Using conn As System.Data.Common.DbConnection = db.CreateConnection
            conn.Open()
            Dim tx As System.Data.Common.DbTransaction = conn.BeginTransaction()
            Try
                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("cabecera_kardex", tx)
                End If
                ' If no audit id is obtained, or Nuevo_Movimientos returns False, neither Commit
                ' nor Rollback is called here and the function returns False.
                If idauditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, TelviZo.BusinessEntities.ACCION.Modificacion, "SE ACTUALIZARON LOS COSTOS DESDE IMPORTACIÓN", tx) Then
                        Dim filas As Integer = 0
                        sql = " update detalle_kardex " & _
                                    "set costo_movimiento=@costo_movimiento" & _
                                    ", costo_movimientod=@costo_movimientod" & _
                                    ", precio_unitario=@precio_unitario " & _
                                    "where codigo_producto=@codigo_producto and idkardex=@idkardex"
                        For Each row As DataRow In TBPE.Rows
                            ' A new command per row is needed because each row brings its own
                            ' parameter values; the SqlParameter type is taken from each value.
                            command = db.GetSqlStringCommand(sql)
                            command.CommandTimeout = 100000000
                            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@costo_movimiento", row.Item("costo_movimiento")))
                            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@costo_movimientod", row.Item("costo_movimientod")))
                            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@precio_unitario", row.Item("precio_unitario")))
                            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_producto", row.Item("codigo_producto")))
                            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idkardex", row.Item("idkardex")))
                            filas += db.ExecuteNonQuery(command, tx)
                        Next
                        ' One updated row in total is enough to commit. For example, with 3 TBPE
                        ' rows of which only 1 matches, filas is 1, so the change commits and the
                        ' other two are silently skipped. When nothing matches, the function rolls
                        ' back.
                        If filas >= 1 Then
                            correcto = True
                            tx.Commit()
                        Else
                            correcto = False
                            tx.Rollback()
                        End If
                    End If
                End If
            Catch ex As Exception
                tx.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return correcto
    End Function
    ''' <summary>
    ''' Lists the configured company's kardex headers whose detalle quantity is still above the
    ''' quantity invoiced. Invoiced quantity counts detalle_kardex_facturacion rows whose
    ''' cabecera_documento exists and whose state is not '05'. Each row also carries
    ''' cantidad_facturada, cantidad_por_facturar and the idpedido of the linked reposition, which
    ''' is null when there is none. Example: detalle total 10 and invoiced 4 gives facturada 4 and
    ''' por facturar 6, so the row is listed; invoiced 10 leaves 0, so it is not.
    ''' </summary>
    Public Shared Function salidasPorFacturarMayorista(ByVal IdAlmacen As Integer, ByVal Filtro As String) As System.Data.DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim command As System.Data.Common.DbCommand

        ' The WHERE on bx.codigo_estado also drops facturacion rows that have no matching
        ' cabecera_documento, because a NULL state fails the <> test.
        sql = "SELECT a.idkardex,b.persona,a.idpersona,a.fecha,d.abreviado AS mon,a.codigo_moneda ,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento," & _
         "ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado," & _
         "cantidad=(case when a.codigo_documento='005' then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock) WHERE a.idkardex=f.idguia) end else case when a.codigo_estado='05'  then 0.0  else (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock)  WHERE a.idkardex=f.idkardex)end end ) ,a.glosa,a.idalmacen ,a.codigo_moneda ," & _
         "cantidad_facturada=isnull((select sum(cantidad) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0) ," & _
         "cantidad_por_facturar=isnull((select sum(cantidad) from detalle_kardex ax WITH (nolock) where ax.idkardex=a.idkardex)-isnull((select sum(cantidad) from detalle_kardex_facturacion ax  WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0),0) ," &
         "rc.idpedido" &
         " FROM cabecera_kardex a  with(nolock) LEFT JOIN m_personas b  with(nolock) ON a.idpersona = b.idpersona" & _
         " LEFT JOIN documentos c  with(nolock) ON a.codigo_documento = c.codigo_documento" & _
         " LEFT JOIN m_moneda   d  with(nolock) ON a.codigo_moneda = d.codigo_moneda" & _
         " LEFT JOIN m_estados  e  with(nolock) ON a.codigo_estado = e.codigo_estado" & _
         " LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento = g.idmovimiento" & _
         " LEFT JOIN almacenes  h  with(nolock) ON a.idalmacen = h.idalmacen " &
         " LEFT JOIN REPOSICIONES_CABECERA rc With(NoLock) ON rc.IDREPOSICION = a.IDREPOSICION " &
         " WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and isnull((select sum(cantidad) from detalle_kardex WITH (nolock) where idkardex=a.idkardex)-(select isnull(sum(cantidad),0) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx  with(nolock) on ax.idtransaccion = bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0)>0 "

        ' A warehouse id of 0 or below means all warehouses.
        If IdAlmacen > 0 Then
            sql = sql & " AND a.idalmacen='" & IdAlmacen & "' "
        End If
        ' Filtro is appended after AND as raw SQL, so it must be a complete condition over the
        ' aliases used in this query.
        If Filtro <> "" Then
            sql = sql & " AND " & Filtro
        End If

        sql = sql & " order by numero_documento "
        command = db.GetSqlStringCommand(sql)
        Try
            command.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Applies the same selection and columns as salidasPorFacturarMayorista, but returns vendedor
    ''' instead of idpedido. vendedor is found through cabecera_kardex, reposiciones_cabecera,
    ''' pedido_cabecera and clientes_vendedores, and is NULL when any link in that chain is missing.
    ''' </summary>
    Public Shared Function salidasPorFacturar(ByVal IdAlmacen As Integer, ByVal Filtro As String) As System.Data.DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim command As System.Data.Common.DbCommand

        sql = "SELECT a.idkardex,b.persona,a.idpersona,a.fecha,d.abreviado AS mon,a.codigo_moneda ,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento," & _
        "ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado," & _
        "cantidad=(case when a.codigo_documento='005' then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock) WHERE a.idkardex=f.idguia) end else case when a.codigo_estado='05'  then 0.0  else (SELECT SUM(f.cantidad) FROM detalle_kardex f WITH (nolock)  WHERE a.idkardex=f.idkardex)end end ) ,glosa,a.idalmacen ,a.codigo_moneda ," & _
        "cantidad_facturada=isnull((select sum(cantidad) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0) ," & _
        "cantidad_por_facturar=isnull((select sum(cantidad) from detalle_kardex ax WITH (nolock) where ax.idkardex=a.idkardex)-isnull((select sum(cantidad) from detalle_kardex_facturacion ax  WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0),0) , vendedor = (select v.vendedor " &
        " from cabecera_kardex ck with (nolock) " &
        " inner join reposiciones_cabecera rc with (nolock) on ck.idreposicion= rc.idreposicion " &
        " inner join pedido_cabecera pc  with (nolock) on pc.idpedido = rc.idpedido " &
        " inner join clientes_vendedores v with (nolock) on v.idvendedor = pc.idvendedor " &
        " where ck.IDKARDEX = a.IDKARDEX) " &
        "FROM cabecera_kardex a  with(nolock) LEFT JOIN m_personas b  with(nolock) ON a.idpersona=b.idpersona" & _
        " LEFT JOIN documentos c  with(nolock) ON a.codigo_documento=c.codigo_documento" & _
        " LEFT JOIN m_moneda d  with(nolock) ON a.codigo_moneda=d.codigo_moneda" & _
        " LEFT JOIN m_estados e  with(nolock) ON a.codigo_estado=e.codigo_estado" & _
        " LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento=g.idmovimiento" & _
        " LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen " & _
        " WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and isnull((select sum(cantidad) from detalle_kardex WITH (nolock) where idkardex=a.idkardex)-(select isnull(sum(cantidad),0) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx  with(nolock) on ax.idtransaccion = bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=a.idkardex),0)>0"

        If IdAlmacen > 0 Then
            sql = sql & "AND a.idalmacen='" & IdAlmacen & "' "
        End If
        ' Filtro is appended after AND as raw SQL, the same way as in salidasPorFacturarMayorista.
        If Filtro <> "" Then
            sql = sql & "AND " & Filtro
        End If

        sql = sql & " order by numero_documento "
        command = db.GetSqlStringCommand(sql)
        Try
            command.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the invoiced quantity per product for one kardex, counting only facturacion rows
    ''' whose cabecera_documento exists and whose state is not '05'. A product with nothing invoiced
    ''' is absent from the table rather than listed with 0.
    ''' </summary>
    Public Shared Function ItemsFacturadosPorIDKardex(ByVal idkardex As Integer) As DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim command As System.Data.Common.DbCommand
        sql = "select codigo_producto,cantidad=isnull(sum(cantidad),0) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=@1 group by codigo_producto "
        command = db.GetSqlStringCommand(sql)
        Try
            command.CommandTimeout = 100000000
            command.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            command.Parameters("@1").Value = idkardex

            dt = db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
End Class
