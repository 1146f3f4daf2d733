Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo
Imports System

Partial Public Class ConsultasStock_DAO

    ''' <summary>
    ''' Lists kardex headers for the configured company, filtered by an optional warehouse, an
    ''' optional date range and a raw Filtro, and sorted by numero_documento. The cantidad column
    ''' for document code '005' sums detail lines linked by idkardex when flag_consignacion is 'N'
    ''' or null. Otherwise it sums lines linked by idguia. For any other code, a header in state
    ''' '05' reports 0.0 and the rest sum by idkardex. Origin and destination warehouse names are
    ''' looked up through the linked kardex headers and are NULL when no link exists.
    ''' </summary>
    Public Shared Function listaCabecerasPorCodigo(ByVal IdAlmacen As Integer, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim cmd As DbCommand

        ' Filtro may name detail line columns through j (for example j.codigo_producto). DISTINCT
        ' keeps one row per header however many detail lines it has.
        Dim sql As String = "SELECT DISTINCT a.idkardex,b.persona,a.fecha,d.abreviado AS mon,e.estado,a.codigo_estado," & _
                            "a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-' " & _
                            " else '' end " & _
                            " +  " & _
                            "dbo.FormatNum(a.numero_documento,'0000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria," & _
                               "g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado," & _
                               "cantidad=(case when a.codigo_documento='005' then  " & _
                               " case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex)" & _
                               " else (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idguia) end" & _
                               " else " & _
                               "case when a.codigo_estado='05'  then 0.0 " & _
                               " else " & _
                                   "(SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex)end" & _
                               " end" & _
                               "  ) ,numero_documento_factura ,a.codigo_documento " & _
                               ",documento_referencia=(select documento from documentos dx  with(nolock) where dx.codigo_documento = a.codigo_documento_factura) " & _
                               ",glosa,flag_separacion=isnull(flag_separacion,'N'),flag_consignacion=isnull(a.flag_consignacion,'N') " & _
                               ",a.idalmacen " & _
                               ",a.idkardex_consignacion " & _
                               ",idkardex_destino=isnull(a.idkardex_destino,0)  " & _
                               ",idkardex_origen=isnull(a.idkardex_origen,0)  " & _
                               ",idalmacen_destino,almacen_origen=case when isnull(a.idkardex_origen,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex with(nolock)  where idkardex=a.idkardex_origen)) end  " & _
                               ",almacen_destino=case when isnull(a.idkardex_destino,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_destino)) end  " & _
                               ",almacen_destino2=case when isnull(a.idalmacen_destino,0)>0 then (select almacen from almacenes  with(nolock) where idalmacen=a.idalmacen_destino)  end  " & _
                               "FROM cabecera_kardex a  with(nolock) " & _
                               "LEFT JOIN m_personas b  with(nolock) ON a.idpersona=b.idpersona " & _
                               "LEFT JOIN documentos c  with(nolock) ON a.codigo_documento=c.codigo_documento " & _
                               "LEFT JOIN m_moneda d  with(nolock) ON a.codigo_moneda=d.codigo_moneda " & _
                               "LEFT JOIN m_estados e  with(nolock) ON a.codigo_estado=e.codigo_estado " & _
                               "LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento=g.idmovimiento " & _
                               "LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen  " & _
                               "left join almacenes_empresas i  with(nolock) on h.idalmacen = i.idalmacen and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' left join detalle_kardex j  with(nolock) on a.idkardex=j.idkardex " & _
                               "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' An IdAlmacen of 0 or below adds no warehouse condition, so every warehouse of the
        ' company is listed.
        If IdAlmacen > 0 Then
            sql += "AND a.idalmacen='" & IdAlmacen & "' "
        End If

        ' Comparing a Date with Nothing tests for the default Date value. The range is added only
        ' when both dates were set; if either is left at its default, no date condition applies.
        If Not Fecha_Inicio = Nothing And Not Fecha_Fin = Nothing Then
            sql += "AND a.fecha BETWEEN '" & Left(Definiciones.MiFecha(Fecha_Inicio.Date), 8) & "' AND '" & Left(Definiciones.MiFecha(Fecha_Fin.Date), 8) & "' "
        End If

        ' Filtro is added without a trailing space. This works because the order by text starts
        ' with one.
        If Not Filtro = "" Then sql += "AND " & Filtro
        sql = sql & " order by numero_documento "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' As elsewhere, only the message survives the rethrow.
            Throw (New Exception(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure USP_RECALCULA_DETALLE_KARDEX for the configured company,
    ''' warehouse, product and year. It returns True once the procedure finishes. Any failure is
    ''' rethrown as an exception, so the function never returns False. The company id comes from the
    ''' app settings as text and is sent as an Int32 parameter, so it must be numeric.
    ''' </summary>
    Public Shared Function RecalculaDetalleKardex(ByVal idalmacen As Integer, ByVal codigo_producto As String, ByVal anio As Integer) As Boolean
        Dim cmd As DbCommand
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetStoredProcCommand("USP_RECALCULA_DETALLE_KARDEX")
        Try
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@idempresa", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@idalmacen", DbType.Int32, idalmacen)
            db.AddInParameter(cmd, "@codigo_producto", DbType.String, codigo_producto)
            db.AddInParameter(cmd, "@anio", DbType.Int32, anio)
            db.ExecuteNonQuery(cmd)
            Return True
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try
    End Function

    Public Shared Function RPL(ByVal idempresa As Integer,ByVal sucursales As String,ByVal empresas As String,ByVal almacen_relleno As String,ByVal idalmacen_relleno As Integer,ByVal marcas As String) As DataTable
        Dim cmd As DbCommand
        ' Reads rows from temporal_rpl_part in the torberio_faro_reporting database and joins them
        ' to the product datamart. The join applies a collation to a.codigo_producto so that codes
        ' in the two tables can be compared. A null warehouse name is replaced by '100000', which
        ' the loops after the query detect and overwrite.
        Dim sql As String = "select idempresa,idalmacen,codigo_producto=upper(a.codigo_producto),en_oc_simple,stock," & _
                            "almacen=isnull(almacen,'100000'),empresa,predistribuido,transito,unidades_vendidas," & _
                            "b.categoria,b.linea,b.sublinea,b.marca,b.codigo_padre,b.temporada," & _
                            "costo_unitario,precio_publico,precio_vigente,b.producto,estado_producto,disponible_cd,proceso,pivote,dato_pivote,orden_pivote" & _
                            ",b.idcategoria " & _
                            ",disponible " & _
                            ",a.coleccion,b.tipo_producto,origen=b.hecho_en " & _
                            ",guias_transito,trf_transito=isnull(trf_transito,0) " & _
                            ",sem0=isnull(sem0,0),sem1=isnull(sem1,0),sem2=isnull(sem2,0),sem3=isnull(sem3,0),sem4=isnull(sem4,0)" & _
                            ",est_tda=isnull(est_tda,0),est_cd=isnull(est_cd,0)" & _
                            ",stock_cd=isnull(stock_cd,0),sem_prom=isnull(sem_prom,0)" & _
                            ",b.descripcion_padre,b.talla,b.color,b.proveedor," & _
                            "trf_pendientes " & _
                            ",b.subcategoria, b.material " & _
                            " from torberio_faro_reporting..temporal_rpl_part a with (nolock) " & _
                            " left join torberio_faro_reporting..datamart_logistica_productos b with(nolock) on " & _
                            " a.codigo_producto collate  Modern_Spanish_CI_AS =b.codigo_producto " & _
                            " where 1=1  "

        ' In Visual Basic, a String compared with Nothing using = is also equal when it is empty.
        ' Both Nothing and "" therefore skip this condition. sucursales is spliced into IN lists,
        ' so it must be a comma-separated list of warehouse ids. This condition keeps only brands
        ' assigned to those warehouses' locals, and only where FLAG_CORNER is 'N' and
        ' CODIGO_ESTADO is '01'.
        If Not sucursales = Nothing Then
            sql = sql & " and b.codigo_marca in ((select codigo_marca from REPOSICIONES_LOCAL a " & _
                        " left join REPOSICIONES_LOCAL_MARCA b on " & _
                        " a.IDLOCAL = b.IDLOCAL  " & _
                        " where idalmacen in (" & sucursales & ") " & _
                        " and isnull(FLAG_CORNER,'S')='N' " & _
                        " and CODIGO_ESTADO='01' " & _
                        " group by codigo_marca)) "
        End If

        ' This restricts the first part to the listed warehouses, in addition to the brand
        ' restriction above.
        If Not sucursales = Nothing Then
            sql = sql & " and idalmacen in (" & sucursales & ") "
        End If


        ' The second part adds rows with no warehouse (idalmacen null or 0). Union all matches
        ' columns by position, and the names come from the first select. The seven literal zeros
        ' after origen stand in for guias_transito, trf_transito and sem0 through sem4, and the
        ' later zeros stand in for sem_prom and trf_pendientes. Adding a column to either select
        ' requires the same position in the other.
        sql = sql & " union all select idempresa,idalmacen " & _
                    ",codigo_producto=upper(a.codigo_producto),en_oc_simple,stock " & _
                    ",almacen=isnull(almacen,'100000'),empresa,predistribuido=isnull(predistribuido,0),transito=isnull(transito,0),unidades_vendidas=isnull(unidades_vendidas,0)," & _
                            "b.categoria,b.linea,b.sublinea,b.marca,b.codigo_padre,b.temporada," & _
                            "costo_unitario,precio_publico,precio_vigente,b.producto,estado_producto,disponible_cd,proceso,pivote,dato_pivote,orden_pivote" & _
                            ",b.idcategoria " & _
                            ",disponible " & _
                            ",a.coleccion,b.tipo_producto,origen=b.hecho_en ,0,0 ,0,0,0,0,0,est_tda=isnull(est_tda,0),est_cd=isnull(est_cd,0),stock_cd=isnull(stock_cd,0),0" & _
                            ",b.descripcion_padre,b.talla,b.color,b.proveedor ,0 ,b.subcategoria, b.material" & _
                            " from torberio_faro_reporting..temporal_rpl_part a with (nolock) " & _
                            " left join torberio_faro_reporting..datamart_logistica_productos b with(nolock) on " & _
                            " a.codigo_producto collate  Modern_Spanish_CI_AS =b.codigo_producto " & _
                            " where 1=1  " & _
                            " and isnull(idalmacen,0)=0 "

        ' The second part gets only the brand restriction, because its rows have no warehouse to
        ' match against sucursales.
        If Not sucursales = Nothing Then
            sql = sql & " and b.codigo_marca in ((select codigo_marca from REPOSICIONES_LOCAL a with(nolock) " & _
                            " left join REPOSICIONES_LOCAL_MARCA b  with(nolock) " & _
                            " on a.IDLOCAL = b.IDLOCAL  " & _
                            " where idalmacen in (" & sucursales & ") " & _
                            " and isnull(FLAG_CORNER,'S')='N' " & _
                            " and CODIGO_ESTADO='01' " & _
                            " group by codigo_marca)) "
        End If


        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Dim dtRPL As New DataTable
            ' Only the first table of the DataSet is used.
            dtRPL = db.ExecuteDataSet(cmd).Tables(0)

            'completando el almacen par

            Dim idalmacen As Integer = 0
            Dim almacen As String = ""
            ' Takes the id and name from the first row whose idalmacen differs from 100000, and
            ' Exit For stops after that row. If no such row exists, idalmacen stays 0 and almacen
            ' stays "".
            For Each fila As DataRow In dtRPL.Select("idalmacen<>'100000'")
                idalmacen = fila("idalmacen")
                almacen = fila("almacen")
                Exit For
            Next

            ' Rows without a warehouse take the id and name found above, so every row carries the
            ' same warehouse as the first real one.
            For Each fila As DataRow In dtRPL.Select("idalmacen is null or idalmacen=0")
                fila("idalmacen") = idalmacen
                fila("almacen") = almacen
            Next

            ' Rows whose name came back as the '100000' replacement value get the real name.
            For Each fila As DataRow In dtRPL.Select("almacen='100000'")
                fila("almacen")=almacen
            Next

            ' AcceptChanges marks the edited rows as unchanged, so the caller receives a table
            ' with no pending row states.
            dtRPL.AcceptChanges()

            Return dtRPL
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds the wholesale version of the RPL table from ALMACENES_SALDOS, for warehouse 196 and
    ''' the company given in pidempresa. Its columns follow the RPL shape, but most of them are
    ''' constants. It adds weekly sales for the 'MAYORISTAS' channel (sem0 to sem4), prices and
    ''' discounts from price lists 4 and 27, days since the first '007' movement in warehouse 196,
    ''' and a transfer-in-transit flag. The week bounds come from the current date, so the same call
    ''' returns different weeks on different days.
    ''' </summary>
    Public Shared Function RPL_MAYORISTAS(ByVal idempresa As Integer, ByVal sucursales As String, ByVal empresas As String, _
                                          ByVal almacen_relleno As String, ByVal idalmacen_relleno As Integer, ByVal pidempresa As String) As DataTable
        Dim cmd As DbCommand
        Dim fecha_now As Date
        Dim sem0 As Integer = 0
        Dim sem1 As Integer = 0
        Dim sem2 As Integer = 0
        Dim sem3 As Integer = 0
        Dim sem4 As Integer = 0

        fecha_now = DateTime.Now
        Dim diasemana As Integer = 0
        ' With Sunday as the first day, DatePart returns 1 for Sunday through 7 for Saturday.
        ' resta is 1 minus that value. For a Wednesday (4), resta is -3, which moves back to the
        ' Sunday of the current week.
        diasemana = DatePart(DateInterval.Weekday, fecha_now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Dim resta As Integer = diasemana * -1 + 1

        Dim fi0ini As String
        Dim ff0fin As String
        Dim fi1ini As String
        Dim ff1fin As String
        Dim fi2ini As String
        Dim ff2fin As String
        Dim fi3ini As String
        Dim ff3fin As String
        Dim fi4ini As String
        ' These dates are stored in String variables and read back with Convert.ToDateTime, so
        ' each round trip depends on the current culture's date format. Week 0 runs from that
        ' Sunday through today. Each earlier week starts 7 days before the previous start and ends
        ' on the day before it: sem1 covers fi1ini to ff0fin, and so on down to sem4, which covers
        ' fi4ini to ff3fin.
        fi0ini = DateAdd(DateInterval.Day, resta, fecha_now).Date
        fi1ini = DateAdd(DateInterval.Day, -7, Convert.ToDateTime(fi0ini)).Date
        ff0fin = DateAdd(DateInterval.Day, -1, Convert.ToDateTime(fi0ini)).Date
        fi2ini = DateAdd(DateInterval.Day, -7, Convert.ToDateTime(fi1ini)).Date
        ff1fin = DateAdd(DateInterval.Day, -1, Convert.ToDateTime(fi1ini)).Date
        fi3ini = DateAdd(DateInterval.Day, -7, Convert.ToDateTime(fi2ini)).Date
        ff2fin = DateAdd(DateInterval.Day, -1, Convert.ToDateTime(fi2ini)).Date
        fi4ini = DateAdd(DateInterval.Day, -7, Convert.ToDateTime(fi3ini)).Date
        ff3fin = DateAdd(DateInterval.Day, -1, Convert.ToDateTime(fi3ini)).Date

        ' Each sem column sums DATAMART_VENTAS quantities for the product and company, with
        ' fecha_documento converted to text with style 112 and compared against yyyyMMdd bounds.
        ' precio_mayorista reads list 4 and precio_publico reads list 27, both keyed by the parent
        ' code, and a missing price becomes 0. est_cd is the absolute number of days from now to
        ' the earliest '007' movement in warehouse 196. With no such movement it becomes 0,
        ' because the minimum falls back to GETDATE().
        Dim sql As String = "Select T1.IDEMPRESA,T1.IDALMACEN,codigo_producto=upper(b.codigo_producto) collate SQL_Latin1_General_CP1_CI_AS," & _
                             "0 As en_oc_simple, " & _
                             "0.0 As Stock, " & _
                             "'' As almacen, " & _
                             " (Select EMPRESA collate SQL_Latin1_General_CP1_CI_AS From " & _
                             " EMPRESAS T2 With(NoLock) Where T1.IDEMPRESA = T2.IDEMPRESA) as empresa," & _
                             "0 As predistribuido,0 As transito,0 As unidades_vendidas,b.categoria,b.linea,b.sublinea," & _
                             "b.marca,b.codigo_padre,b.temporada," & _
                             "isnull((Select Convert(Decimal(18,2),IsNull(COSTO_UNITARIO_MN,0)) from productos_costos t1x With(NoLock) " & _
                             "Where t1x.codigo_producto = T1.codigo_producto And t1x.idempresa = T1.idempresa),0)  As costo_unitario, " & _
                             "Convert(Decimal(18,2),IsNull((SELECT PRECIO FROM LISTA_PRECIOS_DETALLE_ITEM T3 With(NoLock) " & _
                             "Where T3.IDLISTA = 4 And T3.CODIGO_PRODUCTO = B.CODIGO_PADRE),0)) As precio_mayorista, " & _
                             "Convert(Decimal(18,2),IsNull((SELECT PRECIO FROM LISTA_PRECIOS_DETALLE_ITEM T4 With(NoLock) " & _
                             "Where T4.IDLISTA = 27 And T4.CODIGO_PRODUCTO = B.CODIGO_PADRE),0)) As precio_publico, " & _
                             "0 As precio_vigente, " & _
                             "b.producto, " & _
                             "'' As estado_producto,0 As disponible_cd,GETDATE() AS proceso," & _
                             "'' As pivote,0 As dato_pivote,0 As orden_pivote" & _
                             ",b.idcategoria " & _
                             ",0 As disponible " & _
                             ",b.tipo_producto," & _
                             "origen=CASE WHEN LEN(LTRIM(RTRIM(b.hecho_en))) > 0 THEN b.HECHO_EN Else 'NO DEFINIDO' End,0 As guias_transito," & _
                             "(SELECT Convert(Int,IsNull(sum(cantidad),0)) " & _
                             "	FROM torberio_faro_reporting..DATAMART_VENTAS DV With(NoLock)" & _
                             "	WHERE CONVERT(VARCHAR(8),DV.fecha_documento,112) BETWEEN '" & Convert.ToDateTime(fi0ini).ToString("yyyyMMdd") & "' " & _
                             "AND '" & fecha_now.ToString("yyyyMMdd") & "' " & _
                             "	AND DV.codigo_producto collate SQL_Latin1_General_CP1_CI_AS = b.codigo_producto " & _
                             "	AND DV.idempresa =T1.idempresa " & _
                             "	AND DV.canal = 'MAYORISTAS'" & _
                             "	) AS sem0," & _
                             "(SELECT Convert(Int,IsNull(sum(cantidad),0)) " & _
                             "	FROM torberio_faro_reporting..DATAMART_VENTAS DV With(NoLock)" & _
                             "	WHERE CONVERT(VARCHAR(8),DV.fecha_documento,112) BETWEEN '" & Convert.ToDateTime(fi1ini).ToString("yyyyMMdd") & "' " & _
                             "AND '" & Convert.ToDateTime(ff0fin).ToString("yyyyMMdd") & "' " & _
                             "	AND DV.codigo_producto collate SQL_Latin1_General_CP1_CI_AS = b.codigo_producto " & _
                             "	AND DV.idempresa =T1.idempresa " & _
                             "	AND DV.canal = 'MAYORISTAS'" & _
                             "	 " & _
                             "	) AS sem1," & _
                             "(SELECT Convert(Int,IsNull(sum(cantidad),0)) " & _
                             "	FROM torberio_faro_reporting..DATAMART_VENTAS DV With(NoLock)" & _
                             "	WHERE CONVERT(VARCHAR(8),DV.fecha_documento,112) BETWEEN '" & Convert.ToDateTime(fi2ini).ToString("yyyyMMdd") & "' " & _
                             "AND '" & Convert.ToDateTime(ff1fin).ToString("yyyyMMdd") & "' " & _
                             "	AND DV.codigo_producto collate SQL_Latin1_General_CP1_CI_AS = b.codigo_producto " & _
                             "	AND DV.idempresa =T1.idempresa " & _
                             "	AND DV.canal = 'MAYORISTAS'" & _
                             "	 " & _
                             "	) AS sem2," & _
                             "(SELECT Convert(Int,IsNull(sum(cantidad),0)) " & _
                             "	FROM torberio_faro_reporting..DATAMART_VENTAS DV With(NoLock)" & _
                             "	WHERE CONVERT(VARCHAR(8),DV.fecha_documento,112) BETWEEN '" & Convert.ToDateTime(fi3ini).ToString("yyyyMMdd") & "' " & _
                             "AND '" & Convert.ToDateTime(ff2fin).ToString("yyyyMMdd") & "' " & _
                             "	AND DV.codigo_producto collate SQL_Latin1_General_CP1_CI_AS = b.codigo_producto " & _
                             "	AND DV.idempresa =T1.idempresa " & _
                             "	AND DV.canal = 'MAYORISTAS'" & _
                             "		 " & _
                             "	) AS sem3," & _
                             "(SELECT Convert(Int,IsNull(sum(cantidad),0)) " & _
                             "	FROM torberio_faro_reporting..DATAMART_VENTAS DV With(NoLock)" & _
                             "	WHERE CONVERT(VARCHAR(8),DV.fecha_documento,112) BETWEEN '" & Convert.ToDateTime(fi4ini).ToString("yyyyMMdd") & "' " & _
                             "AND '" & Convert.ToDateTime(ff3fin).ToString("yyyyMMdd") & "' " & _
                             "	AND DV.codigo_producto collate SQL_Latin1_General_CP1_CI_AS = b.codigo_producto " & _
                             "	AND DV.idempresa =T1.idempresa " & _
                             "		AND DV.canal = 'MAYORISTAS'" & _
                             "	) AS sem4," & _
                             "		0 As est_tda," & _
                             " est_cd = ABS(DATEDIFF(DAY,GETDATE(),(select ISNULL(MIN(FECHA),GETDATE()) from torberio_faro_reporting..DATAMART_LOGISTICA_MOVIMIENTOS With(NoLock) " & _
                             " Where IDALMACEN = 196 And CODIGO_PRODUCTO = B.CODIGO_PRODUCTO and CODIGO_DOCUMENTO = '007'))),"


        ' trf_transito is 1 when at least one row links this warehouse's orders in state '01',
        ' '25' or '29' to a replenishment not in state '10', a kardex header and a kardex line for
        ' the product. Otherwise it is 0. count over IsNull counts joined rows, so any match gives
        ' 1.
        sql = sql & "0 As stock_cd," & _
                    "0 As sem_prom,b.descripcion_padre,b.talla,b.color,b.proveedor," & _
                    "(select Case When count(IsNull(ck.IDREPOSICION,0)) > 0 Then 1 Else 0 End from pedido_detalle ax with(nolock) " & _
                    "inner join pedido_cabecera bx with(nolock) on ax.idpedido = bx.idpedido  " & _
                    "Inner Join reposiciones_cabecera rc with(nolock) On rc.IDPEDIDO = ax.IDPEDIDO " & _
                    "	Inner Join cabecera_kardex ck with(nolock) On ck.IDREPOSICION = RC.IDREPOSICION " & _
                    "Inner Join DETALLE_KARDEX dk With(NoLock) On dk.IDKARDEX = ck.IDKARDEX And dk.CODIGO_PRODUCTO = ax.CODIGO_PRODUCTO " & _
                    "	where bx.codigo_estado in ('01','25','29') AND bx.IDALMACEN = T1.IDALMACEN " & _
                    "	AND ax.CODIGO_PRODUCTO = T1.codigo_producto AND RC.CODIGO_ESTADO <> '10' ) As trf_transito, " & _
                    "0 As trf_pendientes," & _
                    "0.0  As totalsem, "


        ' Dscto and Dscto1 both read PORC_DESCUENTO from list 4. flag_oferta, precio_oferta and
        ' codigo_compra come from subqueries without top 1, which must find at most one row each
        ' or the query fails. The brand restriction matches RPL's, fixed to warehouse 196.
        sql = sql & " 0.0 As invcto, " & _
                    " 0.0 As invtvta, " & _
                    " 0.0 As mmu, " & _
                    " 0.0 PVM1, " & _
                    "Convert(Decimal(18,2),IsNull((SELECT PORC_DESCUENTO FROM LISTA_PRECIOS_DETALLE_ITEM T3 With(NoLock) " & _
                    "Where T3.IDLISTA = 4 And T3.CODIGO_PRODUCTO = B.CODIGO_PADRE),0)) Dscto, " & _
                    "Convert(Decimal(18,2),IsNull((SELECT PORC_DESCUENTO FROM LISTA_PRECIOS_DETALLE_ITEM T3 With(NoLock) " & _
                    "Where T3.IDLISTA = 4 And T3.CODIGO_PRODUCTO = B.CODIGO_PADRE),0)) Dscto1, " & _
                    "(SELECT FLAG_PRECIO_OFERTA FROM LISTA_PRECIOS_DETALLE_ITEM T3 With(NoLock) " & _
                    "Where T3.IDLISTA = 4 And T3.CODIGO_PRODUCTO = B.CODIGO_PADRE) As flag_oferta, " & _
                    "Convert(Decimal(18,2),IsNull((SELECT PRECIO_OFERTA FROM LISTA_PRECIOS_DETALLE_ITEM T3 With(NoLock) " & _
                    "Where T3.IDLISTA = 4 And T3.CODIGO_PRODUCTO = B.CODIGO_PADRE),0)) As precio_oferta " & _
                    ",codigo_compra=(select CODIGO_COMPRA from PRODUCTOS_COMPRAS xx with (nolock) where xx.CODIGO_PRODUCTO=T1.CODIGO_PRODUCTO)" & _
                    "	,coleccion=ISNULL(COLECCION,'')" & _
                    "		From ALMACENES_SALDOS T1 With(NoLock)" & _
                    "	left join torberio_faro_reporting..datamart_logistica_productos b with(nolock) on " & _
                    "		T1.codigo_producto collate  Modern_Spanish_CI_AS =b.codigo_producto" & _
                    "			 " & _
                    "			where 1=1 " & _
                    "		and b.codigo_marca in ((select codigo_marca from REPOSICIONES_LOCAL a " & _
                    "	left join REPOSICIONES_LOCAL_MARCA b on " & _
                    "		a.IDLOCAL = b.IDLOCAL  " & _
                    " Where idalmacen in (196)  " & _
                    " And isnull(FLAG_CORNER,'S')='N'  " & _
                    " And CODIGO_ESTADO='01' " & _
                    "  group by codigo_marca)) " & _
                    "		And T1.Idalmacen in (196)   " & _
                    " And T1.idempresa = @pidempresa "

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' pidempresa is bound as text for the @pidempresa placeholder at the end of the query.
            db.AddInParameter(cmd, "@pidempresa", DbType.String, pidempresa)
            Dim dtRPL As New DataTable
            dtRPL = db.ExecuteDataSet(cmd).Tables(0)

            'completando el almacen par

            Dim idalmacen As Integer = 0
            Dim almacen As String = ""
            ' This runs the same fill steps as RPL. Here, though, the second pass matches rows
            ' whose idalmacen equals 100000, instead of null or 0.
            For Each fila As DataRow In dtRPL.Select("idalmacen<>'100000'")
                idalmacen = fila("idalmacen")
                almacen = fila("almacen")
                Exit For
            Next

            For Each fila As DataRow In dtRPL.Select("idalmacen='100000'")
                fila("idalmacen") = idalmacen
                fila("almacen") = almacen
            Next

            For Each fila As DataRow In dtRPL.Select("almacen='100000'")
                fila("almacen") = almacen
            Next

            ' As in RPL, AcceptChanges clears the row states left by the fill loops.
            dtRPL.AcceptChanges()

            Return dtRPL
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try
    End Function

    Public Shared Function CruceSaldosDinet(desde As Date, hasta As Date) As DataTable

        Dim cmd As DbCommand

        ' Returns the headers whose fecha lies in the range, oldest first. The bounds are built
        ' the same way as in the other date filters, from the first eight characters of
        ' Definiciones.MiFecha.
        Dim sql As String = "select idcruce,fecha,idtxt_dinet from almacenes_cruce_cabecera  with(nolock) where fecha between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' order by fecha asc "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try

    End Function

    Public Shared Function CruceSaldosdetalleDinet(id As Integer) As DataTable

        Dim cmd As DbCommand

        ' The warehouse name is looked up with idalmacen 1 mapped to 47, but the a.idalmacen
        ' column still returns the stored value. stock_fecha is always returned as 0.0. order by 1
        ' sorts by the first column, the warehouse name. Rows with no matching product are dropped
        ' by the inner join, while missing category and brand give NULLs.
        Dim sql As String = "select almacen=(select almacen from almacenes with (nolock) where idalmacen= (case when a.idalmacen=1 then 47 else a.idalmacen end)), idcruce,iditem, a.codigo_producto,cantidad ,stock_fecha=0.0 ,producto ,a.idalmacen ,categoria ,marca from almacenes_cruce_detalle a with (nolock) inner join productos b with (nolock) on a.codigo_producto = b.codigo_producto left join familia_categorias c with (nolock) on b.idcategoria = c.idcategoria left join m_marcas d with (nolock) on b.codigo_marca = d.codigo_marca where idcruce=" & id & "order by 1 asc "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw (New Exception(ex.Message))
        End Try

    End Function

End Class
