Imports System.Data
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Drawing
Imports System.Configuration
Imports Utilitarios
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Returns the kardex lines tied to distribution orders, leaving out headers in status '05' and
    ''' those with iddistribucion 0. Documents 005 and 008 are labelled '1. SALIDA' and 040 and 007
    ''' are labelled '2. INGRESO'; any other document code gets a NULL tipo_movimiento. The
    ''' botellas, cajas, saldo, stock and consolidado columns always come back as constant zeros.
    ''' </summary>
    Public Shared Function analisisLiquidacionPorOD(ByVal iddistribucion As Integer, ByVal filtro As String) As DataTable

        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        ' usuario_creador is the name from the first audit movement with idestado 1 for the
        ' header's idauditoria. vendedor is resolved through the distribution order header, and
        ' estado_od comes from that order's codigo_estado. Every join is a LEFT JOIN, so a product
        ' or category without a match still yields a row, with 'NO DEFINIDO' in the text columns.
        Dim strSQL As String = "select " & _
                                "dbo.formatNum(numero_documento,'000000') as numero_documento " & _
                                " ,e.abreviado as tipo_documento " & _
                                " ,a.nombre as persona " & _
                                " ,a.fecha as fecha_emision " & _
                                " ,usuario_creador=(select top 1 nombre from auditoria_movimientos au " & _
                                " with(nolock) left join sys_usuarios b " & _
                                " with(nolock) on au.usuario=b.codigo_usuario where au.idauditoria = a.idauditoria and idestado=1) " & _
                                " ,b.codigo_producto,cantidad,c.producto " & _
                                " ,tipo_movimiento=(case when a.codigo_documento='005' or a.codigo_documento='008'  then '1. SALIDA' else case when a.codigo_documento = '040' OR a.codigo_documento='007' then '2. INGRESO' end end) " & _
                                " ,isnull(f.categoria,'NO DEFINIDO') as categoria " & _
                                " ,dbo.formatnum(f.idcategoria,'0') + ' - ' + isnull(f.categoria,'NO DEFINIDO') as categoria2 " & _
                                " ,isnull(g.linea,'NO DEFINIDO') as linea " & _
                                " ,isnull(h.sublinea,'NO DEFINIDO') as sublinea " & _
                                ",i.abreviado as unidad_medida " & _
                                ",0 as botellas " & _
                                ",0 as cajas,b.cantidad,b.codigo_unimed " & _
                                ",0 as saldo_cajas " & _
                                ",0 as saldo_botellas,a.iddistribucion " & _
                                ",stock_cajas=0 " & _
                                ",stock_botellas=0 " & _
                                ",idalmacen " & _
                                ",estado_od=(select estado from m_estados ex " & _
                                " with(nolock) where ex.codigo_estado = j.codigo_estado) " & _
                                ",vendedor=(select vendedor from CLIENTES_VENDEDORES " & _
                                " with(nolock) where IDVENDEDOR=(select idvendedor from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA " & _
                                " with(nolock) where iddistribucion=a.iddistribucion))" & _
                                ",consolidado=0.0 " & _
                                ",c.idcategoria " & _
                                 ",c.producto2 " & _
                                 ",cast(c.codigo_barras as int) as codigo_barras " & _
                                 " from cabecera_kardex a  " & _
                                 " with(nolock) left join detalle_kardex b " & _
                                 " with(nolock) on a.idkardex = b.idkardex left join productos c " & _
                                 " with(nolock) on b.codigo_producto = c.codigo_producto " & _
                                 " left join documentos e " & _
                                 " with(nolock) on a.codigo_documento=e.codigo_documento " & _
                                 " left join familia_categorias f " & _
                                 " with(nolock) on c.idcategoria=f.idcategoria " & _
                                 " left join familia_lineas g " & _
                                 " with(nolock) on c.idlinea = g.idlinea and g.idcategoria=f.idcategoria " & _
                                 " left join familia_sublineas h " & _
                                 " with(nolock) on c.idsublinea = h.idsublinea and h.idlinea=g.idlinea " & _
                                 " left join m_unidadmedida i " & _
                                 " with(nolock) on c.codigo_unimed = i.codigo_unimed" & _
                                 " left join INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA j " & _
                                 " with(nolock) on a.iddistribucion = j.iddistribucion" & _
                                 " where a.codigo_estado<>'05' and a.iddistribucion<>0 "


        ' A nonzero id limits the result to that one order. Zero keeps every header whose
        ' iddistribucion is non-empty, on top of the "<>0" condition already in the base query.
        If iddistribucion <> 0 Then
            strSQL &= " and a.iddistribucion='" & iddistribucion & "' "
        Else
            strSQL &= " and isnull(a.iddistribucion,'')<>'' "
        End If

        ' filtro is appended verbatim after " and ", so it must be a complete SQL condition on the
        ' query's aliases. For example, "b.codigo_producto='10'" becomes "... and
        ' b.codigo_producto='10'". An empty string adds nothing.
        If filtro <> "" Then
            strSQL &= " and " & filtro
        End If

        ' Casting codigo_producto to int sorts codes numerically, so '9' comes before '10'. This
        ' requires every matching product code to be numeric, or the cast raises an error.
        ' codigo_barras is cast to int in the select list as well.
        strSQL &= " order by categoria,c.codigo_barras,cast(b.codigo_producto as int) asc"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            ' CommandTimeout is in seconds, so the query in practice never times out on the client
            ' side.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message is passed on, in a new Exception. The original exception type and
            ' stack are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes each row's idguia onto the detail_kardex lines that match the row's idkardex and
    ''' codigo_producto. The table must have those three columns. Every update goes into one batch
    ''' that is sent once, with no transaction.
    ''' </summary>
    Public Shared Function actualizaReferenciaConsignacion(ByVal tbx As DataTable) As Boolean

        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim editado As Boolean = False
        Dim strSQL As String = ""
        Dim parametros As New List(Of SqlParameter)
        Dim i As Integer = 0
        For Each fila As DataRow In tbx.Rows
            ' Parameter names carry the row index, so two rows give @g0, @k0 and @p0, then @g1,
            ' @k1 and @p1. The trailing space separates one UPDATE from the next in the batch.
            strSQL &= "update  detalle_kardex set idguia=@g" & i & " where idkardex=@k" & i & " and codigo_producto=@p" & i & " "
            parametros.Add(New SqlParameter("@g" & i, fila("idguia").ToString()))
            parametros.Add(New SqlParameter("@k" & i, fila("idkardex").ToString()))
            parametros.Add(New SqlParameter("@p" & i, fila("codigo_producto").ToString()))
            i += 1
        Next
        ' An empty table sends nothing to the database and returns False.
        If strSQL = "" Then Return editado
        cmd = db.GetSqlStringCommand(strSQL)
        cmd.CommandTimeout = 100000000
        For Each parametro As SqlParameter In parametros
            cmd.Parameters.Add(parametro)
        Next
        ' For a batch, ExecuteNonQuery returns the affected rows summed over all the updates. The
        ' result is therefore True as soon as any single row matched, even if other rows matched
        ' nothing.
        If db.ExecuteNonQuery(cmd) >= 1 Then
            editado = True
        End If
        Return editado
    End Function

    'Eliminar Kardex con transacción

    Public Shared Function EliminaDocumento(ByVal idkardex As Integer, ByVal transacion As System.Data.Common.DbTransaction) As Boolean

        ' Removes a kardex document inside the caller's transaction, so committing or rolling back
        ' is left to the caller. It returns True when any of the five deletes removed a row.
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim eliminado As Boolean = False
        Dim strSQL As String = ""
        ' Deletes run from the dependent tables first (valuation, dispatch separations, billing
        ' detail, detail) and end with cabecera_kardex. This way the header is only removed after
        ' the rows that reference its idkardex.
        strSQL = "" & _
                 "delete from kardex_valorizado where idkardex=@1;" & _
                 "delete from separaciones_despacho where idkardex=@1;" & _
                 "DELETE FROM DETALLE_KARDEX_FACTURACION WHERE IDKARDEX=@1;" & _
                 "delete from detalle_kardex where idkardex=@1;" & _
                 "delete from cabecera_kardex where idkardex=@1; "
        cmd = db.GetSqlStringCommand(strSQL)
        cmd.CommandTimeout = 100000000

        ' The single Int parameter @1 is shared by all five statements in the batch.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idkardex

        ' The command runs on the transaction's connection. db is used here only to build and
        ' execute the command.
        If db.ExecuteNonQuery(cmd, transacion) >= 1 Then
            eliminado = True
        End If
        Return eliminado
    End Function

    'Eliminar Kardex General
    Public Shared Function EliminaDocumento(ByVal idkardex As Integer) As Boolean

        ' Does the same five deletes without a transaction. Each statement therefore commits on
        ' its own, and an error in a later delete leaves the earlier ones in effect. Use the
        ' overload that takes a transaction when all five must succeed together.
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim eliminado As Boolean = False
        Dim strSQL As String = ""
        strSQL = "" & _
                 "delete from kardex_valorizado where idkardex=@1;" & _
                 "delete from separaciones_despacho where idkardex=@1;" & _
                 "DELETE FROM DETALLE_KARDEX_FACTURACION WHERE IDKARDEX=@1;" & _
                 "delete from detalle_kardex where idkardex=@1;" & _
                 "delete from cabecera_kardex where idkardex=@1; " & _
                 ""
        cmd = db.GetSqlStringCommand(strSQL)

        cmd.CommandTimeout = 100000000

        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idkardex

        If db.ExecuteNonQuery(cmd) >= 1 Then
            eliminado = True
        End If
        Return eliminado
    End Function


    ''' <summary>
    ''' Removes only the detail lines of a document. The header and the valuation, dispatch and
    ''' billing rows stay in place. It returns False when the document had no detail lines.
    ''' </summary>
    Public Shared Function eliminaDetalles(ByVal idkardex As Integer) As Boolean

        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim eliminado As Boolean = False
        Dim strSQL As String = ""
        strSQL = "delete from detalle_kardex where idkardex = @1"
        cmd = db.GetSqlStringCommand(strSQL)
        cmd.CommandTimeout = 100000000

        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idkardex

        If db.ExecuteNonQuery(cmd) >= 1 Then
            eliminado = True
        End If
        Return eliminado
    End Function

    ''' <summary>
    ''' The idkardex argument is compared with detalle_kardex.idguia, not with idkardex. The result
    ''' is the lines of consignment documents (flag_consignacion 'S', code 008) that point to that
    ''' guide. Stock is read from almacenes_saldos for the given warehouse and the company set in
    ''' idempresa.
    ''' </summary>
    Public Shared Function traerDetallesConsignacionPorIdGuia(ByVal idkardex As Integer, ByVal idalmacen As Integer) As DataTable
        ' costo_movimientod divides the line cost by the header's tipo_cambio_almacen, so a zero
        ' rate makes the query raise a division error. guia_remision joins 'GS ' with the
        ' referenced guide's series and number, formatted with the masks '000' and '000000'. It is
        ' empty when idguia is empty. The account columns use the first chart of accounts found
        ' for the company in the current year, as given by getdate().
        Dim sqlstring As String = "select a.secuencia,a.codigo_producto,b.producto,a.cantidad,a.precio_unitario,a.precio_venta,ISNULL(a.codigo_unimed,'') AS codigo_unimed," & _
                                  "(a.cantidad * a.precio_unitario) AS costo_movimiento,costo_movimientod=((a.cantidad * a.precio_unitario)/f.tipo_cambio_almacen),0.0 AS cantidad_oc,ISNULL(a.cantidad_atendida_orden_compra,0.0) AS cantidad_atendida_orden_compra," & _
                                  "ISNULL(a.idorden,0) AS idorden,ISNULL(a.idrequerimiento,0) AS idrequerimiento,0.0 AS cantidad_req,ISNULL(a.cantidad_atendida_requerimiento,0.0) AS cantidad_atendida_requerimiento," & _
                                  "ISNULL(c.stock_fecha,0.0) AS stock_fecha,ISNULL(a.partida,'') AS partida,ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra,e.abreviado as unidad_medida,idsolicitud " & _
                                  ",a.idmaquinaria,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras ,isnull(porc_descuento,0) as porc_descuento,importe_subtotal,importe_impuesto,importe_total" & _
                                  ",isnull(a.flag_inafecto,'N') as flag_inafecto,0.0 as descuento " & _
                                  ",guia_remision=(case when isnull(idguia,'')='' then '' else (select 'GS ' + dbo.formatnum(numero_serie,'000') + '-' + dbo.formatnum(numero_documento,'000000') from cabecera_kardex " & _
                                  " with(nolock) where codigo_estado<>'05' and flag_consignacion='S' and idkardex=idguia and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "') end) " & _
                                  ",isnull(a.glosa_detalle,'') as glosa_detalle " & _
                                  ",generico='' ,talla='' ,color='' ,codigo_padre='' " & _
                                  ",producto2=isnull(b.producto2,'') " & _
                                  ",generico=isnull((select producto from productos " & _
                                  " with(nolock) where flag_padre='S' and codigo_producto=b.codigo_padre),'') " & _
                                  ",unidad_medida=e.abreviado " & _
                                  ",idsolicitud=isnull(a.idsolicitud,0) " & _
                                  ",iditem_frente=isnull(iditem_frente,0) " & _
                                  ",idpedido=isnull(idpedido,0) " & _
                                  ",cuenta_consumo=isnull((select cuenta_consumo from M_TIPO_PRODUCTO_CUENTA_ANIO " & _
                                  " with(nolock) where tipo_producto=b.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO " & _
                                  " with(nolock) where anio=year(getdate()) and idempresa=" & ConfigurationManager.AppSettings("idempresa") & ")),'') " & _
                                  ",cuenta_costo=isnull((select cuenta_costo from M_TIPO_PRODUCTO_CUENTA_ANIO " & _
                                  " with(nolock) where tipo_producto=b.tipo_producto and idplancontable=(select top 1 idplancontable from PLAN_CONTABLE_EMPRESA_ANIO " & _
                                  " with(nolock) where anio=year(getdate()) and idempresa=" & ConfigurationManager.AppSettings("idempresa") & ")),'')" & _
                                  " FROM detalle_kardex a " & _
                                  " with(nolock) Left join cabecera_kardex f " & _
                                  " with(nolock) on a.idkardex=f.idkardex" & _
                                  " LEFT JOIN productos b " & _
                                  " with(nolock) ON a.codigo_producto=b.codigo_producto " & _
                                  "LEFT JOIN almacenes_saldos c " & _
                                  " with(nolock) ON c.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND c.idalmacen='" & idalmacen & "' AND a.codigo_producto=c.codigo_producto" & _
                                  " LEFT JOIN productos_compras d " & _
                                  " with(nolock) ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e " & _
                                  " with(nolock) on b.codigo_unimed=e.codigo_unimed  where f.flag_consignacion='S' and f.codigo_documento='008' and a.idguia=@1"
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sqlstring)
        Try
            cmd.CommandTimeout = 100000000
            ' Only @1 is bound as a parameter. idempresa and idalmacen are written into the SQL
            ' text.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idkardex
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds a header by document code, series, number, company, warehouse and date. It returns the
    ''' date, the warehouse name and a label. The label prefix is 'GR' for 005, 'PE' for 007 and
    ''' 'PS' for any other code, followed by the formatted series and number.
    ''' </summary>
    Public Shared Function buscaDocumento(ByVal be As Kardex_BE) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim editado As Boolean = False
        Dim strSQL As String
        Try
            strSQL = "select  fecha " & _
                     ",almacen=(select almacen from almacenes x   with(nolock) left join almacenes_empresas x2 " & _
                     " with(nolock) on x.idalmacen=x2.idalmacen and x2.idempresa=@4 where x.idalmacen=a.idalmacen) " & _
                     ",documento=((case when @1='005' then 'GR' else case when @1='007' then 'PE' else 'PS' end end) + ' ' + dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'000000'))" & _
                     " from cabecera_kardex a " & _
                     " with(nolock) where codigo_documento=@1 and numero_serie=@2 and numero_documento=@3 and a.idempresa=@4" & _
                     " and idalmacen=@5 and fecha=@6"

            cmd = db.GetSqlStringCommand(strSQL)
            cmd.CommandTimeout = 100000000

            ' The document code is bound as Int, so "005" is sent as 5. Comparing it with the
            ' literals '005' and '007' converts those literals to numbers, so the match is by
            ' value and not by text.
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = be.Codigo_Documento

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = be.Numero_Serie

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = be.Numero_Documento

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.Int))
            ' The company id comes from the idempresa app setting and is converted to Int when the
            ' command runs.
            cmd.Parameters("@4").Value = ConfigurationManager.AppSettings("idempresa")

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.Int))
            cmd.Parameters("@5").Value = be.IdAlmacen

            ' SqlDbType.Date sends only the date part of be.Fecha, without the time of day.
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.Date))
            cmd.Parameters("@6").Value = be.Fecha

            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' As in the other lookups, only the message survives in the new Exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
