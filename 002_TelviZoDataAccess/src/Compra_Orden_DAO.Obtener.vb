' Loads an order header and its store distribution rows from SQL Server through Enterprise
' Library's SqlDatabase. Each function builds its own database object from General.Conexion and
' sends one parameterized SELECT. Obtener_Cabecera resolves user names, the latest tray approver
' and the origin order number with correlated subqueries, then copies every column into a
' Compra_Orden_BE, putting a default in place of each NULL. Obtener_Dist_Tienda returns
' distribution lines with warehouse names as a DataTable. The two functions share no state beyond
' the connection string and can be called in any order.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.SPM
Imports Utilitarios.Fechas
Imports System.Configuration

Partial Public Class Compra_Orden_DAO

    ''' <summary>
    ''' A matching row yields a filled entity; no match yields a blank entity whose IdOrden is 0, so
    ''' callers test IdOrden = 0 to tell that the order was not found.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdOrden As Integer) As TelviZo.BusinessEntities.Compra_Orden_BE
        Dim SQL As String

        ' The correlated subqueries each add one column. usuario_aprobador looks up the name for
        ' usuario_aprobacion. usuario_creador looks up the user on the auditoria_movimientos row
        ' with idestado=1. aprobador_multiple takes the codigo_usuario with the highest secuencia
        ' in the order's tray. NroOrdenOrigen becomes '' when there is no origin order.
        ' numero_orden is returned as the result of dbo.FormatNum with the '000000' mask.
        SQL = "SELECT titulo_uso,idorden,(dbo.FormatNum(a.numero_orden,'000000')) AS numero_orden,idpersona,fecha_emision,fecha_entrega,fecha_vencimiento," & _
                "codigo_forpag,codigo_moneda,condicion_pago,observacion,direccion_entrega,tipo_cambio,codigo_estado,local_exterior,incluye_impuesto," & _
                "idauditoria,tipo_persona,flag_aprobado,porc_impuesto,referencia,area_trabajo,importe_descuento_global " & _
                ",usuario_aprobador=(select nombre from sys_usuarios  with(NOLOCK) where codigo_usuario = a.usuario_aprobacion ) " & _
                ",mes_gasto,idbandeja " & _
                ",usuario_creador=(select nombre from sys_usuarios  with(NOLOCK) where codigo_usuario=(select usuario from auditoria_movimientos  with(NOLOCK) where idestado=1 and idauditoria=a.idauditoria )) " & _
                ",idproyecto " & _
                ",aprobador_multiple=(select top 1  x2.codigo_usuario from bandeja_aprobacion_cabecera x1  with(NOLOCK)" & _
                                                                " left join bandeja_aprobacion_detalle x2  with(NOLOCK) on x1.idbandeja = x2.idbandeja and x1.idempresa=@idempresa" & _
                                                                " where codigo_documento='013' and x1.idbandeja=a.idbandeja and x1.iddocumento=a.idorden order by secuencia desc ) " & _
                ",a.usuario_aprobacion " & _
                ",codigo_documento " & _
                ",importe_total,importe_subtotal,importe_impuesto" & _
                " ,importe_percepcion" & _
                " ,porc_retencion" & _
                " ,importe_retencion" & _
                " ,idadjuntar=isnull(a.idadjuntar,0)" & _
                " ,flag_predistribuida" & _
                " ,IdOrden_Origen " & _
                " ,NroOrdenOrigen =  isnull((select dbo.FormatNum(cb.numero_orden,'000000') from compras_orden_cabecera cb  with(NOLOCK) where  cb.IdOrden = a.IdOrden_Origen ),'')" & _
                " , flag_sin_interface" & _
                ", isnull(flag_enviado_dinet,'N') as flag_enviado_dinet " & _
                ", isnull(flag_complementaria,'N') as flag_complementaria " & _
                ", solicitante, porcentaje, idtipo_costeo_importacion, idtipo_embarque " & _
                "   FROM compras_orden_cabecera a with(NOLOCK) WHERE idorden=@idorden"

        Dim dbSqlCommand As DbCommand
        Dim dblDatabase As New SqlDatabase(General.Conexion)

        dbSqlCommand = dblDatabase.GetSqlStringCommand(SQL)
        ' The company id comes from the appSettings key "idempresa", or '' if the key is absent.
        ' It is used only inside the join condition of the aprobador_multiple subquery.
        dblDatabase.AddInParameter(dbSqlCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        dblDatabase.AddInParameter(dbSqlCommand, "@idorden", DbType.Int32, IdOrden)
        Dim Cabecera As New TelviZo.BusinessEntities.Compra_Orden_BE

        Try
            Dim dr As DbDataReader
            ' CommandTimeout is measured in seconds and applies to this command only.
            dbSqlCommand.CommandTimeout = 100000000
            dr = dblDatabase.ExecuteReader(dbSqlCommand)

            Using dr

                ' The loop copies each row into the same entity. idorden filters to one order, but
                ' if several rows came back, the last one read would win.
                If dr.HasRows Then
                    ' Not dr.Read = False is simply "while Read() returns True".
                    While Not dr.Read = False

                        ' Every assignment follows one pattern: a DBNull becomes a
                        ' type-appropriate default, and any other value is assigned as returned by
                        ' the reader. IIf evaluates both branches, which is harmless here because
                        ' dr.Item has no side effects.
                        Cabecera.IdOrden = (IIf(IsDBNull(dr.Item("idorden")), 0, dr.Item("idorden")))
                        ' The query returns numero_orden as formatted text, so only the NULL
                        ' fallback is numeric.
                        Cabecera.Numero_Orden = (IIf(IsDBNull(dr.Item("numero_orden")), 0, dr.Item("numero_orden")))
                        Cabecera.IdPersona = (IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona")))
                        ' Null dates become Nothing, which is the property type's default value.
                        Cabecera.Fecha_Emision = (IIf(IsDBNull(dr.Item("fecha_emision")), Nothing, dr.Item("fecha_emision")))

                        Cabecera.Fecha_Entrega = (IIf(IsDBNull(dr.Item("fecha_entrega")), Nothing, dr.Item("fecha_entrega")))

                        Cabecera.Fecha_Vencimiento = (IIf(IsDBNull(dr.Item("fecha_vencimiento")), Nothing, dr.Item("fecha_vencimiento")))
                        Cabecera.Codigo_ForPag = (IIf(IsDBNull(dr.Item("codigo_forpag")), "", dr.Item("codigo_forpag")))
                        Cabecera.Codigo_Moneda = (IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda")))
                        Cabecera.Condicion_Pago = (IIf(IsDBNull(dr.Item("condicion_pago")), "", dr.Item("condicion_pago")))
                        Cabecera.Observacion = (IIf(IsDBNull(dr.Item("observacion")), "", dr.Item("observacion")))
                        Cabecera.Direccion_Entrega = (IIf(IsDBNull(dr.Item("direccion_entrega")), "", dr.Item("direccion_entrega")))
                        Cabecera.Tipo_Cambio = (IIf(IsDBNull(dr.Item("tipo_cambio")), 0, dr.Item("tipo_cambio")))
                        Cabecera.Codigo_Estado = (IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado")))
                        ' Missing flags get fixed letters, here "L", and "N" for the Y/N-style
                        ' flags that follow.
                        Cabecera.Local_Exterior = (IIf(IsDBNull(dr.Item("local_exterior")), "L", dr.Item("local_exterior")))
                        Cabecera.Incluye_Impuesto = (IIf(IsDBNull(dr.Item("incluye_impuesto")), "N", dr.Item("incluye_impuesto")))
                        Cabecera.IdAuditoria = (IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria")))
                        Cabecera.Tipo_Persona = (IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona")))
                        Cabecera.Flag_Aprobado = (IIf(IsDBNull(dr.Item("flag_aprobado")), "N", dr.Item("flag_aprobado")))
                        Cabecera.Porc_Impuesto = (IIf(IsDBNull(dr.Item("porc_impuesto")), 0, dr.Item("porc_impuesto")))
                        Cabecera.titulo_uso = (IIf(IsDBNull(dr.Item("titulo_uso")), "", dr.Item("titulo_uso")))
                        Cabecera.referencia = (IIf(IsDBNull(dr.Item("referencia")), "", dr.Item("referencia")))
                        Cabecera.area_trabajo = (IIf(IsDBNull(dr.Item("area_trabajo")), "", dr.Item("area_trabajo")))
                        Cabecera.Importe_descuento_global = (IIf(IsDBNull(dr.Item("Importe_descuento_global")), 0, dr.Item("Importe_descuento_global")))
                        Cabecera.Usuario_aprobador = (IIf(IsDBNull(dr.Item("usuario_aprobador")), "", dr.Item("usuario_aprobador")))
                        Cabecera.Mes_gasto = (IIf(IsDBNull(dr.Item("mes_gasto")), 0, dr.Item("mes_gasto")))
                        Cabecera.Idbandeja = (IIf(IsDBNull(dr.Item("idbandeja")), 0, dr.Item("idbandeja")))
                        Cabecera.Usuario_creador = (IIf(IsDBNull(dr.Item("usuario_creador")), "", dr.Item("usuario_creador")))
                        Cabecera.Idproyecto = (IIf(IsDBNull(dr.Item("idproyecto")), 0, dr.Item("idproyecto")))
                        Cabecera.Aprobador_multiple = (IIf(IsDBNull(dr.Item("aprobador_multiple")), "", dr.Item("aprobador_multiple")))
                        Cabecera.usuario_aprobacion = (IIf(IsDBNull(dr.Item("usuario_aprobacion")), "", dr.Item("usuario_aprobacion")))
                        ' A missing document code defaults to "013", the same code the
                        ' aprobador_multiple subquery filters on.
                        Cabecera.Codigo_documento = (IIf(IsDBNull(dr.Item("codigo_documento")), "013", dr.Item("codigo_documento")))
                        Cabecera.Importe_SubTotal = (IIf(IsDBNull(dr.Item("importe_subtotal")), 0, dr.Item("importe_subtotal")))
                        Cabecera.Importe_Impuesto = (IIf(IsDBNull(dr.Item("importe_impuesto")), 0, dr.Item("importe_impuesto")))
                        Cabecera.Importe_Total = (IIf(IsDBNull(dr.Item("importe_total")), 0, dr.Item("importe_total")))

                        Cabecera.importe_percepcion = (IIf(IsDBNull(dr.Item("importe_percepcion")), 0, dr.Item("importe_percepcion")))
                        Cabecera.porc_retencion = (IIf(IsDBNull(dr.Item("porc_retencion")), 0, dr.Item("porc_retencion")))
                        Cabecera.importe_retencion = (IIf(IsDBNull(dr.Item("importe_retencion")), 0, dr.Item("importe_retencion")))
                        ' idadjuntar is already wrapped in isnull(...,0) in the SQL, so this
                        ' fallback gives the same result.
                        Cabecera.idadjuntar = (IIf(IsDBNull(dr.Item("idadjuntar")), 0, dr.Item("idadjuntar")))
                        Cabecera.Flag_PreDistribuida = (IIf(IsDBNull(dr.Item("flag_predistribuida")), "N", dr.Item("flag_predistribuida")))

                        Cabecera.IdOrden_Origen = (IIf(IsDBNull(dr.Item("IdOrden_Origen")), 0, dr.Item("IdOrden_Origen")))
                        ' The SQL already maps a missing origin number to '', so this default
                        ' matches it.
                        Cabecera.NroOrdenOrigen = (IIf(IsDBNull(dr.Item("NroOrdenOrigen")), "", dr.Item("NroOrdenOrigen")))
                        Cabecera.flag_sin_interface = (IIf(IsDBNull(dr.Item("flag_sin_interface")), "N", dr.Item("flag_sin_interface")))
                        Cabecera.flag_complementaria = (IIf(IsDBNull(dr.Item("flag_complementaria")), "N", dr.Item("flag_complementaria")))
                        Cabecera.Solicitante = (IIf(IsDBNull(dr.Item("solicitante")), "", dr.Item("solicitante")))
                        ' flag_enviado_dinet and flag_complementaria are isnull'ed to 'N' in the
                        ' query as well.
                        Cabecera.flag_enviado_dinet = (IIf(IsDBNull(dr.Item("flag_enviado_dinet")), "N", dr.Item("flag_enviado_dinet")))

                        Cabecera.Porcentaje = (IIf(IsDBNull(dr.Item("porcentaje")), 0, dr.Item("porcentaje")))
                        Cabecera.IdTipo_Costeo_Importacion = (IIf(IsDBNull(dr.Item("IdTipo_Costeo_Importacion")), 0, dr.Item("IdTipo_Costeo_Importacion")))
                        Cabecera.IdTipo_Embarque = (IIf(IsDBNull(dr.Item("IdTipo_Embarque")), 0, dr.Item("IdTipo_Embarque")))

                    End While

                    ' Returning inside Using still disposes the reader before control leaves the
                    ' function.
                    Return Cabecera
                End If
            End Using
            ' Reached only when the reader had no rows. Setting IdOrden to 0 marks the "not found"
            ' result.
            Cabecera.IdOrden = 0
            Return Cabecera
        Catch ex As Exception
            ' Callers receive a plain Exception with the same message text. The original exception
            ' is not attached as InnerException.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns every distribution line stored for the order. The table is empty, not Nothing, when
    ''' there are none.
    ''' </summary>
    Public Shared Function Obtener_Dist_Tienda(ByVal IdOrden As Integer) As DataTable
        Dim sQLCd As String

        ' The LEFT JOINs keep lines whose origin or destination warehouse id has no match in
        ' ALMACENES; those names come back as NULL. cantidad_despachada is always the constant 0
        ' here. Only the distribution table is read WITH (NOLOCK).
        sQLCd = "SELECT d.idorden, d.sku, d.cantidad, d.idalmacen_origen, o.ALMACEN AS almacen_origen, d.idalmacen_destino, " & _
        "s.ALMACEN AS almacen_destino, D.IDLOCAL_DESTINO, 0 AS cantidad_despachada,d.box,d.documento_referencia " & _
        "FROM compras_orden_distribucion_tienda d  with(NOLOCK) LEFT JOIN " & _
        "ALMACENES o ON d.IDALMACEN_ORIGEN = o.IDALMACEN LEFT JOIN ALMACENES s ON d.IDALMACEN_DESTINO = s.IDALMACEN WHERE d.idorden=@idorden"

        Dim dblDatabase As New SqlDatabase(General.Conexion)
        Dim dbSqlCommand As DbCommand

        dbSqlCommand = dblDatabase.GetSqlStringCommand(sQLCd)
        ' Only @idorden is sent; unlike the header query, this one does not filter by company.
        dblDatabase.AddInParameter(dbSqlCommand, "@idorden", DbType.Int32, IdOrden)
        Try
            dbSqlCommand.CommandTimeout = 100000000

            ' ExecuteDataSet opens and closes the connection itself, so nothing is left to
            ' dispose. Tables(0) holds the single result set of the SELECT.
            Dim objDataset As DataSet = dblDatabase.ExecuteDataSet(dbSqlCommand)
            Return objDataset.Tables(0)

        Catch ex As Exception
            ' Same wrapping as in Obtener_Cabecera: only the message survives.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
