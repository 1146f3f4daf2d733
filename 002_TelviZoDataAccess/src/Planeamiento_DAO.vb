Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Transactions
Imports System.Math
Imports System
Imports TelviZo.BusinessEntities.SibNeg
Imports Utilitarios.Exportador.Excel
Imports SPM.BusinessEntities.MQ
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities.MQ
''' <summary>
''' Reads and writes planning data: plan headers in plan_cabecera and their detail rows in
''' plan_detalle, plus sales and logistics figures drawn from reporting tables. Every method builds
''' its own SqlDatabase from General.Conexion and a SQL string, then runs it. Write methods open a
''' connection, begin a transaction on it and commit only when the affected-row check passes;
''' otherwise they roll back. Every failure is rethrown as a plain Exception that carries only the
''' original message, so callers cannot catch a SqlException by its type.
''' </summary>
Public Class Planeamiento_DAO

#Region "Datos para el múdulo de Planeamiento"

    ''' <summary>
    ''' Sends one multi-statement batch and returns a DataSet with three result sets. The SELECT ...
    ''' INTO statements fill temp tables and return no rows of their own, so Tables(0) is the
    ''' grouped summary, Tables(1) is a one-row column template and Tables(2) is the per-product
    ''' detail. Temp tables live only for this session and this batch, which is why all statements
    ''' must travel in the same command text.
    ''' </summary>
    Public Function TraerDatosParaBA(ByVal idEmpresa As Integer, ByVal pMarca As String, ByVal pCategoria As String, ByVal pLinea As String, ByVal pTemporada As String) As DataSet
        Dim cmd As DbCommand
        Dim CadenaSQL As String
        Dim db As New SqlDatabase(General.Conexion)

        ' Collects the distinct products with FLAG_PADRE = 'N' that match brand @1, category @2,
        ' line @3 and season @4 into #TEMPPRODUCTO. Each later statement filters on this set, so
        ' an empty match leaves every result set empty except the template. The with(nolock) hint
        ' reads the reporting table without taking shared locks.
        CadenaSQL = "SELECT DISTINCT CODIGO_PRODUCTO " & _
                "				,Marca " & _
                "				,categoria " & _
                "				,linea " & _
                "				,sublinea " & _
                "				,temporada " & _
                "				,pvp_publico " & _
                "				,codigo_padre " & _
                "				,color " & _
                "				,flag_padre  " & _
                " INTO #TEMPPRODUCTO " & _
                " FROM torberio_faro_reporting..DATAMART_LOGISTICA_PRODUCTOS a with(nolock) " & _
                " WHERE  FLAG_PADRE ='N' " & _
                "	and a.marca = @1 " & _
                "	and a.categoria=@2 " & _
                "	and a.linea=@3 " & _
                "	and a.TEMPORADA = @4 "

        ' Copies only the movement rows of the selected products into #LOGISTICA_MOVIMIENTOS, so
        ' the joins further down scan this reduced set instead of the whole movements table.
        CadenaSQL = CadenaSQL & vbNewLine & " SELECT  *  " & _
        "	INTO #LOGISTICA_MOVIMIENTOS  " & _
        "	FROM torberio_faro_reporting..DATAMART_LOGISTICA_MOVIMIENTOS  " & _
        "	WHERE  CODIGO_PRODUCTO in (select CODIGO_PRODUCTO from #TEMPPRODUCTO) "


        ' The explicit COLLATE on CODIGO_PRODUCTO lets the IN comparison run against
        ' #TEMPPRODUCTO. Without it, SQL Server raises a collation conflict when the two columns
        ' use different collations. The joins below need the same treatment and use
        ' Modern_Spanish_CI_AS there.
        CadenaSQL = CadenaSQL & vbNewLine & " select *  " & _
        "	into #DATAMART_VENTAS  " & _
        "	from torberio_faro_reporting..datamart_ventas  " & _
        "	where  CODIGO_PRODUCTO collate SQL_Latin1_General_CP1_CI_AS  in (select CODIGO_PRODUCTO from #TEMPPRODUCTO)  "

        ' First result set. Sales and movements are summed per product inside derived tables
        ' before the join, so a product with several sales rows and several movement rows is not
        ' multiplied. costo_unit divides summed cost by summed intake: intakes of 10 and 30 with
        ' costs of 200 and 600 give 800 / 40 = 20. When intake sums to 0, NULLIF turns the divisor
        ' into NULL, the division yields NULL and ISNULL reports 0. nro_modelos counts distinct
        ' codigo_padre values and nro_colores counts distinct colours in each group.
        CadenaSQL = CadenaSQL & vbNewLine & " Select isnull(p.pvp_publico,0) pvp_publico " & _
        "	,isnull(p.categoria,'') categoria " & _
        "	,isnull(p.linea,'') linea " & _
        "	,isnull(p.marca,'') marca " & _
        "	,isnull(p.sublinea,'') sublinea " & _
        "	,isnull(p.temporada,'') temporada " & _
        "	,nro_modelos = COUNT (distinct p.codigo_padre)" & _
        "	,nro_colores = COUNT (distinct p.COLOR)  " & _
        "	,compra = isnull(sum(ingresos),0)  " & _
        "	,costo_unit= isnull((sum(costo_movimiento)/nullif(sum(ingresos),0)),0) " & _
        "	,venta_uniades= isnull(sum(cantidad),0)  " & _
        "	,venta_importe= isnull(sum(importe_subtotal),0)  " & _
        "	from #TEMPPRODUCTO p" & _
        "	left join (select codigo_producto, sum(cantidad) cantidad, sum(importe_subtotal) importe_subtotal from #DATAMART_VENTAS group by codigo_producto) v on v.codigo_producto collate Modern_Spanish_CI_AS = p.CODIGO_PRODUCTO" & _
        "	left join (select CODIGO_PRODUCTO, sum(ingresos) ingresos, sum(costo_movimiento) costo_movimiento from #LOGISTICA_MOVIMIENTOS group by CODIGO_PRODUCTO) m on m.CODIGO_PRODUCTO = p.CODIGO_PRODUCTO" & _
        "	group by p.pvp_publico " & _
        "	,p.categoria " & _
        "	,p.linea " & _
        "	,p.marca " & _
        "	,p.sublinea " & _
        "	,p.temporada" & _
        "	order by p.pvp_publico " & _
        "	,p.categoria " & _
        "	,p.linea " & _
        "	,p.sublinea " & _
        "	,p.temporada;  "

        ' Second result set: a single constant row with no FROM clause. Its string and numeric
        ' literals only fix the names and types of the planning columns, so callers get the column
        ' layout even though no data is read here.
        CadenaSQL = CadenaSQL & vbNewLine & " select '' canal, '' marca, '' temporada, '' coleccion, '' categoria, '' subcategoria, '' linea, '' sublinea" & _
        "	, '' modelo, '' codigo_padre, '' nombre_estilo, '' descripcion, '' material, '' raya_print_solido, '' color, '' tipo" & _
        "	, '' origen, '' nro_pi, '' costo_fob_me_neg, '' costo_unit_local_neg, '' costo_unit_me_neg, '' costo_fob_me_plan" & _
        "	, 0 costo_unit_local_plan, 0 costo_unit_me_plan, '' proveedor, '' flag_core, '' lifecycle, '' ranking_vta_color" & _
        "	, '' mesa, '' evento, 0 pvp, 0 porcentaje_imu, 0 porcentaje_dscto_pprom, 0 porcentaje_gm_sb, 0 vta_retail" & _
        "	, 0 vta_neta_sell_out, 0 vta_costo, '' contribucion, '' tallas, '' curva, '' talla1, '' talla2, '' talla3" & _
        "	, '' talla4, '' talla5, '' talla6, '' talla7, '' unds1, '' unds2, '' unds3, '' unds4, '' unds5, '' unds6" & _
        "	, '' unds7, 0 unds_x_curva, 0 curva_cluster_a, 0 curva_cluster_b, 0 curva_cluster_c, 0 curva_tradicional" & _
        "	, 0 curva_txd, '' dist_cluster_a, '' dist_cluster_b, ''  dist_cluster_c, '' dist_tradicional, '' dist_txd" & _
        "	, 0 unid_cluster_a, 0 unid_cluster_b, 0 unid_cluster_c, 0 unid_tradicional, 0 unid_txd, 0 unds_totales" & _
        "	, 0 boutique_a, 0 boutique_b, 0 boutique_c, 0 txd_a, 0 txd_b, '' mes_activacion, '' semana_activacion, '' fecha" & _
        "	, '' tienda, '' fecha_dinet, '' embarque, '' detalle_lote, 0 metros, 0 costo, 0 costo_fob_me_real" & _
        "	, 0 costo_unit_mn_real, 0 unids_reales, '' almacen, '' provedor, 0.0 pvp_publico "

        ' Third result set: the same two pre-aggregated joins as the summary, but one row per
        ' product with no grouping. costo_unit is computed per row, so a product with intake 0 or
        ' no movements shows 0 rather than failing on a divide by zero.
        CadenaSQL = CadenaSQL & vbNewLine & " Select p.pvp_publico" & _
        "	,p.categoria " & _
        "	,p.linea " & _
        "	,p.sublinea " & _
        "	,p.temporada " & _
        "	,p.codigo_padre" & _
        "	,p.color  " & _
        "	,compra = isnull(ingresos,0)  " & _
        "	,costo_unit=isnull((costo_movimiento/nullif(ingresos,0)),0) " & _
        "	,venta_uniades=isnull(cantidad,0)  " & _
        "	,venta_importe=isnull(importe_subtotal,0)  " & _
        "	from #TEMPPRODUCTO p" & _
        "	left join (select codigo_producto, sum(cantidad) cantidad, sum(importe_subtotal) importe_subtotal from #DATAMART_VENTAS group by codigo_producto) v on v.codigo_producto collate Modern_Spanish_CI_AS = p.CODIGO_PRODUCTO" & _
        "	left join (select CODIGO_PRODUCTO, sum(ingresos) ingresos, sum(costo_movimiento) costo_movimiento from #LOGISTICA_MOVIMIENTOS group by CODIGO_PRODUCTO) m on m.CODIGO_PRODUCTO = p.CODIGO_PRODUCTO" & _
        "	order by p.pvp_publico " & _
        "	,p.categoria " & _
        "	,p.linea " & _
        "	,p.sublinea " & _
        "	,p.temporada  "
        cmd = db.GetSqlStringCommand(CadenaSQL)
        Try
            ' CommandTimeout is in seconds. A value this large lets the long temp-table batch run
            ' far past the default of 30 seconds.
            cmd.CommandTimeout = 100000000
            ' The parameters are bound by name, so @1 to @4 must keep matching brand, category,
            ' line and season as they are used in the first statement. They are typed VarChar,
            ' which matches the non-Unicode comparison in that statement.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = pMarca
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = pCategoria
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
            cmd.Parameters("@3").Value = pLinea
            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
            cmd.Parameters("@4").Value = pTemporada
            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
            cmd.Parameters("@5").Value = idEmpresa

            ' Both handlers rethrow a new Exception built from the message alone, so the outer one
            ' receives the already-wrapped error and passes it on unchanged.
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteDataSet(cmd)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Nuevo diseño"
    ''' <summary>
    ''' Lists plan headers together with their status, brand, season item and requesting user.
    ''' Because these are inner joins, a header is dropped when any of those lookups has no matching
    ''' row. tipo_plan '1' is shown as 'Presupuesto Historico' and every other value as 'Directo
    ''' BA'. The WHERE 1=1 lets each optional filter be appended with a leading "and".
    ''' </summary>
    Public Function TraerPlan(ByVal pMarca As String, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = "select idplan, a.codigo_marca, fecha_inicio, fecha_fin, tipo_plan, a.codigo_estado," & _
        " b.marca, case tipo_plan when  '1' Then 'Presupuesto Historico' Else 'Directo BA' end as tipo, e.estado, a.idtemporada, a.codigo_solicitante, a.titulo " & _
        " , ci.item as temporada , su.nombre as solicitante " & _
        " from plan_cabecera a " & _
        " inner join m_estados e on a.codigo_estado = e.codigo_estado " & _
        " inner join M_MARCAS b on a.codigo_marca= b.codigo_marca " & _
        " inner join CARACTERISTICAS_ITEMS ci on ci.iditem = a.idtemporada and ci.idcaracteristica = 1 " & _
        " inner join SYS_USUARIOS su on su.codigo_usuario = a.codigo_solicitante " & _
        " WHERE 1=1  "

        ' The date range applies only when both dates differ from #12:00:00 AM#, which is the
        ' default value of Date. Passing an unset value for either date therefore disables the
        ' range entirely. The end bound is the end day shifted to 23:59, so headers that start on
        ' that day up to 23:59:00 are included. Both bounds go through MiFecha and are embedded as
        ' quoted literals.
        If Fecha_Inicio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            consulta &= " and a.fecha_inicio >= '" & MiFecha(Fecha_Inicio.Date) & "' AND fecha_inicio <= '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' The "and" clause and the @marca parameter are added under the same test, so the
        ' command's parameters always match the placeholders in its text. An empty brand lists
        ' every brand.
        If pMarca <> "" Then consulta &= " and a.codigo_marca = @marca "

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        If pMarca <> "" Then db.AddInParameter(cmd, "@marca", DbType.String, pMarca)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts detail rows per plan, channel, year and month of last update, phase and collection.
    ''' filtro is appended verbatim after WHERE, so it must be a valid predicate over aliases a, b
    ''' and c. Because of the left joins, a plan with no detail rows still appears once, with NULL
    ''' grouping values and nro_padres 0, since COUNT on a column skips NULLs. Phase 4 is labelled
    ''' 'FASE FINAL' and any other value 'FASE n'.
    ''' </summary>
    Public Function TraerNroPadresFase(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = "select a.idplan" & _
        "          ,a.titulo" & _
        "          ,c.marca" & _
        "          ,b.canal " & _
        "          ,year(b.fecha_actualizacion) as anio_actualizacion" & _
        "          ,month(b.fecha_actualizacion) as men_actualizacion" & _
        "          , CASE fase WHEN 4 THEN 'FASE FINAL' ELSE ('FASE ' + CONVERT(VARCHAR(2),fase) ) END fase" & _
        "          ,coleccion" & _
        "          ,count(codigo_padre) as nro_padres" & _
        "          from plan_cabecera a " & _
        "          left join plan_detalle b on a.idplan=b.idplan " & _
        "          left join m_marcas c on a.codigo_marca = c.codigo_marca "
        If filtro <> "" Then consulta &= " where  " & filtro

        ' GROUP BY is appended after the optional filter, so filtro must not contain its own GROUP
        ' BY or ORDER BY.
        consulta &= " group by a.idplan,a.titulo,c.marca,b.canal,year(b.fecha_actualizacion),month(b.fecha_actualizacion),a.titulo,fase,coleccion "

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns id and label pairs for headers whose codigo_estado is '01'. The label joins the
    ''' title and the id, so title "Verano" with id 12 becomes "Verano - 12". The id is converted to
    ''' varchar(5); SQL Server renders an int with more than five digits as '*' in such a
    ''' conversion. filtro is appended after " and " and must be a complete predicate.
    ''' </summary>
    Public Function TraerPlan(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = " Select idplan , titulo + ' - ' + convert(varchar(5) ,idplan) as titulo  from plan_cabecera   where codigo_estado = '01' "

        If filtro <> "" Then consulta &= " and  " & filtro

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one tracking row per detail row of a plan. Every quantity comes from a correlated
    ''' subquery wrapped in ISNULL, so a missing order or movement shows 0. cant_orden and
    ''' cant_atendida sum the purchase-order lines of the row's idorden whose product has the row's
    ''' codigo_padre. cant_tda and cant_vta_tda sum kardex movements (document '007') and documents,
    ''' excluding status '05', at stores tied to a brand. They are limited only by parent code, not
    ''' by plan or date. The inner join drops headers that have no detail rows.
    ''' </summary>
    Public Function TraerSeguimientoBA(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = "select a.idplan" & _
        "          ,a.titulo" & _
        "          ,b.canal " & _
        "          ,b.fase " & _
        "          ,coleccion" & _
        "          , b.codigo_padre " & _
        "          ,(select item from caracteristicas_items where idcaracteristica = 17 and iditem = b.IDCOLOR) as color " & _
        "          ,b.unds_totales" & _
        "          ,isnull((select sum(cantidad) " & _
        "				from COMPRAS_ORDEN_DETALLE ax with(nolock) " & _
        "				inner join productos bx with(nolock) on ax.CODIGO_PRODUCTO=bx.codigo_producto " & _
        "				where ax.IDORDEN=b.idorden  " & _
        "				and bx.CODIGO_PADRE=b.codigo_padre " & _
        "		  ),0) as cant_orden " & _
        "          ,isnull((select sum(CANTIDAD_ATENDIDA)  " & _
        "				from COMPRAS_ORDEN_DETALLE ax with(nolock) " & _
        "				inner join productos bx with(nolock) on ax.CODIGO_PRODUCTO=bx.codigo_producto" & _
        "				where ax.IDORDEN=b.idorden and bx.CODIGO_PADRE=b.codigo_padre " & _
        "		  ),0) as cant_atendida  " & _
        "		  ,isnull(( " & _
        "				select sum(cantidad) " & _
        "				from cabecera_kardex ax with(nolock) " & _
        "				inner join detalle_kardex bx with(nolock) on ax.idkardex = bx.idkardex " & _
        "				inner join productos cx with(nolock) on bx.codigo_producto = cx.codigo_producto  " & _
        "				where codigo_documento='007' " & _
        "				and ax.codigo_estado<>'05' " & _
        "				and idalmacen in (select idalmacen from m_sucursales with(nolock) where codigo_marca is not  null ) " & _
        "				and cx.codigo_padre = b.CODIGO_PADRE  " & _
        "		  ),0) as cant_tda " & _
        "		  ,isnull((" & _
        "				select sum(bx.cantidad) " & _
        "				from cabecera_documento ax with(nolock) " & _
        "				inner join detalle_documento bx with(nolock) on ax.idtransaccion = bx.idtransaccion" & _
        "				inner join productos cx with(nolock) on bx.codigo_producto = cx.codigo_producto  " & _
        "				where " & _
        "				ax.idsucursal in (select idsucursal from m_sucursales with(nolock) where codigo_marca is not  null ) " & _
        "				and ax.codigo_estado<>'05'" & _
        "				and cx.codigo_padre = b.CODIGO_PADRE " & _
        "		  ),0) as cant_vta_tda" & _
        "          , costo_unit_me_plan as costospresupuesto, costo_unit_me_neg as [real], costo_unit_me_ajus ajustado " & _
        "          from PLAN_CABECERA a " & _
        "          inner join PLAN_DETALLE b on a.IDPLAN=b.IDPLAN "
        ' filtro is appended verbatim after WHERE and may use aliases a (header) and b (detail).
        If filtro <> "" Then consulta &= " where  " & filtro

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Totals each plan by origin and activation month. Costs are weighted by units before summing:
    ''' rows of 100 units at FOB 5 and 50 units at FOB 6 give unid_plan 150 and costo_fob_me_ajus
    ''' 500 + 300 = 800. A row whose cost or unit count is NULL produces a NULL product, which SUM
    ''' skips. Results come out ordered by month id.
    ''' </summary>
    Public Function TraerpresupuestoBA(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = "select a.idplan" & _
        "          ,a.titulo" & _
        "          ,origen" & _
        "          ,idMES_ACTIVACION as idmes" & _
        "          ,mes_activacion" & _
        "          ,sum(UNDS_TOTALES) as unid_plan" & _
        "          ,sum(COSTO_FOB_ME_AJUS*UNDS_TOTALES) as costo_fob_me_ajus" & _
        "          ,sum(COSTO_UNIT_LOCAL_AJUS*UNDS_TOTALES) as costo_unit_local_ajus" & _
        "          from PLAN_CABECERA a " & _
        "          inner join plan_detalle b on a.IDPLAN=b.IDPLAN " & _
        " "
        If filtro <> "" Then consulta &= " where  " & filtro

        ' GROUP BY and ORDER BY follow the optional filter, so filtro must be a plain WHERE
        ' predicate.
        consulta &= " group by a.idplan,a.titulo,origen,mes_activacion, idMES_ACTIVACION order by idMES_ACTIVACION " & _
        " "

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Totals planned units and unit-weighted costs per plan and activation month. It then adds
    ''' real sales quantity and amount for every parent code in the plan, from documents at
    ''' brand-linked stores excluding status '05'. The sales subqueries compare only
    ''' MONTH(fecha_documento) with idmes_activacion, so documents from that month in any year are
    ''' counted. The left join keeps plans without detail rows; ISNULL turns their totals into 0.
    ''' </summary>
    Public Function TraerResumenBA(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim consulta As String = "select a.idplan" & _
        "          ,a.titulo" & _
        "          ,a.titulo" & _
        "          ,idmes_activacion as idmes" & _
        "          ,mes_activacion " & _
        "          ,isnull(sum(UNDS_TOTALES),0) as unid_plan" & _
        "          ,isnull(sum(COSTO_FOB_ME_AJUS*UNDS_TOTALES),0) as costo_fob_me_ajus" & _
        "          ,isnull(sum(COSTO_UNIT_LOCAL_AJUS*UNDS_TOTALES),0) as costo_unit_local_ajus" & _
        "          ,isnull(( " & _
        "				select sum(bx.cantidad) " & _
        "				from cabecera_documento ax with(nolock) " & _
        "				inner join detalle_documento bx with(nolock) on ax.idtransaccion = bx.idtransaccion " & _
        "				inner join productos cx with(nolock) on bx.codigo_producto = cx.codigo_producto " & _
        "				where  " & _
        "				ax.idsucursal in (select idsucursal from m_sucursales with(nolock) where codigo_marca is not  null ) " & _
        "				and ax.codigo_estado<>'05'" & _
        "				and cx.codigo_padre in (select codigo_padre from plan_detalle  with(nolock)  where IDPLAN=a.IDPLAN )" & _
        "				and month(fecha_documento)=idmes_activacion " & _
        "			),0) as cant_vta_tda " & _
        "          ,isnull(( " & _
        "				select sum(bx.importe_subtotal) " & _
        "				from cabecera_documento ax with(nolock) " & _
        "				inner join detalle_documento bx with(nolock) on ax.idtransaccion = bx.idtransaccion " & _
        "				inner join productos cx with(nolock) on bx.codigo_producto = cx.codigo_producto  " & _
        "				where " & _
        "				ax.idsucursal in (select idsucursal from m_sucursales with(nolock) where codigo_marca is not null) " & _
        "				and ax.codigo_estado<>'05' " & _
        "				and cx.codigo_padre in (select codigo_padre from plan_detalle  with(nolock) where IDPLAN=a.IDPLAN) " & _
        "				and month(fecha_documento)=idmes_activacion " & _
        "		  ),0) as venta_tda " & _
        "          from PLAN_CABECERA a with(nolock) " & _
        "          left join PLAN_detalle b with(nolock) on a.IDPLAN=b.IDPLAN "
        If filtro <> "" Then consulta &= " where  " & filtro

        ' The ORDER BY uses the idmes alias defined in the select list, which SQL Server allows in
        ' ORDER BY but not in GROUP BY, so the GROUP BY uses the column name.
        consulta &= " group by a.idplan,a.titulo, b.mes_activacion, idmes_activacion order by idmes " & _
        " "

        Dim cmd As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header into a Planeamiento_BE. idregistro is an Integer, so only digits are
    ''' concatenated into the statement. If no row matches, the BE comes back with its default
    ''' values. If several rows matched, each would overwrite the previous one and the last row
    ''' would win. Each IIf maps a database NULL to a fallback; since IIf evaluates both branches,
    ''' the column is read even when it is NULL, which the reader allows.
    ''' </summary>
    Public Function Obtener(ByVal idregistro As Integer) As Planeamiento_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim BE As New Planeamiento_BE
        Dim CadenaSQL As String
        CadenaSQL = "select idplan, a.codigo_marca, fecha_inicio, fecha_fin, tipo_plan, a.codigo_estado, " & _
       "  a.idtemporada, a.codigo_solicitante, a.titulo  " & _
       " from plan_cabecera a WHERE  idplan =" & idregistro
        Dim cmd As DbCommand = db.GetSqlStringCommand(CadenaSQL)

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While (dr.Read())
                        BE.IDPLAN = IIf(IsDBNull(dr("idplan")), 0, dr("idplan"))
                        BE.CODIGO_MARCA = IIf(IsDBNull(dr("codigo_marca")), "", dr("codigo_marca"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        BE.TIPO_PLAN = IIf(IsDBNull(dr("tipo_plan")), "", dr("tipo_plan"))
                        BE.FECHA_INICIO = IIf(IsDBNull(dr("fecha_inicio")), "", dr("fecha_inicio"))
                        BE.FECHA_FIN = IIf(IsDBNull(dr("fecha_fin")), "", dr("fecha_fin"))
                        BE.IDTEMPORADA = IIf(IsDBNull(dr("idtemporada")), Nothing, dr("idtemporada"))
                        BE.CODIGO_SOLICITANTE = IIf(IsDBNull(dr("codigo_solicitante")), "", dr("codigo_solicitante"))
                        BE.TITULO = IIf(IsDBNull(dr("titulo")), "", dr("titulo"))
                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header inside its own transaction and returns True only when exactly one row was
    ''' written. The dates pass through MiFecha and are sent as strings, leaving SQL Server to
    ''' convert them to the column type. Optional text fields are coalesced from Nothing to "". The
    ''' generated idplan is not read back, so a caller that needs it must query for it.
    ''' </summary>
    Public Function Nuevo(ByVal BE As Planeamiento_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim resultado As Integer = 0
        Try
            ' Disposing the connection at the end of the Using closes it. Any path that leaves
            ' without Commit has already called Rollback in the branches below.
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction
                Try
                    CadenaSQL = "INSERT INTO plan_cabecera (codigo_marca, fecha_inicio, fecha_fin, tipo_plan, codigo_estado," & _
                        "idtemporada, codigo_solicitante, titulo) VALUES (" & _
                        "@codigo_marca,@fecha_inicio,@fecha_fin,@tipo_plan,@codigo_estado,@idtemporada,@codigo_solicitante,@titulo " & _
                        ")"

                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@codigo_marca", DbType.String, BE.CODIGO_MARCA)
                    db.AddInParameter(cmd, "@fecha_inicio", DbType.String, MiFecha(BE.FECHA_INICIO))
                    db.AddInParameter(cmd, "@fecha_fin", DbType.String, MiFecha(BE.FECHA_FIN))
                    db.AddInParameter(cmd, "@tipo_plan", DbType.String, If(BE.TIPO_PLAN, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@idtemporada", DbType.Int32, BE.IDTEMPORADA)
                    db.AddInParameter(cmd, "@codigo_solicitante", DbType.String, If(BE.CODIGO_SOLICITANTE, ""))
                    db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.TITULO, ""))
                    ' Any count other than exactly one, including zero from a trigger that
                    ' suppresses the insert, rolls back and returns False.
                    Dim resultadoPlanCab As Boolean = db.ExecuteNonQuery(cmd, tx) = 1
                    If resultadoPlanCab Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single detail row identified by both idplan and idplan_ba. Both ids are sent as
    ''' strings and converted by SQL Server. Returns False and rolls back when the pair matches no
    ''' row, so deleting an already-deleted row is reported as a failure rather than silently
    ''' accepted.
    ''' </summary>
    Public Function Eliminar(ByVal idplan As String, ByVal idplan_ba As String) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction
                Try
                    CadenaSQL = "delete from plan_detalle " & _
                    "  WHERE idplan=@idplan" & _
                    "  and idplan_ba=@idplan_ba"

                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@idplan", DbType.String, If(idplan, ""))
                    db.AddInParameter(cmd, "@idplan_ba", DbType.String, If(idplan_ba, ""))
                    Dim resultadoPlanCab As Boolean = db.ExecuteNonQuery(cmd, tx) = 1
                    If resultadoPlanCab Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable header column of plan idplan with the values in BE, using the same
    ''' string date handling as Nuevo. Commits only when exactly one row was updated; a missing
    ''' idplan gives 0 rows, a rollback and False.
    ''' </summary>
    Public Function Actualiza(ByVal BE As Planeamiento_BE) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction
                Try
                    CadenaSQL = "UPDATE plan_cabecera SET codigo_marca=@codigo_marca" & _
                      " , fecha_inicio=@fecha_inicio" & _
                      " , fecha_fin=@fecha_fin" & _
                      " , tipo_plan=@tipo_plan" & _
                      " , codigo_estado=@codigo_estado" & _
                      " , idtemporada=@idtemporada" & _
                      " , codigo_solicitante=@codigo_solicitante" & _
                      " , titulo=@titulo" & _
                      "  WHERE idplan=@idplan"

                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@codigo_marca", DbType.String, BE.CODIGO_MARCA)
                    db.AddInParameter(cmd, "@fecha_inicio", DbType.String, MiFecha(BE.FECHA_INICIO))
                    db.AddInParameter(cmd, "@fecha_fin", DbType.String, MiFecha(BE.FECHA_FIN))
                    db.AddInParameter(cmd, "@tipo_plan", DbType.String, If(BE.TIPO_PLAN, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@idtemporada", DbType.Int32, BE.IDTEMPORADA)
                    db.AddInParameter(cmd, "@codigo_solicitante", DbType.String, If(BE.CODIGO_SOLICITANTE, ""))
                    db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.TITULO, ""))
                    db.AddInParameter(cmd, "@idplan", DbType.Int32, BE.IDPLAN)
                    Dim resultadoPlanCab As Boolean = db.ExecuteNonQuery(cmd, tx) = 1
                    If resultadoPlanCab Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Appends the rows of TBPlan to PLAN_DETALLE as a new phase of plan IdPlan, all inside one
    ''' transaction. The steps are: create an audit record, reshape the table's columns, stamp every
    ''' row, mark the previous phase's rows with status '15', then bulk-insert. If the audit step
    ''' fails the method returns False without committing; disposing the connection then ends the
    ''' open transaction, so nothing is kept.
    ''' </summary>
    Public Function CrearBA(ByVal TBPlan As DataTable, ByVal IdPlan As Integer, ByVal NroFase As Integer) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Using TrxScope As DbConnection = db.CreateConnection
            TrxScope.Open()
            Dim tx As DbTransaction = TrxScope.BeginTransaction
            Try

                Dim SubCadenaSQL As String = String.Empty
                ' NroFase is the phase being created and nfase is the one before it. With NroFase
                ' 2, rows get fase 2 and label 'FASE 2', and rows of phase 1 get status '15'. With
                ' NroFase 4 the label becomes 'FASE FINAL'. With NroFase 1, nfase is 0 and no
                ' earlier phase is touched.
                Dim nfase = NroFase - 1
                Dim IdAuditoria As Integer = 0
                NroFase = 0

                ' The audit header is written inside the same transaction, so it disappears if the
                ' bulk copy later fails. Only a positive returned id lets the method continue. The
                ' movement text reads " DEL PLAN n" because SubCadenaSQL is empty at this point.
                IdAuditoria = Auditoria_DAO.Nuevo("PLAN_DETALLE", tx)
                If IdAuditoria > 0 Then
                    If Not Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Planeamiento_BE.Movimiento.NUEVO, SubCadenaSQL & " DEL PLAN " & IdPlan.ToString, tx) Then
                        Return False
                    End If
                Else
                    Return False
                End If


                ' Only tables that carry the 'ok' selection column (added by TraerPlanBA and
                ' TraerPlanBAParaCola) are reshaped. The bulk copy sets no column mappings, so
                ' SqlBulkCopy matches columns by ordinal position. The removals and appends must
                ' therefore leave the columns in exactly PLAN_DETALLE's order. Columns.Remove
                ' throws when a listed column is absent, which rolls back the whole operation.
                If TBPlan.Columns.Contains("ok") Then
                    ' eliminamos columnas
                    TBPlan.Columns.Remove("ok")
                    TBPlan.Columns.Remove("Error")
                    TBPlan.Columns.Remove("Cliente")
                    TBPlan.Columns.Remove("marca")
                    TBPlan.Columns.Remove("temporada")
                    TBPlan.Columns.Remove("categoria")
                    TBPlan.Columns.Remove("subcategoria")
                    TBPlan.Columns.Remove("sublinea")
                    TBPlan.Columns.Remove("material")
                    TBPlan.Columns.Remove("tipo")
                    TBPlan.Columns.Remove("linea")
                    TBPlan.Columns.Remove("proveedor")
                    TBPlan.Columns.Remove("almacen")

                    ' agregamos columnas
                    TBPlan.Columns.Add("flag_orden_compra", GetType(String))
                    TBPlan.Columns.Add("descripcion_ba", GetType(String))
                    TBPlan.Columns.Add("codigo_estado", GetType(String))
                    TBPlan.Columns.Add("idauditoria", GetType(Integer))
                    TBPlan.Columns.Add("fase", GetType(Integer))
                    TBPlan.Columns.Add("usuario_creacion", GetType(String))
                    TBPlan.Columns.Add("usuario_Actualizacion", GetType(String))

                End If

                Dim coleccion As String = String.Empty

                ' The sort only changes the order in which rows are stamped. Every row receives
                ' the same values, and WriteToServer copies the table in its own row order
                ' regardless of this loop.
                For Each dr As DataRow In TBPlan.Select("", "coleccion asc")
                    coleccion = dr("coleccion").ToString

                    dr("idplan") = IdPlan
                    dr("flag_orden_compra") = "N"
                    ' The label follows the phase number: above 3 it is 'FASE FINAL', otherwise
                    ' 'FASE n'. This is the same rule CambiarEstadoFase uses.
                    dr("descripcion_ba") = IIf(nfase + 1 > 3, "FASE FINAL", "FASE " & (nfase + 1).ToString)
                    dr("codigo_estado") = "03"
                    dr("idauditoria") = IdAuditoria
                    dr("fase") = nfase + 1
                    ' The creating and updating user both come from the usuario_id application
                    ' setting, not from the incoming rows.
                    dr("usuario_creacion") = ConfigurationManager.AppSettings("usuario_id")
                    dr("usuario_Actualizacion") = ConfigurationManager.AppSettings("usuario_id")

                Next

                ' After AcceptChanges the rows no longer count as Added or Modified. Passing the
                ' same table to ActualizarPlanBA afterwards would therefore not insert them a
                ' second time.
                TBPlan.AcceptChanges()

                ' The earlier phase is marked before the copy, inside the same transaction, so a
                ' failed copy restores the earlier rows' status as well.
                If nfase > 0 Then

                    CadenaSQL = "update PLAN_DETALLE set codigo_estado = '15' where idplan= " & IdPlan & " and fase =" & nfase
                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    db.ExecuteNonQuery(cmd, tx)
                    cmd.Dispose()
                End If

                ' Passing the open connection and tx enlists the bulk copy in the transaction.
                ' Rows are sent in batches of 1000, and a failure in any batch rolls back every
                ' batch together with the audit record and the status update. BulkCopyTimeout is
                ' in seconds.
                Using bulkCopy As New Data.SqlClient.SqlBulkCopy(TrxScope, SqlBulkCopyOptions.Default, tx)
                    bulkCopy.BatchSize = 1000
                    bulkCopy.BulkCopyTimeout = 999999999
                    bulkCopy.DestinationTableName = "PLAN_DETALLE"
                    bulkCopy.WriteToServer(TBPlan)
                End Using
                tx.Commit()
                Return True
            Catch ex As Exception
                tx.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Reads detail rows with lookup names and header fields for sending to a queue. idplan and
    ''' idplan_ba are placed inside IN ( ... ), so each may be a comma-separated list such as "5,7".
    ''' An empty idplan_ba adds no filter on it. Left joins keep rows whose lookups are missing and
    ''' leave their names NULL.
    ''' </summary>
    Public Function TraerPlanBAParaCola(ByVal idplan As String, Optional ByVal idplan_ba As String = "") As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String

        CadenaSQL = "select idplan_ba, a.idplan, a.idcanal, idcliente, a.codigo_marca, a.idtemporada, a.idcategoria, idsubcategoria, a.idsublinea " & _
                ", idmaterial, idcolor, idtipotrabajo, idtalla  " & _
                ", a.idlinea, idproveedor, a.idalmacen, coleccion, isnull(codigo_padre,'') as codigo_padre, nombre_estilo, descripcion, raya_print_solido  " & _
                ", case ltrim(a.origen) when 'LOCAL' THEN 'LOCAL' else 'EXTERIOR' end as origen " & _
                ", nro_pi, costo_fob_me_plan, costo_unit_local_plan  " & _
                ", costo_unit_me_plan, costo_fob_me_ajus, costo_unit_local_ajus" & _
                ",costo_unit_me_ajus, costo_fob_me_neg, costo_unit_local_neg" & _
                ",costo_unit_me_neg, flag_core, lifecycle, ranking_vta_color, mesa, evento, pvp, porcentaje_imu "
        CadenaSQL = CadenaSQL & vbCrLf & ", porcentaje_dscto, porcentaje_prom, porcentaje_gm_sb, vta_retail " & _
                ", vta_neta_sell_out, vta_costo, contribucion, tallas, curva, talla1, talla2, talla3, talla4 " & _
                ", talla5, talla6, talla7, unds1, unds2, unds3, unds4, unds5, unds6, unds7, unds_x_curva " & _
                ", curva_cluster_a, curva_cluster_b, curva_cluster_c, curva_tradicional " & _
                ", curva_txd, dist_cluster_a, dist_cluster_b, dist_cluster_c, dist_tradicional, dist_txd " & _
                ", unid_cluster_a, unid_cluster_b, unid_cluster_c, unid_tradicional, unid_txd " & _
                ", unds_totales, boutique_a, boutique_b, boutique_c, txd_a, txd_b, mes_activacion " & _
                ",  fechatienda,fecha_plan,fecha_ajustada,fecha_compra_oc,fecha_ampliada" & _
                ", embarque, detalle_lote, metros " & _
                ", costo, costo_fob_me_real, costo_unit_mn_real  " & _
                ", b.canal " & _
                ", (select persona from m_personas as cl inner join m_personas_tipo c on cl.idpersona= c.idpersona " & _
                "and c.tipo_persona = 1 and cl.idpersona= a.idcliente) as cliente " & _
                " , m.marca, t.item as temporada , c.categoria, sc.item as subcategoria, sl.sublinea, mt.item as material " & _
                ", color.item as color, tipo.item as tipo, fl.linea " & _
                " , (select persona from m_personas as prov inner join m_personas_tipo c on prov.idpersona= c.idpersona " & _
                "and c.tipo_persona = 2 and prov.idpersona= a.idproveedor) as proveedor " & _
                " , al.almacen, a.idauditoria, t.abreviado as temporada_abreviado, m.abreviado as marca_abreviado, fl.abreviado as linea_abreviado  " & _
                " , color.abreviado as color_abreviado, null as idempaque, null as idtejido, usuario_actualizacion " & _
                ",a.idtemporada,codigo_solicitante,titulo  " & _
                ", a.idmes_activacion, a.color, a.canal " & _
                " from plan_detalle a inner join plan_cabecera pc on a.idplan = pc.idplan  " & _
                "left join clientes_canal_venta b on b.idcanal = a.idcanal   " & _
                " left join m_marcas as m on m.codigo_marca = a.codigo_marca" & _
                " left join caracteristicas_items as t on t.idcaracteristica=1 and t.iditem=  a.idtemporada   " & _
                "  left join familia_categorias c on c.idcategoria = a.idcategoria  " & _
                " left join caracteristicas_items as mt on mt.idcaracteristica=32 and mt.IDITEM= a.idmaterial  " & _
                " left join caracteristicas_items as sc on sc.idcaracteristica=31 and sc.IDITEM = a.idsubcategoria  " & _
                " left join familia_sublineas as sl  on sl.idsublinea = a.idsublinea   " & _
                " left join caracteristicas_items as color on color.idcaracteristica=17 and color.iditem= a.idcolor  " & _
                " left join caracteristicas_items as tipo on tipo.idcaracteristica=21 and tipo.iditem = a.idtipotrabajo  " & _
                " left join familia_lineas as fl on fl.idlinea = a.idlinea  " & _
                " left join almacenes al on al.idalmacen =a.idalmacen  " & _
                " WHERE  a.idplan in( " & idplan.ToString & " ) " & If(idplan_ba <> "", "and IDPLAN_BA in (" & idplan_ba & ")", "")


        Dim cmd As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim DT As DataTable = db.ExecuteDataSet(cmd).Tables(0)
            ' Adds the 'ok' selection column set to False, then accepts changes so the rows start
            ' out Unchanged. Any later edit, including ticking 'ok', turns a row Modified, and
            ' ActualizarPlanBA picks up Modified rows.
            DT.Columns.Add("ok", GetType(Boolean))
            For Each dr As DataRow In DT.Rows
                dr.Item("ok") = False
            Next
            DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the detail rows of one plan with lookup names. NroFase and idplan_ba filter only when
    ''' they are greater than 0. Rows are ordered by channel, brand, season, category, subcategory,
    ''' line, sublinea and parent code. numero_orden is a scalar subquery: when idorden matches no
    ''' order header the subquery returns no row, so the value is NULL rather than the '' from the
    ''' inner ISNULL.
    ''' </summary>
    Public Function TraerPlanBA(ByVal idplan As Integer, ByVal NroFase As Integer, Optional ByVal idplan_ba As Integer = 0) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String

        CadenaSQL = "select idplan_ba, idplan, a.idcanal, idcliente, a.codigo_marca, idtemporada, a.idcategoria, idsubcategoria, a.idsublinea " & _
                        ", idmaterial, idcolor, idtipotrabajo, idtalla  " & _
                        ", a.idlinea, idproveedor, a.idalmacen, coleccion, isnull(codigo_padre,'') as codigo_padre, nombre_estilo, descripcion, raya_print_solido  " & _
                        ", case ltrim(a.origen) when 'LOCAL' THEN 'LOCAL' else 'EXTERIOR' end as origen " & _
                        ", nro_pi, costo_fob_me_plan, costo_unit_local_plan  " & _
                        ", costo_unit_me_plan, costo_fob_me_ajus, costo_unit_local_ajus" & _
                        ",costo_unit_me_ajus, costo_fob_me_neg, costo_unit_local_neg" & _
                        ",costo_unit_me_neg, flag_core, lifecycle, ranking_vta_color, mesa, evento, pvp, porcentaje_imu "
        CadenaSQL = CadenaSQL & vbCrLf & ", porcentaje_dscto, porcentaje_prom, porcentaje_gm_sb, vta_retail " & _
                        ", vta_neta_sell_out, vta_costo, contribucion, tallas, curva, talla1, talla2, talla3, talla4 " & _
                        ", talla5, talla6, talla7, unds1, unds2, unds3, unds4, unds5, unds6, unds7, unds_x_curva " & _
                        ", curva_cluster_a, curva_cluster_b, curva_cluster_c, curva_tradicional " & _
                        ", curva_txd, dist_cluster_a, dist_cluster_b, dist_cluster_c, dist_tradicional, dist_txd " & _
                        ", unid_cluster_a, unid_cluster_b, unid_cluster_c, unid_tradicional, unid_txd " & _
                        ", unds_totales, boutique_a, boutique_b, boutique_c, txd_a, txd_b, mes_activacion " & _
                        ",  fechatienda,fecha_plan,fecha_ajustada,fecha_compra_oc,fecha_ampliada" & _
                        ", embarque, detalle_lote, metros " & _
                        ", costo, costo_fob_me_real, costo_unit_mn_real  " & _
                        ", b.canal " & _
                        ", (select persona from m_personas as cl inner join m_personas_tipo c on cl.idpersona= c.idpersona " & _
                        "and c.tipo_persona = 1 and cl.idpersona= a.idcliente) as cliente " & _
                        " , m.marca, t.item as temporada , c.categoria, sc.item as subcategoria, sl.sublinea, mt.item as material " & _
                        ", color.item as color, tipo.item as tipo, fl.linea " & _
                        " , (select persona from m_personas as prov inner join m_personas_tipo c on prov.idpersona= c.idpersona " & _
                        "and c.tipo_persona = 2 and prov.idpersona= a.idproveedor) as proveedor " & _
                        " , al.almacen, a.idauditoria, t.abreviado as temporada_abreviado, m.abreviado as marca_abreviado, fl.abreviado as linea_abreviado  " & _
                        " , color.abreviado as color_abreviado, null as idempaque, null as idtejido " & _
                        " , numero_orden = (select isnull(numero_orden,'') from compras_orden_cabecera oc where oc.idorden=a.idorden)  " & _
                        " , a.idmes_activacion, a.color,a.canal " & _
                        " from plan_detalle a  " & _
                        "left join clientes_canal_venta b on b.idcanal = a.idcanal   " & _
                        " left join m_marcas as m on m.codigo_marca = a.codigo_marca" & _
                        " left join caracteristicas_items as t on t.idcaracteristica=1 and t.iditem=  a.idtemporada   " & _
                        "  left join familia_categorias c on c.idcategoria = a.idcategoria  " & _
                        " left join caracteristicas_items as mt on mt.idcaracteristica=32 and mt.IDITEM= a.idmaterial  " & _
                        " left join caracteristicas_items as sc on sc.idcaracteristica=31 and sc.IDITEM = a.idsubcategoria  " & _
                        " left join familia_sublineas as sl  on sl.idsublinea = a.idsublinea   " & _
                        " left join caracteristicas_items as color on color.idcaracteristica=17 and color.iditem= a.idcolor  " & _
                        " left join caracteristicas_items as tipo on tipo.idcaracteristica=21 and tipo.iditem = a.idtipotrabajo  " & _
                        " left join familia_lineas as fl on fl.idlinea = a.idlinea  " & _
                        " left join almacenes al on al.idalmacen =a.idalmacen  " & _
                        " WHERE  idplan= " & idplan.ToString & " "

        ' Both ids are Integers, so the appended text contains only digits.
        If NroFase > 0 Then CadenaSQL &= "  and a.fase = " & NroFase.ToString

        If idplan_ba > 0 Then CadenaSQL &= "  and a.idplan_ba = " & idplan_ba.ToString

        CadenaSQL &= " order by a.canal,marca, temporada, categoria,subcategoria,linea,sublinea,codigo_padre "

        Dim cmd As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim DT As DataTable = db.ExecuteDataSet(cmd).Tables(0)
            ' Same 'ok' initialisation as TraerPlanBAParaCola. AcceptChanges keeps the False
            ' values from counting as edits.
            DT.Columns.Add("ok", GetType(Boolean))
            For Each dr As DataRow In DT.Rows
                dr.Item("ok") = False
            Next
            DT.AcceptChanges()

            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Summarises one phase of a plan in two levels. The inner query groups rows per parent code
    ''' together with its collection, order and status; the outer query regroups by collection,
    ''' order and status. nrocodigo_padre therefore counts parent groups: parents P1 in 3 rows and
    ''' P2 in 2 rows give 2. The cost columns add up unit costs without weighting them by units. The
    ''' inner join to m_estados drops rows whose status has no match.
    ''' </summary>
    Public Function TraerPlanBAResumen(ByVal idplan As Integer, ByVal idfase As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim CadenaSQL As String

        CadenaSQL = " select  " & vbCrLf & _
                    "fase,descripcion_ba,coleccion," & vbCrLf & _
                    "count(nrocodigo_padre) as nrocodigo_padre " & vbCrLf & _
                    ", sum(costoplanificado) as costoplanificado " & vbCrLf & _
                    ", sum(costoajustado) as costoajustado " & vbCrLf & _
                    ", sum(costonegociado) as costonegociado " & vbCrLf & _
                    ", sum(costoreal) as costoreal " & vbCrLf & _
                    ", sum(unidadereales) as unidadereales  " & vbCrLf & _
                    ",	flag_orden_compra,idauditoria,estado,codigo_estado, idorden " & vbCrLf & _
                    ", numero_orden " & vbCrLf & _
                    ", sum(cantsolicitada) as cantsolicitada " & vbCrLf & _
                    ", sum(cantatendida) as cantatendida " & vbCrLf & _
                    "from ( " & vbCrLf & _
                    "	select  a.fase,descripcion_ba" & _
                    ", COLECCION ,CODIGO_PADRE	,COUNT(CODIGO_PADRE) AS NROCODIGO_PADRE" & _
                    ", sum(costo_unit_me_plan) as costoplanificado" & _
                    ", sum(costo_unit_me_ajus) as costoajustado" & _
                    ", sum(costo_unit_me_neg) as costonegociado" & _
                    ", sum(costo_unit_mn_real) as costoreal" & _
                    ", sum(unds_totales) as unidadereales " & _
                    ",flag_orden_compra, a.idauditoria" & _
                    ", b.estado,a.codigo_estado ,a.idorden  " & _
                    ", numero_orden = (select numero_orden from compras_orden_cabecera where idorden = a.idorden)  " & _
                    ", cantsolicitada = (select sum(cantidad)  from compras_orden_detalle where idorden = a.idorden)  " & _
                    ", cantatendida = (select sum(cantidad_atendida) from compras_orden_detalle where idorden = a.idorden) " & _
                    "	from plan_detalle a  " & _
                    "	inner join m_estados b on a.codigo_estado = b.codigo_estado   " & _
                    "	WHERE  idplan= " & idplan & " and fase= " & idfase & _
                    " 	group by a.FASE,descripcion_ba, COLECCION, CODIGO_PADRE	" & vbCrLf & _
                    ",flag_orden_compra, a.idauditoria, b.estado, a.codigo_estado ,idorden " & vbCrLf & _
                    ") ax" & vbCrLf & _
                    " group by FASE,descripcion_ba, COLECCION, flag_orden_compra,idauditoria,estado,codigo_estado, idorden, numero_orden " & _
                    "	order by ax.FASE  "

        Dim cmd As DbCommand = db.GetSqlStringCommand(CadenaSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim DT As DataTable = db.ExecuteDataSet(cmd).Tables(0)
            ' The 'ok' column is added but left unset, so its cells hold DBNull instead of False
            ' as in the other readers.
            DT.Columns.Add("ok", GetType(Boolean))
            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves one detail row, matched by idplan and idplan_ba, to phase fase and stamps the update
    ''' user and time. Returns True when at least one row changed. All values are concatenated as
    ''' literals; the ids and phase are Integers.
    ''' </summary>
    Public Function CambiarEstadoFase(ByVal idplan_ba As Integer, idplan As Integer,
                                          ByVal fase As Integer, Optional ByVal objCola As Object = Nothing) As Boolean


        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction

                Dim descripcion_ba As String

                ' Phase 2 is labelled 'FASE 2'. Any phase above 3, such as 4, is labelled 'FASE
                ' FINAL'.
                If fase > 3 Then
                    descripcion_ba = "FASE FINAL"
                Else
                    descripcion_ba = "FASE " & fase.ToString
                End If

                Try
                    CadenaSQL = "UPDATE plan_detalle SET  fase =" & fase & _
                       ", descripcion_ba = '" & descripcion_ba & "'" & _
                              " ,usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                              "',fecha_actualizacion ='" & MiFecha(Date.Now) & _
                              "'  " & _
                              " WHERE idplan=" & idplan & _
                              " and idplan_ba =" & idplan_ba & _
                              "; "

                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    Dim res As Boolean = db.ExecuteNonQuery(cmd, tx) > 0
                    If res Then

                        tx.Commit()

                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Moves every row of TBPlanBA with ok = true to phase fase in one batch of UPDATE statements,
    ''' one per row, all in a single transaction. When fase is above 3 it also publishes one queue
    ''' message per selected row before committing, so a failed send rolls back the updates.
    ''' </summary>
    Public Function CambiarEstadoFase(ByVal TBPlanBA As DataTable, ByVal fase As Integer, Optional ByVal objCola As Object = Nothing) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction

                Dim descripcion_ba As String

                If fase > 3 Then
                    descripcion_ba = "FASE FINAL"
                Else
                    descripcion_ba = "FASE " & fase.ToString
                End If

                Try
                    ' Select("ok=true") skips rows whose 'ok' is False or DBNull. If no row is
                    ' selected the batch stays empty, and the method rolls back and returns False.
                    For Each dr As DataRow In TBPlanBA.Select("ok=true")
                        CadenaSQL &= "UPDATE plan_detalle SET  fase =" & fase & _
                               ", descripcion_ba = '" & descripcion_ba & "'" & _
                              " ,usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                              "',fecha_actualizacion ='" & MiFecha(Date.Now) & _
                              "'  " & _
                              " WHERE idplan=" & dr("idplan").ToString & _
                              " and idplan_ba =" & dr("idplan_ba").ToString & _
                              ";  "
                    Next
                    If CadenaSQL = "" Then
                        tx.Rollback()
                        Return False
                    End If
                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    ' ExecuteNonQuery returns the total of rows changed across all statements, so
                    ' True means at least one selected row was updated, not necessarily every one.
                    Dim res As Boolean = db.ExecuteNonQuery(cmd, tx) > 0
                    If res Then
                        ' objCola is typed Object, so sendQueueNew is resolved at run time. A
                        ' caller must pass it whenever fase is above 3; with Nothing the call
                        ' throws and the updates are rolled back. The queue name is "torberio_BA"
                        ' followed by General.PrefijoColas.
                        If fase > 3 Then
                            Dim colaDetalle As New List(Of DetalleColaPlanBA_BE)

                            colaDetalle = ColaPlanBA(TBPlanBA, fase)

                            objCola.sendQueueNew("torberio_BA" & General.PrefijoColas, colaDetalle, General.ConexionMQ, tx)
                        End If

                        tx.Commit()

                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Turns each row with ok = true into a message carrying idplan, idplan_ba and the target
    ''' phase. It uses the same filter as CambiarEstadoFase, so the messages match exactly the rows
    ''' that were updated.
    ''' </summary>
    Public Shared Function ColaPlanBA(ByVal TBPlanBA As DataTable, fase As Integer) As List(Of DetalleColaPlanBA_BE)
        Dim listDetallePlanBA As New List(Of DetalleColaPlanBA_BE)
        Dim detalle As DetalleColaPlanBA_BE
        For Each dr As DataRow In TBPlanBA.Select("ok=true")
            detalle = New DetalleColaPlanBA_BE
            detalle.idplan = dr("idplan").ToString
            detalle.idplan_ba = dr("idplan_ba").ToString
            detalle.fase = fase
            listDetallePlanBA.Add(detalle)
        Next
        Return listDetallePlanBA
    End Function

    ''' <summary>
    ''' Saves the edits in TBPlanBA within one transaction. Modified rows become UPDATEs whose
    ''' columns depend on tipoEdicion, Added rows become INSERTs, and the ids in idEliminadas are
    ''' deleted. Statements build up in CadenaSQL, and their text values go into parametros. The
    ''' method commits only when the combined affected-row count is above 0.
    ''' </summary>
    Public Function ActualizarPlanBA(ByVal TBPlanBA As DataTable, tipoEdicion As String, idEliminadas As String) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction
                Try
                    ' parametros is shared by all statements of the current batch. EjecutarLote
                    ' clears it, and AgregarParametro names each entry by the list's count, so
                    ' names restart at @p0 after every flush. The SQL text must be flushed
                    ' together with its parameters.
                    Dim parametros As New List(Of SqlParameter)
                    Dim filas As Integer = 0
                    ' ModifiedCurrent selects the rows edited since the last AcceptChanges, in
                    ' their current values. Rows loaded by TraerPlanBA start out Unchanged.
                    For Each dr As DataRow In TBPlanBA.Select("", "", DataViewRowState.ModifiedCurrent)
                        ' Each edited row first needs an audit movement under its idAuditoria. If
                        ' that call returns False the row gets no UPDATE at all. CInt of an empty
                        ' idAuditoria throws, which rolls back everything.
                        If Auditoria_DAO.Nuevo_Movimientos(CInt(dr("idAuditoria").ToString), Planeamiento_BE.Movimiento.EDITADO, "Código padre :" & dr("codigo_padre").ToString & " del plan Id : " & _
                        dr("idplan").ToString & " plan BA Id :" & dr("idplan_ba").ToString, tx) Then
                            ' PLANNER edits cover nro_pi, the real costs, the classification ids
                            ' and codigo_padre. Numeric cells are concatenated by their ToString,
                            ' so an empty cell becomes the literal NULL. The thread culture must
                            ' write decimals with a point for the statement to parse.
                            If tipoEdicion = "PLANNER" Then
                                CadenaSQL = CadenaSQL & " UPDATE plan_detalle SET " & _
                                                    " nro_pi=" & AgregarParametro(parametros, If(dr("nro_pi").ToString = "", CObj(DBNull.Value), dr("nro_pi").ToString)) & " " & _
                                                    ", costo_fob_me_real=" & IIf(dr("costo_fob_me_real").ToString = "", "NULL", dr("costo_fob_me_real")) & _
                                    " , costo_unit_mn_real=" & IIf(dr("costo_unit_mn_real").ToString = "", "NULL", dr("costo_unit_mn_real")) & _
                                 ",idsubcategoria=" & IIf(dr("idsubcategoria").ToString = "", "NULL", dr("idsubcategoria")) & _
                                    ",idsublinea=" & IIf(dr("idsublinea").ToString = "", "NULL", dr("idsublinea")) & _
                                    ",idmaterial=" & IIf(dr("idmaterial").ToString = "", "NULL", dr("idmaterial")) & _
                                    ",idcolor=" & IIf(dr("idcolor").ToString = "", "NULL", dr("idcolor")) & _
                                    ",idlinea=" & IIf(dr("idlinea").ToString = "", "NULL", dr("idlinea")) & _
                                    ",idproveedor=" & IIf(dr("idproveedor").ToString = "", "NULL", dr("idproveedor")) & _
                                    ",codigo_padre=" & AgregarParametro(parametros, If(dr("codigo_padre").ToString = "", CObj(DBNull.Value), dr("codigo_padre").ToString)) & _
                                                   ",usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                                                  "'" & _
                                                  ",fecha_actualizacion ='" & MiFecha(Date.Now) & _
                                                  "'  " & _
                                                  " WHERE idplan=" & dr("idplan") & _
                                                  " and idplan_ba =" & dr("idplan_ba") & _
                                                  "; "
                            End If
                            ' COSTO edits cover the negotiated and adjusted costs and the
                            ' classification ids. Empty numeric cells are handled as in the
                            ' PLANNER branch.
                            If tipoEdicion = "COSTO" Then
                                CadenaSQL = CadenaSQL & " UPDATE plan_detalle SET " & _
                                 " costo_fob_me_neg=" & IIf(dr("costo_fob_me_neg").ToString = "", "NULL", dr("costo_fob_me_neg")) & _
                                   ", costo_unit_local_neg=" & IIf(dr("costo_unit_local_neg").ToString = "", "NULL", dr("costo_unit_local_neg")) & _
                                 " , costo_unit_me_neg=" & IIf(dr("costo_unit_me_neg").ToString = "", "NULL", dr("costo_unit_me_neg")) & _
                                             " ,costo_fob_me_ajus=" & IIf(dr("costo_fob_me_ajus").ToString = "", "NULL", dr("costo_fob_me_ajus")) & _
                                           ", costo_unit_local_ajus=" & IIf(dr("costo_unit_local_ajus").ToString = "", "NULL", dr("costo_unit_local_ajus")) & _
                                         " , costo_unit_me_ajus=" & IIf(dr("costo_unit_me_ajus").ToString = "", "NULL", dr("costo_unit_me_ajus")) & _
                                 ",idsubcategoria=" & IIf(dr("idsubcategoria").ToString = "", "NULL", dr("idsubcategoria")) & _
                                    ",idsublinea=" & IIf(dr("idsublinea").ToString = "", "NULL", dr("idsublinea")) & _
                                    ",idmaterial=" & IIf(dr("idmaterial").ToString = "", "NULL", dr("idmaterial")) & _
                                    ",idcolor=" & IIf(dr("idcolor").ToString = "", "NULL", dr("idcolor")) & _
                                    ",idlinea=" & IIf(dr("idlinea").ToString = "", "NULL", dr("idlinea")) & _
                                    ",idproveedor=" & IIf(dr("idproveedor").ToString = "", "NULL", dr("idproveedor")) & _
                                                  ",usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                                                  "'" & _
                                                  ",fecha_actualizacion ='" & MiFecha(Date.Now) & _
                                                  "'  " & _
                                                  " WHERE idplan=" & dr("idplan") & _
                                                  " and idplan_ba =" & dr("idplan_ba") & _
                                                  "; "
                            End If
                            ' BRAND edits rewrite nearly every column of the row. Empty date cells
                            ' are first set to the 1900 sentinel in the caller's row itself. When
                            ' the sentinel's text form equals "01/01/1900 12:00:00 a.m.", the
                            ' column is written as NULL; under a culture that formats it
                            ' differently, the sentinel date is stored instead. idcanal,
                            ' codigo_marca, idtemporada and idcategoria are concatenated with no
                            ' NULL fallback, so an empty value leaves invalid SQL and the whole
                            ' save rolls back.
                            If tipoEdicion = "BRAND" Then
                                ' Fechas
                                If dr("fechatienda").ToString = "" Then dr("fechatienda") = CDate("01/01/1900")
                                If dr("fecha_plan").ToString = "" Then dr("fecha_plan") = CDate("01/01/1900")
                                If dr("fecha_ajustada").ToString = "" Then dr("fecha_ajustada") = CDate("01/01/1900")
                                If dr("fecha_compra_oc").ToString = "" Then dr("fecha_compra_oc") = CDate("01/01/1900")
                                If dr("fecha_ampliada").ToString = "" Then dr("fecha_ampliada") = CDate("01/01/1900")
                                If dr("embarque").ToString = "" Then dr("embarque") = CDate("01/01/1900")

                                CadenaSQL = CadenaSQL & " UPDATE plan_detalle SET " & _
                                            " coleccion=" & AgregarParametro(parametros, dr("coleccion").ToString) & _
                                            ",codigo_padre=" & AgregarParametro(parametros, dr("codigo_padre").ToString) & _
                                            ",nombre_estilo=" & AgregarParametro(parametros, dr("nombre_estilo").ToString) & _
                                            ",descripcion=" & AgregarParametro(parametros, dr("descripcion").ToString) & _
                                            ",raya_print_solido=" & AgregarParametro(parametros, dr("raya_print_solido").ToString) & _
                                            ",origen=" & AgregarParametro(parametros, dr("origen").ToString) & _
                                         ",costo_fob_me_plan=" & IIf(dr("costo_fob_me_plan").ToString = "", "NULL", dr("costo_fob_me_plan")) & _
                                         ",costo_unit_local_plan=" & IIf(dr("costo_unit_local_plan").ToString = "", "NULL", dr("costo_unit_local_plan")) & _
                                         ",costo_unit_me_plan=" & IIf(dr("costo_unit_me_plan").ToString = "", "NULL", dr("costo_unit_me_plan")) & _
                                         ",costo_fob_me_ajus=" & IIf(dr("costo_fob_me_ajus").ToString = "", "NULL", dr("costo_fob_me_ajus")) & _
                                         ",costo_unit_local_ajus=" & IIf(dr("costo_unit_local_ajus").ToString = "", "NULL", dr("costo_unit_local_ajus")) & _
                                         ",costo_unit_me_ajus=" & IIf(dr("costo_unit_me_ajus").ToString = "", "NULL", dr("costo_unit_me_ajus")) & _
                                         ",flag_core=" & AgregarParametro(parametros, dr("flag_core").ToString) & _
                                         ",lifecycle=" & AgregarParametro(parametros, dr("lifecycle").ToString) & _
                                         ",ranking_vta_color=" & AgregarParametro(parametros, dr("ranking_vta_color").ToString) & _
                                         ",mesa=" & AgregarParametro(parametros, dr("mesa").ToString) & _
                                         ",evento=" & AgregarParametro(parametros, dr("evento").ToString) & _
                                         ",pvp=" & IIf(dr("pvp").ToString = "", "NULL", dr("pvp")) & _
                                         ",porcentaje_imu=" & IIf(dr("porcentaje_imu").ToString = "", "NULL", dr("porcentaje_imu")) & _
                                         ",porcentaje_dscto=" & IIf(dr("porcentaje_dscto").ToString = "", "NULL", dr("porcentaje_dscto")) & _
                                         ",porcentaje_prom=" & IIf(dr("porcentaje_prom").ToString = "", "NULL", dr("porcentaje_prom")) & _
                                         ",porcentaje_gm_sb=" & IIf(dr("porcentaje_gm_sb").ToString = "", "NULL", dr("porcentaje_gm_sb")) & _
                                         ",vta_retail=" & IIf(dr("vta_retail").ToString = "", "NULL", dr("vta_retail")) & _
                                         ",vta_neta_sell_out=" & IIf(dr("vta_neta_sell_out").ToString = "", "NULL", dr("vta_neta_sell_out")) & _
                                         ",vta_costo=" & IIf(dr("vta_costo").ToString = "", "NULL", dr("vta_costo")) & _
                                         ",contribucion=" & IIf(dr("contribucion").ToString = "", "NULL", dr("contribucion")) & _
                                         ",tallas=" & AgregarParametro(parametros, dr("tallas").ToString) & _
                                         ",curva=" & AgregarParametro(parametros, dr("curva").ToString) & _
                                         ",talla1=" & IIf(dr("talla1").ToString = "", "NULL", dr("talla1")) & _
                                         ",talla2=" & IIf(dr("talla2").ToString = "", "NULL", dr("talla2")) & _
                                         ",talla3=" & IIf(dr("talla3").ToString = "", "NULL", dr("talla3")) & _
                                         ",talla4=" & IIf(dr("talla4").ToString = "", "NULL", dr("talla4")) & _
                                         ",talla5=" & IIf(dr("talla5").ToString = "", "NULL", dr("talla5")) & _
                                         ",talla6=" & IIf(dr("talla6").ToString = "", "NULL", dr("talla6")) & _
                                         ",talla7=" & IIf(dr("talla7").ToString = "", "NULL", dr("talla7")) & _
                                         ",unds1=" & IIf(dr("unds1").ToString = "", "NULL", dr("unds1")) & _
                                         ",unds2=" & IIf(dr("unds2").ToString = "", "NULL", dr("unds2")) & _
                                         ",unds3=" & IIf(dr("unds3").ToString = "", "NULL", dr("unds3")) & _
                                         ",unds4=" & IIf(dr("unds4").ToString = "", "NULL", dr("unds4")) & _
                                         ",unds5=" & IIf(dr("unds5").ToString = "", "NULL", dr("unds5")) & _
                                         ",unds6=" & IIf(dr("unds6").ToString = "", "NULL", dr("unds6")) & _
                                         ",unds7=" & IIf(dr("unds7").ToString = "", "NULL", dr("unds7")) & _
                                         ",unds_x_curva=" & IIf(dr("unds_x_curva").ToString = "", "NULL", dr("unds_x_curva")) & _
                                         ",curva_cluster_a=" & IIf(dr("curva_cluster_a").ToString = "", "NULL", dr("curva_cluster_a")) & _
                                         ",curva_cluster_b=" & IIf(dr("curva_cluster_b").ToString = "", "NULL", dr("curva_cluster_b")) & _
                                         ",curva_cluster_c=" & IIf(dr("curva_cluster_c").ToString = "", "NULL", dr("curva_cluster_c")) & _
                                         ",curva_tradicional=" & IIf(dr("curva_tradicional").ToString = "", "NULL", dr("curva_tradicional")) & _
                                         ",curva_txd=" & IIf(dr("curva_txd").ToString = "", "NULL", dr("curva_txd")) & _
                                         ",dist_cluster_a=" & IIf(dr("dist_cluster_a").ToString = "", "NULL", dr("dist_cluster_a")) & _
                                         ",dist_cluster_b=" & IIf(dr("dist_cluster_b").ToString = "", "NULL", dr("dist_cluster_b")) & _
                                         ",dist_cluster_c=" & IIf(dr("dist_cluster_c").ToString = "", "NULL", dr("dist_cluster_c")) & _
                                         ",dist_tradicional=" & IIf(dr("dist_tradicional").ToString = "", "NULL", dr("dist_tradicional")) & _
                                         ",dist_txd=" & IIf(dr("dist_txd").ToString = "", "NULL", dr("dist_txd")) & _
                                         ",unid_cluster_a=" & IIf(dr("unid_cluster_a").ToString = "", "NULL", dr("unid_cluster_a")) & _
                                         ",unid_cluster_b=" & IIf(dr("unid_cluster_b").ToString = "", "NULL", dr("unid_cluster_b")) & _
                                         ",unid_cluster_c=" & IIf(dr("unid_cluster_c").ToString = "", "NULL", dr("unid_cluster_c")) & _
                                         ",unid_tradicional=" & IIf(dr("unid_tradicional").ToString = "", "NULL", dr("unid_tradicional")) & _
                                         ",unid_txd=" & IIf(dr("unid_txd").ToString = "", "NULL", dr("unid_txd")) & _
                                         ",unds_totales=" & IIf(dr("unds_totales").ToString = "", "NULL", dr("unds_totales")) & _
                                         ",boutique_a=" & IIf(dr("boutique_a").ToString = "", "NULL", dr("boutique_a")) & _
                                         ",boutique_b=" & IIf(dr("boutique_b").ToString = "", "NULL", dr("boutique_b")) & _
                                         ",boutique_c=" & IIf(dr("boutique_c").ToString = "", "NULL", dr("boutique_c")) & _
                                         ",txd_a=" & IIf(dr("txd_a").ToString = "", "NULL", dr("txd_a")) & _
                                         ",txd_b=" & IIf(dr("txd_b").ToString = "", "NULL", dr("txd_b")) & _
                                         ",mes_activacion=" & AgregarParametro(parametros, dr("mes_activacion").ToString) & _
                                         ",fechatienda=" & IIf(dr("fechatienda").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("fechatienda")) & "'") & _
                                         ",fecha_plan=" & IIf(dr("fecha_plan").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("fecha_plan")) & "'") & _
                                         ",fecha_ajustada=" & IIf(dr("fecha_ajustada").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("fecha_ajustada")) & "'") & _
                                         ",fecha_compra_oc=" & IIf(dr("fecha_compra_oc").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("fecha_compra_oc")) & "'") & _
                                         ",fecha_ampliada=" & IIf(dr("fecha_ampliada").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("fecha_ampliada")) & "'") & _
                                         ",embarque=" & IIf(dr("embarque").ToString = "01/01/1900 12:00:00 a.m.", "NULL", "'" & MiFecha(dr("embarque")) & "'") & _
                                         ",detalle_lote=" & AgregarParametro(parametros, If(dr("detalle_lote").ToString = "", CObj(DBNull.Value), dr("detalle_lote").ToString)) & _
                                         ",metros=" & IIf(dr("metros").ToString = "", "NULL", dr("metros")) & _
                                         ",costo=" & IIf(dr("costo").ToString = "", "NULL", dr("costo")) & _
                                         ",idcanal=" & dr("idcanal") & _
                                         ",idcliente=" & IIf(dr("idcliente").ToString = "", "NULL", dr("idcliente")) & _
                                         ",codigo_marca=" & dr("codigo_marca") & _
                                         ",idtemporada=" & dr("idtemporada") & _
                                         ",idcategoria=" & dr("idcategoria") & _
                                         ",idsubcategoria=" & IIf(dr("idsubcategoria").ToString = "", "NULL", dr("idsubcategoria")) & _
                                         ",idsublinea=" & IIf(dr("idsublinea").ToString = "", "NULL", dr("idsublinea")) & _
                                         ",idmaterial=" & IIf(dr("idmaterial").ToString = "", "NULL", dr("idmaterial")) & _
                                         ",idcolor=" & IIf(dr("idcolor").ToString = "", "NULL", dr("idcolor")) & _
                                         ",idtipotrabajo=" & IIf(dr("idtipotrabajo").ToString = "", "NULL", dr("idtipotrabajo")) & _
                                         ",idlinea=" & IIf(dr("idlinea").ToString = "", "NULL", dr("idlinea")) & _
                                         ",idproveedor=" & IIf(dr("idproveedor").ToString = "", "NULL", dr("idproveedor")) & _
                                         ",idalmacen=" & IIf(dr("idalmacen").ToString = "", "NULL", dr("idalmacen")) & _
                                                  ",usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                                                  "'" & _
                                                  ",fecha_actualizacion ='" & MiFecha(Date.Now) & _
                                                  "'  " & _
                                                  ",idmes_activacion=" & IIf(dr("idmes_activacion").ToString = "", "NULL", dr("idmes_activacion")) & _
                                                  ",color=" & AgregarParametro(parametros, If(dr("color").ToString = "", CObj(DBNull.Value), dr("color").ToString)) & _
                                                  ",canal=" & AgregarParametro(parametros, If(dr("canal").ToString = "", CObj(DBNull.Value), dr("canal").ToString)) & _
                                                  " WHERE idplan=" & dr("idplan") & _
                                                  " and idplan_ba =" & dr("idplan_ba") & _
                                                  "; "
                            End If
                        End If

                        ' SQL Server accepts at most 2100 parameters per request. One row adds at
                        ' most 17 parameters in an UPDATE and 18 in an INSERT, so flushing once
                        ' the count passes 2000 keeps every batch at 2018 or fewer.
                        If parametros.Count > 2000 Then
                            filas += EjecutarLote(db, CadenaSQL, parametros, tx)
                            CadenaSQL = ""
                        End If
                    Next

                    ' Added rows are inserted as new phase-1 rows: flag_orden_compra 'N',
                    ' descripcion_ba 'FASE', codigo_estado '01' and fase 1. Both users come from
                    ' usuario_id and both timestamps from the current time. Text values go through
                    ' parameters; numbers and dates are concatenated as in the updates.
                    For Each dr As DataRow In TBPlanBA.Select("", "", DataViewRowState.Added)

                        CadenaSQL = CadenaSQL & " INSERT INTO plan_detalle (" & _
                                      " coleccion, codigo_padre, nombre_estilo, descripcion, raya_print_solido, origen, nro_pi, costo_fob_me_plan" & _
                                      ", costo_unit_local_plan, costo_unit_me_plan, costo_fob_me_ajus, costo_unit_local_ajus, costo_unit_me_ajus" & _
                                      ", costo_fob_me_neg, costo_unit_local_neg, costo_unit_me_neg, flag_core, lifecycle, ranking_vta_color, mesa" & _
                                      ", evento, pvp, porcentaje_imu, porcentaje_dscto, porcentaje_prom, porcentaje_gm_sb, vta_retail, vta_neta_sell_out" & _
                                      ", vta_costo, contribucion, tallas, curva, talla1, talla2, talla3, talla4, talla5, talla6, talla7, unds1, unds2" & _
                                      ", unds3, unds4, unds5, unds6, unds7, unds_x_curva, curva_cluster_a, curva_cluster_b, curva_cluster_c, curva_tradicional" & _
                                      ", curva_txd, dist_cluster_a, dist_cluster_b, dist_cluster_c, dist_tradicional, dist_txd, unid_cluster_a" & _
                                      ", unid_cluster_b, unid_cluster_c, unid_tradicional, unid_txd, unds_totales, boutique_a, boutique_b, boutique_c" & _
                                      ", txd_a, txd_b, mes_activacion, fechatienda, fecha_plan, fecha_ajustada, fecha_compra_oc, fecha_ampliada, embarque" & _
                                      ", detalle_lote, metros, costo, costo_fob_me_real, costo_unit_mn_real,  idplan, idcanal, idcliente, codigo_marca" & _
                                      ", idtemporada, idcategoria, idsubcategoria, idsublinea, idmaterial, idcolor, idtipotrabajo, idtalla, idlinea" & _
                                      ", idproveedor, idalmacen, flag_orden_compra, descripcion_ba, codigo_estado, idauditoria, fase, usuario_creacion" & _
                                      ", usuario_actualizacion, fecha_creacion, fecha_actualizacion ,idmes_activacion, color, canal) " & _
                                      " VALUES (" & AgregarParametro(parametros, dr("coleccion").ToString) & "," & AgregarParametro(parametros, dr("codigo_padre").ToString) & "," & AgregarParametro(parametros, dr("nombre_estilo").ToString) & "," & AgregarParametro(parametros, dr("descripcion").ToString) & "," & AgregarParametro(parametros, dr("raya_print_solido").ToString) & "," & AgregarParametro(parametros, dr("origen").ToString) & "," & AgregarParametro(parametros, dr("nro_pi").ToString) & "," & _
                                        IIf(dr("costo_fob_me_plan").ToString = "", "NULL", dr("costo_fob_me_plan")) & _
                                        "," & IIf(dr("costo_unit_local_plan").ToString = "", "NULL", dr("costo_unit_local_plan")) & _
                                        "," & IIf(dr("costo_unit_me_plan").ToString = "", "NULL", dr("costo_unit_me_plan")) & _
                                        "," & IIf(dr("costo_fob_me_ajus").ToString = "", "NULL", dr("costo_fob_me_ajus")) & _
                                        "," & IIf(dr("costo_unit_local_ajus").ToString = "", "NULL", dr("costo_unit_local_ajus")) & _
                                        "," & IIf(dr("costo_unit_me_ajus").ToString = "", "NULL", dr("costo_unit_me_ajus")) & _
                                        "," & IIf(dr("costo_fob_me_neg").ToString = "", "NULL", dr("costo_fob_me_neg")) & _
                                        "," & IIf(dr("costo_unit_local_neg").ToString = "", "NULL", dr("costo_unit_local_neg")) & _
                                        "," & IIf(dr("costo_unit_me_neg").ToString = "", "NULL", dr("costo_unit_me_neg")) & "," & _
                                        AgregarParametro(parametros, dr("flag_core").ToString) & "," & _
                                        AgregarParametro(parametros, dr("lifecycle").ToString) & "," & _
                                        AgregarParametro(parametros, dr("ranking_vta_color").ToString) & "," & _
                                        AgregarParametro(parametros, dr("mesa").ToString) & "," & _
                                        AgregarParametro(parametros, dr("evento").ToString) & "," & _
                                        IIf(dr("pvp").ToString = "", "NULL", dr("pvp")) & _
                                        "," & IIf(dr("porcentaje_imu").ToString = "", "NULL", dr("porcentaje_imu")) & _
                                        "," & IIf(dr("porcentaje_dscto").ToString = "", "NULL", dr("porcentaje_dscto")) & _
                                        "," & IIf(dr("porcentaje_prom").ToString = "", "NULL", dr("porcentaje_prom")) & _
                                        "," & IIf(dr("porcentaje_gm_sb").ToString = "", "NULL", dr("porcentaje_gm_sb")) & _
                                        "," & IIf(dr("vta_retail").ToString = "", "NULL", dr("vta_retail")) & _
                                        "," & IIf(dr("vta_neta_sell_out").ToString = "", "NULL", dr("vta_neta_sell_out")) & _
                                        ", " & IIf(dr("vta_costo").ToString = "", "NULL", dr("vta_costo")) & _
                                        "," & IIf(dr("contribucion").ToString = "", "NULL", dr("contribucion")) & "," & _
                                        AgregarParametro(parametros, dr("tallas").ToString) & "," & _
                                        AgregarParametro(parametros, dr("curva").ToString) & "," & _
                                        IIf(dr("talla1").ToString = "", "NULL", dr("talla1")) & _
                                        "," & IIf(dr("talla2").ToString = "", "NULL", dr("talla2")) & _
                                        "," & IIf(dr("talla3").ToString = "", "NULL", dr("talla3")) & _
                                        "," & IIf(dr("talla4").ToString = "", "NULL", dr("talla4")) & _
                                        "," & IIf(dr("talla5").ToString = "", "NULL", dr("talla5")) & _
                                        "," & IIf(dr("talla6").ToString = "", "NULL", dr("talla6")) & _
                                        "," & IIf(dr("talla7").ToString = "", "NULL", dr("talla7")) & _
                                        "," & IIf(dr("unds1").ToString = "", "NULL", dr("unds1")) & _
                                        "," & IIf(dr("unds2").ToString = "", "NULL", dr("unds2")) & _
                                        ", " & IIf(dr("unds3").ToString = "", "NULL", dr("unds3")) & _
                                        "," & IIf(dr("unds4").ToString = "", "NULL", dr("unds4")) & _
                                        "," & IIf(dr("unds5").ToString = "", "NULL", dr("unds5")) & _
                                        "," & IIf(dr("unds6").ToString = "", "NULL", dr("unds6")) & _
                                        "," & IIf(dr("unds7").ToString = "", "NULL", dr("unds7")) & _
                                        "," & IIf(dr("unds_x_curva").ToString = "", "NULL", dr("unds_x_curva")) & _
                                        "," & IIf(dr("curva_cluster_a").ToString = "", "NULL", dr("curva_cluster_a")) & _
                                        "," & IIf(dr("curva_cluster_b").ToString = "", "NULL", dr("curva_cluster_b")) & _
                                        "," & IIf(dr("curva_cluster_c").ToString = "", "NULL", dr("curva_cluster_C")) & _
                                        "," & IIf(dr("curva_tradicional").ToString = "", "NULL", dr("curva_tradicional")) & _
                                        ", " & IIf(dr("curva_txd").ToString = "", "NULL", dr("curva_txd")) & _
                                        "," & IIf(dr("dist_cluster_a").ToString = "", "NULL", dr("dist_cluster_a")) & _
                                        "," & IIf(dr("dist_cluster_b").ToString = "", "NULL", dr("dist_cluster_b")) & _
                                        "," & IIf(dr("dist_cluster_c").ToString = "", "NULL", dr("dist_cluster_c")) & _
                                        "," & IIf(dr("dist_tradicional").ToString = "", "NULL", dr("dist_tradicional")) & _
                                        "," & IIf(dr("dist_txd").ToString = "", "NULL", dr("dist_txd")) & _
                                        "," & IIf(dr("unid_cluster_a").ToString = "", "NULL", dr("unid_cluster_a")) & _
                                        ", " & IIf(dr("unid_cluster_b").ToString = "", "NULL", dr("unid_cluster_b")) & _
                                        "," & IIf(dr("unid_cluster_c").ToString = "", "NULL", dr("unid_cluster_c")) & _
                                        "," & IIf(dr("unid_tradicional").ToString = "", "NULL", dr("unid_tradicional")) & _
                                        "," & IIf(dr("unid_txd").ToString = "", "NULL", dr("unid_txd")) & _
                                        "," & IIf(dr("unds_totales").ToString = "", "NULL", dr("unds_totales")) & _
                                        "," & IIf(dr("boutique_a").ToString = "", "NULL", dr("boutique_a")) & _
                                        "," & IIf(dr("boutique_b").ToString = "", "NULL", dr("boutique_b")) & _
                                        "," & IIf(dr("boutique_c").ToString = "", "NULL", dr("boutique_c")) & ", " & _
                                        IIf(dr("txd_a").ToString = "", "NULL", dr("txd_a")) & _
                                        "," & IIf(dr("txd_b").ToString = "", "NULL", dr("txd_b")) & "," & _
                                        AgregarParametro(parametros, dr("mes_activacion").ToString) & "," & _
                                        IIf(dr("fechatienda").ToString = "", "NULL", "'" & MiFecha(IIf(dr("fechatienda").ToString = "", "01/01/1900 12:00:00 a.m.", dr("fechatienda"))) & "'") & "," & _
                                        IIf(dr("fecha_plan").ToString = "", "NULL", "'" & MiFecha(IIf(dr("fecha_plan").ToString = "", "01/01/1900 12:00:00 a.m.", dr("fecha_plan"))) & "'") & "," & _
                                        IIf(dr("fecha_ajustada").ToString = "", "NULL", "'" & MiFecha(IIf(dr("fecha_ajustada").ToString = "", "01/01/1900 12:00:00 a.m.", dr("fecha_ajustada"))) & "'") & "," & _
                                        IIf(dr("fecha_compra_oc").ToString = "", "NULL", "'" & MiFecha(IIf(dr("fecha_compra_oc").ToString = "", "01/01/1900 12:00:00 a.m.", dr("fecha_compra_oc"))) & "'") & "," & _
                                        IIf(dr("fecha_ampliada").ToString = "", "NULL", "'" & MiFecha(IIf(dr("fecha_ampliada").ToString = "", "01/01/1900 12:00:00 a.m.", dr("fecha_ampliada"))) & "'") & "," & _
                                        IIf(dr("embarque").ToString = "", "NULL", "'" & MiFecha(IIf(dr("embarque").ToString = "", "01/01/1900 12:00:00 a.m.", dr("embarque"))) & "'") & ", " & _
                                        AgregarParametro(parametros, If(dr("detalle_lote").ToString = "", CObj(DBNull.Value), dr("detalle_lote").ToString)) & "," & _
                                        IIf(dr("metros").ToString = "", "NULL", dr("metros")) & "," & _
                                        IIf(dr("costo").ToString = "", "NULL", dr("costo")) & "," & _
                                        IIf(dr("costo_fob_me_real").ToString = "", "NULL", dr("costo_fob_me_real")) & "," & _
                                        IIf(dr("costo_unit_mn_real").ToString = "", "NULL", dr("costo_unit_mn_real")) & "," & dr("idplan") & "," & _
                                        IIf(dr("idcanal").ToString = "", "NULL", dr("idcanal")) & "," & _
                                        IIf(dr("idcliente").ToString = "", "NULL", dr("idcliente")) & "," & _
                                        IIf(dr("codigo_marca").ToString = "", "NULL", dr("codigo_marca")) & ", " & _
                                        IIf(dr("idtemporada").ToString = "", "NULL", dr("idtemporada")) & "," & _
                                        IIf(dr("idcategoria").ToString = "", "NULL", dr("idcategoria")) & "," & _
                                        IIf(dr("idsubcategoria").ToString = "", "NULL", dr("idsubcategoria")) & "," & _
                                        IIf(dr("idsublinea").ToString = "", "NULL", dr("idsublinea")) & "," & _
                                        IIf(dr("idmaterial").ToString = "", "NULL", dr("idmaterial")) & "," & _
                                        IIf(dr("idcolor").ToString = "", "NULL", dr("idcolor")) & "," & _
                                        IIf(dr("idtipotrabajo").ToString = "", "NULL", dr("idtipotrabajo")) & "," & _
                                        IIf(dr("idtalla").ToString = "", "NULL", dr("idtalla")) & "," & _
                                        IIf(dr("idlinea").ToString = "", "NULL", dr("idlinea")) & ", " & _
                                        IIf(dr("idproveedor").ToString = "", "NULL", dr("idproveedor")) & "," & _
                                        IIf(dr("idalmacen").ToString = "", "NULL", dr("idalmacen")) & ",'N','FASE','01',"
                        ' The second half of the VALUES list is appended separately but forms part
                        ' of the same INSERT statement, which closes with ");" so the next
                        ' statement can follow in the batch.
                        CadenaSQL = CadenaSQL & IIf(dr("idauditoria").ToString = "", "NULL", dr("idauditoria")) & ",1,'" & _
                                        ConfigurationManager.AppSettings("usuario_id") & "','" & _
                                        ConfigurationManager.AppSettings("usuario_id") & "','" & _
                                         MiFecha(Date.Now) & "','" & _
                                         MiFecha(Date.Now) & "'," & _
                                         IIf(dr("idmes_activacion").ToString = "", "NULL", dr("idmes_activacion")) & "," & _
                                         AgregarParametro(parametros, dr("color").ToString) & "," & _
                                         AgregarParametro(parametros, dr("canal").ToString) & ");"

                        ' Same flush as after the updates. A batch may hold UPDATEs and INSERTs
                        ' together, since flushing happens only once the parameter count passes
                        ' 2000.
                        If parametros.Count > 2000 Then
                            filas += EjecutarLote(db, CadenaSQL, parametros, tx)
                            CadenaSQL = ""
                        End If
                    Next

                    ' Every id is run through Integer.Parse and the list is rebuilt from the
                    ' parsed numbers. "3, 4" becomes "3,4", while an empty or non-numeric item
                    ' such as the trailing comma in "3,4," throws and rolls back. The DELETE
                    ' matches on idplan_ba alone, not on the plan.
                    If idEliminadas <> "" Then
                        Dim ids As New List(Of String)
                        For Each id As String In idEliminadas.Split(","c)
                            ids.Add(Integer.Parse(id.Trim()).ToString())
                        Next
                        CadenaSQL = CadenaSQL & " delete from plan_detalle   WHERE idplan_ba in (" & String.Join(",", ids) & "); "
                    End If


                    ' The last partial batch, which includes any DELETE, runs here. The
                    ' affected-row counts of all batches add up in filas.
                    If CadenaSQL <> "" Then
                        filas += EjecutarLote(db, CadenaSQL, parametros, tx)
                    End If

                    ' When nothing was affected, for example because every audit call failed and
                    ' there were no inserts or deletes, the transaction is rolled back. The audit
                    ' movements written in it are undone too, and False is returned.
                    If filas > 0 Then
                        tx.Commit()
                        Return True
                    End If

                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Shared Function AgregarParametro(ByVal parametros As List(Of SqlParameter), ByVal valor As Object) As String
        Dim nombre As String = "@p" & parametros.Count.ToString()
        parametros.Add(New SqlParameter(nombre, If(valor, DBNull.Value)))
        Return nombre
    End Function

    Private Shared Function EjecutarLote(ByVal db As SqlDatabase, ByVal sql As String, ByVal parametros As List(Of SqlParameter), ByVal tx As DbTransaction) As Integer
        Dim cmdLote As DbCommand = db.GetSqlStringCommand(sql)
        cmdLote.CommandTimeout = 100000000
        cmdLote.Parameters.AddRange(parametros.ToArray())
        parametros.Clear()
        Return db.ExecuteNonQuery(cmdLote, tx)
    End Function

    ''' <summary>
    ''' Sets idorden on every detail row whose idplan_ba is in filtro, a comma-separated id list
    ''' placed inside IN ( ... ), and stamps the update user and time. Returns True when at least
    ''' one row changed; with no match it rolls back and returns False.
    ''' </summary>
    Public Function ActualizarIdOrden(ByVal filtro As String, ByVal idOrden As Integer) As Boolean
        Dim cmd As DbCommand
        Dim CadenaSQL = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using TrxScope As DbConnection = db.CreateConnection
                TrxScope.Open()
                Dim tx As DbTransaction = TrxScope.BeginTransaction
                Try
                    CadenaSQL = "UPDATE plan_detalle SET  idorden =" & idOrden & _
                              ",usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & _
                              "',fecha_actualizacion ='" & MiFecha(Date.Now) & _
                              "'  " & _
                              " WHERE idplan_ba in(" & filtro & ") ; "

                    cmd = db.GetSqlStringCommand(CadenaSQL)
                    cmd.CommandTimeout = 100000000
                    Dim res As Boolean = db.ExecuteNonQuery(cmd, tx) > 0
                    If res Then

                        tx.Commit()

                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
