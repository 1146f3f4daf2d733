Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration


''' <summary>
''' Reads and writes purchase requests, kept as a header row in compras_solicitud_cabecera with
''' detail lines, distribution rows and cost-centre rows. Listing functions build SQL text and
''' return DataTables, and some of them add an "ok" Boolean column. Most write functions open their
''' own connection and transaction, record an audit movement through Auditoria_DAO before changing
''' data, and commit only when the affected-row count meets their check. Atiende and Des_Atiende
''' instead run inside a transaction that the caller supplies. State codes written by one method are
''' the filters read by others: '29' from envioAprobacion feeds aprobacionesPedientesPorUsuario, and
''' '25' feeds listaDetalleSoliditudesAprobadas. AtiendeEstadoItemSC ends by calling
''' actualizaEstadoSC to roll detail states up into each header.
''' </summary>
Public Class Compra_Solicitud_DAO

  ''' <summary>
  ''' Returns one row per request header of the configured company, with aggregated detail
  ''' quantities and totals in both currencies. The date range and Filtro are both optional. Filtro
  ''' is appended verbatim after "AND", so it must be a complete SQL predicate that uses the aliases
  ''' below (a header, b state, c currency, f creator, g project, h work area). idusuario comes from
  ''' the audit movement with IDESTADO 1, the type Nuevo records. fecha_aprobacion_solicitud is the
  ''' latest movement of type 7, the type Aprueba and aprobarSC record.
  ''' </summary>
  Public Shared Function Listar_Todos_Cabecera(Fecha_Inicio As Date, Fecha_Fin As Date, Filtro As String) As DataTable

    Dim Sql As String

    ' dias_restantes counts the days from today to fecha_entrega and never goes below 0: due in 5
    ' days gives 5, and 3 days overdue gives 0. dias_atraso counts the days since fecha_solicitud
    ' and has no floor. Each currency column sums importe_total over the lines. With codigo_moneda
    ' '01' the sum is importe_soles and the sum divided by tipo_cambio is importe_dolares; with
    ' '02' the sum times tipo_cambio is importe_soles. Example: sum 100, tipo_cambio 3.5, code
    ' '02' gives importe_soles 350 and importe_dolares 100.
    Sql = "SELECT a.idsolicitud,a.fecha_solicitud,b.estado,a.codigo_estado," & _
         "dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end)," & _
         "dias_atraso=(DATEDIFF(day, a.fecha_solicitud,GETDATE()))," & _
         "(dbo.FormatNum(a.numero_solicitud,'000000')) AS documento,c.abreviado as moneda,tipo_cambio,ISNULL(a.idauditoria,0) AS idauditoria," & _
         "ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado,fecha_entrega," & _
         "ISNULL(a.flag_rechazado,'N') AS flag_rechazado,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,titulo_uso," & _
         "area_trabajo=h.descripcion," & _
           "(SELECT SUM(i.cantidad_solicitada) FROM compras_solicitud_detalle i WHERE a.idsolicitud=i.idsolicitud) AS cantidad_solicitada," & _
           "(SELECT SUM(j.cantidad_atendida) FROM compras_solicitud_detalle j WHERE a.idsolicitud=j.idsolicitud) AS cantidad_atendida," & _
           "(SELECT SUM(k.cantidad_proforma) FROM compras_solicitud_detalle k WHERE a.idsolicitud=k.idsolicitud) AS cantidad_proforma, " & _
           "importe_soles=CASE WHEN a.codigo_moneda='01' THEN (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) ELSE (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) * a.tipo_cambio END," & _
           "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) ELSE (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) / a.tipo_cambio END " & _
           ",f.nombre as user_creacion " & _
           ",user_aprobador = (select nombre from sys_usuarios where codigo_usuario = a.usuario_aprobacion) " & _
           ",idusuario = (select sux.codigo_usuario from auditoria_movimientos amx left join sys_usuarios sux on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) " & _
           ",proyecto=isnull(g.proyecto,'') " & _
           ",a.obs,a.obs_rechazado" & _
           ",fecha_aprobacion_solicitud=(select top 1 fecha from auditoria_movimientos where idauditoria=a.idauditoria and idestado=7 order by fecha desc) " & _
           ",area_trabajo_abreviado=isnull(h.abreviado,'') " & _
           ",idmodulo=isnull(a.idmodulo,0)  " & _
           "FROM compras_solicitud_cabecera a " & _
           "left join m_moneda c on a.codigo_moneda=c.codigo_moneda " & _
           "LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado " & _
           "left join sys_usuarios f on a.usuario_creacion = f.codigo_usuario " & _
           "left join proyectos g on a.idproyecto=g.idproyecto " & _
           "left join m_area_trabajo h on a.area_trabajo = h.area_trabajo " & _
           "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "


    ' Both bounds must be set. An unset Date equals Nothing, so passing either bound as Nothing
    ' drops the date filter entirely instead of leaving one side open. The end bound is moved to
    ' 23:59 of Fecha_Fin so that requests made during that last day still fall inside BETWEEN.
    If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
      Sql = Sql + "AND a.fecha_solicitud BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
    End If

    ' An empty Filtro adds nothing. A non-empty one must not begin with AND itself, because the
    ' keyword is already added here; for example, pass "a.codigo_estado='25'".
    If Filtro <> "" Then Sql = Sql + "AND " & Filtro

    ' Each call builds its own SqlDatabase from General.Conexion(), so no connection or command
    ' object is shared between calls of this class.
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    Try
      ' CommandTimeout is in seconds, so this value lets long queries run without the client
      ' ending them. The same setting is repeated on every command in the class.
      dbCommand.CommandTimeout = 100000000
      ' Only the first result table is returned. The catch rethrows a new Exception that carries
      ' just the original message, so callers lose the original exception type and stack trace;
      ' every method here follows this pattern.
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  ''' <summary>
  ''' Lists the detail lines of one request, ordered by secuencia and joined to product, warehouse,
  ''' purchase-code and order data. cambiaEstadoItemSC, AtiendeEstadoItemSC and actualizaEstadoSC
  ''' read codigo_producto, idalmacen, cantidad_atendida, cantidad_solicitada and codigo_estado from
  ''' this result, so renaming those columns would break them.
  ''' </summary>
  Public Shared Function Listar_Todos_Detalles(IdSolicitud As Integer) As DataTable

    Dim Sql As String

    ' compras_orden_detalle is left-joined on product and request, so a line covered by two order
    ' lines comes back twice, once per numero_orden and cantidad_oc. A line with no order comes
    ' back once, with those columns null. nro_oc counts the matching order lines on orders whose
    ' state is not '05'. comprador is found through familia_sublineas from the product's category,
    ' line and subline. nombre_partida is "partida - name", or just " - " when partida is empty.
    Sql = "SELECT a.idsolicitud ,a.idalmacen ,a.codigo_producto,ISNULL(b.producto,'') AS descripcion_articulo,ISNULL(a.marca,'') AS marca," & _
          "ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.cantidad_solicitada,a.obs_item,ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed," & _
          "ISNULL(a.cantidad_proforma,0.0) AS cantidad_proforma,ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra," & _
          "a.centro_costo,a.precio_referencial ,b.codigo_barras,e.abreviado,a.importe_total,a.fecha_entrega,a.codigo_estado,a.secuencia " & _
          ",nro_oc = (select count(cx.idorden) from compras_orden_cabecera cx left join compras_orden_detalle dx on cx.idorden=dx.idorden where cx.codigo_estado<>'05' and dx.idsolicitud=a.idsolicitud and dx.codigo_producto=a.codigo_producto and dx.idalmacen = a.idalmacen) " & _
          ",comprador=(select nombre from sys_usuarios where codigo_usuario = (select usuario_comprador from familia_sublineas where idcategoria=b.idcategoria and idlinea=b.idlinea and idsublinea=b.idsublinea))" & _
          ",isnull(a.partida,'') as partida " & _
          ",nombre_partida=isnull(a.partida,'')+' - ' +(case when isnull(a.partida,'')<>'' then (select partida_nombre from m_partidas x where x.partida=a.partida) else '' end) " & _
          ",isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras " & _
          ",g.numero_orden " & _
          ",cantidad_oc=f.cantidad,a.cuenta " & _
          ",a.tipo_compra " & _
          "FROM compras_solicitud_detalle a " & _
          "left join compras_solicitud_cabecera d on a.idsolicitud = d.idsolicitud and d.idempresa= '" & ConfigurationManager.AppSettings("idempresa") & "' " & _
          "LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
          "LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto " & _
          "LEFT JOIN almacenes e on e.idalmacen = a.idalmacen " & _
          "left join almacenes_empresas i on e.idalmacen=i.idalmacen and i.idempresa= '" & ConfigurationManager.AppSettings("idempresa") & "' " & _
          "left join compras_orden_detalle  f on a.codigo_producto = f.codigo_producto and f.idsolicitud=d.idsolicitud " & _
          "left join compras_orden_cabecera g on f.idorden = g.idorden " & _
          "WHERE a.idsolicitud='" & IdSolicitud & "' order by a.secuencia  asc "

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  ''' <summary>
  ''' Lists the pending lines of requests that are approved, received, not rejected and not in
  ''' header state '05' (the state Anula writes), for the configured company, ordered by buyer then
  ''' request number. A line is pending while cantidad_atendida plus cantidad_proforma differs from
  ''' cantidad_solicitada. For 10 requested, 6 attended and 3 proforma the line is listed; with 6
  ''' and 4 it is not. A NULL in either quantity makes the sum NULL, so that line is never listed.
  ''' </summary>
  Public Shared Function Listar_Todos_Detalles_Recepcionados() As DataTable

    Dim Sql As String

    ' area_trabajo prefers an m_area_trabajo row with codigo_estado '01' whose
    ' area_trabajo_equivalencia equals the header's area. If none exists, it falls back to the row
    ' keyed directly by area_trabajo. almacen gets an abbreviation only when the line's warehouse
    ' is linked to the configured company in almacenes_empresas.
    Sql = "SELECT a.idsolicitud,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(a.marca,'') AS marca," & _
          "ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.cantidad_solicitada,a.obs_item,ISNULL(a.codigo_unimed,'') AS codigo_unimed,ISNULL(a.cantidad_proforma,0.0) AS cantidad_proforma," & _
          "ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra,(dbo.FormatNum(d.numero_solicitud,'000000')) AS documento,ISNULL(d.idauditoria,0) AS idauditoria" & _
          ",e.estado,d.codigo_estado " & _
          ",comprador=(select nombre from sys_usuarios where codigo_usuario = h.usuario_comprador)" & _
          ",f.categoria,g.linea,h.sublinea " & _
          ",area_trabajo=(case when exists(select descripcion from m_area_trabajo where area_trabajo_equivalencia=d.area_trabajo and codigo_estado='01') then (select descripcion from m_area_trabajo where area_trabajo_equivalencia=d.area_trabajo and codigo_estado='01')else (select descripcion from m_area_trabajo where area_trabajo=d.area_trabajo and codigo_estado='01')end)" & _
          ",almacen=(select abreviado from almacenes alx where alx.idalmacen = (select idalmacen from almacenes_empresas aex where aex.idalmacen = a.idalmacen and aex.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "')) " & _
          ",partida,nombre_partida=(select partida_nombre from m_partidas x where x.partida=a.partida) " & _
          ",a.fecha_entrega " & _
          "FROM compras_solicitud_detalle a " & _
          "LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
          "LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto " & _
          "LEFT JOIN compras_solicitud_cabecera d ON a.idsolicitud=d.idsolicitud " & _
          "LEFT JOIN m_estados e ON d.codigo_estado=e.codigo_estado " & _
          "LEFT JOIN m_familia_categorias f ON b.codigo_categoria=f.codigo_categoria " & _
          "LEFT JOIN m_familia_lineas g ON b.codigo_linea=g.codigo_linea and g.codigo_categoria=b.codigo_categoria " & _
          "LEFT JOIN m_familia_sublineas h ON b.codigo_sublinea = h.codigo_sublinea and h.codigo_linea=b.codigo_linea and h.codigo_categoria=b.codigo_categoria  " & _
          "WHERE ISNULL(d.flag_aprobado,'N')='S' AND ISNULL(d.flag_recepcionado,'N')='S' AND ISNULL(d.flag_rechazado,'N')<>'S' AND d.codigo_estado<>'05' AND (a.cantidad_atendida + a.cantidad_proforma) <> a.cantidad_solicitada AND d.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' order by comprador,d.numero_solicitud "

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)

    Dim DT As New DataTable
    Dim dc As DataColumn = New DataColumn()

    Try
      dbCommand.CommandTimeout = 100000000
      DT = db.ExecuteDataSet(dbCommand).Tables(0)
      ' Appends a Boolean "ok" column for callers to mark rows. Its values start as DBNull until
      ' the loop below sets each of them to False.
      dc = New System.Data.DataColumn
      dc.DataType = Type.GetType("System.Boolean")
      dc.ColumnName = "ok"
      DT.Columns.Add(dc)
      DT.AcceptChanges()
      For Each RowDetalle As DataRow In DT.Rows
        RowDetalle("ok") = False
      Next
      ' Returns every row to Unchanged after the ok=False writes, so RowState or GetChanges
      ' afterwards reflect only what the caller edits.
      DT.AcceptChanges()
      Return DT
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function


  ''' <summary>
  ''' Lists pending lines, but measures pendency against purchase orders. A line stays while the
  ''' total cantidad in compras_orden_detalle for its product and request, counting orders in any
  ''' state, is below cantidad_solicitada. For 10 requested, order lines of 4 and 6 reach 10 and
  ''' drop the line; a single 4 keeps it. The line's own state must also be one of '06', '25', '35',
  ''' '36', '37' or '38'. The header must be approved and received, with a rejected flag of 'N' or
  ''' NULL. Rows come oldest first.
  ''' </summary>
  Public Shared Function traerDetallesRecepcionados() As DataTable

    Dim Sql As String
    ' The category, line and subline joins here use the idcategoria/idlinea/idsublinea columns of
    ' the familia_* tables. Listar_Todos_Detalles_Recepcionados instead joins the m_familia_*
    ' tables on codigo_* columns, so the two listings can resolve buyer and family names from
    ' different tables.
    Sql = "SELECT a.idsolicitud,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(a.marca,'') AS marca," & _
          "ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.cantidad_solicitada,a.obs_item,ISNULL(a.codigo_unimed,'') AS codigo_unimed," & _
          "unidad_medida = i.abreviado ," & _
          "ISNULL(a.cantidad_proforma,0.0) AS cantidad_proforma," & _
          "ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra," & _
          "(dbo.FormatNum(d.numero_solicitud,'000000')) AS documento,ISNULL(d.idauditoria,0) AS idauditoria" & _
          ",e.estado,d.codigo_estado " & _
          ",comprador=(select nombre from sys_usuarios where codigo_usuario = h.usuario_comprador)" & _
          ",f.categoria,g.linea,h.sublinea " & _
          ",area_trabajo=(select descripcion from area_trabajo atx where atx.area_trabajo = d.area_trabajo) " & _
          ",almacen = (select abreviado from almacenes ax where ax.idalmacen = a.idalmacen) " & _
          ",partida,nombre_partida=(select partida_nombre from m_partidas x where x.partida=a.partida) " & _
          ",a.fecha_entrega " & _
          ",d.fecha_solicitud " & _
          ",d.flag_aprobado " & _
          ",d.flag_recepcionado " & _
          ",d.flag_rechazado " & _
          ",a.idalmacen " & _
          ",cuenta " & _
          ",a.precio_referencial " & _
          ",comprador=(select nombre from sys_usuarios where codigo_usuario = h.usuario_comprador) " & _
          ",d.titulo_uso " & _
          ",codigo_barras = isnull(codigo_barras,'') " & _
          "FROM compras_solicitud_detalle a " & _
          "LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
          "LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto " & _
          "LEFT JOIN compras_solicitud_cabecera d ON a.idsolicitud=d.idsolicitud " & _
          "LEFT JOIN m_estados e ON d.codigo_estado=e.codigo_estado " & _
          "LEFT JOIN familia_categorias f ON b.idcategoria=f.idcategoria " & _
          "LEFT JOIN familia_lineas g ON b.idlinea=g.idlinea and g.idcategoria=b.idcategoria " & _
          "LEFT JOIN familia_sublineas h ON b.idsublinea = h.idsublinea and h.idlinea=b.idlinea and h.idcategoria=b.idcategoria  " & _
          "LEFT JOIN m_unidadmedida i on a.codigo_unimed = i.codigo_unimed " & _
          "WHERE ISNULL(d.flag_aprobado,'N')='S' AND ISNULL(d.flag_recepcionado,'N')='S' AND ISNULL(d.flag_rechazado,'N')='N' AND a.codigo_estado in ('06','25','35','36','37','38') AND d.codigo_estado<>'05' and d.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and isnull((select sum(cantidad) from compras_orden_detalle where codigo_producto=a.codigo_producto and idsolicitud=a.idsolicitud),0)<a.cantidad_solicitada order by d.fecha_solicitud,d.idsolicitud asc "

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)

    Dim DT As New DataTable
    Dim dc As DataColumn = New DataColumn()

    Try
      dbCommand.CommandTimeout = 100000000
      DT = db.ExecuteDataSet(dbCommand).Tables(0)
      ' Same "ok" column setup as in Listar_Todos_Detalles_Recepcionados: every row ends with ok
      ' False and RowState Unchanged.
      dc = New System.Data.DataColumn
      dc.DataType = Type.GetType("System.Boolean")
      dc.ColumnName = "ok"
      DT.Columns.Add(dc)
      DT.AcceptChanges()
      For Each RowDetalle As DataRow In DT.Rows
        RowDetalle("ok") = False
      Next
      DT.AcceptChanges()
      Return DT
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  ''' <summary>
  ''' Reads the distribution rows of a request, optionally for one product only. NULL partida,
  ''' warehouse, cost centre, project and management centre become '' or 0. importe is a constant 0
  ''' column for the caller to fill in.
  ''' </summary>
  Public Shared Function Listar_Todos_Detalles_Distribuciones(IdSolicitud As Integer, Codigo_Producto As String) As DataTable

    Dim Sql As String

    Sql = "SELECT codigo_producto,secuencia,ISNULL(partida,'') AS partida,ISNULL(idalmacen,0) AS idalmacen,cantidad_solicitada," & _
          "ISNULL(centro_costo,'') AS centro_costo,ISNULL(idproyecto,0) AS idproyecto,fecha_entrega,ISNULL(idcentrogestion,'') AS idcentrogestion,CAST(0.0 AS DECIMAL) AS importe " & _
          "FROM compras_solicitud_detalle_distribucion " & _
          "WHERE idsolicitud='" & IdSolicitud & "' "

    ' The placeholder is appended here, and the matching parameter is added after the command is
    ' created under the same non-empty test, so the two always appear together.
    If Codigo_Producto <> "" Then Sql = Sql + "AND codigo_producto=@codigo_producto"

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    If Codigo_Producto <> "" Then db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, Codigo_Producto)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  ''' <summary>
  ''' Returns the cost-centre rows of a request for the configured company. idempresa is
  ''' concatenated without quotes, so the setting must be numeric text for the query to parse.
  ''' Unlike DistribucionCentroCostoPorCodigo, peso comes back as stored, including NULL.
  ''' </summary>
  Public Shared Function Listar_Todos_Detalles_Distribuciones_centrocosto(IdSolicitud As Integer) As DataTable

    Dim Sql As String

    Sql = "SELECT codigo_producto,secuencia,idalmacen,cantidad,centro_costo,porcentaje,importe,peso FROM compras_solicitud_detalle_centrocosto WHERE idsolicitud='" & IdSolicitud & "' and idempresa=" & ConfigurationManager.AppSettings("idempresa")

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  Public Shared Function DistribucionCentroCostoPorCodigo(IdSolicitud As Integer, codigo_producto As String) As DataTable

    Dim Sql As String

    Sql = "SELECT codigo_producto,secuencia,idalmacen,cantidad,centro_costo,porcentaje,importe,isnull(peso,0) as peso FROM compras_solicitud_detalle_centrocosto WHERE idsolicitud=@1 and codigo_producto=@2 and idempresa=@3 "

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
    dbCommand.Parameters("@1").Value = IdSolicitud
    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
    dbCommand.Parameters("@2").Value = codigo_producto
    dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
    dbCommand.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")

    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New DataTable
  End Function

  ''' <summary>
  ''' Creates a request in one transaction. It ensures an audit record, logs movement type 1,
  ''' reserves the next idsolicitud and numero_solicitud, and inserts the header. It then inserts
  ''' all detail lines in one batch and, when TBCC has rows, all cost-centre rows in a second batch.
  ''' It returns the new idsolicitud after commit, or 0 after rollback when a check fails.
  ''' BE.IdAuditoria is overwritten before the outcome is known, so after a rollback BE still holds
  ''' the id obtained here.
  ''' </summary>
  Public Shared Function Nuevo(BE As Compra_Solicitud_BE, TBCC As DataTable) As Integer

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim cont As Integer = 0
    Dim cont_detalles_centrocosto As Integer = 0
    Dim IdSolicitud As Integer = 0
    Dim numero_solicitud As Integer = 0
    Dim SQL As String = ""
    Dim SqlInsertDetalleCentroCosto As String = ""
    Dim sqlDetaDistribucioncc As String
    Dim SqlDetalle As String

    Try
      ' Every statement of this method runs on this one connection and transaction. The Using
      ' block closes the connection after commit or rollback.
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          ' An audit record is requested only when the entity has none. A result of 0 or less
          ' skips every insert and ends in the rollback below.
          If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)

          If BE.IdAuditoria > 0 Then

            ' The movement text is cut to the first 100 characters of Observacion, while the
            ' header's obs column gets the full text. If the movement is not recorded, nothing is
            ' inserted.
            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, Left(BE.Observacion, 100), transaction) Then

              '---------------- VALIDA QUE EL ID NO EXISTA -----------------------
              SQL = "SELECT TOP 1 idsolicitud FROM compras_solicitud_cabecera WITH (UPDLOCK, HOLDLOCK) where idsolicitud<>0 ORDER BY idsolicitud DESC"

              ' The UPDLOCK and HOLDLOCK hints keep the scanned rows and range locked until this
              ' transaction ends. A concurrent Nuevo that reads the same maximum therefore waits
              ' instead of computing the same id. The maximum covers every company, so idsolicitud
              ' is unique across the table. With no rows the first id is 200000; otherwise it is
              ' the last id plus 1, so 200041 becomes 200042.
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              Using dataReader As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)

                If dataReader.HasRows Then
                  While dataReader.Read
                    IdSolicitud = dataReader.Item("idsolicitud") + 1
                  End While
                Else
                  IdSolicitud = 200000
                End If
                dataReader.Close()
              End Using
              dbCommand.Dispose()

              '----------- NUMERO DE SOLICITUD --------

              SQL = ""

              ' numero_solicitud is numbered per company, because this maximum is filtered by
              ' idempresa and the idsolicitud query above is not. It also starts at 200000 for a
              ' company that has no requests yet.
              SQL = "SELECT TOP 1 numero_solicitud FROM compras_solicitud_cabecera WITH (UPDLOCK, HOLDLOCK) WHERE  idsolicitud<>0 and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' ORDER BY numero_solicitud DESC"
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              Using dataReader As Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                If dataReader.HasRows Then
                  While dataReader.Read
                    numero_solicitud = dataReader.Item("numero_solicitud") + 1
                  End While
                Else
                  numero_solicitud = 200000
                End If
                dataReader.Close()
              End Using
              dbCommand.Dispose()

              SQL = ""

              ' The header starts with codigo_estado '03' and with flag_aprobado,
              ' flag_recepcionado and flag_rechazado all 'N'. The creator comes from the
              ' usuario_id app setting, and idproyecto is NULL when BE.Idproyecto is 0. The four
              ' free-text fields are passed as parameters; the rest are concatenated numbers,
              ' formatted dates and settings.
              SQL = "INSERT INTO compras_solicitud_cabecera " & _
                  "(idempresa,idsolicitud,numero_solicitud,fecha_solicitud,obs,codigo_estado,flag_aprobado,tipo_cambio,usuario_creacion,codigo_moneda,titulo_uso,area_trabajo,idauditoria,flag_recepcionado,flag_rechazado,fecha_entrega,idproyecto,idmodulo) " & _
                  "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "' " & _
                    ",'" & IdSolicitud & "'" & _
                    ",'" & numero_solicitud & "'" & _
                    ",'" & Definiciones.MiFecha(BE.Fecha_Solicitud.Date) & "' " & _
                    ",@obs" & _
                    ",'03'" & _
                    ",'N'" & _
                    "," & BE.Tipo_cambio & "" & _
                    ",'" & ConfigurationManager.AppSettings("usuario_id") & "' " & _
                    ",@codigo_moneda" & _
                    ",@titulo_uso" & _
                    ",@area_trabajo" & _
                    "," & BE.IdAuditoria & " " & _
                    ",'N'" & _
                    ",'N'" & _
                    ",'" & Definiciones.MiFecha(BE.Fecha_entrega) & "'" & _
                    "," & IIf(BE.Idproyecto = 0, "NULL", "'" & BE.Idproyecto & "'") & "" & _
                    "," & BE.Idmodulo & ")"

              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(BE.Observacion, ""))
              db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_moneda, ""))
              db.AddInParameter(dbCommand, "@titulo_uso", DbType.String, If(BE.Titulo_uso, ""))
              db.AddInParameter(dbCommand, "@area_trabajo", DbType.String, If(BE.Area_trabajo, ""))

              ' Exactly one inserted header row is required before the details are built; any
              ' other count leads to the rollback at the end.
              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then

                SqlDetalle = ""
                sqlDetaDistribucioncc = ""

                For Each Detalle As Compra_Solicitud_BE.DetalleBE In BE.Detalles

                  cont = cont + 1

                  ' @um, @pa and @tc are written only when the unit, partida or tipo_compra is
                  ' non-blank; otherwise the literal NULL is used. AgregarParametrosDetalle
                  ' applies the same tests, so every placeholder gets a parameter. Quotes in the
                  ' description, brand and item notes are doubled to keep those texts inside their
                  ' literals. cantidad_proforma and cantidad_atendida start at 0, and
                  ' flag_recepcion starts at 'N'.
                  SqlDetalle = SqlDetalle + "INSERT INTO compras_solicitud_detalle (" & _
                               "secuencia" & _
                               ",idsolicitud" & _
                               ",codigo_producto" & _
                               ",idalmacen," & _
                               "descripcion_articulo" & _
                               ",marca," & _
                               "flag_inafecto" & _
                               ",cantidad_solicitada" & _
                               ",precio_referencial" & _
                               ",importe_total" & _
                               ",codigo_unimed" & _
                               ",centro_costo" & _
                               ",obs_item" & _
                               ",cantidad_proforma" & _
                               ",cantidad_atendida" & _
                               ",flag_recepcion" & _
                               ",fecha_entrega" & _
                               ",codigo_estado" & _
                               ",partida" & _
                               ",cuenta" & _
                               ",tipo_compra" & _
                               ") " & _
                               "VALUES (" & _
                               cont & "" & _
                               ",'" & IdSolicitud & "'" & _
                               ",@cp" & cont & _
                               "," & Detalle.IdAlmacen & " " & _
                               ",'" & Replace(Detalle.Descripcion_Articulo, "'", "''") & "'" & _
                               ",'" & Replace(Detalle.Marca, "'", "''") & "' " & _
                               ",'" & Detalle.Flag_InAfecto & "'" & _
                               ",'" & Detalle.Cantidad_Solicitada & "'" & _
                               "," & Detalle.Precio_Referencial & "" & _
                               ", " & Detalle.Importe_total & " " & _
                               "," & IIf(Trim(Detalle.Codigo_UniMed) = "", "NULL", "@um" & cont) & "" & _
                               ",@cc" & cont & " " & _
                               ",'" & Replace(Detalle.Obs_Item, "'", "''") & "'" & _
                               ",'0.0'" & _
                               ",'0.0'" & _
                               ",'N'" & _
                               ",'" & Definiciones.MiFecha(Detalle.Fecha_Entrega) & "'" & _
                               ",'" & Detalle.Codigo_estado & "'" & _
                               "," & IIf(Detalle.Partida = "", "NULL", "@pa" & cont) & "" & _
                               ",@cu" & cont & _
                               "," & IIf(Trim(Detalle.Tipo_compra) = "", "NULL", "@tc" & cont) & "" & _
                               "); "

                  For Each Distribucion As Compra_Solicitud_BE.DetalleBE.DetalleDistribucionBE In Detalle.Distribuciones

                  Next

                Next

                ' When TBCC is Nothing or has no rows, no cost-centre statement is built and the
                ' commit depends only on the detail batch. Each TBCC row gets @ccp for its
                ' product, and @ccc only when Centro_Costo is non-blank. DBNull idAlmacen,
                ' cantidad, porcentaje and importe become NULL, and a DBNull peso becomes 0.
                If Not IsNothing(TBCC) Then

                  For Each row As DataRow In TBCC.Rows

                    cont_detalles_centrocosto = cont_detalles_centrocosto + 1

                    SqlInsertDetalleCentroCosto = SqlInsertDetalleCentroCosto + "INSERT INTO compras_solicitud_detalle_centrocosto (" &
                               "idsolicitud,codigo_producto," &
                               "centro_costo," &
                               "idalmacen," &
                               "cantidad," &
                               "porcentaje,importe," &
                               "peso," &
                               "idempresa) " &
                               "VALUES ('" & IdSolicitud & "'," &
                               "@ccp" & cont_detalles_centrocosto & "," &
                               "" & IIf(Trim(row("Centro_Costo")) = "", "NULL", "@ccc" & cont_detalles_centrocosto) & "," &
                               "" & IIf(IsDBNull(row("idAlmacen")), "NULL", "'" & row("idAlmacen") & "'") & "," &
                               "" & IIf(IsDBNull(row("cantidad")), "NULL", row("cantidad")) & ", " &
                               "" & IIf(IsDBNull(row("porcentaje")), "NULL", row("porcentaje")) & ", " &
                               "" & IIf(IsDBNull(row("importe")), "NULL", row("importe")) & "," &
                               "" & IIf(IsDBNull(row("peso")), 0, row("peso")) & ", " &
                               "" & ConfigurationManager.AppSettings("idempresa") & "); "


                  Next


                End If

                ' All detail INSERTs run as one batch, and ExecuteNonQuery returns the rows summed
                ' over its statements, so three lines should report 3. Nuevo accepts any count of
                ' at least cont, while Actualiza requires exactly cont.
                dbCommand = db.GetSqlStringCommand(SqlDetalle)
                dbCommand.CommandTimeout = 100000000
                AgregarParametrosDetalle(db, dbCommand, BE.Detalles)

                If db.ExecuteNonQuery(dbCommand, transaction) >= cont Then

                  If Not (SqlInsertDetalleCentroCosto = "") Then

                    Dim dbCommandsCentroCosto As Common.DbCommand = db.GetSqlStringCommand(SqlInsertDetalleCentroCosto)
                    dbCommandsCentroCosto.CommandTimeout = 100000000
                    ' The cost-centre batch must affect exactly one row per TBCC row; a mismatch
                    ' falls through to the rollback and 0 is returned. Its parameters are added by
                    ' walking TBCC.Rows, the same order the statements were numbered in.
                    AgregarParametrosCentroCosto(db, dbCommandsCentroCosto, TBCC.Rows)
                    If db.ExecuteNonQuery(dbCommandsCentroCosto, transaction) = cont_detalles_centrocosto Then

                      transaction.Commit()

                      Return IdSolicitud

                    End If

                  Else

                    transaction.Commit()

                    Return IdSolicitud

                  End If

                End If

              End If

            End If
          End If

          ' Every failed check above lands here. The transaction is undone, and 0 tells the caller
          ' that no request was created.
          transaction.Rollback()
          Return 0

        Catch ex As Exception
          ' Exceptions also undo the transaction, then are rethrown as a plain Exception that
          ' carries the original message.
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return New Integer
  End Function

  ''' <summary>
  ''' Loads one header by idsolicitud, without a company filter, into a Compra_Solicitud_BE. NULL
  ''' columns become 0, "" or 'N' depending on the property. When no row exists it returns a new
  ''' entity with IdSolicitud set to 0, which is the value callers should test. Usuario_creacion and
  ''' Usuario_aprobador receive user names from sys_usuarios, not codes.
  ''' </summary>
  Public Shared Function Obtener_Cabecera(IdSolicitud As Integer) As Compra_Solicitud_BE

    Dim Sql As String

    Sql = "SELECT idsolicitud,numero_solicitud,fecha_solicitud,tipo_persona,idpersona,obs,codigo_estado,flag_aprobado,idauditoria,flag_recepcionado,flag_rechazado,tipo_cambio,codigo_moneda,titulo_uso,area_trabajo " & _
          ",usuario_creacion=(select nombre  from sys_usuarios sux where sux.codigo_usuario=a.usuario_creacion )" & _
          ",usuario_aprobacion=(select nombre  from sys_usuarios sux where sux.codigo_usuario=a.usuario_aprobacion )" & _
          ",idproyecto FROM compras_solicitud_cabecera a WHERE idsolicitud='" & IdSolicitud & "'"

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    Dim Solicitud As New Compra_Solicitud_BE

    Try
      dbCommand.CommandTimeout = 100000000
      Using dataReader As Common.DbDataReader = db.ExecuteReader(dbCommand)

        If dataReader.HasRows Then
          While dataReader.Read
            Solicitud.IdSolicitud = IIf(IsDBNull(dataReader.Item("idsolicitud")), 0, dataReader.Item("idsolicitud"))
            Solicitud.Numero_Solicitud = IIf(IsDBNull(dataReader.Item("numero_solicitud")), 0, dataReader.Item("numero_solicitud"))
            ' A NULL fecha_solicitud leaves the property at Nothing, which for a Date is its
            ' minimum value.
            Solicitud.Fecha_Solicitud = IIf(IsDBNull(dataReader.Item("fecha_solicitud")), Nothing, dataReader.Item("fecha_solicitud"))
            Solicitud.Tipo_Persona = IIf(IsDBNull(dataReader.Item("tipo_persona")), 0, dataReader.Item("tipo_persona"))
            Solicitud.IdPersona = IIf(IsDBNull(dataReader.Item("idpersona")), 0, dataReader.Item("idpersona"))
            Solicitud.Observacion = IIf(IsDBNull(dataReader.Item("obs")), "", dataReader.Item("obs"))
            Solicitud.Codigo_Estado = IIf(IsDBNull(dataReader.Item("codigo_estado")), "", dataReader.Item("codigo_estado"))
            Solicitud.Flag_Aprobado = IIf(IsDBNull(dataReader.Item("flag_aprobado")), "N", dataReader.Item("flag_aprobado"))
            Solicitud.IdAuditoria = IIf(IsDBNull(dataReader.Item("idauditoria")), 0, dataReader.Item("idauditoria"))
            Solicitud.Flag_Recepcionado = IIf(IsDBNull(dataReader.Item("flag_recepcionado")), "N", dataReader.Item("flag_recepcionado"))
            Solicitud.Flag_Rechazado = IIf(IsDBNull(dataReader.Item("flag_rechazado")), "N", dataReader.Item("flag_rechazado"))
            Solicitud.Area_trabajo = IIf(IsDBNull(dataReader.Item("area_trabajo")), "", dataReader.Item("area_trabajo"))
            Solicitud.Titulo_uso = IIf(IsDBNull(dataReader.Item("titulo_uso")), "", dataReader.Item("titulo_uso"))
            Solicitud.Tipo_cambio = IIf(IsDBNull(dataReader.Item("tipo_cambio")), 0, dataReader.Item("tipo_cambio"))
            Solicitud.Codigo_moneda = IIf(IsDBNull(dataReader.Item("codigo_moneda")), "", dataReader.Item("codigo_moneda"))
            Solicitud.Usuario_creacion = IIf(IsDBNull(dataReader.Item("usuario_creacion")), "", dataReader.Item("usuario_creacion"))
            Solicitud.Usuario_aprobador = IIf(IsDBNull(dataReader.Item("usuario_aprobacion")), "", dataReader.Item("usuario_aprobacion"))
            Solicitud.Idproyecto = IIf(IsDBNull(dataReader.Item("idproyecto")), 0, dataReader.Item("idproyecto"))

          End While
          ' If several rows matched, each Read overwrites the same entity, so the last row wins.
          Return Solicitud
        End If

      End Using

      Solicitud.IdSolicitud = 0

      Return Solicitud
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Compra_Solicitud_BE
  End Function

  ''' <summary>
  ''' Returns the newest fecha_solicitud of the configured company. It returns Nothing, the minimum
  ''' Date, when the company has no requests or that value is NULL.
  ''' </summary>
  Public Shared Function Obtener_Fecha() As Date

    Dim Sql As String

    Sql = "SELECT TOP 1 fecha_solicitud FROM compras_solicitud_cabecera WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' ORDER BY fecha_solicitud DESC"

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    Dim Fecha As Date

    Try
      dbCommand.CommandTimeout = 100000000
      Using dataReader As Common.DbDataReader = db.ExecuteReader(dbCommand)

        If dataReader.HasRows Then
          While dataReader.Read
            Fecha = IIf(IsDBNull(dataReader.Item("fecha_solicitud")), Nothing, dataReader.Item("fecha_solicitud"))
          End While
          Return Fecha
        End If
      End Using
      Fecha = Nothing
      Return Fecha
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Updates a request in one transaction. It logs movement type 2, rewrites the header, deletes
  ''' every distribution and detail row of the request, and reinserts the details from BE.Detalles.
  ''' When TBCC is given, the request's cost-centre rows are deleted and the TBCC rows with a
  ''' non-empty codigo_producto are reinserted. When TBCC is Nothing, the existing cost-centre rows
  ''' stay as they are. Returns True after commit and False after rollback.
  ''' </summary>
  Public Shared Function Actualiza(BE As Compra_Solicitud_BE, Optional TBCC As DataTable = Nothing) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim cont As Integer = 0
    Dim cont_detalles_centrocosto As Integer = 0
    Dim SQL As String = ""
    Dim SqlInsertDetalleCentroCosto As String = ""

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)

          If BE.IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, Left(BE.Observacion, 100), transaction) Then

              ' The header keeps its idsolicitud, numero_solicitud, state and flags. Only the
              ' dates, texts, currency, exchange rate, project (NULL for 0) and audit id change.
              ' Exactly one row must be updated, so an unknown idsolicitud ends in rollback.
              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                  "fecha_solicitud='" & Definiciones.MiFecha(BE.Fecha_Solicitud.Date) & "'," & _
                    "obs=@obs," & _
                    "idauditoria='" & BE.IdAuditoria & "', " & _
                    "codigo_moneda=@codigo_moneda, " & _
                    "titulo_uso=@titulo_uso, " & _
                    "area_trabajo=@area_trabajo, " & _
                    "fecha_entrega='" & Definiciones.MiFecha(BE.Fecha_entrega) & "', " & _
                    "tipo_cambio='" & BE.Tipo_cambio & "', " & _
                    "idproyecto=" & IIf(BE.Idproyecto = 0, "NULL", BE.Idproyecto) & " " & _
                    "WHERE idsolicitud='" & BE.IdSolicitud & "'"
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(BE.Observacion, ""))
              db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_moneda, ""))
              db.AddInParameter(dbCommand, "@titulo_uso", DbType.String, If(BE.Titulo_uso, ""))
              db.AddInParameter(dbCommand, "@area_trabajo", DbType.String, If(BE.Area_trabajo, ""))

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then

                SQL = ""


                dbCommand.Dispose()

                ' The delete count is not checked, so a request with no lines still proceeds.
                ' Reinsertion restarts secuencia at 1 and writes cantidad_proforma and
                ' cantidad_atendida as 0. Quantities recorded earlier on these lines are therefore
                ' not carried over.
                SQL = "DELETE FROM compras_solicitud_detalle_distribucion WHERE idsolicitud='" & BE.IdSolicitud & "'; " & _
                      "DELETE FROM compras_solicitud_detalle WHERE idsolicitud='" & BE.IdSolicitud & "'; "

                dbCommand = db.GetSqlStringCommand(SQL)
                dbCommand.CommandTimeout = 100000000
                db.ExecuteNonQuery(dbCommand, transaction)

                Dim SqlDetalle = ""
                Dim sqlDetalleDistribucion = ""
                For Each Detalle As Compra_Solicitud_BE.DetalleBE In BE.Detalles
                  cont = cont + 1

                  ' Builds the same statement as Nuevo, except that Marca becomes NULL when it is
                  ' Nothing or empty. The Partida test uses = Nothing, which in Visual Basic
                  ' string comparison is also true for "". It therefore matches the "" test in
                  ' AgregarParametrosDetalle.
                  SqlDetalle = SqlDetalle + "INSERT INTO compras_solicitud_detalle (" & _
                               "secuencia" & _
                               ",idsolicitud" & _
                               ",codigo_producto" & _
                               ",idalmacen," & _
                               "descripcion_articulo" & _
                               ",marca" & _
                               ",flag_inafecto" & _
                               ",cantidad_solicitada" & _
                               ",precio_referencial" & _
                               ",importe_total" & _
                               ",codigo_unimed" & _
                               ",centro_costo" & _
                               ",obs_item" & _
                               ",cantidad_proforma" & _
                               ",cantidad_atendida" & _
                               ",flag_recepcion" & _
                               ",fecha_entrega" & _
                               ",codigo_estado" & _
                               ",cuenta" & _
                               ",partida" & _
                               ",tipo_compra" & _
                               ") " & _
                               "VALUES (" & _
                               cont & "" & _
                               ",'" & BE.IdSolicitud & "'" & _
                               ",@cp" & cont & _
                               "," & Detalle.IdAlmacen & " " & _
                               ",'" & Replace(Detalle.Descripcion_Articulo, "'", "''") & "'" & _
                               "," & IIf(Detalle.Marca = Nothing, "NULL", "'" & Replace(Detalle.Marca, "'", "''") & "' ") & _
                               ",'" & Detalle.Flag_InAfecto & "'" & _
                               ",'" & Detalle.Cantidad_Solicitada & "'" & _
                               "," & Detalle.Precio_Referencial & "" & _
                               ", " & Detalle.Importe_total & " " & _
                               "," & IIf(Trim(Detalle.Codigo_UniMed) = "", "NULL", "@um" & cont) & "" & _
                               ",@cc" & cont & " " & _
                               ",'" & Replace(Detalle.Obs_Item, "'", "''") & "'" & _
                               ",'0.0'" & _
                               ",'0.0'" & _
                               ",'N'" & _
                               ",'" & Definiciones.MiFecha(Detalle.Fecha_Entrega) & "'" & _
                               ",'" & Detalle.Codigo_estado & "'" & _
                               ",@cu" & cont & _
                               "," & IIf(Detalle.Partida = Nothing, "NULL", "@pa" & cont) & "" & _
                               "," & IIf(Trim(Detalle.Tipo_compra) = "", "NULL", "@tc" & cont) & "" & _
                               "); "

                  For Each Distribucion As Compra_Solicitud_BE.DetalleBE.DetalleDistribucionBE In Detalle.Distribuciones

                  Next

                Next

                ' Existing cost-centre rows are deleted only when TBCC is supplied. Rows with an
                ' empty codigo_producto are skipped by the filter. AgregarParametrosCentroCosto
                ' later receives the same Select, so the @ccp/@ccc numbering lines up with these
                ' statements.
                If Not IsNothing(TBCC) Then
                  dbCommand.Dispose()

                  SQL = "DELETE FROM compras_solicitud_detalle_centrocosto WHERE idsolicitud='" & BE.IdSolicitud & "'; "
                  dbCommand = db.GetSqlStringCommand(SQL)
                  dbCommand.CommandTimeout = 100000000
                  db.ExecuteNonQuery(dbCommand, transaction)


                  For Each row As DataRow In TBCC.Select("codigo_producto<>''")
                    cont_detalles_centrocosto = cont_detalles_centrocosto + 1

                    SqlInsertDetalleCentroCosto = SqlInsertDetalleCentroCosto + "INSERT INTO compras_solicitud_detalle_centrocosto (" &
                               "idsolicitud,codigo_producto," &
                               "centro_costo," &
                               "idalmacen," &
                               "cantidad," &
                               "porcentaje,importe," &
                               "peso," &
                               "idempresa) " &
                               "VALUES ('" & BE.IdSolicitud & "'," &
                               "@ccp" & cont_detalles_centrocosto & "," &
                               "" & IIf(Trim(row("Centro_Costo")) = "", "NULL", "@ccc" & cont_detalles_centrocosto) & "," &
                               "" & IIf(IsDBNull(row("idAlmacen")), "NULL", "'" & row("idAlmacen") & "'") & "," &
                               "" & IIf(IsDBNull(row("cantidad")), "NULL", row("cantidad")) & ", " &
                               "" & IIf(IsDBNull(row("porcentaje")), "NULL", row("porcentaje")) & ", " &
                               "" & IIf(IsDBNull(row("importe")), "NULL", row("importe")) & "," &
                               "" & IIf(IsDBNull(row("peso")), 0, row("peso")) & ", " &
                               "" & ConfigurationManager.AppSettings("idempresa") & "); "
                  Next

                End If

                dbCommand = db.GetSqlStringCommand(SqlDetalle)
                dbCommand.CommandTimeout = 100000000
                AgregarParametrosDetalle(db, dbCommand, BE.Detalles)

                ' The detail batch must affect exactly cont rows here, and the cost-centre batch
                ' at least cont_detalles_centrocosto rows. If TBCC was given but every row was
                ' filtered out, the old cost-centre rows are still deleted and the commit rests on
                ' the detail count alone.
                If db.ExecuteNonQuery(dbCommand, transaction) = cont Then

                  If Not (SqlInsertDetalleCentroCosto = "") Then

                    Dim dbCommandsInsertDetalles As Common.DbCommand = db.GetSqlStringCommand(SqlInsertDetalleCentroCosto)
                    dbCommandsInsertDetalles.CommandTimeout = 100000000
                    AgregarParametrosCentroCosto(db, dbCommandsInsertDetalles, TBCC.Select("codigo_producto<>''"))

                    If db.ExecuteNonQuery(dbCommandsInsertDetalles, transaction) >= cont_detalles_centrocosto Then

                      transaction.Commit()

                      Return True

                    End If
                  Else

                    transaction.Commit()

                    Return True

                  End If
                End If
              End If
            End If
          End If
          ' Any failed audit step or count check lands here. The header update, the deletes and
          ' the inserts are all undone, and False is returned.
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Approves a request. It logs movement 7 with the observation, sets codigo_estado '25',
  ''' flag_aprobado 'S' and obs_aprobado, and stores the audit id in the header. Detail states are
  ''' not changed here, unlike aprobarSC. It commits only when exactly one header row was updated.
  ''' </summary>
  Public Shared Function Aprueba(IdSolicitud As Integer, IdAuditoria As Integer, Obs_Aprobado As String) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String = ""

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, Obs_Aprobado, transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria='" & IdAuditoria & "'," & _
                    "codigo_estado='25'," & _
                    "flag_aprobado='S'," & _
                    "obs_aprobado=@obs " & _
                    "WHERE idsolicitud='" & IdSolicitud & "'"
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(Obs_Aprobado, ""))

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                transaction.Commit()
                Return True
              End If

            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Records reception of a request: movement 13, state '06', flag_recepcionado 'S' and the
  ''' observation in obs_recepcionado. The current state is not checked. Exactly one header row must
  ''' change for a commit.
  ''' </summary>
  Public Shared Function Recepciona(IdSolicitud As Integer, IdAuditoria As Integer, Obs_Recepcionado As String) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 13, Obs_Recepcionado, transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria='" & IdAuditoria & "'," & _
                    "codigo_estado='06'," & _
                    "flag_recepcionado='S'," & _
                    "obs_recepcionado=@obs " & _
                    "WHERE idsolicitud='" & IdSolicitud & "'"

              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(Obs_Recepcionado, ""))

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                transaction.Commit()
                Return True
              End If
            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Rejects a request. It logs movement 9, sets header state '26' with flag_rechazado 'S', resets
  ''' flag_aprobado and flag_recepcionado to 'N', and moves every detail line to '26' in the same
  ''' batch. The count is combined over both statements, so it only needs to reach 1 to commit.
  ''' </summary>
  Public Shared Function Rechaza(IdSolicitud As Integer, Obs_Rechazado As String, IdAuditoria As Integer) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String = ""

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 9, Obs_Rechazado, transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria=" & IdAuditoria & "," & _
                    "codigo_estado='26'," & _
                    "flag_rechazado='S'," & _
                    "flag_aprobado='N'," & _
                    "flag_recepcionado='N'," & _
                    "obs_rechazado=@obs " & _
                    "WHERE idsolicitud='" & IdSolicitud & "'; " & _
                    "update compras_solicitud_detalle set codigo_estado='26' where idsolicitud='" & IdSolicitud & "'"
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(Obs_Rechazado, ""))

              If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
                transaction.Commit()
                Return True
              End If
            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Logs movement type 5 with a fixed text and sets the header state to '05'; detail lines keep
  ''' their state. Listings that exclude '05', such as Listar_Todos_Detalles_Recepcionados and
  ''' traerDetallesRecepcionados, then stop returning this request's lines.
  ''' </summary>
  Public Shared Function Anula(IdSolicitud As Integer, IdAuditoria As Integer) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String = ""

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE SOLICITUD", transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria='" & IdAuditoria & "'," & _
                    "codigo_estado='05' " & _
                    "WHERE idsolicitud='" & IdSolicitud & "'"
              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                transaction.Commit()
                Return True
              End If
            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Undoes reception. It logs movement 11, sets the state back to '25', sets flag_recepcionado to
  ''' 'N' and empties obs_recepcionado. Approval and rejection flags are left as they are.
  ''' </summary>
  Public Shared Function Extorna(IdSolicitud As Integer, IdAuditoria As Integer) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 11, "EXTORNACION DE UNA SOLICITUD RECEPCIONADA", transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria='" & IdAuditoria & "'," & _
                    "codigo_estado='25'," & _
                    "flag_recepcionado='N'," & _
                    "obs_recepcionado='' WHERE idsolicitud='" & IdSolicitud & "'"

              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                transaction.Commit()
                Return True
              End If
            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Resubmits a request. It logs movement 12, sets state '25', stores the note in obs_reenviado,
  ''' sets flag_rechazado to 'N' and clears obs_rechazado. flag_aprobado, which Rechaza set to 'N',
  ''' is not restored here. Listings that require flag_aprobado 'S' therefore skip the request until
  ''' approval is set again.
  ''' </summary>
  Public Shared Function ReEnvia(IdSolicitud As Integer, IdAuditoria As Integer, Obs_ReEnviado As String) As Boolean

    Dim dbCommand As Common.DbCommand
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim SQL As String = ""

    Try
      Using connection As Common.DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As Common.DbTransaction = connection.BeginTransaction()
        Try

          If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
          If IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 12, Obs_ReEnviado, transaction) Then

              SQL = "UPDATE compras_solicitud_cabecera SET " & _
                    "idauditoria='" & IdAuditoria & "'," & _
                    "codigo_estado='25'," & _
                    "obs_reenviado=@obs," & _
                    "flag_rechazado='N'," & _
                    "obs_rechazado='' WHERE idsolicitud='" & IdSolicitud & "'"

              dbCommand = db.GetSqlStringCommand(SQL)
              dbCommand.CommandTimeout = 100000000
              db.AddInParameter(dbCommand, "@obs", DbType.String, If(Obs_ReEnviado, ""))

              If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                transaction.Commit()
                Return True
              End If
            End If
          End If
          transaction.Rollback()
          Return False
        Catch ex As Exception
          transaction.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean
  End Function

  ''' <summary>
  ''' Sets the header and every detail line of a request to '38' after logging movement 14. The
  ''' audit id is read through Obtener_Cabecera on a separate connection before the transaction
  ''' starts, and no audit record is created here. When the header has no audit id, or the request
  ''' does not exist, nothing is written and False is returned. No return type is declared, so the
  ''' Boolean comes back as Object.
  ''' </summary>
  Public Shared Function atiendeSC(idsolicitud As Integer, glosa As String)
    Dim db As New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand
    Dim sql As String
    Dim transaction As DbTransaction = Nothing
    Dim idauditoria As Integer
    Dim resp As Boolean = False
    Dim sc As New Compra_Solicitud_BE
    sc = Compra_Solicitud_DAO.Obtener_Cabecera(idsolicitud)
    idauditoria = sc.IdAuditoria

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        transaction = connection.BeginTransaction()

        If (idauditoria > 0) Then

          If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 14, glosa, transaction) Then
            sql = "UPDATE compras_solicitud_cabecera SET codigo_estado='38' WHERE idsolicitud=@1 ; Update compras_solicitud_detalle set codigo_estado='38' where idsolicitud=@1"

            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", GetType(Integer)))
            dbCommand.Parameters("@1").Value = idsolicitud
            ' One affected row is enough, so the header update alone satisfies the check; a count
            ' of zero rolls back.
            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              resp = True
              transaction.Commit()
            Else
              transaction.Rollback()
              resp = False
            End If
          End If
        End If
      End Using
    Catch ex As Exception
      resp = False
      ' The Connection check skips a transaction that has already completed, because its
      ' Connection is Nothing by then.
      If transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then transaction.Rollback()
      Throw New Exception(ex.Message)
    End Try

    Return resp

  End Function

  ''' <summary>
  ''' Follows the same flow as atiendeSC for a single product. It logs movement 14 on the header's
  ''' existing audit record, then moves only that product's lines to '38', in every warehouse. The
  ''' header state is unchanged, and a request without an audit id returns False without writing.
  ''' </summary>
  Public Shared Function atenderItem(idsolicitud As Integer, codigo_producto As String, glosa As String) As Boolean
    Dim db As New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand
    Dim sql As String
    Dim transaction As DbTransaction = Nothing
    Dim idauditoria As Integer
    Dim resp As Boolean = False
    Dim sc As New Compra_Solicitud_BE
    sc = Compra_Solicitud_DAO.Obtener_Cabecera(idsolicitud)
    idauditoria = sc.IdAuditoria

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        transaction = connection.BeginTransaction()

        If (idauditoria > 0) Then

          If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 14, glosa, transaction) Then
            sql = "Update compras_solicitud_detalle set codigo_estado='38' where idsolicitud=@1 and codigo_producto=@2"

            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", GetType(Integer)))
            dbCommand.Parameters("@1").Value = idsolicitud
            dbCommand.Parameters.Add(New SqlParameter("@2", GetType(String)))
            dbCommand.Parameters("@2").Value = codigo_producto

            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              resp = True
              transaction.Commit()
            Else
              transaction.Rollback()
              resp = False
            End If
          End If
        End If
      End Using
    Catch ex As Exception
      resp = False
      If transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then transaction.Rollback()
      Throw New Exception(ex.Message)
    End Try

    Return resp

  End Function

  ''' <summary>
  ''' Adds attended and proforma quantities to one product's lines inside a transaction owned by the
  ''' caller, who then commits or rolls back. It logs movement 14 with "ATENCION DE LA SOLICITUD EN
  ''' " plus Obs and refreshes the header's idauditoria. Example: cantidad_atendida 4 plus
  ''' Cantidad_Atendida_Solicitud 3 gives 7.
  ''' </summary>
  Public Shared Function Atiende(IdSolicitud As Integer, IdAuditoria As Integer, Codigo_Producto As String, Cantidad_Atendida_Solicitud As Decimal, Cantidad_Proforma_Solicitud As Decimal, Obs As String, transaction As Common.DbTransaction) As Boolean

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())

    Dim dbCommand As Common.DbCommand
    Dim SQL As String

    Try
      If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
      If IdAuditoria > 0 Then

        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 14, "ATENCION DE LA SOLICITUD EN " & Obs, transaction) Then

          ' The amounts are added to the stored values, so a NULL cantidad_atendida or
          ' cantidad_proforma stays NULL after the update.
          SQL = "UPDATE compras_solicitud_cabecera SET idauditoria='" & IdAuditoria & "'" & _
                " WHERE idsolicitud='" & IdSolicitud & "'; " & _
                "UPDATE compras_solicitud_detalle SET cantidad_atendida=cantidad_atendida+'" & Cantidad_Atendida_Solicitud & "',cantidad_proforma=cantidad_proforma+'" & Cantidad_Proforma_Solicitud & "'" & _
                " WHERE idsolicitud='" & IdSolicitud & "' AND codigo_producto=@codigo_producto; "
          dbCommand = db.GetSqlStringCommand(SQL)
          dbCommand.CommandTimeout = 100000000
          db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))

          ' One header row plus one line gives 2, so a product that is not on the request returns
          ' False. A product on two lines in different warehouses gives 3, and both lines receive
          ' the full amounts because the WHERE clause does not include idalmacen.
          If db.ExecuteNonQuery(dbCommand, transaction) >= 2 Then Return True

        End If
      End If

      Return False
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean

  End Function

  ''' <summary>
  ''' Reverses Atiende, inside the caller's transaction, for each TB row with idsolicitud &gt; 0. It
  ''' subtracts the row's cantidad_solicitada from cantidad_atendida and its cantidad_proforma from
  ''' cantidad_proforma, for example 10 minus 4 gives 6. It sets those lines and their header to
  ''' '06' and logs movement 11 per row. TB needs the columns idsolicitud, codigo_producto,
  ''' cantidad_solicitada, cantidad_proforma and idauditoria_solicitud.
  ''' </summary>
  Public Shared Function Des_Atiende(TB As DataTable, Obs As String, transaction As Common.DbTransaction) As Boolean

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand
    Dim cont As Integer = 0
    Dim SQL As String
    Dim productos As New System.Collections.Generic.List(Of String)

    Try
      SQL = ""

      For Each row As DataRow In TB.Rows

        If row("idsolicitud") > 0 Then
          cont = cont + 1
          ' The product is stored at index productos.Count - 1 and its placeholder is @cp plus
          ' Count. Placeholder n therefore maps to productos(n - 1) in the loop that adds the
          ' parameters below.
          productos.Add("" & row("codigo_producto"))

          SQL = SQL + "UPDATE compras_solicitud_detalle SET " & _
                      "cantidad_atendida=cantidad_atendida-'" & row("cantidad_solicitada") & "'," & _
                      "cantidad_proforma=cantidad_proforma-'" & row("cantidad_proforma") & "',codigo_estado='06' " & _
                      "WHERE idsolicitud='" & row("idsolicitud") & "' AND codigo_producto=@cp" & productos.Count & "; "

          ' A newly created audit id is written back only into this TB row. Another row of the
          ' same request that still holds 0 creates its own record.
          If row("idauditoria_solicitud") = 0 Then row("idauditoria_solicitud") = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)

          If row("idauditoria_solicitud") > 0 Then

            ' The header UPDATE is added only when the movement is recorded, while the detail
            ' UPDATE above is already in the batch either way.
            If Auditoria_DAO.Nuevo_Movimientos(row("idauditoria_solicitud"), 11, "EXTORNACION DE LA SOLICITUD ATENDIDA EN " & Obs, transaction) Then

              SQL = SQL + "UPDATE compras_solicitud_cabecera SET " & _
                      "idauditoria='" & row("idauditoria_solicitud") & "'," & _
                      "codigo_estado='06' " & _
                      "WHERE idsolicitud='" & row("idsolicitud") & "'; "

            End If
          End If
        End If
      Next

      ' When no TB row qualifies, the method returns True without touching the database.
      If SQL = "" Then Return True

      dbCommand = db.GetSqlStringCommand(SQL)
      dbCommand.CommandTimeout = 100000000
      For i As Integer = 1 To productos.Count
        db.AddInParameter(dbCommand, "@cp" & i, DbType.String, productos(i - 1))
      Next

      ' cont is one per detail statement, but the test looks only at the batch total, which also
      ' includes header rows. A statement that matches nothing can therefore be offset by another
      ' that matches several rows.
      If db.ExecuteNonQuery(dbCommand, transaction) >= cont Then Return True

      Return False

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return New Boolean

  End Function

  ''' <summary>
  ''' Sends a request for approval outside any transaction and without an audit movement: header
  ''' state '29', with usuario_aprobacion set to the given user code. It returns True only when
  ''' exactly one row changed. Otherwise the function ends without a Return and yields False.
  ''' </summary>
  Public Shared Function envioAprobacion(idsolicitud As Integer, codigo_usuario As String) As Boolean
    Dim sql As String = "update compras_solicitud_cabecera set codigo_estado = '29', usuario_aprobacion=@codigo_usuario where idsolicitud=" & idsolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    db.AddInParameter(dbCommand, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))

    Try
      dbCommand.CommandTimeout = 100000000

      If db.ExecuteNonQuery(dbCommand) = 1 Then
        Return True
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Approves like Aprueba, but also moves every detail line to '25', logs movement 7 with a fixed
  ''' text, and does not store the audit id in the header. The command is built before the
  ''' transaction exists and runs inside it. When the count is 0, no Commit runs and the uncommitted
  ''' work is dropped when the Using block closes the connection.
  ''' </summary>
  Public Shared Function aprobarSC(idSolicitud As Integer, idAuditoria As Integer) As Boolean
    Dim sql As String = "update compras_solicitud_cabecera set codigo_estado = '25',flag_aprobado='S' where idsolicitud=" & idSolicitud
    sql = sql & ";update compras_solicitud_detalle set codigo_estado='25' where idsolicitud=" & idSolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    Dim res As Boolean = False

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction()

        If (idAuditoria = 0) Then idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
        If (idAuditoria > 0) Then
          If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 7, "APROBACIÓN DE SOLICITUD", transaction) Then
            dbCommand.CommandTimeout = 100000000

            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              res = True
              transaction.Commit()
            End If
          End If
        End If

      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res
  End Function

  ''' <summary>
  ''' Withdraws approval: header state '26', the note in obs_rechazado and flag_aprobado 'N', logged
  ''' as movement type 2. Unlike Rechaza, it leaves flag_rechazado and the detail states untouched.
  ''' Exactly one updated row is required to commit.
  ''' </summary>
  Public Shared Function desaprobarSC(idSolicitud As Integer, idAuditoria As Integer, obs As String) As Boolean
    Dim sql As String = "update compras_solicitud_cabecera set codigo_estado = '26',obs_rechazado=@obs, flag_aprobado='N' where idsolicitud=" & idSolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    db.AddInParameter(dbCommand, "@obs", DbType.String, If(obs, ""))
    Dim res As Boolean = False

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction()

        If (idAuditoria = 0) Then idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
        If (idAuditoria > 0) Then
          If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "DESAPROBACIÓN DE SOLICITUD", transaction) Then
            dbCommand.CommandTimeout = 100000000

            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
              res = True
              transaction.Commit()
            End If
          End If
        End If

      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res
  End Function

  ''' <summary>
  ''' Lists requests of the configured company in state '29', the state set by envioAprobacion. The
  ''' value "Q" skips the approver filter and returns every pending request. Any other code,
  ''' including "", keeps only rows whose usuario_aprobacion equals it. Totals use the same currency
  ''' conversion as Listar_Todos_Cabecera.
  ''' </summary>
  Public Shared Function aprobacionesPedientesPorUsuario(codigo_usuario As String) As DataTable
    Dim sql As String
    sql = "SELECT a.idsolicitud,a.fecha_solicitud,a.fecha_entrega,b.estado,a.codigo_estado,(dbo.FormatNum(a.numero_solicitud,'000000')) AS documento " & _
          ",c.abreviado as moneda" & _
          ",ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado" & _
          ",ISNULL(a.flag_rechazado,'N') AS flag_rechazado,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,titulo_uso" & _
          ",area_trabajo=(select descripcion from m_area_trabajo where area_trabajo=a.area_trabajo and codigo_estado='01') " & _
          ",(SELECT SUM(i.cantidad_solicitada) FROM compras_solicitud_detalle i WHERE a.idsolicitud=i.idsolicitud) AS cantidad_solicitada" & _
          ",(SELECT SUM(j.cantidad_atendida) FROM compras_solicitud_detalle j WHERE a.idsolicitud=j.idsolicitud) AS cantidad_atendida" & _
          ",(SELECT SUM(k.cantidad_proforma) FROM compras_solicitud_detalle k WHERE a.idsolicitud=k.idsolicitud) AS cantidad_proforma, " & _
          "importe_soles=CASE WHEN a.codigo_moneda='01' THEN (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) ELSE (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) * a.tipo_cambio END," & _
          "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) ELSE (select sum(importe_total) from compras_solicitud_detalle where idsolicitud= a.idsolicitud) / a.tipo_cambio END " & _
          ",f.nombre as user_creacion,a.fecha_entrega " & _
          ",proyecto=isnull(g.proyecto,'') " & _
          ",a.obs " & _
          "FROM compras_solicitud_cabecera a " & _
          "left join m_moneda c on a.codigo_moneda=c.codigo_moneda " & _
          "LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado " & _
          "left join sys_usuarios f on a.usuario_creacion = f.codigo_usuario " & _
          "left join proyectos g on a.idproyecto = g.idproyecto " & _
          "WHERE a.codigo_estado = '29' and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

    If codigo_usuario <> "Q" Then sql = sql & " and usuario_aprobacion = @codigo_usuario"

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    If codigo_usuario <> "Q" Then db.AddInParameter(dbCommand, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))

    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  Public Shared Function listaDetalleSoliditudesAprobadas() As DataTable

    Dim sql As String

    sql = "SELECT a.idalmacen,a.codigo_producto,a.descripcion_articulo "

    sql = sql & ",d.idsolicitud,d.fecha_solicitud,d.fecha_entrega"

    sql = sql & ",g.estado,d.codigo_estado"

    sql = sql & ",(dbo.FormatNum(d.numero_solicitud,'000000')) AS documento" & _
                ",f.abreviado as moneda" & _
                ",ISNULL(a.marca,'') AS marca" & _
                ",ISNULL(a.flag_inafecto,'N') AS flag_inafecto" & _
                ",a.cantidad_solicitada,a.obs_item" & _
                ",ISNULL(a.codigo_unimed,'') AS codigo_unimed" & _
                ",ISNULL(a.cantidad_proforma,0.0) AS cantidad_proforma" & _
                ",ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida" & _
                ",ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra" & _
                ",a.centro_costo,a.precio_referencial " & _
                ",b.codigo_barras,e.abreviado" & _
                ",importe_soles=CASE WHEN d.codigo_moneda='01' THEN importe_total ELSE importe_total * d.tipo_cambio END" & _
                ",importe_dolares=CASE WHEN d.codigo_moneda='02' THEN importe_total ELSE importe_total / d.tipo_cambio END " & _
                ",user_creacion= ( select nombre from sys_usuarios where codigo_usuario = d.usuario_creacion)" & _
                ",aprobador= ( select nombre from sys_usuarios where codigo_usuario = d.usuario_aprobacion)" & _
                ",h.descripcion as area_trabajo " & _
                "FROM compras_solicitud_detalle a " & _
                "left join compras_solicitud_cabecera d on a.idsolicitud = d.idsolicitud " & _
                "LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
                "LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto " & _
                "LEFT JOIN almacenes e on  e.idalmacen = a.idalmacen and e.idempresa= '" & ConfigurationManager.AppSettings("idempresa") & "' " & _
                "left join m_moneda f on d.codigo_moneda=f.codigo_moneda " & _
                "LEFT JOIN m_estados g ON d.codigo_estado=g.codigo_estado " & _
                "LEFT JOIN area_trabajo h ON d.area_trabajo=h.area_trabajo " & _
                "WHERE d.codigo_estado = '25' and d.idempresa=@idempresa"

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sql)
    db.AddInParameter(dbCommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))

    Dim DT As New DataTable
    Dim dc As DataColumn = New DataColumn()

    Try
      dbCommand.CommandTimeout = 100000000
      DT = db.ExecuteDataSet(dbCommand).Tables(0)
      dc = New System.Data.DataColumn
      dc.DataType = Type.GetType("System.Boolean")
      dc.ColumnName = "ok"
      DT.Columns.Add(dc)
      DT.AcceptChanges()
      For Each RowDetalle As DataRow In DT.Rows
        RowDetalle("ok") = False
      Next
      DT.AcceptChanges()
      Return DT
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Returns True when any compras_solicitud_detalle_proforma row references the request. HasRows
  ''' alone decides the result; the loop only reads through the rows.
  ''' </summary>
  Public Shared Function buscaSCenPF(idsolicitud As Integer) As Boolean
    Dim sql As String = "select idsolicitud from compras_solicitud_detalle_proforma  where idsolicitud=" & idsolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    Dim res As Boolean = False

    Try
      dbCommand.CommandTimeout = 100000000

      Using dataReader As DbDataReader = db.ExecuteReader(dbCommand)

        If dataReader.HasRows Then
          While dataReader.Read
            res = True
          End While
        End If
      End Using

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res

  End Function

  ''' <summary>
  ''' Returns True when the request appears on a detail line of an order whose state is not '05'.
  ''' </summary>
  Public Shared Function buscaSCenOC(idsolicitud As Integer) As Boolean
    Dim sql As String = "select idsolicitud from compras_orden_cabecera a left join compras_orden_detalle b on a.idorden=b.idorden where a.codigo_estado<>'05' and idsolicitud=" & idsolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    Dim res As Boolean = False

    Try
      dbCommand.CommandTimeout = 100000000

      Using dataReader As DbDataReader = db.ExecuteReader(dbCommand)

        If dataReader.HasRows Then
          While dataReader.Read
            res = True
          End While
        End If
      End Using

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res

  End Function

  Public Shared Function cambiaEstadoSC(idsolicitud As Integer, idauditoria As Integer, codigo_estado As String, glosa As String, campos_adicionales As String, Optional SQLAdicional As String = "") As Boolean

    Dim sql As String = "update compras_solicitud_cabecera set " & IIf(campos_adicionales = "", "", campos_adicionales & ",") & " codigo_estado = @codigo_estado where idsolicitud=" & idsolicitud
    sql = sql & ";" & SQLAdicional
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(codigo_estado, ""))
    Dim res As Boolean = False

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction()

        If (idauditoria = 0) Then idauditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
        If (idauditoria > 0) Then
          If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, glosa, transaction) Then
            dbCommand.CommandTimeout = 100000000

            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              res = True
              transaction.Commit()
            End If
          End If
        End If

      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res
  End Function

  ''' <summary>
  ''' Adds attended quantities from TBDet (idsolicitud, codigo_producto, idalmacen, cantidad) to the
  ''' matching request lines in one batch. Current line values are read through
  ''' Listar_Todos_Detalles on separate connections, outside this transaction. A line gets '36' when
  ''' attended plus cantidad reaches cantidad_solicitada, otherwise '35': 6 plus 4 against 10 gives
  ''' '36', and 6 plus 3 gives '35'. No audit movement is logged and header states are not touched.
  ''' </summary>
  Public Shared Function cambiaEstadoItemSC(TBDet As DataTable) As Boolean
    Dim sql As String = ""
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim sc As Compra_Solicitud_BE = New Compra_Solicitud_BE
    Dim dtdetsc As New DataTable
    Dim resp As Boolean = False
    Dim rowsdetsc As DataRow()
    Dim dbCommand As DbCommand
    Dim estado_Det As String
    dtdetsc = New DataTable
    Dim cantxatender As Decimal
    Dim productos As New System.Collections.Generic.List(Of String)
    Try
      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction
        estado_Det = ""

        ' Rows with idsolicitud 0 or less are ignored and add nothing to the batch.
        rowsdetsc = TBDet.Select("idsolicitud>0")

        For Each row As DataRow In rowsdetsc
          sc = Compra_Solicitud_DAO.Obtener_Cabecera(row("idsolicitud"))
          dtdetsc = Compra_Solicitud_DAO.Listar_Todos_Detalles(row("idsolicitud"))

          ' estado_Det is set once, before the outer loop. When no line matches this product and
          ' warehouse, the UPDATE reuses the previous row's state, or '' for the first row. When
          ' several lines match, the last one decides.
          For Each rowdet As DataRow In dtdetsc.Select("codigo_producto='" & row("codigo_producto") & "' and idalmacen='" & row("idalmacen") & "'")

            cantxatender = rowdet("cantidad_atendida") + row("cantidad")

            If cantxatender >= rowdet("cantidad_solicitada") Then
              estado_Det = "36"
            Else
              estado_Det = "35"
            End If
          Next

          productos.Add("" & row("codigo_producto"))
          sql = sql + " update compras_solicitud_detalle set " & _
                      "codigo_estado='" & estado_Det & "'" & _
                      ",cantidad_atendida=cantidad_atendida+'" & row("cantidad") & "' " & _
                      "where codigo_producto=@cp" & productos.Count & " " & _
                      "and idalmacen='" & row("idalmacen") & "' " & _
                      "and idsolicitud='" & row("idsolicitud") & "' "

        Next

        If Not (sql = "") Then

          dbCommand = db.GetSqlStringCommand(sql)
          dbCommand.CommandTimeout = 100000000
          For i As Integer = 1 To productos.Count
            db.AddInParameter(dbCommand, "@cp" & i, DbType.String, productos(i - 1))
          Next
          ' Commits when the batch affects at least one row. Otherwise no Commit runs and the work
          ' is dropped when the connection closes.
          If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
            resp = True
            transaction.Commit()

          End If
        End If
      End Using

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return resp
  End Function

  ''' <summary>
  ''' Pushes an order's attended quantities back onto the request lines it covers. It loads the
  ''' order through Compra_Orden_DAO, ensures the order has an audit record, and logs movement 2 on
  ''' it. Each matching request line becomes '38' when the order line's cantidad_atendida reaches
  ''' cantidad_solicitada, and '37' otherwise, with a movement on the request's audit record. After
  ''' commit it recomputes each request header through actualizaEstadoSC.
  ''' </summary>
  Public Shared Function AtiendeEstadoItemSC(idorden As Integer) As Boolean
    Dim sql As String = ""
    Dim estadoDet As TelviZo.BusinessEntities.Estado_BE
    Dim db As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim solicitud_BE As Compra_Solicitud_BE = New Compra_Solicitud_BE
    Dim idsolicitudAnt As Integer
    Dim orden_BE As New TelviZo.BusinessEntities.Compra_Orden_BE
    Dim dtdetorden As New DataTable
    Dim dtdetsc As New DataTable

    Dim resp As Boolean = False

    Dim productos As New System.Collections.Generic.List(Of String)
    estadoDet = New TelviZo.BusinessEntities.Estado_BE
    Dim transaction As DbTransaction = Nothing
    orden_BE = Compra_Orden_DAO.Obtener_Cabecera(idorden)
    dtdetorden = Compra_Orden_DAO.Listar_Todos_Detalles(idorden)

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        transaction = connection.BeginTransaction

        Dim estado As String = ""

        If orden_BE.IdAuditoria = 0 Then
          orden_BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", transaction)
          ' sql still holds this UPDATE when the detail statements are appended later, so the
          ' final batch runs it a second time ahead of them.
          sql = "update compras_orden_cabecera set idauditoria='" & orden_BE.IdAuditoria & "' where idorden='" & orden_BE.IdOrden & "'"
          Dim dbCommandcabecera As DbCommand = db.GetSqlStringCommand(sql)
          dbCommandcabecera.CommandTimeout = 100000000
          db.ExecuteNonQuery(dbCommandcabecera, transaction)
        End If

        ' If this movement is not recorded, no request line is touched. sql may still hold the
        ' order's idauditoria UPDATE, which then runs alone and is committed.
        If (Auditoria_DAO.Nuevo_Movimientos(orden_BE.IdAuditoria, 2, "ACTUALIZA ESTADO SC", transaction)) Then

          For Each row As DataRow In dtdetorden.Select("idsolicitud>0")
            dtdetsc = Compra_Solicitud_DAO.Listar_Todos_Detalles(row("idsolicitud"))

            For Each rowdet As DataRow In dtdetsc.Select("codigo_producto='" & row("codigo_producto") & "' and idalmacen='" & row("idalmacen") & "'")
              ' Example: an order line with 5 attended against 5 requested gives '38'; 3 against 5
              ' gives '37'.
              If row("cantidad_atendida") >= rowdet("cantidad_solicitada") Then
                estado = "38"
              ElseIf row("cantidad_atendida") <= rowdet("cantidad_solicitada") Then
                estado = "37"
              Else
                estado = ""
              End If

              If Not estado = "" Then
                productos.Add("" & row("codigo_producto"))
                sql = sql + " update compras_solicitud_detalle set " & _
                            "codigo_estado='" & estado & "' where codigo_producto=@cp" & productos.Count & " " & _
                            "and idalmacen='" & row("idalmacen") & "' and idsolicitud='" & row("idsolicitud") & "'; "
                ' This movement uses the request header's existing audit id, and its result is not
                ' checked. Estado_DAO.Obtener supplies the abbreviation used in the text.
                solicitud_BE = Compra_Solicitud_DAO.Obtener_Cabecera(row("idsolicitud"))
                estadoDet = Estado_DAO.Obtener(estado)
                Auditoria_DAO.Nuevo_Movimientos(solicitud_BE.IdAuditoria, 2, "EL CODIGO " & row("codigo_producto") & " CAMBIO AL ESTADO " & estadoDet.Abreviado & "", transaction)
              End If

            Next

          Next

        End If

        If Not (sql = "") Then
          Dim dbCommanddetalle As DbCommand = db.GetSqlStringCommand(sql)
          dbCommanddetalle.CommandTimeout = 100000000
          For i As Integer = 1 To productos.Count
            db.AddInParameter(dbCommanddetalle, "@cp" & i, DbType.String, productos(i - 1))
          Next

          If db.ExecuteNonQuery(dbCommanddetalle, transaction) >= 1 Then
            resp = True
            transaction.Commit()

            ' Runs only after Commit, and each call uses its own connection and transaction, so a
            ' failure here cannot undo the committed line states. Only consecutive repeats of
            ' idsolicitud are skipped. A request whose lines are not adjacent in dtdetorden is
            ' recomputed more than once.
            For Each rowSC As DataRow In dtdetorden.Select("idsolicitud>0")
              If idsolicitudAnt = rowSC("idsolicitud") Then
                Continue For
              End If
              actualizaEstadoSC(rowSC("idsolicitud"))
              idsolicitudAnt = rowSC("idsolicitud")

            Next
          Else
            ' A batch that affects no rows is rolled back, the method returns False, and
            ' actualizaEstadoSC is not called.
            transaction.Rollback()
          End If
        End If

      End Using
    Catch ex As Exception
      If transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then transaction.Rollback()
      resp = False
      Throw New Exception(ex.Message)
    End Try

    Return resp

  End Function

  ''' <summary>
  ''' Recomputes a request's header state from the states of its lines, after ensuring an audit
  ''' record and logging movement 2. The counts come from Listar_Todos_Detalles rows, so a line
  ''' joined to several order lines is counted once per joined row. The new state is written only to
  ''' the header.
  ''' </summary>
  Public Shared Function actualizaEstadoSC(idsolicitud As Integer) As Boolean
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim solicitud_BE As Compra_Solicitud_BE = New Compra_Solicitud_BE
    Dim dtdetsc As New DataTable
    Dim resp As Boolean = False
    Dim estado As String = ""
    solicitud_BE = Compra_Solicitud_DAO.Obtener_Cabecera(idsolicitud)

    Try
      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction

        ' A new audit id created here stays on the local entity; this method never writes it to
        ' the header's idauditoria column.
        If solicitud_BE.IdAuditoria = 0 Then solicitud_BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)


        If solicitud_BE.IdAuditoria > 0 Then

          If (Auditoria_DAO.Nuevo_Movimientos(solicitud_BE.IdAuditoria, 2, "ACTUALIZACION DE ESTADO DESDE OC", transaction)) Then

            dtdetsc = Compra_Solicitud_DAO.Listar_Todos_Detalles(idsolicitud)
            Dim d As Integer = 0, dato1 As Integer = 0, dato2 As Integer = 0, dato As Integer = 0, dato3 As Integer = 0, dato4 As Integer = 0

            For Each row As DataRow In dtdetsc.Select("codigo_estado='36'")
              d = d + 1
            Next

            For Each row As DataRow In dtdetsc.Select("codigo_estado='35'")
              dato1 = dato1 + 1
            Next

            For Each row As DataRow In dtdetsc.Select("codigo_estado='06'")
              dato2 = dato2 + 1
            Next

            For Each row As DataRow In dtdetsc.Select("codigo_estado='25'")
              dato = dato + 1
            Next

            For Each row As DataRow In dtdetsc.Select("codigo_estado='37'")
              dato3 = dato3 + 1
            Next

            For Each row As DataRow In dtdetsc.Select("codigo_estado='38'")
              dato4 = dato4 + 1
            Next

            ' If there are more '36' lines than each of '35', '06' and '25', the header gets '36'.
            ' Otherwise more '38' than '37' gives '38', then any '37' gives '37', and anything
            ' else gives '35'. Examples: 36,36,35 gives '36'; 38,38,37 gives '38'; all '25', or no
            ' lines at all, gives '35'.
            If d > dato1 And d > dato2 And d > dato Then
              estado = "36"
            ElseIf dato4 > dato3 Then
              estado = "38"
            ElseIf dato3 > 0 Then
              estado = "37"
            Else
              estado = "35"
            End If

            Dim SQL As String = "update compras_solicitud_cabecera set codigo_estado = '" & estado & "' where idsolicitud='" & idsolicitud & "'"
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL)
            dbCommand.CommandTimeout = 100000000

            ' Exactly one header row must change. Otherwise no Commit runs and the movement is
            ' dropped with the connection.
            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
              resp = True
              transaction.Commit()

            End If
          End If

        End If
      End Using

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return resp
  End Function

  ''' <summary>
  ''' Sets the header and every detail line of the request to the same codigo_estado and logs
  ''' movement 2 with glosa. It commits when the combined count reaches 1.
  ''' </summary>
  Public Shared Function RetornarSCATotalEnOC(idsolicitud As Integer, idauditoria As Integer, codigo_estado As String, glosa As String) As Boolean

    Dim sql As String = "update compras_solicitud_cabecera set codigo_estado = @codigo_estado where idsolicitud=" & idsolicitud
    sql = sql & ";update compras_solicitud_detalle set codigo_estado=@codigo_estado where idsolicitud=" & idsolicitud
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
    db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(codigo_estado, ""))
    Dim res As Boolean = False

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        Dim transaction As DbTransaction = connection.BeginTransaction()

        If (idauditoria = 0) Then idauditoria = Auditoria_DAO.Nuevo("COMPRAS_SOLICITUD_CABECERA", transaction)
        If (idauditoria > 0) Then
          If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, glosa, transaction) Then
            dbCommand.CommandTimeout = 100000000

            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              res = True
              transaction.Commit()
            End If
          End If
        End If

      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return res

  End Function

  ''' <summary>
  ''' Lists approved requests of the configured company, one row per detail line, optionally limited
  ''' to one product and to a date range. The range uses the same end-of-day rule as
  ''' Listar_Todos_Cabecera. With Resumen True, the order lines for the same product and request are
  ''' joined as well, adding numero_orden, cantidad_oc and cantidad_sc. A line covered by several
  ''' order lines then appears once per order line.
  ''' </summary>
  Public Shared Function traerSolicitudesPorCodigo(Fecha_Inicio As Date, Fecha_Fin As Date, codigo_producto As String, Resumen As Boolean) As DataTable

    Dim Sql As String
    Sql = "SELECT a.idsolicitud,a.fecha_solicitud,b.estado,a.codigo_estado," & _
         "dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end)," & _
         "dias_atraso=(DATEDIFF(day, a.fecha_solicitud,GETDATE()))," & _
         "(dbo.FormatNum(a.numero_solicitud,'000000')) AS documento,c.abreviado as moneda" & _
         ",a.tipo_cambio,ISNULL(a.idauditoria,0) AS idauditoria" & _
         ",a.fecha_entrega,a.titulo_uso" & _
         ",proyecto=isnull(g.proyecto,'') ,a.obs " & _
         ",i.codigo_producto " & _
         ",i.cantidad_solicitada " & _
         ",i.descripcion_articulo "
    If Resumen Then
      Sql = Sql + ",h.numero_orden,cantidad_oc=f.cantidad,cantidad_sc=i.cantidad_solicitada "
    End If

    Sql = Sql + "FROM compras_solicitud_cabecera a left join m_moneda c on a.codigo_moneda=c.codigo_moneda " & _
           "LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado " & _
           "left join proyectos g on a.idproyecto=g.idproyecto " & _
           "left join compras_solicitud_Detalle i on a.idsolicitud=i.idsolicitud "
    If Resumen Then
      Sql = Sql + "left join compras_orden_detalle  f on f.codigo_producto = i.codigo_producto and f.idsolicitud=i.idsolicitud " & _
                  "left join compras_orden_cabecera h on f.idorden = h.idorden "
    End If
    Sql = Sql + "WHERE a.flag_aprobado='S' and  a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

    ' The placeholder is appended here, and its parameter is added after the command is created,
    ' under the same non-empty test.
    If Not codigo_producto = "" Then Sql = Sql + " and codigo_producto=@codigo_producto "

    If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
      Sql = Sql + "AND a.fecha_solicitud BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
    End If

    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(Sql)
    If Not codigo_producto = "" Then db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, codigo_producto)

    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteDataSet(dbCommand).Tables(0)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try


  End Function

  ''' <summary>
  ''' Moves one product's lines of a request to detail state '40' after logging movement 2 with
  ''' glosa on the header's existing audit record. As in atenderItem, no audit record is created, so
  ''' a header without one leaves everything unchanged and returns False.
  ''' </summary>
  Public Shared Function liquidarItem(idsolicitud As Integer, codigo_producto As String, glosa As String) As Boolean
    Dim db As New SqlDatabase(General.Conexion())
    Dim dbCommand As DbCommand
    Dim sql As String
    Dim transaction As DbTransaction = Nothing
    Dim idauditoria As Integer
    Dim resp As Boolean = False
    Dim sc As New Compra_Solicitud_BE
    sc = Compra_Solicitud_DAO.Obtener_Cabecera(idsolicitud)
    idauditoria = sc.IdAuditoria

    Try

      Using connection As DbConnection = db.CreateConnection
        connection.Open()
        transaction = connection.BeginTransaction()

        If (idauditoria > 0) Then

          If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, glosa, transaction) Then
            sql = "Update compras_solicitud_detalle set codigo_estado='40' where idsolicitud=@1 and codigo_producto=@2"

            dbCommand = db.GetSqlStringCommand(sql)
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", GetType(Integer)))
            dbCommand.Parameters("@1").Value = idsolicitud
            dbCommand.Parameters.Add(New SqlParameter("@2", GetType(String)))
            dbCommand.Parameters("@2").Value = codigo_producto

            If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
              resp = True
              transaction.Commit()
            Else
              transaction.Rollback()
              resp = False
            End If
          End If
        End If
      End Using
    Catch ex As Exception
      resp = False
      If transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then transaction.Rollback()
      Throw New Exception(ex.Message)
    End Try

    Return resp

  End Function

  Private Shared Sub AgregarParametrosDetalle(db As SqlDatabase, dbCommand As Common.DbCommand, Detalles As System.Collections.IEnumerable)
    Dim n As Integer = 0
    For Each Detalle As Compra_Solicitud_BE.DetalleBE In Detalles
      n = n + 1
      db.AddInParameter(dbCommand, "@cp" & n, DbType.String, "" & Detalle.Codigo_Producto)
      If Trim(Detalle.Codigo_UniMed) <> "" Then db.AddInParameter(dbCommand, "@um" & n, DbType.String, "" & Detalle.Codigo_UniMed)
      db.AddInParameter(dbCommand, "@cc" & n, DbType.String, "" & Detalle.Centro_costo)
      If Detalle.Partida <> "" Then db.AddInParameter(dbCommand, "@pa" & n, DbType.String, "" & Detalle.Partida)
      db.AddInParameter(dbCommand, "@cu" & n, DbType.String, "" & Detalle.Cuenta)
      If Trim(Detalle.Tipo_compra) <> "" Then db.AddInParameter(dbCommand, "@tc" & n, DbType.String, "" & Detalle.Tipo_compra)
    Next
  End Sub

  Private Shared Sub AgregarParametrosCentroCosto(db As SqlDatabase, dbCommand As Common.DbCommand, Filas As System.Collections.IEnumerable)
    Dim n As Integer = 0
    For Each row As DataRow In Filas
      n = n + 1
      db.AddInParameter(dbCommand, "@ccp" & n, DbType.String, "" & row("Codigo_Producto"))
      If Trim(row("Centro_Costo")) <> "" Then db.AddInParameter(dbCommand, "@ccc" & n, DbType.String, "" & row("Centro_Costo"))
    Next
  End Sub

End Class
