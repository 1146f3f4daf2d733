Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration


Partial Public Class Compra_Orden_DAO

#Region "COMPRAS_ORDENES"

    ''' <summary>
    ''' Returns one row per order detail line, with product, purchase code, request, quote,
    ''' warehouse, payment and currency data joined in. Every join is LEFT, so a line keeps its row
    ''' when the product, request, quote, warehouse or header is missing, and ISNULL fills defaults
    ''' such as 'NO DEFINIDO', 'N' or 0. Only active warehouses ('01') match. nombre_partida is 'P1
    ''' - name' for partida 'P1', ' - ' when partida is empty, and NULL when partida is set but has
    ''' no m_partidas row.
    ''' </summary>
    Public Shared Function ListarDetalles(ByVal filtro As String) As DataTable
        Dim sql As String = "SELECT g.titulo_uso,a.codigo_producto,ISNULL(a.descripcion_articulo,'') AS producto,ISNULL(a.marca,'') AS marca," _
                            & "ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed," _
                            & "ISNULL(a.flag_inafecto,'N') AS flag_inafecto,a.obs,a.cantidad,a.precio_unitario,a.porc_descuento,a.precio_total AS importe_total," _
                            & "ISNULL(a.cantidad_atendida,0.0) AS cantidad_atendida,ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_atendida_solicitud," _
                            & "ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_atendida_proforma,0.0 AS cantidad_solicitada,0.0 AS cantidad_proformada," _
                            & "ISNULL(a.cantidad_atendida_solicitud,0.0) AS cantidad_oc_solicitada,ISNULL(a.cantidad_atendida_proforma,0.0) AS cantidad_oc_proformada," _
                            & "ISNULL(a.idsolicitud,0) AS idsolicitud,ISNULL(a.idproforma,0) AS idproforma," _
                            & "ISNULL(c.codigo_compra,'NO DEFINIDO') AS codigo_compra,ISNULL(d.idauditoria,0) AS idauditoria_solicitud,ISNULL(e.idauditoria,0) AS idauditoria_proforma," _
                            & " isnull(a.idalmacen,0) as idalmacen, isnull(f.abreviado,0) as abreviado,isnull(f.direccion,'') as direccion_almacen,h.forma_pago,g.condicion_pago,a.fecha_entrega,centro_costo='' ," _
                            & "isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras,a.idorden,g.tipo_cambio,g.codigo_moneda,g.idpersona ,isnull(partida,'') as partida ," _
                            & "nombre_partida=isnull(partida,'')+' - '+(case when isnull(partida,'')<>'' then (select partida_nombre from m_partidas x where x.partida=a.partida) else '' end) ,isnull(a.flag_complementarios,'N') as flag_complementarios,isnull(a.cuenta,'') as cuenta " _
                            & ",isnull(d.numero_solicitud,0) as numero_solicitud ,isnull(idmaquinaria,0) as idmaquinaria,isnull(a.flag_acuerdo,'N') as flag_acuerdo " _
                            & ",isnull(g.incluye_impuesto,'N') as incluye_impuesto ,porc_impuesto ,g.numero_orden ,simbolo_moneda=y.abreviado ,g.fecha_emision " _
                            & "FROM compras_orden_detalle a LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " _
                            & "LEFT JOIN productos_compras c ON a.codigo_producto=c.codigo_producto " _
                            & "LEFT JOIN compras_solicitud_cabecera d ON a.idsolicitud=d.idsolicitud " _
                            & "LEFT JOIN compras_proforma_cabecera e ON a.idproforma=e.idproforma " _
                            & "LEFT JOIN almacenes f ON a.idalmacen=f.idalmacen and f.codigo_estado='01' " _
                            & "left join almacenes_empresas i on f.idalmacen=i.idalmacen and i.idempresa = '" & _
                                    ConfigurationManager.AppSettings(("idempresa")) & "' " _
                            & "LEFT JOIN compras_orden_cabecera g on a.idorden = g.idorden " _
                            & "LEFT JOIN m_formapago h on g.codigo_forpag = h.codigo_forpag left join m_moneda y on g.codigo_moneda=y.codigo_moneda " _
                            & "WHERE 1=1 "

        ' A non-empty filtro is pasted verbatim after WHERE 1=1 with a leading and, so the caller
        ' passes a bare condition over the query's aliases, for example "a.idorden=15". VB string
        ' comparison treats Nothing as "", so Nothing or "" lists every detail line.
        If filtro <> "" Then sql &= " and " & filtro
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists approved requests (flag_aprobado 'S') of the configured company, one row per request
    ''' detail line because of the LEFT JOIN. dias_restantes counts days from now until
    ''' fecha_entrega and is clamped at 0: delivery due in 5 days gives 5, and delivery 3 days ago
    ''' gives 0. dias_atraso counts days since fecha_solicitud and has no clamp.
    ''' </summary>
    Public Shared Function traerSolicitudesPorCodigo(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal codigo_producto As String) As DataTable
        Dim sql As String = "SELECT a.idsolicitud,a.fecha_solicitud,b.estado,a.codigo_estado,dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end),dias_atraso=(DATEDIFF(day, a.fecha_solicitud,GETDATE())),(dbo.FormatNum(a.numero_solicitud,'000000')) AS documento,c.abreviado as moneda,tipo_cambio," & _
                            "ISNULL(a.idauditoria,0) AS idauditoria," & _
                            "a.fecha_entrega,titulo_uso,proyecto=isnull(g.proyecto,'') ,a.obs ,i.codigo_producto ,i.cantidad_solicitada ,descripcion_articulo " & _
                            "FROM compras_solicitud_cabecera a left join m_moneda c on a.codigo_moneda=c.codigo_moneda " & _
                            "LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado left join proyectos g on a.idproyecto=g.idproyecto left join compras_solicitud_Detalle i on a.idsolicitud=i.idsolicitud WHERE a.flag_aprobado='S' and  a.idempresa='" & ConfigurationManager.AppSettings(("idempresa")) & "' "
        ' The product filter and its parameter below use the same test, so @codigo_producto is
        ' declared exactly when the SQL refers to it.
        If codigo_producto <> "" Then sql &= " and codigo_producto=@codigo_producto "
        ' The date range applies only when both dates differ from Nothing, which for Date is its
        ' default value. The end is moved to 23:59 of its day, so Fecha_Fin on the 15th at 10:00
        ' becomes the 15th at 23:59 and requests made later that day are included.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then sql &= "AND a.fecha_solicitud BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        If codigo_producto <> "" Then db.AddInParameter(cmd, "@codigo_producto", DbType.String, codigo_producto)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks every detail line of the order with this product as state '40', inside one transaction
    ''' together with an audit movement of type 2 that carries glosa. A new audit header is never
    ''' created here. With idauditoria 0 or below nothing runs, nothing is committed and False is
    ''' returned.
    ''' </summary>
    Public Shared Function liquidarItem(ByVal idorden As Integer, ByVal idauditoria As Integer, ByVal codigo_producto As String, ByVal glosa As String) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim flagrpta As Boolean = False
        Dim obj As New Compra_Solicitud_BE
        Dim transaccion As DbTransaction = Nothing

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                transaccion = cn.BeginTransaction
                If idauditoria > 0 Then
                    flagrpta = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, glosa, transaccion)
                    If flagrpta = True Then
                        sql = "Update compras_orden_detalle set codigo_estado='40' where idorden=@1 and codigo_producto=@2"
                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        ' The Type argument selects the SqlParameter(name, value) overload. The
                        ' Value assignment on the next line replaces it, and the parameter type is
                        ' inferred from idorden, and from codigo_producto for @2.
                        cmd.Parameters.Add(New SqlParameter("@1", GetType(System.Int32)))
                        cmd.Parameters.Item("@1").Value = idorden
                        cmd.Parameters.Add(New SqlParameter("@2", GetType(System.String)))
                        cmd.Parameters.Item("@2").Value = codigo_producto
                        ' ">= 1" is used because several lines of one order can carry the same
                        ' product. When no line matches, the movement is rolled back as well.
                        flagrpta = db.ExecuteNonQuery(cmd, transaccion) >= 1
                        If flagrpta = True Then
                            flagrpta = True
                            transaccion.Commit()
                        Else
                            transaccion.Rollback()
                            flagrpta = False
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            flagrpta = False
            ' The rollback also covers the movement written before a failing update, so the error
            ' leaves no partial audit trail.
            If transaccion IsNot Nothing Then transaccion.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return flagrpta
    End Function

    ''' <summary>
    ''' Returns the centro_costo of the Centrocosto row whose idcc is the company's cost-center id
    ''' for the current year. The year comes from the application machine's clock (Now.Year),
    ''' whereas the other queries here use the server's getdate().
    ''' </summary>
    Public Shared Function centroCostoPorProyecto() As DataTable
        Dim dt As New DataTable

        ' The company setting is concatenated without quotes, so it must be numeric. If
        ' centrocosto_empresa_anio has no row for that year, the comparison is against NULL and
        ' the table is empty. If it has more than one, SQL Server fails the query.
        Dim sql As String = "select centro_costo from Centrocosto where idcc=(select idcentrocosto from centrocosto_empresa_anio where idempresa=" & _
                                ConfigurationManager.AppSettings(("idempresa")) & " and anio=" & Now.Year & ")"

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

#Region "centro de costo"

    Public Shared Function ListarGrupo() As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        Dim dt As New DataTable

        ' Lists the cost centers of the company's plan for the server's current year that are
        ' flagged as store groups (FLAG_GRUPO_TIENDA 'S'). Every row sharing that IDCC is
        ' returned, regardless of CODIGO_ESTADO.
        sql = "select IDCC, CENTRO_COSTO, DESCRIPCION, CODIGO_ALTERNO, CENTRO_COSTO_PADRE, IDAUDITORIA, CODIGO_ESTADO" & _
                " from CENTROCOSTO where IDCC = (select idcentrocosto from centrocosto_empresa_anio where anio = year(getdate()) and idempresa=" & _
                                ConfigurationManager.AppSettings(("idempresa")) & ") AND FLAG_GRUPO_TIENDA='S'"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns every distribution factor without filtering by state or company, for choosing the
    ''' idfactor used by ListarCentroCosto and ListarCentroCostoPorGrupo.
    ''' </summary>
    Public Shared Function ListarTipoFactor() As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        Dim dt As New DataTable

        sql = "select IDFACTOR, FACTOR, CODIGO_ESTADO, IDAUDITORIA, ABREVIADO" & _
              " from CENTROCOSTO_DISTRIBUCION_FACTOR "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    Public Shared Function ListarCentroCosto(ByVal idfactor As Integer) As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        Dim dt As New DataTable

        ' Both joins are INNER, so a cost center appears only when it has a weight row for this
        ' factor whose branch exists in M_SUCURSALES. It appears once per such weight row, that is
        ' once per branch.
        sql = "SELECT CC.IDCC, CC.CENTRO_COSTO AS CENTRO_COSTO, CC.DESCRIPCION AS DESCRIPCION, CDP.PESO AS PESO, " & _
              "S.SUCURSAL AS SUCURSAL " & _
              "FROM CENTROCOSTO CC " & _
              "INNER JOIN CENTROCOSTO_DISTRIBUCION_PESO CDP ON CDP.IDCC = CC.IDCC " & _
              "INNER JOIN M_SUCURSALES S ON S.IDSUCURSAL = CDP.IDSUCURSAL " & _
              "WHERE CDP.IDFACTOR = " & idfactor & ""

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    Public Shared Function ListarCentroCostoPorGrupo(ByVal idFactor As Integer, ByVal centroPadre As Integer) As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        Dim dt As New DataTable

        ' Lists the weight rows of the factor whose cost center is an active ('01') child of
        ' centroPadre, with A.idcc restricted to the company's plan for the server's current year.
        ' centroPadre is compared as a quoted string, so 5 becomes '5'. DESCRIPCION is looked up
        ' by code within that year's plan, and TOP 1 keeps it to one value. The NOLOCK hints read
        ' rows that other transactions have not yet committed.
        sql = "select a.CENTRO_COSTO,DESCRIPCION=(select top 1 descripcion from CENTROCOSTO with (nolock) where idcc= (select IDCENTROCOSTO  from CENTROCOSTO_EMPRESA_ANIO with(nolock) where anio = year(getdate()) and idempresa= " & _
                             ConfigurationManager.AppSettings(("idempresa")) & ") and CENTRO_COSTO=a.centro_costo ) ,IDFACTOR,A.IDSUCURSAL,S.SUCURSAL,PESO" & _
              " from CENTROCOSTO_DISTRIBUCION_PESO a with (nolock) " & _
              "INNER JOIN M_SUCURSALES S with (nolock) ON S.IDSUCURSAL = A.IDSUCURSAL " & _
              "where IDFACTOR=" & idFactor & " and A.centro_costo in (Select centro_costo from centrocosto with (nolock) where codigo_estado='01' and centro_costo_padre='" & centroPadre & "') " & _
              "AND A.idcc= (select IDCENTROCOSTO  from CENTROCOSTO_EMPRESA_ANIO with(nolock) where anio = year(getdate()) and idempresa= " & _
                             ConfigurationManager.AppSettings(("idempresa")) & ") "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    Public Shared Function procesamientoSCOC(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        Dim dt As New DataTable

        ' Builds one row per order detail line, and one row with NULL product fields for an order
        ' without lines. aprobacion_sc and aprobacion_oc are the newest (highest secuencia)
        ' idestado 7 audit movements of the request and the order. fecha_atencion is filled only
        ' for orders in state '10', from their newest idestado 14 movement, which is the type
        ' atenderDetalleOC records. The dates use the same eight-character form and inclusive
        ' BETWEEN as the first query of this class.
        sql = "select codigo_producto,descripcion_articulo,fecha_sc=(select fecha_solicitud from compras_solicitud_cabecera where idsolicitud=b.idsolicitud),aprobacion_sc=(select top 1 fecha from auditoria_movimientos where idestado=7 and idauditoria=(select idauditoria from compras_solicitud_cabecera where idsolicitud=b.idsolicitud) order by secuencia desc),fecha_oc=a.FECHA_EMISION,aprobacion_oc=(select top 1 fecha from auditoria_movimientos where idestado=7 and idauditoria=a.idauditoria order by secuencia desc),a.numero_orden,numero_solicitud=(select numero_solicitud from compras_solicitud_cabecera where idsolicitud=b.idsolicitud),a.fecha_entrega,area_trabajo=(select descripcion from m_area_trabajo where area_trabajo=a.area_trabajo),estado_oc=(select estado from m_estados where codigo_estado=a.codigo_estado),fecha_atencion=(case when a.codigo_estado='10' then (select top 1 fecha from auditoria_movimientos where idestado=14 and idauditoria=a.idauditoria order by secuencia desc) else null end),usuario = (select top 1 sux.nombre from auditoria_movimientos amx left join sys_usuarios sux on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) ,a.idorden,b.idsolicitud ,importe_total ,proyecto=(select proyecto from proyectos where idproyecto = a.idproyecto) from compras_orden_cabecera a left join compras_orden_detalle b with (nolock) on a.idorden=b.idorden where idempresa='" & ConfigurationManager.AppSettings(("idempresa")) & _
              "' and a.fecha_emision between '" + Left(MiFecha(desde), 8) + "' and '" + Left(MiFecha(hasta), 8) + "'"


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' idorden is embedded as a quoted string and SQL Server converts it for the comparison. A
    ''' criterion id with no CRITERIOS_EXTERIOR row still returns a row, with a NULL criterio.
    ''' </summary>
    Public Shared Function traerCriteriosExteriorPorID(ByVal IdOrden As Integer) As DataTable
        Dim sql As String = "SELECT idorden,a.idcriterio,b.criterio,a.observacion,a.flag_impresion FROM compras_orden_criterios_exterior a LEFT JOIN CRITERIOS_EXTERIOR b on a.idcriterio = b.idcriterio " & _
                            "WHERE a.idorden='" + CStr(IdOrden) + "' "
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With no ORDER BY, the progress rows come back in whatever order the server produces.
    ''' </summary>
    Public Shared Function traerAvances(ByVal IdOrden As Integer) As DataTable
        Dim sql As String = "SELECT idorden,porcentaje,fecha,importe_total,obs FROM compras_orden_avance a " & _
                            "WHERE a.idorden='" + CStr(IdOrden) + "' "
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all progress rows of the order and refreshes the header totals in one transaction,
    ''' together with an audit movement of type 2. The audit id must already exist, because none is
    ''' created here.
    ''' </summary>
    Public Shared Function actualizaAvance(ByVal be As Compra_Orden_BE) As Boolean
        Dim sql As String
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim flagrpta As Boolean = False
        Dim obj As New Compra_Solicitud_BE
        Dim transaccion As DbTransaction = Nothing
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                transaccion = cn.BeginTransaction
                If be.IdAuditoria > 0 Then
                    flagrpta = Auditoria_DAO.Nuevo_Movimientos(be.IdAuditoria, 2, "REGISTRO DE PORCENTAJE DE AVANCE", transaccion)
                    If flagrpta = True Then
                        ' When be.avances is Nothing, no SQL is sent and the transaction is never
                        ' committed, so the movement is undone when the connection is disposed.
                        If Not IsNothing(be.avances) Then
                            Dim cont As New Compra_Orden_BE.Avance_BE
                            sql = "delete from compras_orden_avance where idorden='" + CStr(be.IdOrden) + "';"
                            Dim sumPorc As Decimal = 0
                            Dim sumImporte As Decimal = 0
                            For Each cont In be.avances
                                ' All statements go into one batch: the delete, then one insert
                                ' per advance, then the header update. Single quotes in obs are
                                ' doubled so the text stays inside its literal. Numbers are
                                ' written with CStr and the date with MiFecha.
                                sql = sql & "insert into compras_orden_avance (idorden,fecha,porcentaje,importe_total,obs) values(" + CStr(be.IdOrden) + ",'" + MiFecha(cont.fecha) + "','" + CStr(cont.porcentaje) + "','" + CStr(cont.importe_total) + "','" + Replace(cont.obs, "'", "''") + "');"
                                sumImporte = sumImporte + cont.importe_total
                                sumPorc = sumPorc + cont.porcentaje
                            Next
                            ' The header gets the sums of the new rows. Advances of 30% with 500
                            ' and 20% with 300 give porcentaje_avance 50 and importe_avance 800.
                            ' An empty list stores 0 for both.
                            sql = sql & "update compras_orden_cabecera set porcentaje_avance='" + CStr(sumPorc) + "' , importe_avance='" + CStr(sumImporte) + "' where idorden ='" + CStr(be.IdOrden) + "';"
                            If sql <> "" Then
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                ' For a batch, ExecuteNonQuery returns the rows affected by all
                                ' its statements together. The header update alone reaches 1 when
                                ' the order exists, so an empty list still commits.
                                flagrpta = db.ExecuteNonQuery(cmd, transaccion) >= 1
                                If flagrpta = True Then
                                    transaccion.Commit()
                                    flagrpta = True
                                Else
                                    transaccion.Rollback()
                                    flagrpta = False
                                End If
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            flagrpta = False
            If transaccion IsNot Nothing Then transaccion.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return flagrpta
    End Function

    ''' <summary>
    ''' Marks every line of the order as fully received by copying cantidad into cantidad_atendida.
    ''' It runs in one transaction with an audit header, created when idauditoria is 0, and a
    ''' movement of type 14.
    ''' </summary>
    Public Shared Function atenderDetalleOC(ByVal idorden As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim flagrpta As Boolean = False
        Dim transaccion As DbTransaction
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                transaccion = cn.BeginTransaction
                If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", transaccion)
                If idauditoria > 0 Then
                    ' Movement type 14 is the one procesamientoSCOC reads as fecha_atencion for
                    ' orders in state '10'.
                    flagrpta = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 14, "ATIENDE DETALLE DESDE MÓDULO COMPRAS", transaccion)
                    If flagrpta = True Then
                        sql = "update compras_orden_detalle set cantidad_atendida=cantidad where idorden=@1"
                        cmd = db.GetSqlStringCommand(sql)
                        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                        cmd.Parameters.Item("@1").Value = idorden
                        cmd.CommandTimeout = 100000000
                        ' An order without detail lines updates 0 rows, so the header and movement
                        ' are rolled back and False is returned.
                        flagrpta = db.ExecuteNonQuery(cmd, transaccion) >= 1
                        If flagrpta = True Then
                            flagrpta = True
                            transaccion.Commit()
                        Else
                            transaccion.Rollback()
                            flagrpta = False
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            flagrpta = False
            If transaccion IsNot Nothing Then transaccion.Rollback()
            Throw New Exception(ex.Message)
        End Try
        Return flagrpta
    End Function

#End Region


#End Region


#Region "Reporte Recepciones Pendientes por Item"

    ''' <summary>
    ''' Returns the detail line of this product in the order. POR_RECEPCIONAR is ordered minus
    ''' received: 10 ordered with 4 received gives 6, and it is 0 after atenderDetalleOC. It is NULL
    ''' when either quantity is NULL, because no ISNULL is applied here.
    ''' </summary>
    Public Shared Function Obtener_Producto(ByVal idorden As Integer, ByVal codigoProducto As String) As DataTable
        Dim sql As String
        Dim db As Database
        Dim cmd As DbCommand
        sql = "SELECT IDORDEN, CODIGO_PRODUCTO, CANTIDAD, CANTIDAD_ATENDIDA, POR_RECEPCIONAR = (CANTIDAD - CANTIDAD_ATENDIDA)" & _
              " FROM COMPRAS_ORDEN_DETALLE WHERE CODIGO_PRODUCTO = @codigo_producto AND IDORDEN=" & idorden & ""

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        ' A Nothing product code is sent as "". DbType.String sends the value as nvarchar.
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(codigoProducto, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


End Class
