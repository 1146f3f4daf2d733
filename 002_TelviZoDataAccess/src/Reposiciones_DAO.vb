Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities
''' <summary>
''' Shared, stateless data-access methods for transfer headers (reposiciones_cabecera), their detail
''' lines (reposiciones_detalle), local settings, automatic-replenishment parameters and two queue
''' stores. Each call opens its own SqlDatabase or SqlCeConnection. Methods that take a
''' DbTransaction work inside the caller's unit of work. The others begin, commit and roll back
''' their own transaction. New keys come from a select of max+1 on the target table.
''' </summary>
Public Class Reposiciones_DAO

#Region "Querys"

    ''' <summary>
    ''' Builds the transfer report rows for one reposicion, one row per product. Quantities are
    ''' summed across that product's detail lines, and header, warehouse, type and catalog data are
    ''' attached. The result is the first table of the returned DataSet.
    ''' </summary>
    Public Shared Function TraerDataRptTransfer(ByVal idReposicion As Integer) As DataTable
        ' Warehouse names come from correlated lookups on almacenes, so a missing warehouse yields
        ' NULL rather than dropping the row. color is chosen from IDTIPO: 5 gives AMARILLO, 6
        ' gives AZUL, 8 gives ROJO, and any other type gives NULL. cantidad_total is the constant
        ' 0. cantidad is the despachada sum rounded to 2 decimals. nuevo_despacho is the
        ' CANTIDAD_DESPACHADA of whichever single detail row the server returns first for that
        ' product, or 0 when there is none. linea falls back to 'SIN LINEA' when familia_lineas
        ' has no match for the product's category and line. temporada is the first item of the
        ' caracteristica whose identificador is 'TEMPORADAS'.
        Dim sql As String = "SELECT Convert(Varchar(10),d.FECHA_EMISION,103) as fecha," & _
                  "	   a.idreposicion as transferencia," & _
                  "	   almacen_origen =" & _
                  "	  (SELECT almacen" & _
                  "	   FROM almacenes WITH (nolock) " & _
                  "	   WHERE idalmacen = d.idalmacen_origen )," & _
                  "		   d.idalmacen_destino," & _
                  "		   almacen_destino =" & _
                  "	  (SELECT almacen" & _
                  "	   FROM almacenes WITH (nolock) " & _
                  "	   WHERE idalmacen = d.idalmacen_destino )," & _
                  "       a.codigo_producto," & _
                  "       b.producto, 0 as cantidad_total," & _
                  "       cantidad_atendida=sum(a.cantidad_atendida)," & _
                  "       sum(isnull(a.cantidad_asignada, 0)) AS cantidad_asignada," & _
                  "             Round(sum(isnull(a.cantidad_despachada, 0)),2) as cantidad," & _
                  "       unidad_medida=c.abreviado," & _
                  "       c.codigo_unimed," & _
                  "       nuevo_despacho=isnull( " & _
                  "                               (SELECT top 1 CANTIDAD_DESPACHADA " & _
                  "                                 FROM reposiciones_detalle x " & _
                  "                                 WHERE idreposicion= '" & idReposicion & "' " & _
                  "                                  AND x.codigo_producto=a.codigo_producto),0)," & _
                  "	  e.tipo as tipo_transferencia, case e.IDTIPO When 5 Then 'AMARILLO' When 6 Then 'AZUL' When 8 Then 'ROJO' End color," & _
                  "	  B.COLECCION, IsNull(f.linea  ,'SIN LINEA') As linea," & _
                  "      temporada=(select top 1 bx.item from productos_caracteristicas ax  WITH (nolock) left join caracteristicas_items bx  WITH (nolock) on ax.iditem=bx.iditem where ax.codigo_producto = b.codigo_producto and idcaracteristica=(select idcaracteristica from caracteristicas  with(nolock) where identificador='TEMPORADAS')) " & _
                  " FROM reposiciones_detalle a WITH (nolock)" & _
                  " INNER JOIN productos b WITH (nolock) ON 	a.codigo_producto = b.codigo_producto" & _
                  " INNER JOIN m_unidadmedida c WITH (nolock) ON 	b.codigo_unimed=c.codigo_unimed" & _
                  " INNER JOIN REPOSICIONES_CABECERA d With(NoLock) On 	d.IDREPOSICION = a.IDREPOSICION" & _
                  " LEFT JOIN reposiciones_tipo e WITH (nolock) ON e.idtipo=d.idtipo" & _
                  " LEFT JOIN familia_lineas f With(NoLock) ON 	f.idcategoria=b.idcategoria AND f.idlinea=b.idlinea" & _
                  " WHERE a.idreposicion = '" & idReposicion & "'" & _
                  "GROUP BY a.idreposicion," & _
                  "         a.codigo_producto," & _
                  "         b.producto," & _
                  "         c.abreviado," & _
                  "         c.codigo_unimed," & _
                  "		 d.idalmacen_origen," & _
                  "		 d.idalmacen_destino," & _
                  "		 e.tipo,f.linea," & _
                  "		 B.COLECCION,d.FECHA_EMISION,b.codigo_producto,e.IDTIPO  "

        ' Every GROUP BY column above is also in the select list or used by a subquery. Adding a
        ' non-aggregated column to the SELECT requires adding it to the GROUP BY too, or the
        ' server rejects the statement.
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            ' CommandTimeout is in seconds, so 100000000 leaves queries practically unbounded. The
            ' same value is set on every command in this class.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message is carried forward. Callers get a plain Exception without the
            ' original SqlException type or stack trace, so they cannot catch database errors by
            ' type. The same wrapping is repeated in every method here.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads active transfer types (codigo_estado '01') for a combo box, ordered by idtipo. The
    ''' method has no declared return type, so callers receive the DataTable as Object.
    ''' </summary>
    Public Shared Function Lista_CB_Tipo_Transferencias()
        ' flag_origen_dinamico and flag_destino_dinamico come from the first
        ' reposiciones_tipo_nodos row the server returns for the type. They are NULL when the type
        ' has no nodes. dias_vencimiento and NRO_ITEMS are coerced to 0 when null, so consumers
        ' can treat them as numbers.
        Dim sql As String = "SELECT a.idtipo, a.tipo, a.flag_automatico ,flag_origen_dinamico= (select top 1 flag_origen_dinamico from reposiciones_tipo_nodos where idtipo = a.idtipo )" & _
         ",flag_destino_dinamico= (select top 1 flag_destino_dinamico from reposiciones_tipo_nodos where idtipo = a.idtipo )" & _
         ",dias_vencimiento=isnull(dias_vencimiento,0), NRO_ITEMS=isnull(NRO_ITEMS,0) FROM reposiciones_tipo a WHERE a.codigo_estado = '01' ORDER BY a.idtipo"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the transfer types offered in the analysis report. They are restricted to a fixed
    ''' set of idtipo values rather than to active types.
    ''' </summary>
    Public Shared Function Lista_CB_Tipo_Transferencias_ReporteAnalisis() As DataTable
        ' Only ids 1, 3, 5, 6, 7 and 8 are listed. A new type appears in the report only if it is
        ' added to this IN list.
        Dim sql As String = "SELECT a.idtipo, a.tipo FROM reposiciones_tipo a WHERE a.idtipo in ( 1, 3, 5, 6, 7, 8 ) ORDER BY a.idtipo"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' The sort is set on DefaultView only. Rows in dt.Rows keep the ORDER BY order, and
            ' controls bound to the view see the same idtipo ordering.
            dt.DefaultView.Sort = "idtipo asc"
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the states that at least one transfer header currently has, excluding '05', for the
    ''' analysis report filter.
    ''' </summary>
    Public Shared Function Lista_CB_Estados_Transferencias_ReporteAnalisis() As DataTable
        ' The IN subquery makes the list data-driven. A state that exists in M_ESTADOS but has
        ' never been used on a header does not appear, and '05' is excluded even if headers carry
        ' it.
        Dim sql As String = "SELECT codigo_estado, estado FROM M_ESTADOS WITH (NOLOCK) WHERE CODIGO_ESTADO IN ( SELECT CODIGO_ESTADO FROM REPOSICIONES_CABECERA WITH (NOLOCK) WHERE CODIGO_ESTADO <> '05' ) ORDER BY estado"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Dim dt As New DataTable
        Dim row As DataRow

        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' As with the type list, the sort affects DefaultView consumers, while the rows are
            ' already ordered by estado from the query.
            dt.DefaultView.Sort = "estado asc"
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists transfer headers emitted between two dates, with quantities, references, queue-aware
    ''' state and the local's route days computed by correlated subqueries. Rows are limited to
    ''' idinterface 1 or 3, with null counted as 1.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_OLD(ByVal fecha_inicio As Date, ByVal fecha_fin As Date, ByVal Filtro As String) As DataTable
        ' cantidad_despachada first takes the max despachada per product and then sums those
        ' maxima. For example, product A with lines of 3 and 5 and product B with 2 gives 5 + 2 =
        ' 7. estado shows state '06' when codigo_estado_cola is '06', otherwise the header's own
        ' state. rol_pedido concatenates one letter and a dash per route day flagged 'S'; Monday
        ' and Thursday give "L-J-". The date filter compares CONVERT style 112 text (yyyymmdd)
        ' against the first eight characters of MiFecha, so MiFecha's output must start with the
        ' date in that form.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local , a.idalmacen_origen ,almacen_origen = ( select almacen from almacenes with(nolock) where idalmacen = a.idalmacen_origen ) ,a.idalmacen_destino ,almacen_destino = ( select almacen from almacenes with(nolock) where idalmacen = a.idalmacen_destino ) ,a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado ,cast(d.numero_orden as varchar(10)) + ' - ' + (select empresa from empresas with(nolock) where idempresa = d.idempresa ) as oc " & _
       ",(select sum(isnull(cantidad,0)) from reposiciones_detalle  with(nolock) where idreposicion = a.idreposicion) as 'cantidad_solicitada' ,(    " & _
       " (select SUM(cantidad_despachada)    " & _
       " from (        " & _
       "     select CODIGO_PRODUCTO,cantidad_despachada=max(cantidad_despachada)        " & _
       "     from reposiciones_detalle  with(nolock)         " & _
       "     where idreposicion = a.IDREPOSICION        " & _
       "     group by CODIGO_PRODUCTO    " & _
       " ) as TRFx) " & _
       ") as 'cantidad_despachada' ,a.glosa, ( select estado from m_estados  with(nolock) where codigo_estado = (case a.codigo_estado_cola when '06' then '06' else a.codigo_estado end ) ) as estado " & _
       ",pe_referencia=(select bx.abreviado+' '+dbo.formatnum(numero_documento,'0000000') " & _
       " from cabecera_kardex ax with(nolock)" & _
       " inner join documentos bx  with(nolock) on ax.codigo_documento = bx.codigo_documento " & _
       " where ax.idkardex = isnull(a.idkardex_origen,0))  ,trf_referencia=idreposicion_origen " & _
       ",a.codigo_estado,idauditoria=isnull(a.idauditoria,0) , (g.abreviado + ' ' + dbo.FormatNum(f.numero_serie,'000') + '-' +  dbo.FormatNum(f.numero_documento,'0000000')) AS documentoReq " & _
       ", e.interface , a.idrequerimiento , a.idinterface , a.secuencia , isnull(a.idreposicion_origen,0) as idreposicion_origen " & _
       ",rol_pedido=((select case FLAG_LUNES when 'S' then 'L' + '-' " & _
       " ELSE ''  End" & _
       " FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal) " & _
       "  + (select  case FLAG_MARTES  when 'S' then 'M'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal)  " & _
       "  + (select case FLAG_MIERCOLES when 'S' then 'MI' + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal)  " & _
       "+ " & _
       "( select case FLAG_JUEVES  when 'S' then  'J' + '-' ELSE '' End" & _
       " FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal)  " & _
       "  + (select case FLAG_VIERNES  when 'S' then 'V' + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal)  " & _
       "+  (select case FLAG_SABADO when 'S' then 'S' + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS with(nolock)  WHERE IDLOCAL = a.idlocal)  +  " & _
       "(select  case FLAG_DOMINGO when 'S' then 'D' + '-' ELSE '' End" & _
       " FROM REPOSICIONES_LOCAL_RUTAS with(nolock) WHERE IDLOCAL = a.idlocal)) " & _
       ",estado_gr=(select t2.estado from cabecera_kardex t1 with (nolock) inner join m_estados t2 with (nolock) on t1.codigo_estado=t2.codigo_estado where t1.idreposicion in (a.idreposicion) and t1.fecha_creacion in (select max(fecha_creacion) from cabecera_kardex tx with (nolock) where tx.idreposicion=t1.idreposicion and tx.codigo_documento='005') and t1.codigo_documento='005') " & _
       ",fecha_creacion_gr=(select max(t1.fecha_creacion) from cabecera_kardex t1 with (nolock) inner join m_estados t2 with (nolock) on t1.codigo_estado=t2.codigo_estado " & _
       " where t1.idreposicion in (a.idreposicion) and t1.codigo_documento='005') ,FLAG_REPO_AUTOMATICA " & _
       "from reposiciones_cabecera a with(nolock)" & _
       " left join reposiciones_local b with(nolock) on a.idlocal = b.idlocal" & _
       " left join reposiciones_tipo c with(nolock) on a.idtipo = c.idtipo" & _
       " left join compras_orden_cabecera d with(nolock) on d.idorden = a.idorden" & _
       " left join reposiciones_interfaces e with(nolock) on a.idinterface = e.idinterfaces" & _
       " left join requerimiento_kardex_cabecera f with(nolock) on a.idrequerimiento = f.idrequerimiento" & _
       " LEFT JOIN documentos g with (nolock) ON g.codigo_documento=f.codigo_documento" & _
       " where convert(varchar(10),a.fecha_emision,112) between '" & Left(MiFecha(fecha_inicio), 8) & "' and  '" & Left(MiFecha(fecha_fin), 8) & "' and isnull(a.idinterface,1) in (1,3)  "


        ' Filtro is raw SQL appended with AND. It must reference the aliases used above (a to g)
        ' and is not parameterized.
        If Filtro <> "" Then
            sql += " AND " & Filtro
        End If

        ' order by 1 sorts on the first select column, idreposicion.
        sql += " order by 1 asc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Produces the same columns as the _OLD variant using joins and one GROUP BY instead of
    ''' per-row subqueries. Every interface is included, with a null idinterface reported as 1.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal fecha_inicio As Date, ByVal fecha_fin As Date, ByVal Filtro As String) As DataTable
        ' Quantities are SUMs over the joined detail rows G, and everything else is grouped.
        ' rol_pedido omits the dash after the final day, so Monday, Wednesday and Sunday give
        ' "L-MI-D". Subquery N keeps, per reposicion, the kardex rows with documento '005' whose
        ' fecha_creacion equals that reposicion's latest; it supplies estado_gr and
        ' fecha_creacion_gr. The INNER JOIN on REPOSICIONES_LOCAL drops headers with no matching
        ' local, which the _OLD variant kept through a LEFT JOIN.
        Dim sql As String = "SELECT A.idreposicion, A.fecha_emision, A.fecha_vence, A.idlocal, B.local, idalmacen_origen = A.IDALMACEN_ORIGEN, almacen_origen = C.ALMACEN, idalmacen_destino = A.IDALMACEN_DESTINO, almacen_destino = D.ALMACEN, A.flag_automatico, A.idtipo, E.tipo, A.flag_enviado, oc = F.NUMERO_ORDEN, cantidad_solicitada = SUM(G.CANTIDAD), cantidad_despachada = SUM(G.CANTIDAD_DESPACHADA), A.glosa, H.estado, pe_referencia = J.ABREVIADO + ' ' + dbo.formatnum(I.NUMERO_DOCUMENTO,'0000000'), trf_referencia = A.IDREPOSICION_ORIGEN, A.codigo_estado, idauditoria = isnull(a.idauditoria, 0 ), documentoReq = (P.ABREVIADO + ' ' + dbo.FormatNum(K.NUMERO_SERIE,'000') + '-' +  dbo.FormatNum(K.NUMERO_DOCUMENTO,'0000000')), interface = L.INTERFACE, A.idrequerimiento, idinterface = ISNULL(A.IDINTERFACE,1), A.secuencia, idreposicion_origen = isnull(A.IDREPOSICION_ORIGEN,0), rol_pedido = " & _
           "( CASE ISNULL(M.FLAG_LUNES,'N') WHEN 'S' THEN 'L-' ELSE '' END ) + " & _
           "( CASE ISNULL(M.FLAG_MARTES,'N') WHEN 'S' THEN 'M-' ELSE '' END ) +" & _
           " ( CASE ISNULL(M.FLAG_MIERCOLES,'N') WHEN 'S' THEN 'MI-' ELSE '' END ) + " & _
           "( CASE ISNULL(M.FLAG_JUEVES,'N') WHEN 'S' THEN 'J-' ELSE '' END ) + " & _
           "( CASE ISNULL(M.FLAG_VIERNES,'N') WHEN 'S' THEN 'V-' ELSE '' END ) + " & _
           "( CASE ISNULL(M.FLAG_SABADO,'N') WHEN 'S' THEN 'S-' ELSE '' END ) + " & _
           "( CASE ISNULL(M.FLAG_DOMINGO,'N') WHEN 'S' THEN 'D' ELSE '' END )," & _
           " estado_gr = O.ESTADO, fecha_creacion_gr = N.FECHA_CREACION, A.FLAG_REPO_AUTOMATICA" & _
           " FROM REPOSICIONES_CABECERA A WITH (NOLOCK)" & _
           " INNER JOIN REPOSICIONES_LOCAL B WITH (NOLOCK) ON A.IDLOCAL = B.IDLOCAL" & _
           " LEFT JOIN ALMACENES C WITH (NOLOCK) ON A.IDALMACEN_ORIGEN = C.IDALMACEN" & _
           " LEFT JOIN ALMACENES D WITH (NOLOCK) ON A.IDALMACEN_DESTINO = D.IDALMACEN" & _
           " LEFT JOIN REPOSICIONES_TIPO E WITH (NOLOCK) ON A.IDTIPO = E.IDTIPO" & _
           " LEFT JOIN COMPRAS_ORDEN_CABECERA F WITH (NOLOCK) ON A.IDORDEN = F.IDORDEN" & _
           " LEFT JOIN REPOSICIONES_DETALLE G WITH (NOLOCK) ON A.IDREPOSICION = G.IDREPOSICION" & _
           " LEFT JOIN M_ESTADOS H WITH (NOLOCK) ON A.CODIGO_ESTADO = H.CODIGO_ESTADO" & _
           " LEFT JOIN CABECERA_KARDEX I WITH (NOLOCK) ON ISNULL(A.IDKARDEX_ORIGEN, 0 ) = I.IDKARDEX" & _
           " LEFT JOIN DOCUMENTOS J WITH (NOLOCK) ON I.CODIGO_DOCUMENTO = J.CODIGO_DOCUMENTO" & _
           " LEFT JOIN REQUERIMIENTO_KARDEX_CABECERA K WITH (NOLOCK) ON A.IDREQUERIMIENTO = K.IDREQUERIMIENTO" & _
           " LEFT JOIN DOCUMENTOS P WITH (NOLOCK) ON K.CODIGO_DOCUMENTO = P.CODIGO_DOCUMENTO" & _
           " LEFT JOIN REPOSICIONES_INTERFACES L WITH (NOLOCK) ON ISNULL(A.IDINTERFACE,1) = L.IDINTERFACES" & _
           " LEFT JOIN REPOSICIONES_LOCAL_RUTAS M WITH (NOLOCK) ON B.IDLOCAL = ISNULL(M.IDLOCAL,'N')" & _
           " LEFT JOIN (" & _
           " SELECT AX1.IDREPOSICION, AX1.CODIGO_ESTADO, AX1.FECHA_CREACION" & _
           " FROM CABECERA_KARDEX AX1 WITH (NOLOCK)" & _
           " WHERE AX1.CODIGO_DOCUMENTO = '005' AND AX1.FECHA_CREACION IN (" & _
           " SELECT MAX(BX1.FECHA_CREACION)" & _
           " FROM CABECERA_KARDEX BX1 WITH (NOLOCK)" & _
           " WHERE BX1.IDREPOSICION = AX1.IDREPOSICION AND BX1.CODIGO_DOCUMENTO = '005'" & _
           " )" & _
           " ) N ON A.IDREPOSICION = N.IDREPOSICION" & _
           " LEFT JOIN M_ESTADOS O WITH (NOLOCK) ON N.CODIGO_ESTADO = O.CODIGO_ESTADO" & _
           " WHERE CONVERT(VARCHAR(10),A.FECHA_EMISION,112) BETWEEN '" & Left(MiFecha(fecha_inicio), 8) & "' and  '" & Left(MiFecha(fecha_fin), 8) & "' "


        ' Filtro lands in the WHERE clause before GROUP BY, so it can only test row-level columns
        ' and must use the aliases A to P. Aggregates such as SUM(G.CANTIDAD) cannot be filtered
        ' here.
        If Filtro <> "" Then
            sql += " AND " & Filtro
        End If

        ' The GROUP BY must list every non-aggregated expression input of the select. A new plain
        ' column in the SELECT needs a matching entry here.
        sql += "GROUP BY A.IDREPOSICION, A.FECHA_EMISION, A.FECHA_VENCE, A.IDLOCAL, B.LOCAL, A.IDALMACEN_ORIGEN, A.IDALMACEN_DESTINO, C.ALMACEN, D.ALMACEN, A.FLAG_AUTOMATICO, A.IDTIPO, E.TIPO, A.FLAG_ENVIADO, F.NUMERO_ORDEN, A.GLOSA, H.ESTADO, I.NUMERO_DOCUMENTO, J.ABREVIADO, A.IDREPOSICION_ORIGEN, A.CODIGO_ESTADO, A.IDAUDITORIA, K.NUMERO_SERIE, K.NUMERO_DOCUMENTO, P.ABREVIADO, L.INTERFACE, A.IDREQUERIMIENTO, A.IDINTERFACE, A.SECUENCIA, M.FLAG_LUNES, M.FLAG_MARTES, M.FLAG_MIERCOLES, M.FLAG_JUEVES, M.FLAG_VIERNES, M.FLAG_SABADO, M.FLAG_DOMINGO, O.ESTADO, N.FECHA_CREACION, A.FLAG_REPO_AUTOMATICA "

        sql += " order by 1 asc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per header and detail line, adding the product label "codigo - producto".
    ''' Per-product solicitada and despachada sums are scoped to that header.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_tela(ByVal fecha_inicio As Date, ByVal fecha_fin As Date, ByVal Filtro As String) As DataTable
        ' Because the detail join multiplies header rows, a header with three products appears
        ' three times. cantidad_solicitada and cantidad_despachada are per product within the
        ' header, not header totals. rol_pedido is read directly from reposiciones_local here
        ' instead of being built from route flags.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local, a.idalmacen_origen,almacen_origen = ( select almacen from almacenes where idalmacen = a.idalmacen_origen ),a.idalmacen_destino,almacen_destino = ( select almacen from almacenes where idalmacen = a.idalmacen_destino ),a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado,cast(d.numero_orden as varchar(10)) + ' - ' + (select empresa from empresas where idempresa = d.idempresa ) as oc,(select sum(isnull(cantidad,0)) from reposiciones_detalle where idreposicion = a.idreposicion and codigo_producto = rd.codigo_producto ) as 'cantidad_solicitada',(select sum(isnull(cantidad_despachada,0)) from reposiciones_detalle where idreposicion = a.idreposicion and codigo_producto = rd.codigo_producto ) as 'cantidad_despachada',a.glosa, ( select estado from m_estados where codigo_estado = a.codigo_estado ) as estado ,pe_referencia=(select bx.abreviado+' '+dbo.formatnum(numero_documento,'0000000') from cabecera_kardex ax inner join documentos bx on ax.codigo_documento = bx.codigo_documento where ax.idkardex = isnull(a.idkardex_origen,0)) ,trf_referencia=idreposicion_origen ,a.codigo_estado,idauditoria=isnull(a.idauditoria,0) , b.rol_pedido , (g.abreviado + ' ' + dbo.FormatNum(f.numero_serie,'000') + '-' +  dbo.FormatNum(f.numero_documento,'0000000')) AS documentoReq , e.interface , a.idrequerimiento , a.idinterface , a.secuencia , isnull(a.idreposicion_origen,0) as idreposicion_origen ,codigo_producto=(rd.codigo_producto + ' - ' + h.producto)" & _
                  " from reposiciones_cabecera a with(nolock)" & _
                  " left join reposiciones_local b with(nolock) on a.idlocal = b.idlocal" & _
                  " left join reposiciones_tipo c with(nolock) on a.idtipo = c.idtipo" & _
                  " left join compras_orden_cabecera d with(nolock) on d.idorden = a.idorden" & _
                  " left join reposiciones_interfaces e with(nolock) on a.idinterface = e.idinterfaces" & _
                  " left join requerimiento_kardex_cabecera f with(nolock) on a.idrequerimiento = f.idrequerimiento" & _
                  " LEFT JOIN documentos g ON g.codigo_documento=f.codigo_documento" & _
                  " left join reposiciones_detalle rd on a.idreposicion = rd.idreposicion" & _
                  " left join productos h on rd.codigo_producto = h.codigo_producto" & _
                  " where convert(varchar(10),a.fecha_emision,112) between '" & Left(MiFecha(fecha_inicio), 8) & "' and  '" & Left(MiFecha(fecha_fin), 8) & "'"

        If Filtro <> "" Then
            sql += "AND " & Filtro
        End If

        sql += " order by 1 asc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns detail rows, with destination warehouse and local, for transfers tied to a purchase
    ''' order. Only idtipo 2 headers whose codigo_estado is 10 are included.
    ''' </summary>
    Public Shared Function ObtenerPorOrden(ByVal idOrden As Integer) As DataTable
        ' D.* returns every reposiciones_detalle column. Callers reading by column name depend on
        ' that table's current shape.
        Dim sql As String = "SELECT R.IDALMACEN_DESTINO, R.IDLOCAL_DESTINO, D.*  " & _
                            "FROM REPOSICIONES_CABECERA R with (nolock)  " & _
                            "JOIN REPOSICIONES_DETALLE D with (nolock) ON R.IDREPOSICION = D.IDREPOSICION  " & _
                            "WHERE R.IDORDEN = '" & idOrden & "' AND R.IDTIPO = 2 AND R.CODIGO_ESTADO = 10 "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per product of a reposicion with summed quantities, characteristic labels,
    ''' unit of measure and cost. Cost is reported both in base currency and divided by the sale
    ''' exchange rate.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalle(ByVal idRep As Integer) As DataTable
        Dim sql As String = ""
        ' Vigencia and Tipo_Compra are scalar subqueries over caracteristicas 30 and 26. A product
        ' linked to more than one item of the same caracteristica makes the server raise a
        ' multiple-value subquery error. costo_unitario is OBTIENECOSTOFECHA for the origin
        ' warehouse at the emission date, or 0 if null. costo_unitariod divides that cost by
        ' today's sale rate, not the emission-date rate: a cost of 35 at a rate of 3.5 gives 10.
        sql = "select a.idreposicion, a.codigo_producto, b.producto" & _
                                              " , (select IsNull(ITEM,'') from CARACTERISTICAS_ITEMS With(NoLock)" & _
                                              " Where IDCARACTERISTICA = 30" & _
                                              " and IDITEM IN ( SELECT IDITEM FROM PRODUCTOS_CARACTERISTICAS WITH (NOLOCK) WHERE codigo_producto=a.codigo_producto)) As Vigencia" & _
                                              " , (select IsNull(ITEM,'') from CARACTERISTICAS_ITEMS With(NoLock)" & _
                                              " Where IDCARACTERISTICA = 26" & _
                                              " and IDITEM IN ( SELECT IDITEM FROM PRODUCTOS_CARACTERISTICAS WITH (NOLOCK) WHERE codigo_producto=a.codigo_producto)) As Tipo_Compra" & _
                                              " , cantidad=sum(a.cantidad) , cantidad_atendida=sum(a.cantidad_atendida)" & _
                                              " , sum(isnull(a.cantidad_asignada,0)) as cantidad_asignada , sum(isnull(a.cantidad_entregada,0)) as cantidad_entregada , sum(isnull(a.cantidad_despachada,0)) as cantidad_despachada" & _
                                              ",unidad_medida=c.abreviado,c.codigo_unimed " & _
                                              ",nuevo_despacho=isnull((select top 1 CANTIDAD_DESPACHADA from  reposiciones_detalle x " & _
                                              "                where idreposicion= '" & idRep & "'  and x.codigo_producto=a.codigo_producto),0) " & _
                                              ",costo_unitario = ISNULL( " & _
                                              " (Select dbo.OBTIENECOSTOFECHA(d.IDEMPRESA,d.IDALMACEN_ORIGEN,d.FECHA_EMISION,a.codigo_producto,'01')) , 0 ) " & _
                                              ",costo_unitariod = ISNULL( " & _
                                              "(Select dbo.OBTIENECOSTOFECHA(d.IDEMPRESA,d.IDALMACEN_ORIGEN,d.FECHA_EMISION,a.codigo_producto,'01') / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE())) ,0 ) " & _
                                              "                from reposiciones_detalle a with (nolock) inner join productos b  with (nolock)  on a.codigo_producto = b.codigo_producto" & _
                                              " inner join m_unidadmedida c  with (nolock)  on b.codigo_unimed=c.codigo_unimed" & _
                                              " INNER JOIN REPOSICIONES_CABECERA d With(NoLock) ON a.IDREPOSICION = d.IDREPOSICION" & _
                                              " where a.idreposicion =  '" & idRep & "'" & _
                                              " group by  a.idreposicion,  a.codigo_producto, b.producto,c.abreviado,c.codigo_unimed,d.FECHA_EMISION,d.IDALMACEN_ORIGEN,d.IDEMPRESA  "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header and one detail line inside a transaction owned by the caller. It returns
    ''' the new idreposicion, or 0 after rolling back that transaction on failure. On success
    ''' nothing is committed here; the caller must commit. If no audit id can be obtained or the
    ''' audit movement is not recorded, the function ends without a Return and yields 0 with the
    ''' transaction untouched.
    ''' </summary>
    Public Shared Function Nuevo_Cabeceratrx(ByVal BE As ReposicionesCabecera_BE, ByVal transaction As DbTransaction, ByVal BEDet As ReposicionesDetalle_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String

        Try
            ' The id is max+1 over the whole table. An empty table gives 1, and a table whose
            ' highest id is 250 gives 251.
            sql = "select isnull(max(idreposicion),0)+1 from reposiciones_cabecera  "
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

            cmd.CommandTimeout = 100000000
            newId = CType(db.ExecuteScalar(cmd), Integer)
            cmd.Dispose()

            ' An audit record is created only when the entity has none. The id is written back
            ' into BE, so the caller sees it after the call.
            If BE.IdAuditoria = 0 Then
                BE.IdAuditoria = Auditoria_DAO.Nuevo("reposiciones_cabecera", transaction)
            End If
            If BE.IdAuditoria > 0 Then
                ' Movement 1 is logged with the glosa before the header exists. A false result
                ' skips the insert entirely.
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, transaction) = True Then
                    ' fecha_emision is the server's current time and fecha_vence is four days
                    ' later, so BE.Fecha_Emision and BE.Fecha_Vence are ignored. Zero values for
                    ' warehouses, requerimiento, interface and secuencia become SQL NULL through
                    ' IIf. Text fields go through parameters.
                    sql = "INSERT INTO reposiciones_cabecera (idreposicion,fecha_emision,fecha_vence,idalmacen_origen,idalmacen_destino,idlocal,flag_automatico,usuario_creacion,maquina_creacion,fecha_creacion,idtipo,codigo_estado,idauditoria,idempresa,idrequerimiento,idinterface,secuencia,glosa) " & _
                          "VALUES ('" & newId & "',GETDATE(),DATEADD(DAY,4,GETDATE())," & IIf(BE.IdAlmacen_Origen = 0, "NULL", BE.IdAlmacen_Origen) & "," & IIf(BE.IdAlmacen_Destino = 0, "NULL", BE.IdAlmacen_Destino) & ",'" & BE.IdLocal & "',@flag_automatico,@usuario_creacion,@maquina_creacion,'" & MiFecha(BE.Fecha_Creacion) & "','" & BE.IdTipo & "',@codigo_estado, " & BE.IdAuditoria & "," & BE.IdEmpresa & "," & IIf(BE.IdRequerimiento = 0, "NULL", BE.IdRequerimiento) & "," & IIf(BE.IdInterface = 0, "NULL", BE.IdInterface) & "," & IIf(BE.Secuencia = 0, "NULL", BE.Secuencia) & ",@glosa" & ")"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
                    db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.Usuario_Creacion, ""))
                    db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(BE.Usuario_Maquina, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                    cmd.CommandTimeout = 100000000
                    Dim tx As DbTransaction = transaction
                    ' The detail line is stamped with the new header id before insertion, so BEDet
                    ' is mutated. Nuevo_DetalleTrx runs on the same transaction object.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        BEDet.IdReposicion = newId
                        If Nuevo_DetalleTrx(BEDet, tx) = True Then
                            Return newId
                        End If
                    End If
                    ' Either a header insert that did not affect exactly one row or a failed
                    ' detail insert lands here. The whole caller transaction is rolled back,
                    ' including the audit rows written above.
                    transaction.Rollback()
                    Return 0
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Header-only variant of Nuevo_Cabeceratrx. It uses the same id, audit and insert steps but
    ''' writes no detail and returns newId without committing. Its other exits behave as in that
    ''' method.
    ''' </summary>
    Public Shared Function Nuevo_Cabeceratrx_OLD(ByVal BE As ReposicionesCabecera_BE, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String

        Try
            sql = "select isnull(max(idreposicion),0)+1 from reposiciones_cabecera  "
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

            cmd.CommandTimeout = 100000000
            newId = CType(db.ExecuteScalar(cmd), Integer)
            cmd.Dispose()

            If BE.IdAuditoria = 0 Then
                BE.IdAuditoria = Auditoria_DAO.Nuevo("reposiciones_cabecera", transaction)
            End If
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, transaction) = True Then
                    sql = "INSERT INTO reposiciones_cabecera (idreposicion,fecha_emision,fecha_vence,idalmacen_origen,idalmacen_destino,idlocal,flag_automatico,usuario_creacion,maquina_creacion,fecha_creacion,idtipo,codigo_estado,idauditoria,idempresa,idrequerimiento,idinterface,secuencia,glosa) " & _
                          "VALUES ('" & newId & "',GETDATE(),DATEADD(DAY,4,GETDATE())," & IIf(BE.IdAlmacen_Origen = 0, "NULL", BE.IdAlmacen_Origen) & "," & IIf(BE.IdAlmacen_Destino = 0, "NULL", BE.IdAlmacen_Destino) & ",'" & BE.IdLocal & "',@flag_automatico,@usuario_creacion,@maquina_creacion,'" & MiFecha(BE.Fecha_Creacion) & "','" & BE.IdTipo & "',@codigo_estado, " & BE.IdAuditoria & "," & BE.IdEmpresa & "," & IIf(BE.IdRequerimiento = 0, "NULL", BE.IdRequerimiento) & "," & IIf(BE.IdInterface = 0, "NULL", BE.IdInterface) & "," & IIf(BE.Secuencia = 0, "NULL", BE.Secuencia) & ",@glosa" & ")"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
                    db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.Usuario_Creacion, ""))
                    db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(BE.Usuario_Maquina, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                    cmd.CommandTimeout = 100000000
                    ' An affected count other than 1 rolls back the caller's transaction and
                    ' returns 0. Callers must check for 0 before using the transaction again.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        Return newId
                    Else
                        transaction.Rollback()
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a header using the dates from BE and no audit record. When transaccion is supplied,
    ''' it joins that transaction and leaves commit and rollback to the caller. Otherwise it opens a
    ''' connection, begins its own transaction and commits or rolls back here. Returns the new id,
    ''' or 0 when the insert did not affect exactly one row.
    ''' </summary>
    Public Shared Function Nuevo_Cabecera(ByVal BE As ReposicionesCabecera_BE, Optional ByVal transaccion As DbTransaction = Nothing) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String = ""

        Try
            ' The Using block disposes the connection on every exit, including the Return inside
            ' the inner Try.
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                ' If() returns transaccion when it is not Nothing and starts a local transaction
                ' otherwise. The later checks on transaccion Is Nothing decide who owns commit and
                ' rollback.
                Dim transaction As DbTransaction = If(transaccion, Connection.BeginTransaction)
                Try
                    sql = "select isnull(max(idreposicion),0)+1 from reposiciones_cabecera  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    newId = CType(db.ExecuteScalar(cmd, transaction), Integer)
                    cmd.Dispose()

                    ' Unlike the trx variants, fecha_emision and fecha_vence are date-only strings
                    ' taken from the first eight characters of MiFecha. idauditoria is always
                    ' NULL. A zero idlocal, requerimiento, interface, secuencia,
                    ' idreposicion_origen or IdPedido becomes NULL. ubigeo_dinet becomes NULL when
                    ' BE.Ubigeo_Dinet is Nothing and uses the @ubigeo_dinet parameter otherwise.
                    sql = "INSERT INTO reposiciones_cabecera (idreposicion,fecha_emision,fecha_vence,idalmacen_origen,idalmacen_destino,idlocal,flag_automatico,usuario_creacion,maquina_creacion,fecha_creacion,idtipo,codigo_estado,idauditoria,idempresa,idrequerimiento,idinterface,secuencia,glosa,idreposicion_origen,ubigeo_dinet,idpedido) " & _
                          "VALUES ('" & newId & "','" & Left(MiFecha(BE.Fecha_Emision), 8) & "','" & Left(MiFecha(BE.Fecha_Vence), 8) & "'," & IIf(BE.IdAlmacen_Origen = 0, "NULL", BE.IdAlmacen_Origen) & "," & IIf(BE.IdAlmacen_Destino = 0, "NULL", BE.IdAlmacen_Destino) & "," & IIf(BE.IdLocal = 0, "NULL", "'" & BE.IdLocal & "'") & ",@flag_automatico,@usuario_creacion,@maquina_creacion,'" & MiFecha(BE.Fecha_Creacion) & "','" & BE.IdTipo & "',@codigo_estado, NULL," & BE.IdEmpresa & "," & IIf(BE.IdRequerimiento = 0, "NULL", "'" & BE.IdRequerimiento & "'") & "," & IIf(BE.IdInterface = 0, "NULL", "'" & BE.IdInterface & "'") & "," & IIf(BE.Secuencia = 0, "NULL", "'" & BE.Secuencia & "'") & ",@glosa," & IIf(BE.idreposicion_origen = 0, "NULL", BE.idreposicion_origen) & "," & IIf(BE.Ubigeo_Dinet = Nothing, "NULL", "@ubigeo_dinet") & "," & IIf(BE.IdPedido = 0, "NULL", BE.IdPedido) & ")"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
                    db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.Usuario_Creacion, ""))
                    db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(BE.Usuario_Maquina, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                    ' The parameter is added even when the SQL writes NULL instead of
                    ' @ubigeo_dinet; a parameter the text does not reference is not used.
                    db.AddInParameter(cmd, "@ubigeo_dinet", DbType.String, If(BE.Ubigeo_Dinet, ""))
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        ' Commit happens only for a locally begun transaction. With a caller
                        ' transaction the insert stays pending until the caller commits.
                        If transaccion Is Nothing Then transaction.Commit()
                        Return newId
                    Else
                        If transaccion Is Nothing Then transaction.Rollback()
                        Return 0
                    End If
                Catch ex As Exception
                    ' Rollback on error likewise applies only to the local transaction. A caller's
                    ' transaction is left for the caller to roll back after catching the rethrown
                    ' exception.
                    If transaccion Is Nothing Then transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a single detail line under the caller's transaction and returns True on success. On
    ''' failure it shows a message box, rolls back the caller's transaction, and returns False or
    ''' rethrows.
    ''' </summary>
    Public Shared Function Nuevo_DetalleTrx(ByVal BE As ReposicionesDetalle_BE, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String = ""

        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim tx As DbTransaction = transaction
                Try
                    ' The next iditem is max+1 over all detail rows, not per reposicion, so iditem
                    ' values increase across the whole table.
                    sql = "select isnull(max(iditem),0)+1 from reposiciones_detalle  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    newId = CType(db.ExecuteScalar(cmd), Integer)
                    cmd.Dispose()
                    ' cantidad_entregada and cantidad_despachada start as NULL. Cantidad,
                    ' Cantidad_Atendida and Cantidad_Asignada are concatenated as numbers, so
                    ' their string form must be valid SQL numeric literals.
                    sql = "INSERT INTO reposiciones_detalle (idreposicion,iditem,codigo_producto,cantidad,cantidad_atendida,cantidad_asignada,cantidad_entregada,cantidad_despachada) " & _
                          "VALUES ('" & BE.IdReposicion & "','" & newId & "',@codigo_producto," & BE.Cantidad & "," & BE.Cantidad_Atendida & "," & BE.Cantidad_Asignada & ",NULL, NULL)"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
                    cmd.CommandTimeout = 100000000
                    ' Exactly one affected row counts as success. The caller's transaction is not
                    ' committed here.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        Return True
                    Else
                        MsgBox("ERROR")
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    MsgBox("ERROR")
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Standalone single-line insert that begins and commits its own transaction. The steps match
    ''' Nuevo_DetalleTrx, without a caller transaction.
    ''' </summary>
    Public Shared Function Nuevo_Detalle(ByVal BE As ReposicionesDetalle_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String = ""

        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                ' The transaction covers only the insert below. The id lookup runs as a separate
                ' command outside it.
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    sql = "select isnull(max(iditem),0)+1 from reposiciones_detalle  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    newId = CType(db.ExecuteScalar(cmd), Integer)
                    cmd.Dispose()
                    ' Same column rules as Nuevo_DetalleTrx: entregada and despachada start NULL,
                    ' and the numeric fields are written as literals.
                    sql = "INSERT INTO reposiciones_detalle (idreposicion,iditem,codigo_producto,cantidad,cantidad_atendida,cantidad_asignada,cantidad_entregada,cantidad_despachada) " & _
                          "VALUES ('" & BE.IdReposicion & "','" & newId & "',@codigo_producto," & BE.Cantidad & "," & BE.Cantidad_Atendida & "," & BE.Cantidad_Asignada & ",NULL, NULL)"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
                    cmd.CommandTimeout = 100000000
                    ' A successful single-row insert is committed immediately. Anything else rolls
                    ' back and returns False.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        MsgBox("ERROR")
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    MsgBox("ERROR")
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a list of detail lines through Nuevo_DetalleListaTrx. It either joins the caller's
    ''' transaction or begins and commits its own, following the same ownership rule as
    ''' Nuevo_Cabecera.
    ''' </summary>
    Public Shared Function Nuevo_Detalle(ByVal listaDet As List(Of ReposicionesDetalle_BE), Optional ByVal transaccion As DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                ' Caller-supplied transaction wins. A local one is begun on the connection opened
                ' just above.
                Dim transaction As DbTransaction = If(transaccion, Connection.BeginTransaction)
                Try
                    ' An empty list leaves the Try without reaching a Return, so the function
                    ' returns False. A local transaction is then neither committed nor rolled back
                    ' and is discarded when the connection is disposed.
                    If listaDet.Count = 0 Then Exit Try
                    ' Every line must already carry its IdReposicion. This path does not stamp
                    ' header ids the way RegistrarTransferencias does.
                    If Nuevo_DetalleListaTrx(listaDet, transaction) Then
                        If transaccion Is Nothing Then transaction.Commit()
                        Return True
                    Else
                        MsgBox("ERROR")
                        If transaccion Is Nothing Then transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    MsgBox("ERROR")
                    If transaccion Is Nothing Then transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Bulk-loads a DataTable into reposiciones_detalle inside one transaction. It returns True
    ''' only after a commit and otherwise rethrows.
    ''' </summary>
    Public Shared Function Nuevo_Detalle_BC(ByVal TBBulkCopyDetalle As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Dim resultado As Boolean = False
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' With no ColumnMappings, SqlBulkCopy maps source columns to destination
                    ' columns by position. The DataTable must list its columns in the table's
                    ' column order, including iditem, which this path does not generate.
                    Using Copia As New SqlClient.SqlBulkCopy(Connection, SqlClient.SqlBulkCopyOptions.Default, transaction)
                        ' Rows are sent 1000 at a time; 2500 rows go in three batches. Because
                        ' they share the transaction, a failure in any batch rolls back all of
                        ' them.
                        Copia.BatchSize = 1000
                        Copia.BulkCopyTimeout = 999999999
                        ' The destination name is fixed, so this method cannot load other detail
                        ' tables.
                        Copia.DestinationTableName = "reposiciones_detalle"
                        Copia.WriteToServer(TBBulkCopyDetalle)
                    End Using
                    transaction.Commit()
                    resultado = True
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado

    End Function


    ''' <summary>
    ''' Deletes every row of reposiciones_parametros_auto in one transaction, typically before
    ''' Nuevo_Parametro_Auto repopulates it.
    ''' </summary>
    Public Shared Function EliminarParametrosAuto() As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""

        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' There is no WHERE clause, so the delete is unconditional.
                    sql = "delete from reposiciones_parametros_auto  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    ' Zero deleted rows, meaning the table was already empty, rolls back and
                    ' returns False. Callers must not read False as an error in that case.
                    If db.ExecuteNonQuery(cmd, transaction) >= 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one automatic-replenishment parameter row with a max+1 id and commits it in its own
    ''' transaction.
    ''' </summary>
    Public Shared Function Nuevo_Parametro_Auto(ByVal BE As ReposicionesParametrosAuto_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String = ""

        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' On an empty table the first id is 1. Each call reads the max again, so
                    ' repeated calls after EliminarParametrosAuto restart from 1.
                    sql = "select isnull(max(idparametro_auto),0)+1 from reposiciones_parametros_auto  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    newId = CType(db.ExecuteScalar(cmd), Integer)
                    cmd.Dispose()

                    ' IdLocal, Min and Max are concatenated as numeric literals into curva_min and
                    ' curva_max. Producto, metodo and observaciones use parameters.
                    sql = "INSERT INTO reposiciones_parametros_auto (idparametro_auto,codigo_producto,idlocal,metodo,curva_min,curva_max,observaciones) " & _
                          "VALUES ('" & newId & "',@codigo_producto," & BE.IdLocal & ",@metodo," & BE.Min & "," & BE.Max & ",@observaciones)"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
                    db.AddInParameter(cmd, "@metodo", DbType.String, If(BE.Metodo, ""))
                    db.AddInParameter(cmd, "@observaciones", DbType.String, If(BE.Observaciones, ""))
                    cmd.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        MsgBox("Error")
                        transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one local for the company configured in AppSettings("idempresa"), with sucursal,
    ''' persona, almacen and empresa names joined in.
    ''' </summary>
    Public Shared Function Obtener(ByVal idlocal As Integer) As ReposicionesLocal_BE
        Dim db As New SqlDatabase(General.Conexion)
        ' The idempresa filter means a local id that belongs to another company returns no row,
        ' even if it exists.
        Dim sql As String = "select a.idlocal, a.codigo, a.local, a.flag_corner, a.idsucursal, b.sucursal, a.idpersona, c.persona, a.idalmacen, d.almacen, a.prioridad, a.curva_minima, a.curva_maxima, a.idempresa, e.empresa " & _
                            "from reposiciones_local a " & _
                            "left join m_sucursales b on a.idsucursal = b.idsucursal " & _
                            "left join m_personas c on a.idpersona = c.idpersona " & _
                            "left join almacenes d on a.idalmacen = d.idalmacen " & _
                            "left join empresas e on a.idempresa = e.idempresa " & _
                            "where a.idlocal = '" & idlocal & "' and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Dim BE As New ReposicionesLocal_BE
        Try
            cmd.CommandTimeout = 100000000
            ' With no rows the method returns a fresh ReposicionesLocal_BE whose fields keep their
            ' defaults, and IdLocal is not set. With several rows the loop keeps the last one's
            ' values.
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        ' IdLocal is taken from the argument rather than the row, so it is set
                        ' only when a row was read.
                        BE.IdLocal = idlocal
                        BE.Codigo = CStr(IIf(IsDBNull(dr("codigo")), "", dr("codigo")))
                        BE.Local = CStr(IIf(IsDBNull(dr("local")), "", dr("local")))
                        ' Null flag_corner defaults to "N", which Actualiza treats as a non-corner
                        ' local. Null ids and curves become 0 and null names become "".
                        BE.Flag_Corner = CStr(IIf(IsDBNull(dr("flag_corner")), "N", dr("flag_corner")))
                        BE.IdSucursal = CInt(IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal")))
                        BE.IdPersona = CInt(IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona")))
                        BE.IdAlmacen = CInt(IIf(IsDBNull(dr("idalmacen")), 0, dr("idalmacen")))
                        BE.Prioridad = CInt(IIf(IsDBNull(dr("prioridad")), 0, dr("prioridad")))
                        BE.Curva_Minima = CInt(IIf(IsDBNull(dr("curva_minima")), 0, dr("curva_minima")))
                        BE.Curva_Maxima = CInt(IIf(IsDBNull(dr("curva_maxima")), 0, dr("curva_maxima")))
                        BE.IdEmpresa = CInt(IIf(IsDBNull(dr("idempresa")), 0, dr("idempresa")))
                        BE.Sucursal = CStr(IIf(IsDBNull(dr("sucursal")), "", dr("sucursal")))
                        BE.Persona = CStr(IIf(IsDBNull(dr("persona")), "", dr("persona")))
                        BE.Almacen = CStr(IIf(IsDBNull(dr("almacen")), "", dr("almacen")))
                        BE.Empresa = CStr(IIf(IsDBNull(dr("empresa")), "", dr("empresa")))
                    End While
                End If
                ' Returning inside Using still closes the reader before the caller receives the
                ' entity.
                Return BE
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads only the state of one transfer header. Other fields of the returned entity keep their
    ''' defaults.
    ''' </summary>
    Public Shared Function traerTRFPorID(ByVal idreposicion As Integer) As ReposicionesCabecera_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "select codigo_estado from reposiciones_cabecera with (nolock) where idreposicion = '" & idreposicion & "'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Dim BE As New ReposicionesCabecera_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                ' A missing header leaves IdReposicion unset and Codigo_Estado at the entity's
                ' default. Callers can detect absence that way.
                If dr.HasRows Then
                    While dr.Read()
                        BE.IdReposicion = idreposicion
                        BE.Codigo_Estado = CStr(IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado")))
                    End While
                End If
                ' The reader is closed by Using after the return value is captured.
                Return BE
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Loads one transfer header into an entity, replacing nulls with defaults. Local carries the
    ''' origin warehouse's abbreviation, not a local name.
    ''' </summary>
    Public Shared Function traerReposicionesCabeceraPorID(ByVal idreposicion As Integer) As ReposicionesCabecera_BE
        Dim db As New SqlDatabase(General.Conexion)
        ' local is the abreviado of the origin almacen found through a correlated lookup. It is
        ' NULL, and so "", when the header has no origin warehouse.
        Dim sql As String = "select idreposicion, fecha_emision , fecha_vence , idalmacen_origen , idalmacen_destino , idlocal , flag_automatico, usuario_creacion , maquina_creacion , fecha_creacion , idtipo, codigo_estado, idauditoria, idempresa, idrequerimiento, idinterface, secuencia, glosa ,idreposicion_origen ,local=(select abreviado from almacenes al with(nolock) where al.idalmacen = a.idalmacen_origen ) " & _
                            "from reposiciones_cabecera a with (nolock) where idreposicion = '" & idreposicion & "'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Dim BE As New ReposicionesCabecera_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read()
                        BE.IdReposicion = idreposicion
                        ' Null dates become the current time (Now), so a missing fecha_emision or
                        ' fecha_vence reads as "now" rather than as an empty value.
                        BE.Fecha_Emision = CDate(IIf(IsDBNull(dr("fecha_emision")), Now, dr("fecha_emision")))
                        BE.Fecha_Vence = CDate(IIf(IsDBNull(dr("fecha_vence")), Now, dr("fecha_vence")))
                        BE.IdAlmacen_Origen = CInt(IIf(IsDBNull(dr("idalmacen_origen")), "0", dr("idalmacen_origen")))
                        BE.IdAlmacen_Destino = CInt(IIf(IsDBNull(dr("idalmacen_destino")), "0", dr("idalmacen_destino")))
                        BE.IdLocal = CInt(IIf(IsDBNull(dr("idlocal")), "0", dr("idlocal")))
                        BE.Flag_Automatico = CStr(IIf(IsDBNull(dr("flag_automatico")), "N", dr("flag_automatico")))
                        BE.Usuario_Creacion = CStr(IIf(IsDBNull(dr("usuario_creacion")), "", dr("usuario_creacion")))
                        BE.Usuario_Maquina = CStr(IIf(IsDBNull(dr("maquina_creacion")), "", dr("maquina_creacion")))
                        BE.Fecha_Creacion = CDate(IIf(IsDBNull(dr("fecha_creacion")), Now, dr("fecha_creacion")))
                        BE.IdTipo = CInt(IIf(IsDBNull(dr("idtipo")), "0", dr("idtipo")))
                        ' A null state defaults to "01". Null ids go through the string "0", which
                        ' CInt turns into 0. Null flag_automatico becomes "N".
                        BE.Codigo_Estado = CStr(IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado")))
                        BE.IdAuditoria = CInt(IIf(IsDBNull(dr("idauditoria")), "0", dr("idauditoria")))
                        BE.IdEmpresa = CInt(IIf(IsDBNull(dr("idempresa")), "0", dr("idempresa")))
                        BE.IdRequerimiento = CInt(IIf(IsDBNull(dr("idrequerimiento")), "0", dr("idrequerimiento")))
                        BE.IdInterface = CInt(IIf(IsDBNull(dr("idinterface")), "0", dr("idinterface")))
                        BE.Secuencia = CInt(IIf(IsDBNull(dr("secuencia")), "0", dr("secuencia")))
                        BE.Glosa = CStr(IIf(IsDBNull(dr("glosa")), "", dr("glosa")))
                        BE.Local = CStr(IIf(IsDBNull(dr("local")), "", dr("local")))
                    End While
                End If
                Return BE
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Updates a local's fields for the configured company in its own transaction. It succeeds only
    ''' when exactly one row is updated.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ReposicionesLocal_BE) As Boolean
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' Flag_Corner decides which links are cleared. With "S", idsucursal and
                    ' idalmacen are written as NULL and idpersona is kept. With "N", idpersona is
                    ' NULL and the other two are kept. Any other value keeps all three. prioridad
                    ' and the curves are written as quoted literals.
                    sql = "UPDATE reposiciones_local SET " & _
                          "codigo=@codigo," & _
                          "local=@local," & _
                          "flag_corner=@flag_corner," & _
                          "idsucursal=" & IIf(BE.Flag_Corner = "S", "NULL", BE.IdSucursal) & "," & _
                          "idpersona=" & IIf(BE.Flag_Corner = "N", "NULL", BE.IdPersona) & "," & _
                          "idalmacen=" & IIf(BE.Flag_Corner = "S", "NULL", BE.IdAlmacen) & "," & _
                          "prioridad='" & BE.Prioridad & "'," & _
                          "curva_minima='" & BE.Curva_Minima & "'," & _
                          "curva_maxima='" & BE.Curva_Maxima & "'" & _
                          "WHERE idlocal ='" & BE.IdLocal & "' AND " & _
                          "idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@codigo", DbType.String, If(BE.Codigo, ""))
                    db.AddInParameter(cmd, "@local", DbType.String, If(BE.Local, ""))
                    db.AddInParameter(cmd, "@flag_corner", DbType.String, If(BE.Flag_Corner, ""))
                    cmd.CommandTimeout = 100000000
                    ' A missing local, or one belonging to another company, updates 0 rows. That
                    ' path rolls back and returns False.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists store-bound transfers (idtipo 5, 6, 7, 8, excluding state '05') for locals of the
    ''' configured company. A missing origin warehouse is resolved to a default per company.
    ''' </summary>
    Public Shared Function transferenciaPorCentral(desde As DateTime, hasta As DateTime, filtro As String) As DataTable
        ' When idalmacen_origen is null, the origin becomes warehouse 22 for empresa 3 and
        ' warehouse 1 for any other empresa. The INNER JOIN on almacenes uses the same expression,
        ' so headers whose resolved origin is not in almacenes are dropped. fecha_emision is
        ' compared with date-only strings, so the upper bound is midnight at the start of the
        ' hasta day; a header stamped later that day falls outside.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local, isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end) as idalmacen_origen,almacen_origen = ( select almacen from almacenes with (nolock) where idalmacen = isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end) ),a.idalmacen_destino,almacen_destino = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_destino ),a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado,(select sum(cantidad) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_solicitada',(select sum(cantidad_despachada) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_despachada',a.glosa, ( select estado from m_estados with (nolock) where codigo_estado = a.codigo_estado ) as estado ,a.codigo_estado ,idsucursal_destino=(select top 1 idsucursal from m_sucursales with (nolock) where idempresa =" & ConfigurationManager.AppSettings("idempresa") & " and idalmacen=a.idalmacen_destino) ,b.idpersona" & _
        " from reposiciones_cabecera a with (nolock)" & _
        " inner join reposiciones_local b with (nolock) on a.idlocal=b.idlocal and b.idempresa =" & ConfigurationManager.AppSettings("idempresa") & _
        " left join reposiciones_tipo c with (nolock) on a.idtipo=c.idtipo" & _
        " inner join almacenes d with (nolock) on isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end)=d.idalmacen" & _
        " where a.idtipo in (5,6,7,8) and a.codigo_estado<>'05' and fecha_emision between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "' "

        ' filtro is raw SQL appended with AND and must use the aliases a to d.
        If filtro <> "" Then
            sql &= " and " & filtro
        End If

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists store-bound transfers whose origin is the configured warehouse or that sucursal's
    ''' merma warehouse, together with the queue state name.
    ''' </summary>
    Public Shared Function transferenciaPorTienda(desde As DateTime, hasta As DateTime, idsucursal As Integer, filtro As String) As DataTable
        ' The IN list holds AppSettings("idalmacen") and the IDALMACEN_MERMA of the sucursal
        ' owning that warehouse. A null queue state is read as '01'. The INNER JOIN on M_ESTADOS
        ' requires that queue state to exist there, or the header is dropped.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local, a.idalmacen_origen,almacen_origen = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_origen ),a.idalmacen_destino,almacen_destino = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_destino ),a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado,(select sum(cantidad) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_solicitada',(select sum(cantidad_despachada) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_despachada',a.glosa, ( select estado from m_estados with (nolock) where codigo_estado = a.codigo_estado ) as estado ,a.codigo_estado ,idsucursal_destino=(select top 1 idsucursal from m_sucursales with (nolock) where idempresa =" & ConfigurationManager.AppSettings("idempresa") & " and idalmacen=a.idalmacen_destino) ,b.idpersona ,isnull(a.CODIGO_ESTADO_COLA,'01') as CODIGO_ESTADO_COLA, d.ESTADO  as ESTADO_COLA" & _
        " from reposiciones_cabecera a with (nolock)" & _
        " left join reposiciones_local b with (nolock) on a.idlocal=b.idlocal" & _
        " left join reposiciones_tipo c with (nolock) on a.idtipo=c.idtipo" & _
        " inner join M_ESTADOS d with (nolock) on isnull(a.CODIGO_ESTADO_COLA,'01')=d.CODIGO_ESTADO" & _
        " where a.idtipo in (5,6,7,8) and a.codigo_estado<>'05' and fecha_emision between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "' and idalmacen_origen IN ( " & ConfigurationManager.AppSettings("idalmacen") & ", ( SELECT IDALMACEN_MERMA FROM M_SUCURSALES WITH (NOLOCK) WHERE IDALMACEN = " & ConfigurationManager.AppSettings("idalmacen") & " ) ) "

        If filtro <> "" Then
            sql &= " and " & filtro
        End If

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Tracking list of store-bound transfers for the configured company. It adds the summed
    ''' cantidad_entregada next to the solicitada and despachada totals.
    ''' </summary>
    Public Shared Function SeguimientoTransferenciaEntreTienda(desde As DateTime, hasta As DateTime, idsucursal As Integer, filtro As String) As DataTable
        ' Company scoping uses the header's own idempresa here, not the local's as in
        ' transferenciaPorCentral. The same date-only upper bound applies to fecha_emision.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local, a.idalmacen_origen,almacen_origen = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_origen ),a.idalmacen_destino,almacen_destino = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_destino ),a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado,(select sum(cantidad) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_solicitada',(select sum(cantidad_entregada) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_entregada',(select sum(cantidad_despachada) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_despachada',a.glosa, ( select estado from m_estados with (nolock) where codigo_estado = a.codigo_estado ) as estado ,a.codigo_estado ,idsucursal_destino=(select top 1 idsucursal from m_sucursales with (nolock) where idempresa =" & ConfigurationManager.AppSettings("idempresa") & " and idalmacen=a.idalmacen_destino) ,b.idpersona" & _
                            " from reposiciones_cabecera a with (nolock)" & _
                            " left join reposiciones_local b with (nolock) on a.idlocal=b.idlocal" & _
                            " left join reposiciones_tipo c with (nolock) on a.idtipo=c.idtipo" & _
                            " where a.idtipo in (5,6,7,8) and a.codigo_estado<>'05' and fecha_emision between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "' and a.idempresa =" & ConfigurationManager.AppSettings("idempresa")

        If filtro <> "" Then
            sql &= " and " & filtro
        End If

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function cambiaEstadoTRF(ByVal idreposicion As Integer, ByVal codigo_estado As String) As Boolean
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String = ""
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try

                    MsgBox("Error")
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
    End Function

    ''' <summary>
    ''' Sets codigo_estado '01' on every header whose id appears in a comma-separated list, inside
    ''' one transaction. Returns True when at least one row changed.
    ''' </summary>
    Public Shared Function ApruebaTransferencia(ByVal codigos As String) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Dev As New ReposicionesCabecera_BE.DetalleBE
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    Dim ids As New List(Of Integer)
                    ' Each part is trimmed of spaces and single quotes, so "'12', 15" yields 12
                    ' and 15. Blank parts are skipped. A non-numeric part makes Integer.Parse
                    ' throw, which rolls back and rethrows.
                    For Each parte As String In If(codigos, "").Split(","c)
                        Dim valor As String = parte.Trim(" "c, "'"c)
                        If valor <> "" Then ids.Add(Integer.Parse(valor))
                    Next
                    ' One named parameter per id (@id0, @id1, ...) keeps the values out of the SQL
                    ' text. The names and values are added in the same index order.
                    Dim nombres As New List(Of String)
                    For i As Integer = 0 To ids.Count - 1
                        nombres.Add("@id" & i)
                    Next
                    ' An empty or all-blank list produces "in ()", which the server rejects, so
                    ' that input ends in the rethrown exception.
                    sql = "update reposiciones_cabecera set codigo_estado='01' where idreposicion in (" & String.Join(",", nombres) & ");"
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    For i As Integer = 0 To ids.Count - 1
                        db.AddInParameter(cmd, "@id" & i, DbType.Int32, ids(i))
                    Next

                    cmd.CommandTimeout = 100000000
                    ' Success needs only one matching header. Ids that do not exist are ignored
                    ' rather than failing the batch.
                    If db.ExecuteNonQuery(cmd, transaction) >= 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a header with state '23' and writes each detail entry's cantidad_entregada by product
    ''' code, all as one batch in one transaction.
    ''' </summary>
    Public Shared Function ActualizaTransferencia(ByVal BE As ReposicionesCabecera_BE) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Dev As New ReposicionesCabecera_BE.DetalleBE
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' The header update is the first statement of the batch. The detail updates
                    ' are appended after it, each ending with ';'.
                    sql = "update reposiciones_cabecera set codigo_estado='23' where idreposicion='" & BE.IdReposicion & "';"
                    ' Dev is reused as the loop variable. Each entry updates every detail row of
                    ' this header with that product code, so duplicate lines of one product all
                    ' receive the same value.
                    For Each Dev In BE.detalle
                        sql += "UPDATE reposiciones_detalle SET " & _
                         "cantidad_entregada='" & Dev.Cantidad_Entregada & "'" & _
                         " WHERE idreposicion ='" & BE.IdReposicion & "' AND codigo_producto='" & Replace(Dev.Codigo_Producto, "'", "''") & "'; "
                    Next

                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                    cmd.CommandTimeout = 100000000
                    ' For a multi-statement batch ExecuteNonQuery returns the total affected rows.
                    ' The header update alone makes this succeed even when no detail product
                    ' matched.
                    If db.ExecuteNonQuery(cmd, transaction) >= 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets a header to state '05' and records audit movement 5. It creates an audit record first
    ''' when idauditoria is 0.
    ''' </summary>
    Public Shared Function anular(ByVal idreposicion As Integer, ByVal idauditoria As Integer) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Dev As New ReposicionesCabecera_BE.DetalleBE
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' The new audit id is used only for this update and is not returned to the
                    ' caller.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("reposiciones_cabecera", transaction)
                    End If

                    If idauditoria > 0 Then
                        ' If the movement is not recorded, no Return is reached and the function
                        ' yields False. The transaction is left uncommitted and is discarded when
                        ' the connection is disposed.
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", transaction) = True Then
                            ' idauditoria is stored on the header so the record created above
                            ' stays linked to it.
                            sql = "update reposiciones_cabecera set codigo_estado='05', idauditoria='" & idauditoria & "' " & _
                                  " where idreposicion='" & idreposicion & "';"

                            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                            cmd.CommandTimeout = 100000000
                            ' Zero matched headers roll back the audit rows as well and return
                            ' False.
                            If db.ExecuteNonQuery(cmd, transaction) >= 1 Then
                                transaction.Commit()
                                Return True
                            Else
                                transaction.Rollback()
                                Return False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as anular, but sets state '15'. It records the same audit movement type, 5.
    ''' </summary>
    Public Shared Function cerrar(ByVal idreposicion As Integer, ByVal idauditoria As Integer) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Dev As New ReposicionesCabecera_BE.DetalleBE
        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("reposiciones_cabecera", transaction)
                    End If

                    If idauditoria > 0 Then
                        ' A failed movement again falls through to an implicit False with the
                        ' transaction discarded at disposal.
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", transaction) = True Then
                            ' Only codigo_estado and idauditoria change. The detail rows are
                            ' untouched.
                            sql = "update reposiciones_cabecera set codigo_estado='15', idauditoria='" & idauditoria & "' " & _
                                  " where idreposicion='" & idreposicion & "';"

                            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, transaction) >= 1 Then
                                transaction.Commit()
                                Return True
                            Else
                                transaction.Rollback()
                                Return False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs USP_CONSULTA_ANALISIS_TRANSFERENCIAS for a date range and interface and returns its
    ''' first result set.
    ''' </summary>
    Public Shared Function analisisTRF(desde As DateTime, hasta As DateTime, idInterface As String) As DataTable
        ' The two dates are passed as the first eight characters of MiFecha. idInterface is a
        ' string parameter, with Nothing sent as "".
        Dim sql As String = "exec USP_CONSULTA_ANALISIS_TRANSFERENCIAS '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "','" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "', @idInterface"
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idInterface", DbType.String, If(idInterface, ""))

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets requerimiento, interface and secuencia on one header under the caller's transaction.
    ''' The caller commits or rolls back.
    ''' </summary>
    Public Shared Function Actualiza_RequerimientoInterfaceSecuencia(ByVal IdReposicion As Integer, ByVal IdRequerimiento As Integer, ByVal IdInterface As Integer, ByVal Secuencia As Integer, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String

        Try
            ' All four values are written as integer literals. Zero is stored as 0, not NULL,
            ' unlike the insert methods.
            sql = "update reposiciones_cabecera set idrequerimiento=" & IdRequerimiento & ",idinterface=" & IdInterface & ",secuencia=" & Secuencia & " where idreposicion=" & IdReposicion & ";"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            ' The Boolean is converted to the declared Integer return, so success returns -1 (VB's
            ' True) and any other count returns 0.
            Return CBool(db.ExecuteNonQuery(cmd, transaction) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums cantidad over the detail of every reposicion created from the given one through
    ''' idreposicion_origen. It returns a single-row table whose value is 0 when there are none.
    ''' </summary>
    Public Shared Function Cantidades_Atendidas_Devolucion(ByVal idreposicion As Integer) As DataTable
        ' Trae la Cantidad que está ya atendida en la Devolucion
        Dim sql As String = "select isnull(sum(a.cantidad),0) as cantidad from reposiciones_detalle a with (nolock) where a.idreposicion in ( select x1.idreposicion from reposiciones_cabecera x1 with(nolock) where x1.idreposicion_origen = " & idreposicion & ") "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Sets the queue state of a header, but only when its origin warehouse belongs to a sucursal
    ''' with FLAG_DOC_ASINCRONO = 1. Returns True only for exactly one updated row.
    ''' </summary>
    Public Shared Function ActualizaEstadoEnvioCola(ByVal IDREPOSICION As Integer, ByVal estado As String) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using Connection As DbConnection = db.CreateConnection
                Connection.Open()
                Dim transaction As DbTransaction = Connection.BeginTransaction
                Try
                    ' The comma join to M_SUCURSALES acts as the asynchronous-sucursal filter. A
                    ' header from any other sucursal matches nothing and the method returns False.
                    sql = "update A set A.CODIGO_ESTADO_COLA=@estado FROM REPOSICIONES_CABECERA A WITH(NOLOCK), M_SUCURSALES B WITH(NOLOCK)  WHERE A.IDALMACEN_ORIGEN=B.IDALMACEN AND B. FLAG_DOC_ASINCRONO=1  AND  a.IDREPOSICION=" & IDREPOSICION
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@estado", DbType.String, If(estado, ""))

                    cmd.CommandTimeout = 100000000
                    ' Exactly one row is required. A zero count, or a count above one from several
                    ' matching sucursal rows, is rolled back.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the MQ database holds a message whose composite key queue-IDORDER-group
    ''' equals Archivo. Returns "OK" when one exists and "NO" otherwise.
    ''' </summary>
    Public Shared Function VerificarCola(ByVal Archivo As String) As String
        ' The key is built on the server as queue + '-' + IDORDER + '-' + group, so queue "TRF",
        ' order 125 and group "A" match Archivo "TRF-125-A".
        Dim sql As String = "SELECT [queue]+'-'+ convert(varchar,IDORDER) +'-'+ [group] as archivo " & _
            " FROM [torberio_queue].[dbo].[QUEUE_MQ] with (nolock)  where 1=1 and [queue]+'-'+ convert(varchar,IDORDER) +'-'+ [group] =@archivo "

        Dim cola As String = ""
        Dim resp As String = ""
        Dim db As New SqlDatabase(General.ConexionMQ)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@archivo", DbType.String, If(Archivo, ""))
            cmd.CommandTimeout = 100000000
            ' Only the presence of rows matters. No column is read.
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    resp = "OK"
                Else
                    resp = "NO"
                End If

            End Using
            Return resp
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads queue rows from the local SQL Server Compact store whose validado equals valor, newest
    ''' Id first.
    ''' </summary>
    Public Shared Function TraerDataSqlCompact(ByVal valor As String) As DataTable
        Dim con As New SqlServerCe.SqlCeConnection
        Dim da As SqlServerCe.SqlCeDataAdapter
        Dim dt As New DataTable
        ' IN with a single parameter behaves as equality. A comma-separated valor matches only
        ' rows whose validado is that whole string, not each part.
        Dim sql As String = "SELECT [Id],[queue],[IDECOMMERCE],[IDORDER],[fecha],[tipo],[group],[txt],[idqueue],[estado],[MAQUINA],[validado] " & _
            " FROM [QUEUE_MQ] with (nolock) where [validado] in (@valor) " & _
            " order by Id desc;"

        Try
            con.ConnectionString = General.ConexionMQSQLCompact
            con.Open()
            da = New SqlServerCe.SqlCeDataAdapter(sql, con)
            da.SelectCommand.Parameters.AddWithValue("@valor", If(valor, ""))
            da.Fill(dt)

            ' The Finally block disposes the connection after the filled table is returned. The
            ' DataTable stays usable because Fill copied the rows.
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks the Compact-store rows matching queue, IDORDER and group as validado 'OK'. Returns
    ''' False on any exception instead of rethrowing.
    ''' </summary>
    Public Shared Function ActualizaSqlCompact(ByVal queue As String, ByVal IDORDER As String, ByVal group As String) As Boolean
        Dim resp As Boolean
        Dim sql As String = ""
        Dim con As New SqlServerCe.SqlCeConnection
        Dim command As SqlServerCe.SqlCeCommand
        Dim da As SqlServerCe.SqlCeDataAdapter

        ' All three parts of the key must match. A call matching zero rows still returns True,
        ' because the affected count is not checked.
        sql = "update QUEUE_MQ set validado='OK' WHERE [queue]=@queue AND IDORDER=@idorder AND [group] =@group"

        Try
            con.ConnectionString = General.ConexionMQSQLCompact
            con.Open()
            command = New SqlServerCe.SqlCeCommand(sql, con)
            command.Parameters.AddWithValue("@queue", If(queue, ""))
            command.Parameters.AddWithValue("@idorder", If(IDORDER, ""))
            command.Parameters.AddWithValue("@group", If(group, ""))
            command.ExecuteNonQuery()
            resp = True
        Catch ex As Exception
            ' Errors are swallowed here. Callers get only False, with no message.
            resp = False
        Finally
            If command IsNot Nothing Then command.Dispose()
            con.Dispose()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Sets validado back to 'NO' for every Compact-store row of an IDORDER, across all queues and
    ''' groups. TraerDataSqlCompact with "NO" then lists them again.
    ''' </summary>
    Public Shared Function ReenviarSqlCompact(ByVal IDORDER As String) As Boolean
        Dim resp As Boolean
        Dim sql As String = ""
        Dim con As New SqlServerCe.SqlCeConnection
        Dim command As SqlServerCe.SqlCeCommand
        Dim da As SqlServerCe.SqlCeDataAdapter

        ' Returns True whenever the statement runs, even if no row has that IDORDER.
        sql = "update QUEUE_MQ set validado='NO' WHERE  IDORDER=@idorder "
        Try
            con.ConnectionString = General.ConexionMQSQLCompact
            con.Open()
            command = New SqlServerCe.SqlCeCommand(sql, con)
            command.Parameters.AddWithValue("@idorder", If(IDORDER, ""))
            command.ExecuteNonQuery()
            resp = True
        Catch ex As Exception
            resp = False
        Finally
            con.Dispose()
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Inserts a header and a list of detail lines under the caller's transaction. Unlike
    ''' Nuevo_Cabeceratrx, it commits that transaction itself on success and returns True.
    ''' </summary>
    Public Shared Function RegistrarTransferencias(ByVal BE As ReposicionesCabecera_BE, ByVal transaction As DbTransaction, ByVal BEDet As List(Of ReposicionesDetalle_BE)) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim newId As Integer
        Dim sql As String

        Try
            ' The header id is max+1 over reposiciones_cabecera, as in the other insert paths.
            sql = "select isnull(max(idreposicion),0)+1 from reposiciones_cabecera  "
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

            cmd.CommandTimeout = 100000000
            newId = CType(db.ExecuteScalar(cmd), Integer)
            cmd.Dispose()

            ' Audit setup matches Nuevo_Cabeceratrx. If no audit id results or the movement fails,
            ' the function yields False without touching the transaction.
            If BE.IdAuditoria = 0 Then
                BE.IdAuditoria = Auditoria_DAO.Nuevo("reposiciones_cabecera", transaction)
            End If
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, transaction) = True Then
                    ' idkardex_origen is concatenated directly, so a 0 is stored as 0 rather than
                    ' NULL. Emission and due dates are again server time and server time plus four
                    ' days.
                    sql = "INSERT INTO reposiciones_cabecera (idreposicion,fecha_emision,fecha_vence,idalmacen_origen,idalmacen_destino,idlocal,flag_automatico,usuario_creacion,maquina_creacion,fecha_creacion,idtipo,codigo_estado,idauditoria,idempresa,idrequerimiento,idinterface,secuencia,glosa,idkardex_origen) " & _
                          "VALUES ('" & newId & "',GETDATE(),DATEADD(DAY,4,GETDATE())," & IIf(BE.IdAlmacen_Origen = 0, "NULL", BE.IdAlmacen_Origen) & "," & IIf(BE.IdAlmacen_Destino = 0, "NULL", BE.IdAlmacen_Destino) & ",'" & BE.IdLocal & "',@flag_automatico,@usuario_creacion,@maquina_creacion,'" & MiFecha(BE.Fecha_Creacion) & "','" & BE.IdTipo & "',@codigo_estado, " & BE.IdAuditoria & "," & BE.IdEmpresa & "," & IIf(BE.IdRequerimiento = 0, "NULL", BE.IdRequerimiento) & "," & IIf(BE.IdInterface = 0, "NULL", BE.IdInterface) & "," & IIf(BE.Secuencia = 0, "NULL", BE.Secuencia) & ",@glosa," & BE.IdKardex_Origen & ")"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
                    db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.Usuario_Creacion, ""))
                    db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(BE.Usuario_Maquina, ""))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
                    cmd.CommandTimeout = 100000000
                    Dim tx As DbTransaction = transaction
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        ' Every detail entry is stamped with the new header id before insertion,
                        ' which mutates the caller's list.
                        For Each reg As ReposicionesDetalle_BE In BEDet
                            reg.IdReposicion = newId
                        Next
                        ' An empty list makes Nuevo_DetalleListaTrx return False, so the header
                        ' insert is rolled back as well.
                        If Nuevo_DetalleListaTrx(BEDet, transaction) = True Then
                            transaction.Commit()
                            Return True
                        End If

                    End If
                    ' Any failure after the audit step rolls back the caller's transaction,
                    ' including the audit rows.
                    transaction.Rollback()
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes all given detail lines as one batch of INSERTs under the supplied transaction.
    ''' Returns False for an empty list and otherwise True when at least one row was inserted.
    ''' </summary>
    Private Shared Function Nuevo_DetalleListaTrx(ByVal listaDet As List(Of ReposicionesDetalle_BE), ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("select isnull(max(iditem),0)+1 from reposiciones_detalle  ")
        cmd.CommandTimeout = 100000000
        ' The max is read inside the transaction, so lines inserted earlier in the same
        ' transaction are counted.
        Dim newId As Integer = CType(db.ExecuteScalar(cmd, transaction), Integer)
        cmd.Dispose()
        Dim sql As String = ""
        For Each c As ReposicionesDetalle_BE In listaDet
            ' The counter is incremented before each use, so the first line gets max+2. If the
            ' highest iditem is 40, the scalar is 41 and three lines get 42, 43 and 44.
            newId = newId + 1
            ' Codigo_Producto is quoted with embedded apostrophes doubled. The four quantities,
            ' including Cantidad_Entregada, are concatenated as numeric literals, and
            ' cantidad_despachada starts NULL.
            sql += "INSERT INTO reposiciones_detalle (idreposicion,iditem,codigo_producto,cantidad,cantidad_atendida,cantidad_asignada,cantidad_entregada,cantidad_despachada) " & _
                  "VALUES ('" & c.IdReposicion & "','" & newId & "','" & Replace(c.Codigo_Producto, "'", "''") & "'," & c.Cantidad & "," & c.Cantidad_Atendida & "," & c.Cantidad_Asignada & "," & c.Cantidad_Entregada & ", NULL);"
        Next
        ' No lines means no SQL to run, which is reported as False rather than as an empty
        ' success.
        If sql = "" Then Return False
        cmd = db.GetSqlStringCommand(sql)
        cmd.CommandTimeout = 100000000
        ' ExecuteNonQuery returns the summed count for the batch. A failing INSERT raises an
        ' exception instead of lowering the count.
        Return db.ExecuteNonQuery(cmd, transaction) >= 1
    End Function

    ''' <summary>
    ''' Lists idtipo 3 and 7 transfers for locals of the configured company. Client, movement and
    ''' address fields are taken from the linked requerimiento when there is one.
    ''' </summary>
    Public Shared Function transferenciasCD(desde As DateTime, hasta As DateTime, filtro As String) As DataTable
        ' Without a requerimiento, idpersona is the local's persona, idmovimiento is '17',
        ' flag_requerimiento is 'N' and dir_cliente_req is ''. With one, idpersona is the
        ' requerimiento's client (falling back to the local's persona), idmovimiento is its
        ' idtipo_transferencia, the flag is 'S', and the address is the client's direccion_entrega
        ' or ''. The origin defaulting and the date bounds follow transferenciaPorCentral.
        Dim sql As String = "select a.idreposicion, a.fecha_emision, a.fecha_vence,a.idlocal, b.local, isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end) as idalmacen_origen,almacen_origen = ( select almacen from almacenes with (nolock) where idalmacen = isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end) ),a.idalmacen_destino,almacen_destino = ( select almacen from almacenes with (nolock) where idalmacen = a.idalmacen_destino ),a.flag_automatico, a.idtipo, c.tipo, a.flag_enviado,(select sum(cantidad) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_solicitada',(select sum(cantidad_despachada) from reposiciones_detalle with (nolock) where idreposicion = a.idreposicion) as 'cantidad_despachada',a.glosa, ( select estado from m_estados with (nolock) where codigo_estado = a.codigo_estado ) as estado ,a.codigo_estado ,idsucursal_destino=(select top 1 idsucursal from m_sucursales with (nolock) where idempresa =" & ConfigurationManager.AppSettings("idempresa") & " and idalmacen=a.idalmacen_destino) ,idpersona = ( case isnull(a.idrequerimiento,0) when 0 then b.idpersona else ISNULL( ( select ax.IDPERSONA_CLIENTE from REQUERIMIENTO_KARDEX_CABECERA ax with (nolock) where ax.idrequerimiento = a.idrequerimiento ), b.idpersona )  end  ) ,idmovimiento = ( case isnull(a.idrequerimiento,0) when 0 then '17' else ( select ax.idtipo_transferencia from REQUERIMIENTO_KARDEX_CABECERA ax with (nolock) where ax.idrequerimiento = a.idrequerimiento )  end  ) ,flag_requerimiento = ( case isnull(a.idrequerimiento,0) when 0 then 'N' else 'S' end  ) ,dir_cliente_req = isnull(( case isnull(a.idrequerimiento,0) when 0 then '' else ( select bx.direccion_entrega from m_personas bx with (nolock) where bx.idpersona in ( select ax.idpersona_cliente from REQUERIMIENTO_KARDEX_CABECERA ax with (nolock) where ax.idrequerimiento = a.idrequerimiento ) ) end  ), '' ) " & _
        " from reposiciones_cabecera a with (nolock)" & _
        " inner join reposiciones_local b with (nolock) on a.idlocal=b.idlocal and b.idempresa =" & ConfigurationManager.AppSettings("idempresa") & _
        " left join reposiciones_tipo c with (nolock) on a.idtipo=c.idtipo" & _
        " inner join almacenes d with (nolock) on isnull(a.idalmacen_origen,case b.idempresa when 3 then 22 else 1 end)=d.idalmacen" & _
        " where a.idtipo in (3,7) and a.codigo_estado<>'05' and fecha_emision between '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(desde), 8) & "' and '" & Left(TelviZo.BusinessEntities.Definiciones.MiFecha(hasta), 8) & "' "

        ' filtro is raw SQL appended with AND and must use the aliases a to d.
        If filtro <> "" Then
            sql &= " and " & filtro
        End If

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


End Class
