Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Partial Public Class Kardex_DAO

    Public Shared Function listaGuiaRemision() As DataSet
        Dim sQuery As String = "SELECT GETDATE() AS fecha_emision,CAST('' AS VARCHAR) AS numero_guia,CAST('' AS VARCHAR) AS destinatario,CAST('' AS VARCHAR) AS direccion_entrega,CAST('' AS VARCHAR) AS direccion_salida,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS motivo_traslado,CAST('' AS VARCHAR) AS transportista,CAST('' AS VARCHAR) AS direccion_transportista,CAST('' AS VARCHAR) AS ruc_transportista,CAST('' AS VARCHAR) AS placa_transportista,cast('' as varchar) as obs_det, CAST('' AS VARCHAR) AS brevete_transportista,CAST('' AS VARCHAR) AS vehiculo_transportista,CAST('' AS VARCHAR) AS conductor_transportista,cast('' as varchar) as constancia_inscripcion_transportista, 0.0 AS cantidad,CAST('' AS VARCHAR) AS codigo_producto,CAST('' AS VARCHAR) AS descripcion,CAST('' AS VARCHAR) AS unidad_medida,0.0 AS precio_unitario,CAST(0.0 AS DECIMAL) AS importe_subtotal,0 as cajas, 0 as botellas,cast('' as varchar) as glosa, CAST('' as varchar) as vendedor,CAST('' as varchar) as vendedor_telefono,CAST('' as varchar) as cliente_telefono_fijo,CAST('' as varchar) as cliente_telefono_movil,0 as idmovimiento,cast('' as varchar) as proyecto ,cast('' as varchar) as direccion_sucursal,cast('' as varchar) as obs_ot  ,cast('' as varchar) as moneda,cast('' as varchar) as simbolo_moneda,color='',talla='',generico='',codigo_padre='',sucursal_destino='',GETDATE() AS fecha_traslado,codigo_barras='' ,comprobante='' ,descripcion2='' ,idreposicion='',almacen_origen='' ,folio=''  ,DireccionCliente=''  "
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim ocmd As DbCommand = db.GetSqlStringCommand(sQuery)

        Dim dsDatos As New DataSet

        Try
            ocmd.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(ocmd)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            dsDatos.Tables(0).TableName = "GUIA_REMISION"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    Public Shared Function Listar_Todos_Cabecera(ByVal IdAlmacen As Integer, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim sQuery As String = "SELECT a.idkardex,b.persona,a.fecha,d.abreviado AS mon,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado,cantidad=case when a.codigo_estado='05' then 0.0 else (case when a.codigo_documento='005' then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f with (nolock) WHERE a.idkardex=f.idkardex) when a.flag_consignacion='' then ( SELECT SUM(f.cantidad) FROM detalle_kardex f with (nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad) FROM detalle_kardex f with (nolock) WHERE a.idkardex=f.idguia) end else  (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) end)  end ,numero_documento_factura ,a.codigo_documento ,documento_referencia=(select documento from documentos dx  with (nolock) where dx.codigo_documento = a.codigo_documento_factura) ,glosa,flag_separacion=isnull(flag_separacion,'N'),flag_consignacion=isnull(a.flag_consignacion,'N') ,a.idalmacen ,a.idkardex_consignacion ,idkardex_destino=isnull(a.idkardex_destino,0)  ,idkardex_origen=isnull(a.idkardex_origen,0)  ,idalmacen_destino,almacen_origen=case when isnull(idalmacen_origen,0)>0 then (select almacen from almacenes with (nolock) where idalmacen=a.idalmacen_origen) else (case when isnull(a.idkardex_origen,0)<>0 then (select almacen from almacenes  with (nolock) where idalmacen=(select idalmacen from cabecera_kardex with(nolock) where idkardex=a.idkardex_origen)) end) end ,documento_origen=(select (case when codigo_documento='005' then 'GR ' else 'PS ' end)+ (case when x.numero_serie>0 then dbo.formatnum(x.numero_serie,'000')+'-'  else '' end) +dbo.formatnum(x.numero_documento,'0000000')  from cabecera_kardex x  with(nolock)  where idkardex=a.idkardex_origen  ) ,almacen_destino=case when isnull(a.idkardex_destino,0)<>0 then (select almacen from almacenes  with (nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_destino)) end ,almacen_destino2=case when isnull(a.idalmacen_destino,0)>0 then (select almacen from almacenes  with (nolock) where idalmacen=a.idalmacen_destino)  end ,documento_destino=(select (select abreviado+' ' from documentos x  with (nolock) where x.codigo_documento=ff.codigo_documento)+(case when a.numero_serie>0 then dbo.formatnum(a.numero_serie,'000')+'-' else '' end) +dbo.formatnum(numero_documento,'0000000')  from cabecera_kardex ff with(nolock)  where idkardex=a.idkardex_destino  ) ,a.codigo_moneda ,flag_facturado=(case when isnull((select count(idkardex) from detalle_kardex_facturacion  with (nolock) where idkardex=a.idkardex),0)>0 " & _
        "     then  'S'      else 'N'  end) ,idvoucher=isnull(a.idvoucher,0) ,doc_origen=(select (case when codigo_documento='005' then 'GR ' else 'PS ' end)+ dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'0000000')  from cabecera_kardex with (nolock) where idkardex = a.idkardex_origen_transito_idkardexorigen) ,GR=(" & _
        "    select case when codigo_documento='005' " & _
        "			    then 'GR '+dbo.formatnum(numero_serie,'000')+'-' " & _
        "				    else 'PS ' " & _
        "		    end  + dbo.formatnum(numero_documento,'0000000') from cabecera_kardex  with(nolock)  " & _
        "   where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex with(nolock)  where idkardex=a.idkardex_origen) ) ,idreposicion ,folio=(select folio from cabecera_kardex  with(nolock) where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_origen) ), g.idmovimiento FROM cabecera_kardex a with(nolock) LEFT JOIN m_personas b with(nolock)  ON a.idpersona=b.idpersona LEFT JOIN documentos c with(nolock)  ON a.codigo_documento=c.codigo_documento LEFT JOIN m_moneda d with(nolock)  ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados e with(nolock)  ON a.codigo_estado=e.codigo_estado LEFT JOIN almacenes_movimientos g with(nolock)  ON a.idmovimiento=g.idmovimiento LEFT JOIN almacenes h with(nolock)  ON a.idalmacen=h.idalmacen  WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If IdAlmacen > 0 Then sQuery += "AND a.idalmacen='" & IdAlmacen & "' "
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            sQuery += "AND a.fecha BETWEEN '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date), 8) & "' AND '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date), 8) & "' "
        End If
        If Filtro <> "" Then
            sQuery += "AND " & Filtro
        End If

        sQuery += " order by numero_documento "

        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim ocmd As DbCommand = db.GetSqlStringCommand(sQuery)

        Try
            ocmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ocmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Todos_Cabecera_Externo(ByVal IdAlmacen As Integer, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim sQuery As String = "SELECT a.idkardex,b.persona,a.fecha,d.abreviado AS mon,e.estado, a.codigo_estado, a.numero_serie, a.numero_documento, (c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,cantidad=case when a.codigo_estado='05' then 0.0 else (case when a.codigo_documento in ( '005', '008' ) then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad)*-1 FROM detalle_kardex f with (nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad)*-1 FROM detalle_kardex f with (nolock) WHERE a.idkardex=f.idguia) end else  (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) end)  end ,a.codigo_documento ,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado,numero_documento_factura ,flag_separacion=isnull(flag_separacion,'N'),flag_consignacion=isnull(a.flag_consignacion,'N') ,a.idkardex_consignacion ,a.codigo_moneda ,idreposicion ,documento_referencia=(select documento from documentos dx  with (nolock) where dx.codigo_documento = a.codigo_documento_factura) ,glosa,a.idalmacen ,idkardex_destino=isnull(a.idkardex_destino,0)  ,idkardex_origen=isnull(a.idkardex_origen,0)  ,idalmacen_destino,almacen_origen=case when isnull(idalmacen_origen,0)>0 then (select almacen from almacenes with (nolock) where idalmacen=a.idalmacen_origen) else (case when isnull(a.idkardex_origen,0)<>0 then (select almacen from almacenes  with (nolock) where idalmacen=(select idalmacen from cabecera_kardex with(nolock) where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex with(nolock)  where idkardex=a.idkardex_origen ))) end) end ,documento_origen=(select (case when codigo_documento='005' then 'GR ' else 'PS ' end)+ (case when x.numero_serie>0 then dbo.formatnum(x.numero_serie,'000')+'-'  else '' end) +dbo.formatnum(x.numero_documento,'0000000')  from cabecera_kardex x  with(nolock)  where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex with(nolock)  where idkardex=a.idkardex_origen)  ) ,almacen_destino=case when isnull(a.idkardex_destino,0)<>0 then (select almacen from almacenes  with (nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_destino)) end ,almacen_destino2=case when isnull(a.idalmacen_destino,0)>0 then (select almacen from almacenes  with (nolock) where idalmacen=a.idalmacen_destino)  end ,documento_destino=(select (select abreviado+' ' from documentos x  with (nolock) where x.codigo_documento=ff.codigo_documento)+(case when a.numero_serie>0 then dbo.formatnum(a.numero_serie,'000')+'-' else '' end) +dbo.formatnum(numero_documento,'0000000')  from cabecera_kardex ff with(nolock)  where idkardex=a.idkardex_destino  ) ,flag_facturado=(case when isnull((select count(idkardex) from detalle_kardex_facturacion  with (nolock) where idkardex=a.idkardex),0)>0 " & _
       "     then  'S'      else 'N'  end) ,idvoucher=isnull(a.idvoucher,0) ,doc_origen=(select (case when codigo_documento='005' then 'GR ' else 'PS ' end)+ dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'0000000')  from cabecera_kardex with (nolock) where idkardex = a.idkardex_origen_transito_idkardexorigen) ,GR=(" & _
       "    select case when codigo_documento='005' " & _
       "			    then 'GR '+dbo.formatnum(numero_serie,'000')+'-' " & _
       "				    else 'PS ' " & _
       "		    end  + dbo.formatnum(numero_documento,'0000000') from cabecera_kardex  with(nolock)  " & _
       "   where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex with(nolock)  where idkardex=a.idkardex_origen) ) ,folio=(select folio from cabecera_kardex  with(nolock) where idkardex=(select idkardex_origen_transito_idkardexorigen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_origen) ), g.idmovimiento, folio2 = a.folio, ISNULL(A.FLAG_IMPRESO,'N') AS 'a.flag_impreso' FROM cabecera_kardex a with(nolock) LEFT JOIN m_personas b with(nolock)  ON a.idpersona=b.idpersona LEFT JOIN documentos c with(nolock)  ON a.codigo_documento=c.codigo_documento LEFT JOIN m_moneda d with(nolock)  ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados e with(nolock)  ON a.codigo_estado=e.codigo_estado LEFT JOIN almacenes_movimientos g with(nolock)  ON a.idmovimiento=g.idmovimiento LEFT JOIN almacenes h with(nolock)  ON a.idalmacen=h.idalmacen  WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        If IdAlmacen > 0 Then sQuery += "AND a.idalmacen='" & IdAlmacen & "' "
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            sQuery += "AND a.fecha BETWEEN '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date), 8) & "' AND '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date), 8) & "' "
        End If
        If Filtro <> "" Then
            sQuery += "AND " & Filtro
        End If

        sQuery += " order by fecha, codigo_documento, numero_documento "

        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim ocmd As DbCommand = db.GetSqlStringCommand(sQuery)

        Try
            ocmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ocmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function ListaGuiasCorporativo(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim sQuery As String = "SELECT i.empresa,a.idkardex,b.persona,a.fecha,d.abreviado AS mon,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento,(case when a.codigo_documento='005' then dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-'  else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento_barra,ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado,cantidad=case when a.codigo_estado='05' then 0.0 else (case when a.codigo_documento='005' then case when isnull(a.flag_consignacion,'N')='N' then (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) else (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idguia) end else  (SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) end)  end " & _
                        ",numero_documento_factura ,a.codigo_documento ,documento_referencia=(select documento from documentos dx  with(nolock) where dx.codigo_documento = a.codigo_documento_factura) ,glosa,flag_separacion=isnull(flag_separacion,'N'),flag_consignacion=isnull(a.flag_consignacion,'N') ,a.idalmacen ,a.idkardex_consignacion ,idkardex_destino=isnull(a.idkardex_destino,0)  ,idkardex_origen=isnull(a.idkardex_origen,0)  ,idalmacen_destino,almacen_origen=case when isnull(idalmacen_origen,0)>0 then (select almacen from almacenes  with(nolock) where idalmacen=a.idalmacen_origen)" & _
                        " else (case when isnull(a.idkardex_origen,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex  with(nolock) where idkardex=a.idkardex_origen)) end) end ,documento_origen=(select (case when codigo_documento='005' then 'GR ' else 'PS ' end)+ (case when x.numero_serie>0 then dbo.formatnum(x.numero_serie,'000')+'-'  else '' end) +dbo.formatnum(x.numero_documento,'0000000')  from cabecera_kardex x  with(nolock) " & _
                        "where idkardex=a.idkardex_origen  ) ,almacen_destino=case when isnull(a.idkardex_destino,0)<>0 then (select almacen from almacenes  with(nolock) where idalmacen=(select idalmacen from cabecera_kardex with(nolock) where   idkardex=a.idkardex_destino)) end ,almacen_destino2=case when isnull(a.idalmacen_destino,0)>0 then (select almacen from almacenes  with(nolock) where idalmacen=a.idalmacen_destino)  end ,documento_destino=(select (select abreviado+' ' from documentos x  with(nolock) where x.codigo_documento=ff.codigo_documento)+(case when a.numero_serie>0 then dbo.formatnum(a.numero_serie,'000')+'-' else '' end) +dbo.formatnum(numero_documento,'0000000')  from cabecera_kardex ff  with(nolock) where idkardex=a.idkardex_destino  ) " & _
                        ",a.codigo_moneda ,flag_facturado=(case when isnull((select count(idkardex) from detalle_kardex_facturacion  with(nolock) where idkardex=a.idkardex),0)>0 " & _
                        "     then  'S'      else 'N'  end) ,trf=dbo.formatnum(idreposicion,'0000000') + ' - ' + (select estado from m_estados with(nolock) where codigo_estado=(select codigo_estado from reposiciones_cabecera with(nolock) where idreposicion = a.idreposicion))  ,folio ,a.idreposicion FROM cabecera_kardex a  with(nolock) LEFT JOIN m_personas b  with(nolock) ON a.idpersona=b.idpersona LEFT JOIN documentos c  with(nolock) ON a.codigo_documento=c.codigo_documento LEFT JOIN m_moneda d  with(nolock) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados e  with(nolock) ON a.codigo_estado=e.codigo_estado LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento=g.idmovimiento LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen inner join empresas i  with(nolock) on a.idempresa=i.idempresa WHERE 1=1 "
        If Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing Then
            sQuery += "AND a.fecha BETWEEN '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date), 8) & "' AND '" & Left(BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date), 8) & "' "
        End If
        If Filtro <> "" Then
            sQuery += "AND " & Filtro
        End If

        sQuery += " order by a.fecha,numero_documento "

        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim ocmd As DbCommand = db.GetSqlStringCommand(sQuery)

        Try
            ocmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ocmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function liquidacionDevoluciones(idOrdenDistribucion As Integer) As DataTable
        Dim sQuery As String = "SELECT a.idkardex,a.idkardex as iddocumento,b.persona,a.fecha,d.abreviado AS mon,e.estado,a.codigo_estado,a.numero_serie,a.numero_documento,(c.abreviado + ' ' + dbo.FormatNum((case when a.numero_serie =0 then 1 else a.numero_serie end),'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,g.movimiento_almacen,h.almacen,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado,(SELECT SUM(f.cantidad) FROM detalle_kardex f  with(nolock) WHERE a.idkardex=f.idkardex) AS cantidad FROM cabecera_kardex a  with(nolock) LEFT JOIN m_personas b  with(nolock) ON a.idpersona=b.idpersona LEFT JOIN documentos c  with(nolock) ON a.codigo_documento=c.codigo_documento LEFT JOIN m_moneda d  with(nolock) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados e  with(nolock) ON a.codigo_estado=e.codigo_estado LEFT JOIN almacenes_movimientos g  with(nolock) ON a.idmovimiento=g.idmovimiento LEFT JOIN almacenes h  with(nolock) ON a.idalmacen=h.idalmacen left join almacenes_empresas i  with(nolock) on h.idalmacen = i.idalmacen and i.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and iddistribucion=" & idOrdenDistribucion & " and a.codigo_documento='040' "

        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim ocmd As DbCommand = db.GetSqlStringCommand(sQuery)

        Try
            ocmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ocmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

End Class
