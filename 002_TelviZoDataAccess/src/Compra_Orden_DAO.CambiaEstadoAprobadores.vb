' Data-access routines for purchase orders (compras_orden_cabecera and its detail lines) and their
' approval trays (bandeja_aprobacion_cabecera/detalle), all as Shared functions of
' Compra_Orden_DAO. Each method builds a SqlDatabase from General.Conexion, runs one SQL statement
' with CommandTimeout 100000000 and returns a DataTable, a Boolean or a Hashtable. Most queries
' take the company id from the "idempresa" app setting. anularOC and cambiaEstadoOC call
' Auditoria_DAO in a fixed order on one transaction: open an audit if none is given, log a
' movement, then update the order. Any error is rethrown as a new Exception that carries only the
' original message.
Imports TelviZo.BusinessEntities
Imports System.Data.Sql
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Partial Public Class Compra_Orden_DAO

    ''' <summary>
    ''' Lists the orders a user has already approved in their tray, issued between two dates.
    ''' codigo_documento picks the query, and only "013" builds one; for any other value Consulta
    ''' stays an empty string.
    ''' </summary>
    Public Shared Function desaprobacionesMultiplesPorUsuario(codigo_usuario As String, codigo_documento As String, fechaInicio As DateTime, fechaFin As DateTime) As DataTable

        Dim Consulta As String = ""

        Select Case codigo_documento

            Case "013"
                ' Each amount is given in both currencies using the tipo_cambio row of the
                ' emission date. Soles: the amount as is for currency '01', otherwise times
                ' tc_venta; for example 100 at tc_venta 3.8 gives 380. Dólares: the amount as is
                ' for '02', otherwise divided by tc_compra; for example 380 at tc_compra 3.8 gives
                ' 100. cantidad and cantidad_atendida are sums over the order's detail lines, with
                ' null attended quantities counted as 0.
                Consulta = "SELECT a.titulo_uso,a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado,(dbo.FormatNum(a.numero_orden,'000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WHERE a.idorden=g.idorden) AS cantidad,(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WHERE a.idorden=h.idorden) AS cantidad_atendida,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE a.importe_total * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_total ELSE  a.importe_total / (select top 1  isnull(tc_compra,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END, impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END,impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE  a.importe_impuesto / (select top 1  isnull(tc_compra,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END "
                Consulta += ",area_trabajo=(select descripcion from m_area_trabajo where area_trabajo=a.area_trabajo and codigo_estado='01') "
                ' Takes the name of the user tied to the audit movement with idestado 1 for this
                ' order's audit record.
                Consulta += ",usuario=(select u.nombre from sys_usuarios u LEFT JOIN auditoria_movimientos am on u.codigo_usuario=am.usuario where am.idestado=1 and am.idauditoria = a.idauditoria  ) "
                Consulta += ",a.idbandeja,h.requerido,h.nivel,isnull(a.flag_ppto,'N') as flag_ppto,isnull(usuario_aprobador_ppto,'') as  usuario_aprobador_ppto "
                ' Turns mes_gasto 1–12 into a Spanish month name; any other value gives NULL.
                Consulta += ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end "
                Consulta += ",proyecto "
                Consulta += ",g.idaprobacion "
                Consulta += "FROM compras_orden_cabecera a LEFT JOIN m_personas b ON a.idpersona=b.idpersona LEFT JOIN m_moneda d ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados f ON a.codigo_estado=f.codigo_estado left join bandeja_aprobacion_cabecera g on a.idbandeja=g.idbandeja  left join bandeja_aprobacion_detalle h on g.idbandeja=h.idbandeja  left join proyectos e on a.idproyecto = e.idproyecto "
                ' An order is kept only if all of these hold: its state is '25' or '31', the
                ' user's tray line is both approved ('S') and required ('S'), and the order id is
                ' among the document-'013' trays of that user that are in state '01' for the same
                ' company. The user and company parameters are each used twice.
                Consulta += "WHERE fecha_emision between @fechaInicio and @fechaFin and  a.codigo_estado in ('25','31') and h.flag_aprobado='S' and h.requerido='S' and h.codigo_usuario = @codigo_usuario and a.idempresa=@idempresa and idorden in (select iddocumento from bandeja_aprobacion_cabecera a left join bandeja_aprobacion_detalle b on a.idbandeja=b.idbandeja where codigo_documento='013' and codigo_usuario = @codigo_usuario and codigo_estado='01' and idempresa=@idempresa) "

        End Select

        ' A new SqlDatabase and command are built on every call, so the method keeps no state
        ' between calls.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand = db.GetSqlStringCommand(Consulta)

        cm.Parameters.Add(New SqlParameter("@fechaInicio", SqlDbType.VarChar))
        ' The dates go in as VarChar: the first 8 characters of Definiciones.MiFecha's result. SQL
        ' Server then compares them to fecha_emision through BETWEEN, which includes both ends.
        cm.Parameters("@fechaInicio").Value = Left(Definiciones.MiFecha(fechaInicio), 8)
        cm.Parameters.Add(New SqlParameter("@fechaFin", SqlDbType.VarChar))
        cm.Parameters("@fechaFin").Value = Left(Definiciones.MiFecha(fechaFin), 8)
        cm.Parameters.Add(New SqlParameter("@codigo_usuario", SqlDbType.VarChar))
        ' A null user code becomes an empty string, so the parameter is never sent without a
        ' value.
        cm.Parameters("@codigo_usuario").Value = If(codigo_usuario, "")
        cm.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
        ' A missing "idempresa" setting becomes an empty string for the same reason.
        cm.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")

        Try
            cm.CommandTimeout = 100000000
            ' Only the first result table is returned; an empty result gives a table with no rows.
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Checks whether a product has been bought before at this exact importe and porc_descuento.
    ''' The result is inverted: True means no matching history row was found, and False means the
    ''' combination already exists.
    ''' </summary>
    Public Shared Function buscaPrecioHistorico(codigo_producto As String, importe As Decimal, porc_descuento As Decimal) As Boolean

        Dim miSQL As String = "select codigo_producto from compras_historial_precios where codigo_producto = @codigo_producto and importe = @importe and porc_descuento = @porc_descuento"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cmd.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
        cmd.Parameters("@codigo_producto").Value = If(codigo_producto, "")
        cmd.Parameters.Add(New SqlParameter("@importe", SqlDbType.Decimal))
        cmd.Parameters("@importe").Value = importe
        cmd.Parameters.Add(New SqlParameter("@porc_descuento", SqlDbType.Decimal))
        cmd.Parameters("@porc_descuento").Value = porc_descuento

        Dim dtDatos As DataTable
        Try
            cmd.CommandTimeout = 100000000
            dtDatos = db.ExecuteDataSet(cmd).Tables(0)
            ' Any number of matching rows, even one, counts as a match.
            If dtDatos.Rows.Count > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Voids an order by setting codigo_estado '05' and clearing flag_aprobado to 'N'. The audit
    ''' trail and the update share one transaction.
    ''' </summary>
    Public Shared Function anularOC(idOrden As Integer, idAuditoria As Integer) As Boolean
        Dim miSQL As String = "update compras_orden_cabecera " _
                             & "set codigo_estado = '05',flag_aprobado='N' " _
                             & "where idorden=" & idOrden

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(miSQL)
        Dim estado As Boolean = False
        Dim dbTrans As Common.DbTransaction
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                With cn
                    .Open()
                    ' Every step below runs on dbTrans, so the new audit record, its movement and
                    ' the order update are committed together or not at all.
                    dbTrans = .BeginTransaction
                    ' idAuditoria 0 means the order has no audit record yet. A new one is created,
                    ' and its id is used from here on.
                    If idAuditoria = 0 Then
                        idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA - ANULACION DE OC", dbTrans)
                    End If
                    ' A non-positive id, whether passed in or returned by Nuevo, skips both the
                    ' movement and the update, and the method returns False.
                    If idAuditoria > 0 Then
                        ' Logs the movement with code 2 and a fixed text before the update, so the
                        ' update only runs once the movement is recorded.
                        If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "ANULACION DE OC", dbTrans) Then
                            cmd.CommandTimeout = 100000000
                            ' Commit happens only when exactly one order row changed. If zero rows
                            ' change (an unknown idorden), the transaction is never committed and
                            ' estado stays False.
                            If db.ExecuteNonQuery(cmd, dbTrans) = 1 Then
                                estado = True
                                dbTrans.Commit()
                            End If
                        End If
                    End If

                End With
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Stores a closing note in obs_cerrado. It runs without a transaction or an audit entry, and
    ''' returns True only when exactly one row was updated.
    ''' </summary>
    Public Shared Function glosaCerrado(idOrden As Integer, glosa As String) As Boolean
        Dim miSQL As String = "update compras_orden_cabecera " _
                             & "set obs_cerrado = @1  " _
                             & "where idorden=@2"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
        cmd.Parameters("@1").Value = glosa
        cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
        cmd.Parameters("@2").Value = idOrden

        Dim estado As Boolean = False
        Try

            cmd.CommandTimeout = 100000000
            If db.ExecuteNonQuery(cmd) = 1 Then
                estado = True
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return estado
    End Function

    ''' <summary>
    ''' Sets an order's codigo_estado, logs an audit movement and can set more columns in the same
    ''' UPDATE.
    ''' </summary>
    Public Shared Function cambiaEstadoOC(idOrden As Integer, idauditoria As Integer, codigo_estado As String, glosa As String, campos_adicionales As String, Optional estado_auditoria As Integer = 2) As Boolean
        ' campos_adicionales is inserted as is, right before codigo_estado. It must therefore be
        ' empty or a list of assignments ending with a comma: "flag_aprobado='S', " gives "set
        ' flag_aprobado='S',   codigo_estado = @codigo_estado". Only codigo_estado goes in as a
        ' parameter; the rest is plain SQL text.
        Dim miSQL As String = "update compras_orden_cabecera set " & campos_adicionales & "  codigo_estado = @codigo_estado where idorden=" & idOrden

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
        cmd.Parameters("@codigo_estado").Value = If(codigo_estado, "")

        Dim estado As Boolean = False
        Dim dbTrans As Common.DbTransaction
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                With cn
                    .Open()
                    dbTrans = .BeginTransaction
                    ' As in anularOC, idauditoria 0 creates a new audit record, labelled
                    ' "COMPRAS_ORDEN_CABECERA", inside the same transaction.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", dbTrans)
                    End If
                    If idauditoria > 0 Then
                        ' The movement text is cut to its first 100 characters. The movement code
                        ' defaults to 2 unless the caller passes estado_auditoria.
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, estado_auditoria, Left(glosa, 100), dbTrans) Then
                            cmd.CommandTimeout = 100000000
                            ' Exactly one updated row commits the audit entry and the state change
                            ' together. Any other count rolls both back and returns False.
                            If db.ExecuteNonQuery(cmd, dbTrans) = 1 Then
                                estado = True
                                dbTrans.Commit()
                            Else
                                dbTrans.Rollback()
                                estado = False
                            End If
                        End If
                    End If

                End With
            End Using
        Catch ex As Exception
            estado = False
            Throw New Exception(ex.Message)
        End Try

        Return estado
    End Function

    ''' <summary>
    ''' Fetches one approver above a given level in a tray, for the configured company. The row is
    ''' returned as a Hashtable keyed by column name, or Nothing when no approver has a higher
    ''' nivel.
    ''' </summary>
    Public Shared Function buscaAprobadorSuperior(idbandeja As Integer, nivel As Integer, flag_corporativo As Boolean) As Collections.Hashtable

        Dim miSQL As String = "select top 1 b.codigo_usuario,flag_aprobado,fecha_aprobacion,requerido,nivel,c.email,c.nombre " _
                              & "from bandeja_aprobacion_cabecera a left join  bandeja_aprobacion_detalle b on a.idbandeja = b.idbandeja " _
                              & "left join sys_usuarios c on b.codigo_usuario = c.codigo_usuario " _
                              & " where a.idempresa=@abc and a.idbandeja = @dfg and nivel>@hik"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(miSQL)
        Dim ht As New Collections.Hashtable
        cmd.Parameters.Add(New SqlParameter("@abc", SqlDbType.Int))
        ' The company id setting is passed to an Int parameter.
        cmd.Parameters("@abc").Value = ConfigurationManager.AppSettings("idempresa")
        cmd.Parameters.Add(New SqlParameter("@dfg", SqlDbType.Int))
        cmd.Parameters("@dfg").Value = idbandeja
        cmd.Parameters.Add(New SqlParameter("@hik", SqlDbType.Int))
        cmd.Parameters("@hik").Value = nivel
        Try
            cmd.CommandTimeout = 100000000
            Using dtDatos As Common.DbDataReader = CType(db.ExecuteReader(cmd), Common.DbDataReader)
                ' Setting ht to Nothing when there are no rows lets callers test for a missing
                ' higher approver with IsNothing instead of checking keys.
                If dtDatos.HasRows Then
                    ' TOP 1 means at most one row is read, so each key is added once and
                    ' Hashtable.Add does not hit a duplicate key.
                    While dtDatos.Read
                        ' A null user code is stored as 0. A null fecha_aprobacion is stored as
                        ' Nothing. The other columns are copied as read, DBNull included.
                        ht.Add("codigo_usuario", IIf(IsDBNull(dtDatos("codigo_usuario")), 0, dtDatos("codigo_usuario")))
                        ht.Add("flag_aprobado", dtDatos("flag_aprobado"))
                        ht.Add("fecha_aprobacion", IIf(IsDBNull(dtDatos("fecha_aprobacion")), Nothing, dtDatos("fecha_aprobacion")))
                        ht.Add("requerido", dtDatos("requerido"))
                        ht.Add("nivel", dtDatos("nivel"))
                        ht.Add("email", dtDatos("email"))
                        ht.Add("nombre", dtDatos("nombre"))
                    End While
                Else
                    ht = Nothing
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ht
    End Function

    ''' <summary>
    ''' Returns every approver line of a tray for the configured company, ordered by secuencia. The
    ''' rows carry the name, approval flag and date, required flag, user code and nivel, so they
    ''' show the full approval route in order.
    ''' </summary>
    Public Shared Function rutaAprobacion(idbandeja As Integer) As DataTable

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim miSQL As String = "select b.secuencia,c.nombre,b.flag_aprobado,b.fecha_aprobacion,b.requerido,c.codigo_usuario,nivel " _
                            & "from bandeja_aprobacion_cabecera a left join bandeja_aprobacion_detalle b on a.idbandeja = b.idbandeja " _
                            & "left join sys_usuarios c on b.codigo_usuario = c.codigo_usuario " _
                            & "where(a.idempresa = @1 And a.idbandeja = @2) " _
                            & "order by secuencia asc "
        Dim cm As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cm.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
        cm.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
        cm.Parameters("@2").Value = idbandeja

        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the 6-character accounts of the chart of accounts that is assigned to the configured
    ''' company for the current calendar year.
    ''' </summary>
    Public Shared Function listaCuentas() As DataTable
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        ' The year comes from getdate() on the database server. The inner select must return a
        ' single IDPLANCONTABLE for the company and year, since it is compared with "=".
        Dim miSQL As String = "select cuenta,descripcion  from PLAN_CONTABLE where IDPLANCONTABLE = (select IDPLANCONTABLE  from plan_contable_empresa_anio where anio=(select year(getdate())) and IDEMPRESA=@1)and len(cuenta)=6 "

        Dim cm As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cm.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")

        Try
            cm.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cm).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one pseudo route row for an order's budget approver. It has secuencia 0, the
    ''' approver's name with " (PPTO)" appended, flag_ppto as flag_aprobado and requerido fixed to
    ''' 'S'. Its column names match those of rutaAprobacion.
    ''' </summary>
    Public Shared Function buscaAprobadorPPTO(idorden As Integer) As DataTable

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim miSQL As String = "select 0 as secuencia " _
            & ",nombre=(select nombre + ' (PPTO)' from sys_usuarios x where x.codigo_usuario=usuario_aprobador_ppto) " _
            & ",flag_ppto as flag_aprobado  " _
            & ",'S' as requerido  " _
            & "from compras_orden_cabecera where idorden=@1 and idempresa=@2 "

        Dim cm As Common.DbCommand = db.GetSqlStringCommand(miSQL)

        cm.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cm.Parameters("@1").Value = idorden
        cm.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
        cm.Parameters("@2").Value = ConfigurationManager.AppSettings("idempresa")

        Try
            cm.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cm).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists purchase order detail lines whose order was issued between desde and hasta. Each line
    ''' carries its product, warehouse, payment, budget item (partida), account and category/line
    ''' data, and the result is sorted by article description.
    ''' </summary>
    Public Shared Function resumenCompras(idpersona As Integer, desde As Date, hasta As Date) As DataTable
        ' cantidad_solicitada and cantidad_proformada are always 0.0. The _oc_ columns repeat the
        ' attended solicitud/proforma quantities, with nulls counted as 0. nombre_partida is
        ' "partida - name" when a partida exists, and " - " when it does not.
        Dim Consulta As String = "SELECT g.titulo_uso,a.codigo_producto,ISNULL(a.descripcion_articulo,'') AS producto,ISNULL(a.marca,'') AS marca,ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.obs,a.cantidad,a.precio_unitario,a.porc_descuento,a.precio_total AS importe_total,ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_atendida_solicitud,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_atendida_proforma,0.0 AS cantidad_solicitada,0.0 AS cantidad_proformada,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_oc_solicitada,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_oc_proformada,ISNULL(a.idsolicitud,0) AS idsolicitud,ISNULL(a.idproforma,0) AS idproforma,ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra,isnull(a.idalmacen,0) as idalmacen, isnull(f.abreviado,0) as abreviado,isnull(f.direccion,'') as direccion_almacen,h.forma_pago,g.condicion_pago,a.fecha_entrega,centro_costo='' ,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,a.idorden,g.tipo_cambio,g.codigo_moneda,g.idpersona ,isnull(partida,'') as partida ,nombre_partida=isnull(partida,'')+' - ' +(case when isnull(partida,'')<>'' then (select partida_nombre from m_partidas x where x.partida=a.partida) else '' end) ,isnull(a.flag_complementarios,'N') as flag_complementarios,isnull(a.cuenta,'') as cuenta ,isnull(idmaquinaria,0) as idmaquinaria,isnull(a.flag_acuerdo,'N') as flag_acuerdo ,categoria=isnull(j.categoria,'NO DEFINIDO') ,linea=isnull(m.linea,'NO DEFINIDO') FROM compras_orden_detalle a LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto LEFT JOIN almacenes f ON a.idalmacen=f.idalmacen and f.codigo_estado='01' left join almacenes_empresas i on f.idalmacen=i.idalmacen and i.idempresa = @idempresa LEFT JOIN compras_orden_cabecera g on a.idorden = g.idorden LEFT JOIN m_formapago h on g.codigo_forpag = h.codigo_forpag left join familia_categorias j on b.idcategoria=j.idcategoria  left join familia_lineas m on b.idcategoria=m.idcategoria and b.idlinea=m.idlinea   where g.fecha_emision between @desde and @hasta "

        ' idpersona 0 means all suppliers. Any other value is appended as a number to limit the
        ' lines to that supplier's orders.
        If Not idpersona = 0 Then
            Consulta += " and g.idpersona=" & idpersona
        End If

        Consulta += " order by descripcion_articulo asc "

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cm As Common.DbCommand = db.GetSqlStringCommand(Consulta)

        cm.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
        cm.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
        cm.Parameters.Add(New SqlParameter("@desde", SqlDbType.VarChar))
        ' The dates are sent the same way as in desaprobacionesMultiplesPorUsuario: the first 8
        ' characters of MiFecha, compared with BETWEEN, which includes both ends.
        cm.Parameters("@desde").Value = Left(Definiciones.MiFecha(desde), 8)
        cm.Parameters.Add(New SqlParameter("@hasta", SqlDbType.VarChar))
        cm.Parameters("@hasta").Value = Left(Definiciones.MiFecha(hasta), 8)

        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Searches the lines of orders in state '25', '31' or '32' whose products are not parents
    ''' (flag_padre missing or 'N'). porRecepcionar is the quantity still to be received: cantidad
    ''' 10 with cantidad_atendida 4 gives 6.
    ''' </summary>
    Public Shared Function busquedaProductoEnOC(filtroBusqueda As String, TipoBusqueda As Definiciones.eTipoBusqueda, idCategoria As Integer, idLinea As Integer, IdProveedor As Integer) As DataTable

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim CadenaConsulta As String
        Dim cm As Common.DbCommand

        Try
            CadenaConsulta = "select a.idorden,numero_orden,fecha_emision,b.codigo_producto ,b.descripcion_articulo ,cantidad ,cantidad_atendida,porRecepcionar=cantidad-cantidad_atendida ,almacen=j.abreviado ,k.persona ,unidad_medida=d.abreviado ,b.codigo_unimed " _
                           & "from compras_orden_cabecera a " _
                           & "left join compras_orden_detalle b on a.idorden = b.idorden " _
                           & "LEFT JOIN productos c ON b.codigo_producto=c.codigo_producto " _
                           & "LEFT JOIN m_unidadmedida d ON c.codigo_unimed=d.codigo_unimed " _
                           & "LEFT JOIN familia_categorias e ON c.idcategoria=e.idcategoria " _
                           & "LEFT JOIN familia_lineas f ON c.idcategoria=f.idcategoria AND c.idlinea=f.idlinea " _
                           & "LEFT JOIN familia_sublineas g ON c.idcategoria=g.idcategoria AND c.idlinea=g.idlinea AND c.idsublinea=g.idsublinea " _
                           & "LEFT JOIN productos_compras h ON c.codigo_producto=h.codigo_producto " _
                           & "LEFT JOIN m_marcas i ON c.codigo_marca=i.codigo_marca " _
                           & "left join almacenes j on b.idalmacen = j.idalmacen " _
                           & "left join m_personas k on a.idpersona = k.idpersona " _
                           & "where  isnull(c.flag_padre,'N')='N' and a.codigo_estado in ('25','31','32') "

            Select Case TipoBusqueda
                Case Definiciones.eTipoBusqueda.codigointerno
                    ' The search text is bound as @filtro and wrapped in '%' in SQL, so it matches
                    ' anywhere inside the column. A null filter becomes an empty string, which
                    ' matches every non-null value.
                    CadenaConsulta += "AND (b.codigo_producto LIKE '%' + @filtro + '%')  "
                Case Definiciones.eTipoBusqueda.descripcion
                    CadenaConsulta += "AND (b.descripcion_articulo LIKE '%' + @filtro + '%') "
                Case Definiciones.eTipoBusqueda.codigocompra
                    CadenaConsulta += "AND (h.codigo_compra LIKE '%' + @filtro + '%') "
                Case Definiciones.eTipoBusqueda.TODOS
                    CadenaConsulta += "AND (b.codigo_producto LIKE '%' + @filtro + '%' OR h.codigo_compra LIKE '%' + @filtro + '%' OR b.descripcion_articulo LIKE '%' + @filtro + '%' or c.codigo_barras LIKE '%' + @filtro + '%' )  "

            End Select

            ' A category or line id of 0 means no filter. Non-zero ids are added to the SQL as
            ' quoted literals.
            If Not idCategoria = 0 Then
                CadenaConsulta += "AND c.idcategoria='" & idCategoria & "' "
            End If
            If Not idLinea = 0 Then
                CadenaConsulta += "AND c.idlinea='" & idLinea & "' "
            End If

            cm = db.GetSqlStringCommand(CadenaConsulta)

            cm.Parameters.Add(New SqlParameter("@filtro", SqlDbType.VarChar))
            cm.Parameters("@filtro").Value = If(filtroBusqueda, "")

            cm.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cm).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
