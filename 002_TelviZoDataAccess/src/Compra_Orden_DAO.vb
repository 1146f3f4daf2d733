Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Compra_Orden_DAO

    ''' <summary>
    ''' Returns the header of each purchase order that has at least one detail line for the given
    ''' solicitud id and product code. The WHERE clause tests columns of b, so headers with no
    ''' matching detail row drop out even though the joins are LEFT. DISTINCT folds an order with
    ''' several matching lines into one row: two lines with the same idsolicitud and codigo_producto
    ''' still give one header row.
    ''' </summary>
    Public Shared Function listaCabeceraPorSC(ByVal idsolicitud As Integer, ByVal codigo_producto As String) As System.Data.DataTable
        Dim sCommand As String = "select distinct a.idorden,numero_orden,fecha_emision,observacion,c.estado from compras_orden_cabecera a " & _
                                 "left join compras_orden_detalle b on a.idorden=b.idorden " & _
                                 "left join m_estados c on a.codigo_estado=c.codigo_estado where b.idsolicitud=@1 and b.codigo_producto=@2"

        ' The connection comes from General.Conexion(). ExecuteDataSet runs the command and fills
        ' a DataSet, and only its first table is returned.
        Dim oDatabase As New SqlDatabase(General.Conexion())
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(sCommand)
        Try
            ' CommandTimeout is measured in seconds, so this value sets no practical limit on how
            ' long the query may run.
            oDbCommand.CommandTimeout = 100000000
            ' Both values go in as typed parameters rather than being spliced into the text. The
            ' VarChar parameter has no size, so the provider takes it from the value.
            oDbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            oDbCommand.Parameters("@1").Value = idsolicitud
            oDbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            oDbCommand.Parameters("@2").Value = codigo_producto
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is passed on. Callers receive a plain Exception, without the
            ' original exception type, inner exception or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a single ad hoc SELECT of order headers by appending column expressions one after
    ''' another, then the FROM and joins, then optional date and caller filters, and finally an
    ''' ORDER BY on numero_orden. Each appended piece must start with a comma or space so the text
    ''' still joins up correctly.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        ' dias_restantes counts whole days from now until fecha_entrega and clamps past dates to
        ' zero. A delivery 3 days ago gives -3, which becomes 0; a delivery 5 days ahead gives 5.
        Dim sCommand As String = "SELECT a.titulo_uso,a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end) ," & _
                                 "a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado,a.observacion,(dbo.FormatNum(a.numero_orden,'000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,"

        sCommand &= "(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WITH(NOLOCK) WHERE a.idorden=g.idorden) AS cantidad,"

        ' importe_soles keeps importe_total when codigo_moneda is '01' and otherwise multiplies it
        ' by tipo_cambio. A zero rate counts as 1. Example: total 100, code '02', rate 3.5 gives
        ' 350; with rate 0 it gives 100. importe_dolares does the reverse and divides when the
        ' code is '01', and the same zero guard prevents division by zero.
        sCommand &= "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WITH(NOLOCK) WHERE a.idorden=h.idorden) AS cantidad_atendida,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," &
                    "importe_dolares=CASE WHEN a.codigo_moneda<>'01'                      THEN a.importe_total ELSE a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "

        ' usuario and idusuario come from two separate TOP 1 subqueries with identical filters: a
        ' movement with IDESTADO=1 for the order's idauditoria. One returns the user's name and
        ' the other the user's code.
        sCommand = sCommand & ",usuario = (select top 1 sux.nombre from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "
        sCommand = sCommand & ",idusuario = (select top 1 sux.codigo_usuario from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "

        ' aprobador is the name of usuario_aprobacion. When that is NULL, it falls back to a
        ' level-1 codigo_usuario from an approval tray whose iddocumento is this order, so the
        ' column can hold either a name or a user code.
        sCommand = sCommand & ",aprobador=isnull((select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobacion ),(select top 1 codigo_usuario from bandeja_aprobacion_detalle with (nolock) where nivel = 1 and idbandeja in ( select idbandeja from bandeja_aprobacion_cabecera with (nolock) where iddocumento = a.IDORDEN) )) "
        ' Only m_area_trabajo rows with codigo_estado '01' are used for the description. Otherwise
        ' the column is NULL.
        sCommand = sCommand & ",area_trabajo= (select top 1 descripcion from m_area_trabajo WITH(NOLOCK) where area_trabajo=a.area_trabajo and codigo_estado='01')"
        sCommand = sCommand & ",isnull(flag_comparativo,'N') as flag_comparativo,a.codigo_moneda,isnull(a.idbandeja,0) as idbandeja "
        ' flag_ppto defaults to 'N' when NULL. The budget approver is resolved to a name through
        ' sys_usuarios.
        sCommand = sCommand & ",isnull(flag_ppto,'N') as flag_ppto,usuario_aprobador_ppto=(select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobador_ppto) "
        ' mes_gasto values 1 to 12 become Spanish month names. Any other value, including NULL,
        ' falls through the CASE and yields NULL.
        sCommand = sCommand & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end "
        sCommand = sCommand & ",obs_cerrado "
        sCommand = sCommand & ",obs_rechazado "
        sCommand = sCommand & ",obs_atendido "
        ' The tax columns use the same conversion and zero-rate guard as the totals.
        sCommand = sCommand & ",impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto *  (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
        ' Unlike importe_dolares, which tests <> '01', this keeps the raw tax only when the code
        ' is '02'. Any other code, including '01', is divided by the rate.
        sCommand = sCommand & ",impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE  a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
        sCommand = sCommand & ",proyecto "
        ' A NULL codigo_documento is looked up as '013' when fetching the document abbreviation.
        sCommand = sCommand & ",tipo_documento=(select top 1 abreviado from documentos WITH(NOLOCK) where codigo_documento=isnull(a.codigo_documento,'013')) "
        sCommand = sCommand & ",local_exterior "
        sCommand = sCommand & ",a.codigo_documento "
        sCommand = sCommand & ",a.tipo_cambio "
        sCommand = sCommand & ",a.flag_predistribuida "  ' 20150701 / PED
        ' IdOrden_Origen is also resolved to the formatted number of that origin order. When there
        ' is no origin, it yields an empty string instead of NULL.
        sCommand = sCommand & ",a.IdOrden_Origen "  ' 20150704 / PED
        '---BUSCANDO EL NUMERO DE ORDEN ORIGEN --->20150706
        sCommand = sCommand & ",NroOrdenOrigen =  isnull((select dbo.FormatNum(cb.numero_orden,'000000') from compras_orden_cabecera cb WITH(NOLOCK) where  cb.IdOrden = a.IdOrden_Origen ),'') "
        '---FIN
        sCommand = sCommand & ",a.flag_sin_interface  "  ' 20151019
        'idproveedor - 20151119
        sCommand = sCommand & ",a.idpersona  "  ' 20151019
        ' A NULL flag_complementaria is reported as 'N', which matches how
        ' Listar_Todos_Cabecera_Impo separates its two branches.
        sCommand = sCommand & ", isnull(a.flag_complementaria,'N') as flag_complementaria "
        sCommand = sCommand & ",a.solicitante  " ' 20170908

        '***********************criterios nuevos para el multiproveedor***************
        sCommand = sCommand & ",idalmacen = ( select top 1 idalmacen from compras_orden_detalle idcod with (nolock) where idcod.idorden = a.idorden )  "
        ' idalmacen and almacen each come from their own TOP 1 over the order's detail lines. An
        ' order with no detail lines gets NULL in both.
        sCommand = sCommand & ",almacen=(select top 1 alm.abreviado from compras_orden_detalle idcod with (nolock) inner join almacenes alm with (nolock) on alm.idalmacen=idcod.idalmacen where idcod.idorden = a.idorden) "
        ' importe_sin_igv is simply the stored subtotal and is not recomputed from the lines.
        sCommand = sCommand & ",importe_sin_igv=a.importe_subtotal "

        ' A NULL flag_enviado_dinet is reported as 'N'.
        sCommand = sCommand & ", isnull(a.flag_enviado_dinet,'N') as flag_enviado_dinet"

        'PED
        sCommand = sCommand & ", porcentaje, idtipo_costeo_importacion, idtipo_embarque  " ' 20160324

        ' These sums wrap SUM in ISNULL, so an order with no detail lines shows 0.0 here, while
        ' the earlier cantidad column shows NULL for the same order.
        sCommand = sCommand & ", (select isnull(sum(cantidad),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_solicitada "
        sCommand = sCommand & ", (select isnull(sum(cantidad_atendida),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_recepcionada "

        ' porcentaje was already selected raw above. This adds it again with NULL replaced by 0,
        ' so the result has two columns built from the same field.
        sCommand = sCommand & ", isnull(a.porcentaje,0) as porcentaje " ' 20160324 - ADUANAS

        ' Every join is LEFT, so an order stays in the result even without a matching person,
        ' currency, state, project or audit row. The am join takes only the lowest secuencia with
        ' idestado=1. WHERE 1=1 lets each later condition start with AND. The company comes from
        ' the idempresa app setting.
        sCommand = sCommand & "FROM compras_orden_cabecera a WITH(NOLOCK) " & _
                  "LEFT JOIN m_personas b WITH(NOLOCK) ON a.idpersona=b.idpersona " & _
                  "LEFT JOIN m_moneda d WITH(NOLOCK) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados f WITH(NOLOCK) ON a.codigo_estado=f.codigo_estado " & _
                  "left join proyectos e WITH(NOLOCK) on a.idproyecto = e.idproyecto " & _
                  "LEFT JOIN auditoria_movimientos am WITH(NOLOCK) on a.idauditoria = am.idauditoria and  am.idestado=1 and am.secuencia=(select min(secuencia) from auditoria_movimientos WITH(NOLOCK) where idauditoria=a.idauditoria and idestado=1) " & _
                  "LEft JOIN sys_usuarios su WITH(NOLOCK) on su.codigo_usuario=am.usuario " & _
                  "WHERE 1=1 and a.idempresa = ' " & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "
        ' A Date compared with Nothing tests for the default value. The range filter applies only
        ' when both dates are set. The end bound moves to 23:59 of Fecha_Fin's day so orders later
        ' that day are included.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            sCommand = sCommand & "AND a.fecha_emision BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is pasted in verbatim after AND, so it must be a complete SQL condition that uses
        ' the table aliases above. In VB an empty or Nothing string fails this test and adds
        ' nothing.
        If Filtro <> "" Then
            sCommand = sCommand & "AND " & Filtro
        End If
        ' The leading space keeps ORDER BY separate from whatever text Filtro ends with.
        sCommand = sCommand & " order by a.numero_orden asc"


        ' Runs the assembled text with no parameters. Every value has already been embedded in the
        ' string.
        Dim oDatabase As New SqlDatabase(General.Conexion())
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(sCommand)
        Try
            ' The same effectively unbounded timeout is used as in listaCabeceraPorSC.
            oDbCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
        Catch ex As Exception
            ' The original exception is reduced to its message, as in the other methods.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns non-complementary order headers, excluding the orders already listed in dtCompras.
    ''' When dtCompras has rows, it also UNION ALLs the complementary orders whose origin is one of
    ''' those listed orders. Example: dtCompras ids 10 and 12 give comas "10,12". The first branch
    ''' excludes 10 and 12, and the second adds complementary orders with IdOrden_Origen 10 or 12.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_Impo(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String, ByVal dtCompras As DataTable) As DataTable
        Dim sCommand As String = ""
        Dim comas As String = ""
        ' x is late bound, and x("idorden") reads that column of each DataRow. Each value is
        ' concatenated as text into an IN list, so it must render as a valid SQL literal. An empty
        ' table leaves comas empty, and dtCompras must not be Nothing.
        For Each x In dtCompras.Rows
            ' The first id is added without a leading comma and every later one with a comma,
            ' giving "10,12" rather than ",10,12".
            If comas = "" Then
                comas = comas & x("idorden")
            Else
                comas = comas & "," & x("idorden")
            End If
        Next

        ' Same column list as Listar_Todos_Cabecera, minus flag_enviado_dinet and the second
        ' porcentaje. This list must stay identical, in count, order and type, to the UNION ALL
        ' branch below or the query fails.
        sCommand = "SELECT a.titulo_uso,a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end) ," & _
                                 "a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado,a.observacion,(dbo.FormatNum(a.numero_orden,'000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,"

        ' cantidad is NULL for orders without detail lines, because this SUM is not wrapped in
        ' ISNULL.
        sCommand &= "(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WITH(NOLOCK) WHERE a.idorden=g.idorden) AS cantidad,"

        sCommand &= "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WITH(NOLOCK) WHERE a.idorden=h.idorden) AS cantidad_atendida,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," &
                    "importe_dolares=CASE WHEN a.codigo_moneda<>'01'                      THEN a.importe_total ELSE a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "

        ' User name and code come from separate TOP 1 subqueries over IDESTADO=1 audit movements,
        ' as in Listar_Todos_Cabecera.
        sCommand = sCommand & ",usuario = (select top 1 sux.nombre from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "
        sCommand = sCommand & ",idusuario = (select top 1 sux.codigo_usuario from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "

        ' Falls back from the approver's name to a level-1 tray user code when usuario_aprobacion
        ' finds no name.
        sCommand = sCommand & ",aprobador=isnull((select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobacion ),(select top 1 codigo_usuario from bandeja_aprobacion_detalle with (nolock) where nivel = 1 and idbandeja in ( select idbandeja from bandeja_aprobacion_cabecera with (nolock) where iddocumento = a.IDORDEN) )) "
        sCommand = sCommand & ",area_trabajo= (select top 1 descripcion from m_area_trabajo WITH(NOLOCK) where area_trabajo=a.area_trabajo and codigo_estado='01')"
        sCommand = sCommand & ",isnull(flag_comparativo,'N') as flag_comparativo,a.codigo_moneda,isnull(a.idbandeja,0) as idbandeja "

        sCommand = sCommand & ",isnull(flag_ppto,'N') as flag_ppto,usuario_aprobador_ppto=(select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobador_ppto) "
        sCommand = sCommand & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end "
        sCommand = sCommand & ",obs_cerrado "
        sCommand = sCommand & ",obs_rechazado "
        sCommand = sCommand & ",obs_atendido "

        sCommand = sCommand & ",impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto *  (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
        ' Only code '02' keeps the raw tax here, as in Listar_Todos_Cabecera.
        sCommand = sCommand & ",impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE  a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
        sCommand = sCommand & ",proyecto "
        sCommand = sCommand & ",tipo_documento=(select top 1 abreviado from documentos WITH(NOLOCK) where codigo_documento=isnull(a.codigo_documento,'013')) "
        sCommand = sCommand & ",local_exterior "
        sCommand = sCommand & ",a.codigo_documento "
        sCommand = sCommand & ",a.tipo_cambio "
        sCommand = sCommand & ",a.flag_predistribuida "  ' 20150701 / PED
        sCommand = sCommand & ",a.IdOrden_Origen "  ' 20150704 / PED
        '---BUSCANDO EL NUMERO DE ORDEN ORIGEN --->20150706
        sCommand = sCommand & ",NroOrdenOrigen =  isnull((select dbo.FormatNum(cb.numero_orden,'000000') from compras_orden_cabecera cb WITH(NOLOCK) where  cb.IdOrden = a.IdOrden_Origen ),'') "
        '---FIN
        sCommand = sCommand & ",a.flag_sin_interface  "  ' 20151019
        'idproveedor - 20151119
        sCommand = sCommand & ",a.idpersona  "  ' 20151019
        sCommand = sCommand & ", isnull(a.flag_complementaria,'N') as flag_complementaria "
        sCommand = sCommand & ",a.solicitante  " ' 20170908

        'segun form listado compras proveedor
        sCommand = sCommand & ",idalmacen = ( select top 1 idalmacen from compras_orden_detalle idcod with (nolock) where idcod.idorden = a.idorden )  "
        sCommand = sCommand & ",almacen=(select top 1 alm.abreviado from compras_orden_detalle idcod with (nolock) inner join almacenes alm with (nolock) on alm.idalmacen=idcod.idalmacen where idcod.idorden = a.idorden) "
        ' No trailing space is needed because the next appended piece begins with a comma and a
        ' space.
        sCommand = sCommand & ",importe_sin_igv=a.importe_subtotal"

        'PED
        sCommand = sCommand & ", a.porcentaje, a.idtipo_costeo_importacion, a.idtipo_embarque " ' 20160324

        sCommand = sCommand & ", (select isnull(sum(cantidad),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_solicitada "
        sCommand = sCommand & ", (select isnull(sum(cantidad_atendida),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_recepcionada "

        ' This branch keeps only orders whose flag_complementaria is 'N' or NULL.
        sCommand = sCommand & "FROM compras_orden_cabecera a WITH(NOLOCK) " & _
                  "LEFT JOIN m_personas b WITH(NOLOCK) ON a.idpersona=b.idpersona " & _
                  "LEFT JOIN m_moneda d WITH(NOLOCK) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados f WITH(NOLOCK) ON a.codigo_estado=f.codigo_estado " & _
                  "left join proyectos e WITH(NOLOCK) on a.idproyecto = e.idproyecto " & _
                  "LEFT JOIN auditoria_movimientos am WITH(NOLOCK) on a.idauditoria = am.idauditoria and  am.idestado=1 and am.secuencia=(select min(secuencia) from auditoria_movimientos WITH(NOLOCK) where idauditoria=a.idauditoria and idestado=1) " & _
                  "LEft JOIN sys_usuarios su WITH(NOLOCK) on su.codigo_usuario=am.usuario " & _
                  "WHERE 1=1 and a.idempresa = '" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and isnull(flag_complementaria,'N') = 'N' "

        ' The date range is applied to this first branch only. The second branch repeats it on its
        ' own.
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            sCommand = sCommand & "AND a.fecha_emision BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        If Filtro <> "" Then
            sCommand = sCommand & "AND " & Filtro
        End If
        ' Orders already present in dtCompras are left out of the first branch.
        If comas.Length > 0 Then
            sCommand = sCommand & " and a.idorden not in (" & comas & ")"
        End If

        ' The complementary branch is built only when dtCompras supplied ids, since an empty IN
        ' list would not be valid SQL.
        If comas.Length > 0 Then
            ' UNION ALL keeps every row. The two branches cannot overlap because one requires
            ' flag_complementaria 'N' and the other 'S'.
            sCommand = sCommand & " Union all "
            ' A verbatim copy of the first branch's column list. Any column added above must be
            ' added here in the same position.
            sCommand = sCommand & " SELECT a.titulo_uso,a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0 then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end) ," & _
                                    "a.fecha_vencimiento,d.abreviado AS mon,f.estado,a.codigo_estado,a.observacion,(dbo.FormatNum(a.numero_orden,'000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_aprobado,'N') AS flag_aprobado,"

            sCommand &= "(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WITH(NOLOCK) WHERE a.idorden=g.idorden) AS cantidad,"

            sCommand &= "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WITH(NOLOCK) WHERE a.idorden=h.idorden) AS cantidad_atendida,importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," &
                        "importe_dolares=CASE WHEN a.codigo_moneda<>'01'                      THEN a.importe_total ELSE a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "

            sCommand = sCommand & ",usuario = (select top 1 sux.nombre from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "
            sCommand = sCommand & ",idusuario = (select top 1 sux.codigo_usuario from auditoria_movimientos amx WITH(NOLOCK) left join sys_usuarios sux WITH(NOLOCK) on amx.USUARIO = sux.CODIGO_USUARIO where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria  ) "

            sCommand = sCommand & ",aprobador=isnull((select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobacion ),(select top 1 codigo_usuario from bandeja_aprobacion_detalle with (nolock) where nivel = 1 and idbandeja in ( select idbandeja from bandeja_aprobacion_cabecera with (nolock) where iddocumento = a.IDORDEN) )) "
            sCommand = sCommand & ",area_trabajo= (select top 1 descripcion from m_area_trabajo WITH(NOLOCK) where area_trabajo=a.area_trabajo and codigo_estado='01')"
            sCommand = sCommand & ",isnull(flag_comparativo,'N') as flag_comparativo,a.codigo_moneda,isnull(a.idbandeja,0) as idbandeja "

            sCommand = sCommand & ",isnull(flag_ppto,'N') as flag_ppto,usuario_aprobador_ppto=(select top 1 nombre from sys_usuarios WITH(NOLOCK) where codigo_usuario = a.usuario_aprobador_ppto) "
            sCommand = sCommand & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end "
            sCommand = sCommand & ",obs_cerrado "
            sCommand = sCommand & ",obs_rechazado "
            sCommand = sCommand & ",obs_atendido "

            sCommand = sCommand & ",impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto *  (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
            sCommand = sCommand & ",impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE  a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END "
            sCommand = sCommand & ",proyecto "
            sCommand = sCommand & ",tipo_documento=(select top 1 abreviado from documentos WITH(NOLOCK) where codigo_documento=isnull(a.codigo_documento,'013')) "
            sCommand = sCommand & ",local_exterior "
            sCommand = sCommand & ",a.codigo_documento "
            sCommand = sCommand & ",a.tipo_cambio "
            sCommand = sCommand & ",a.flag_predistribuida "  ' 20150701 / PED
            sCommand = sCommand & ",a.IdOrden_Origen "  ' 20150704 / PED
            '---BUSCANDO EL NUMERO DE ORDEN ORIGEN --->20150706
            sCommand = sCommand & ",NroOrdenOrigen =  isnull((select dbo.FormatNum(cb.numero_orden,'000000') from compras_orden_cabecera cb WITH(NOLOCK) where  cb.IdOrden = a.IdOrden_Origen ),'') "
            '---FIN
            sCommand = sCommand & ",a.flag_sin_interface  "  ' 20151019
            'idproveedor - 20151119
            sCommand = sCommand & ",a.idpersona  "  ' 20151019
            sCommand = sCommand & ", isnull(a.flag_complementaria,'N') as flag_complementaria "
            sCommand = sCommand & ",a.solicitante  " ' 20170908

            'segun form listado compras proveedor
            sCommand = sCommand & ",idalmacen = ( select top 1 idalmacen from compras_orden_detalle idcod with (nolock) where idcod.idorden = a.idorden )  "
            sCommand = sCommand & ",almacen=(select top 1 alm.abreviado from compras_orden_detalle idcod with (nolock) inner join almacenes alm with (nolock) on alm.idalmacen=idcod.idalmacen where idcod.idorden = a.idorden) "
            ' This must match the first branch's importe_sin_igv so the UNION columns line up.
            sCommand = sCommand & ",importe_sin_igv=a.importe_subtotal"

            'PED
            sCommand = sCommand & ", a.porcentaje, a.idtipo_costeo_importacion, a.idtipo_embarque " ' 20160324

            ' ISNULL makes unidad_solicitada 0.0 for orders without lines, matching the first
            ' branch.
            sCommand = sCommand & ", (select isnull(sum(cantidad),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_solicitada "
            sCommand = sCommand & ", (select isnull(sum(cantidad_atendida),0.0) from compras_orden_detalle h with(nolock) where a.idorden=h.idorden ) unidad_recepcionada "

            sCommand = sCommand & "FROM compras_orden_cabecera a WITH(NOLOCK) " & _
                      "LEFT JOIN m_personas b WITH(NOLOCK) ON a.idpersona=b.idpersona " & _
                      "LEFT JOIN m_moneda d WITH(NOLOCK) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados f WITH(NOLOCK) ON a.codigo_estado=f.codigo_estado " & _
                      "left join proyectos e WITH(NOLOCK) on a.idproyecto = e.idproyecto " & _
                      "LEFT JOIN auditoria_movimientos am WITH(NOLOCK) on a.idauditoria = am.idauditoria and  am.idestado=1 and am.secuencia=(select min(secuencia) from auditoria_movimientos WITH(NOLOCK) where idauditoria=a.idauditoria and idestado=1) " & _
                      "LEft JOIN sys_usuarios su WITH(NOLOCK) on su.codigo_usuario=am.usuario " & _
                      "WHERE 1=1 and a.idempresa = '" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  and isnull(flag_complementaria,'N') = 'S'  "


            ' Keeps complementary orders whose origin is one of the listed ids, but not the listed
            ' orders themselves.
            sCommand = sCommand & " and a.idorden_origen in (" & comas & ")  and a.idorden not in (" & comas & ") "

            ' WHERE clauses do not carry across a UNION, so the date range is appended again for
            ' this branch.
            If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
                sCommand = sCommand & "AND a.fecha_emision BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
            End If
            ' Filtro is appended a second time and must also be valid against this branch's
            ' aliases.
            If Filtro <> "" Then
                sCommand = sCommand & "AND " & Filtro
            End If
        End If

        ' No ORDER BY is appended here, so unlike Listar_Todos_Cabecera the row order is left to
        ' the server.
        Dim oDatabase As New SqlDatabase(General.Conexion())
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(sCommand)
        Try
            oDbCommand.CommandTimeout = 100000000
            ' Only the first result table is returned, and it holds the rows of both UNION
            ' branches.
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
