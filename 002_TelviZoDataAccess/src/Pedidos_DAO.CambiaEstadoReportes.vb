Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Partial Public Class Pedidos_DAO

    ''' <summary>
    ''' Sets an order's codigo_estado, plus any extra SET assignments passed as raw SQL, and records
    ''' an audit movement of type 2 carrying the glosa. It opens its own connection and transaction
    ''' and commits only when the audit movement and the update both succeed. It returns True only
    ''' after that commit.
    ''' </summary>
    Public Function cambiaEstado(ByVal idpedido As Integer, ByVal idauditoria As Integer, ByVal codigo_estado As String, ByVal glosa As String, ByVal campos_adicionales As String) As Boolean
        Dim cad As String
        ' campos_adicionales is inserted as-is ahead of the state assignment, so it must be valid
        ' "column = value" SQL. With "flag = 'S'" and order 5 the result is "update
        ' pedido_cabecera set flag = 'S',   codigo_estado = @codigo_estado where IDPEDIDO=5".
        ' Nothing or "" adds nothing.
        cad = "update pedido_cabecera set  " & IIf(campos_adicionales = Nothing, "", campos_adicionales + ", ") &
                    "  codigo_estado = @codigo_estado where IDPEDIDO=" & idpedido
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)
        ' The state travels as a parameter; a Nothing state is sent as an empty string.
        db.AddInParameter(comando, "@codigo_estado", DbType.String, If(codigo_estado, ""))

        Dim transaccion As DbTransaction
        Dim flagOK As Boolean = False

        Try
            ' The Using block closes the connection on every exit path, including exceptions.
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                transaccion = cn.BeginTransaction
                ' Without a caller-supplied audit id, a new header is created inside this
                ' transaction so it commits or rolls back with the update.
                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("PEDIDO_CABECERA", transaccion)
                End If
                If idauditoria > 0 Then
                    ' The glosa is cut to its first 100 characters before it is stored in the
                    ' audit movement.
                    Dim exito As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, Left(glosa, 100), transaccion)
                    If exito Then
                        comando.CommandTimeout = 100000000
                        ' Zero affected rows, for example an unknown idpedido, counts as failure.
                        exito = db.ExecuteNonQuery(comando, transaccion) >= 1

                        If exito Then
                            flagOK = True
                            transaccion.Commit()
                        Else
                            ' The rollback also undoes the audit header and movement written
                            ' earlier in this transaction.
                            transaccion.Rollback()
                            flagOK = False
                        End If
                    End If

                End If

            End Using

        Catch ex As Exception
            flagOK = False
            ' flagOK is reset, but the rethrow means the caller sees only the exception, carrying
            ' the original message.
            Throw New Exception(ex.Message)
        End Try
        Return flagOK
    End Function


    ''' <summary>
    ''' Runs the stored procedure USP_PEDIDOS_EC_ENVIADOS_DINET and returns its first result set.
    ''' Its columns are whatever the procedure selects.
    ''' </summary>
    Public Function PedidosECEnviadosDinet() As DataTable
        Dim cad As String
#Region "cad"
        cad = "EXEC USP_PEDIDOS_EC_ENVIADOS_DINET"
#End Region

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)

        Try
            comando.CommandTimeout = 100000000

            ' A procedure that returns several result sets would have all but the first ignored
            ' here.
            Return db.ExecuteDataSet(comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns the order types whose codigo_estado is '01'.
    ''' </summary>
    Public Function listarTodosTipo() As DataTable
        Dim cad As String
#Region "cad"
        ' Missing flag_txd and flag_cola values come back as 'N', so callers can compare against
        ' 'S'/'N' without checking for DBNull.
        cad = "select idpedido_tipo,tipo, codigo_estado, isnull(flag_txd,'N') as flag_txd , isnull(flag_cola,'N') as flag_cola from pedido_tipo with(nolock) where codigo_estado = '01' "
#End Region

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)

        Try
            comando.CommandTimeout = 100000000

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' The query runs outside the Try block, so database errors reach the caller as the
        ' original exception instead of being rewrapped.
        Return db.ExecuteDataSet(comando).Tables(0)

    End Function


    ''' <summary>
    ''' Lists the sellers whose codigo_estado is '01' and whose flag_mayorista is 'S', as id and
    ''' name.
    ''' </summary>
    Public Function listarTodosVendedoresMayorista() As DataTable
        Dim cad As String
#Region "cad"
        ' The query runs outside the Try below, so database errors reach the caller unwrapped.
        cad = "select idvendedor,vendedor from clientes_vendedores with(nolock) where codigo_estado = '01' and flag_mayorista = 'S' "
#End Region

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)

        Try
            comando.CommandTimeout = 100000000

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return db.ExecuteDataSet(comando).Tables(0)

    End Function

    ''' <summary>
    ''' Builds an aged receivables report of documents for clients in canal 2 within an inclusive
    ''' date range. The company comes from the idempresa setting, and Filtro is appended as raw SQL.
    ''' Each row carries the open balance and places it in one age bucket, along with seller, bank
    ''' tracking and location data.
    ''' </summary>
    Public Function VerReporteMayorista(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim cad As String
        ' dias_vence is the negated DATEDIFF from today to the due date, so a document due 10 days
        ' ago gives 10 and one due in 5 days gives -5. Balances fall in buckets of under 31,
        ' 31-60, 61-90, 91-120 and over 120 days, so future due dates land in the first one. For
        ' codes '003', '026' and '069' amounts are negated. For example, 500 total, 200 paid and
        ' 45 days late puts 300 in 31_60, or -300 for '003'.
        cad = "SET DATEFIRST 1;" + _
        "select " + _
        "a.codigo_documento" + _
        ", nro_credito=case when e.flag_venta='S' then isnull((select top 1 idcredito from movimiento_documento with(nolock) where idtransaccion=a.idtransaccion),0) else isnull(idcredito,0) end " + _
        ",fecha_emision=CAST(CONVERT(char(10),fecha_documento,103) AS VARCHAR) " + _
        ",e.abreviado " + _
        ",documento=e.abreviado+' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " + _
        ",estado = ( case a.codigo_documento " + _
        "when '012' then ( select substring(x1.situacion_detalle, 10, 20) from letras_situacion_detalle x1 with (nolock) " + _
        "where x1.idsituacion = ( " + _
        "SELECT TOP 1 SD1.IDSITUACION FROM SEGUIMIENTO_DOCUMENTO SD1 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD1.IDTRANSACCION ORDER BY SD1.SECUENCIA DESC  ) " + _
        "and x1.idsituacion_detalle = ( " + _
        "SELECT TOP 1 SD2.IDSITUACION_DETALLE FROM SEGUIMIENTO_DOCUMENTO SD2 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD2.IDTRANSACCION ORDER BY SD2.SECUENCIA DESC ) ) " + _
        "else '' end ) " + _
        ",fecha_vencimiento=CAST(CONVERT(char(10),a.fecha_vencimiento,103) AS VARCHAR),dias_vence=(case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 " + _
        ",'30_dias_saldo' = " + _
        "case when ((case when a.codigo_estado='12' " + _
        "then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) < 31 " + _
        "then (case when a.codigo_documento " + _
        "in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) else 0 end" + _
        ", '31_60_dias_saldo' = " + _
        "case when ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) > 30 " + _
        "and ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) < 61 " + _
        "then (case when a.codigo_documento in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) else 0 end" + _
        ", '61_90_dias_saldo' = " + _
        "case when ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) > 60 " + _
        "and ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) < 91 " + _
        "then (case when a.codigo_documento in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) else 0 end" + _
        ", '91_120_dias_saldo' = " + _
        "case when ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) > 90 " + _
        "and ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) < 121 " + _
        "then (case when a.codigo_documento in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) else 0 end" + _
        ", '120_mas_dias_saldo' = " + _
        "case when ((case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 ) > 120 " + _
        "then (case when a.codigo_documento " + _
        "in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) else 0 end " + _
        ",case when a.codigo_documento in ('003', '026', '069') then a.importe_total * -1 else a.importe_total end as importe_total,importe_devolucion = 0,case when a.codigo_documento in ('003', '026', '069' ) then isnull(a.importe_acuenta,0) * -1 else isnull(a.importe_acuenta,0) end as importe_amortizacion" + _
        ",vendedor = ISNULL( ISNULL(b.vendedor, " + _
        "(SELECT VENDEDOR FROM CLIENTES_VENDEDORES WITH (NOLOCK) " + _
        "WHERE IDVENDEDOR IN ( SELECT IDVENDEDOR FROM PEDIDO_CABECERA WITH (NOLOCK) WHERE IDPEDIDO IN ( SELECT IDPEDIDO FROM REPOSICIONES_CABECERA WITH (NOLOCK) WHERE IDREPOSICION IN ( SELECT IDREPOSICION FROM CABECERA_KARDEX WITH (NOLOCK) WHERE IDKARDEX IN ( SELECT TOP 1 IDKARDEX FROM DETALLE_KARDEX_FACTURACION WITH (NOLOCK) WHERE IDTRANSACCION = A.IDTRANSACCION_ORIGEN ) ) ) ) ) ) " + _
        ", 'VENDEDOR NO DEFINIDO' ) " + _
        ",persona = cast(a.idpersona as varchar) + ' ' + f.persona " + _
        ",case when a.codigo_documento in ('003', '026', '069' ) then (select sum(cantidad) from detalle_documento with(nolock) where idtransaccion=a.idtransaccion) * -1 when a.codigo_documento in ('012') then 0 else (select sum(cantidad) from detalle_documento with(nolock) where idtransaccion=a.idtransaccion) end as cantidad_unidades" + _
        ",banco= ( SELECT ABREVIADO FROM M_CAJABANCO WHERE CODIGO_BANCO IN ( SELECT TOP 1 SD3.CODIGO_BANCO FROM SEGUIMIENTO_DOCUMENTO SD3 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD3.IDTRANSACCION ORDER BY SD3.SECUENCIA DESC ) ) " + _
        ",numero_unico = (SELECT TOP 1 SD4.NUMERO_UNICO FROM SEGUIMIENTO_DOCUMENTO SD4 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD4.IDTRANSACCION ORDER BY SD4.SECUENCIA DESC ) " + _
        ",importe_letra = 0 " + _
        ",modalidad_cobranza_por_letra='' " + _
        ",moneda=g.abreviado " + _
        ",cargo=isnull((select importe_total from cabecera_documento ax with(nolock) inner join documentos bx with(nolock) on ax.codigo_documento=bx.codigo_documento where bx.flag_notadebito='S' and ax.codigo_estado<>'05' and ax.idtransaccion = a.idtransaccion_origen and isnull(ax.FLAG_SALDO_ANTERIOR,'N')= CASE AX.CODIGO_DOCUMENTO WHEN '012' THEN 'N' ELSE (CASE WHEN AX.FECHA_DOCUMENTO < '20170901' THEN 'S' ELSE 'N' END ) END ),0) " + _
        ",saldo=(case when a.codigo_documento in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) " + _
        ",f.direccion_entrega " + _
        ",dpto = ISNULL(( SELECT D1.UBICACION_GEOGRAFICA FROM M_UBICACION_GEOGRAFICA D1 WITH (NOLOCK) WHERE D1.CODIGO_UBIGEO_REAL = LEFT(I.CODIGO_UBIGEO_REAL,2) + '0000' ), 'SIN REGISTRO DE DEPARTAMENTO') " + _
        ",provincia = ISNULL(( SELECT P1.UBICACION_GEOGRAFICA FROM M_UBICACION_GEOGRAFICA P1 WITH (NOLOCK) WHERE P1.CODIGO_UBIGEO_REAL = LEFT(I.CODIGO_UBIGEO_REAL,4) + '00' ), 'SIN REGISTRO DE PROVINCIA') " + _
        ",zona = isnull( ( SELECT Z1.ZONA FROM PLANIFICACION_ZONA Z1 WITH (NOLOCK) WHERE Z1.IDZONA IN ( SELECT TOP 1 Z2.IDZONA FROM M_PERSONAS_LOCALES Z2 WITH (NOLOCK) WHERE Z2.IDPERSONA = A.IDPERSONA ORDER BY Z2.SECUENCIA ) ), 'SIN REGISTRO DE ZONA') " + _
        ",codigo_ubigeo = ISNULL(CAST(I.CODIGO_UBIGEO_REAL AS VARCHAR(100)),'SIN REGISTRO DE UBIGEO') " + _
        ",distrito = ISNULL(I.UBICACION_GEOGRAFICA,'SIN REGISTRO DE DISTRITO') " + _
        ",ubigeo='' " + _
        ",codigo_cliente=f.idpersona " + _
        ",nombre_cliente=f.persona" + _
        " from cabecera_Documento a with(nolock) " + _
        "left join M_PERSONAS_CLIENTES_CANAL_VENTA c with(nolock) on a.idpersona=c.idpersona " + _
        "inner join m_monedas g with(nolock) on a.codigo_moneda=g.codigo_moneda " + _
        "inner join m_estados d with(nolock) on a.codigo_estado=d.codigo_estado" + _
        " inner join documentos e with(nolock) on a.codigo_Documento = e.codigo_documento" + _
        " inner join m_personas f with(nolock) on a.idpersona = f.idpersona " + _
        "LEFT JOIN M_UBICACION_GEOGRAFICA I WITH (NOLOCK) ON F.UBIGEO = I.CODIGO_UBIGEO " + _
        "LEFT JOIN DETALLE_KARDEX_FACTURACION J WITH (NOLOCK) ON A.IDTRANSACCION = J.IDTRANSACCION " + _
        "LEFT JOIN CABECERA_KARDEX K WITH (NOLOCK) ON J.IDKARDEX = K.IDKARDEX " + _
        "LEFT JOIN REPOSICIONES_CABECERA L WITH (NOLOCK) ON K.IDREPOSICION = L.IDREPOSICION " + _
        "LEFT JOIN PEDIDO_CABECERA M WITH (NOLOCK) ON L.IDPEDIDO = M.IDPEDIDO " + _
        "left join CLIENTES_VENDEDORES b with(nolock) on M.idvendedor=b.idvendedor" + _
        " where c.idcanal = 2 AND A.IDPERSONA <> 98679 and fecha_documento between '" & Fecha_Inicio.ToString("yyyyMMdd") & _
        "' and '" & Fecha_Fin.ToString("yyyyMMdd") & _
        "' and a.idempresa = @idempresa" & _
        " and a.codigo_estado<>'05' and a.codigo_estado<>'12' and a.codigo_documento not in ( '024', '025', '026', '006' ) and IsNull(a.idsucursal,1) = 1 "

        ' Filtro is inserted after the last WHERE condition and before GROUP BY, so it must start
        ' with its own connector, such as " and a.idpersona = 10".
        If Filtro <> "" Then
            cad += Filtro
        End If


        ' Grouping collapses duplicate rows produced by the kardex/reposiciones/pedido left joins,
        ' so each document appears once for each distinct seller found.
        cad += " GROUP BY A.CODIGO_DOCUMENTO, A.IDTRANSACCION, A.IDCREDITO, E.FLAG_VENTA, A.FECHA_DOCUMENTO, E.ABREVIADO, A.NUMERO_SERIE, A.NUMERO_DOCUMENTO, A.FECHA_VENCIMIENTO, A.CODIGO_ESTADO, A.IMPORTE_TOTAL, A.IMPORTE_ACUENTA, B.VENDEDOR, A.IDPERSONA, F.PERSONA, G.ABREVIADO, A.IDTRANSACCION_ORIGEN, F.direccion_entrega, I.CODIGO_UBIGEO_REAL, I.UBICACION_GEOGRAFICA, F.IDPERSONA "
        cad += " order by a.fecha_vencimiento, a.fecha_documento, e.abreviado, a.numero_documento asc "

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)
        ' A missing idempresa setting is sent as an empty string, which matches no company rows.
        db.AddInParameter(comando, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            comando.CommandTimeout = 100000000
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' The query runs outside the Try above, so database errors reach the caller as the
        ' original exception.
        Return db.ExecuteDataSet(comando).Tables(0)
    End Function

    ''' <summary>
    ''' Same document selection as VerReporteMayorista, extended with order number, order state and
    ''' product, brand and category taken from the order's detail lines. It has no age buckets, and
    ''' it does not apply the idsucursal condition.
    ''' </summary>
    Public Function VerReporteMayoristaPed(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim cad As String
        ' The seller comes only from the joined order, with no subquery fallback, so documents
        ' without a linked order show 'VENDEDOR NO DEFINIDO'. Joining PEDIDO_DETALLE produces one
        ' row per product line of the order. For a document of an order with 3 products, the
        ' importe and saldo values therefore repeat across 3 rows.
        cad = "SET DATEFIRST 1;" + _
        "select " + _
        "a.codigo_documento" + _
        ", nro_credito=case when e.flag_venta='S' then isnull((select top 1 idcredito from movimiento_documento with(nolock) where idtransaccion=a.idtransaccion),0) else isnull(idcredito,0) end " + _
        ",fecha_emision=CAST(CONVERT(char(10),fecha_documento,103) AS VARCHAR) " + _
        ",e.abreviado " + _
        ",documento=e.abreviado+' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " + _
        ",estado = ( case a.codigo_documento " + _
        "when '012' then ( select substring(x1.situacion_detalle, 10, 20) from letras_situacion_detalle x1 with (nolock) " + _
        "where x1.idsituacion = ( " + _
        "SELECT TOP 1 SD1.IDSITUACION FROM SEGUIMIENTO_DOCUMENTO SD1 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD1.IDTRANSACCION ORDER BY SD1.SECUENCIA DESC  ) " + _
        "and x1.idsituacion_detalle = ( " + _
        "SELECT TOP 1 SD2.IDSITUACION_DETALLE FROM SEGUIMIENTO_DOCUMENTO SD2 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD2.IDTRANSACCION ORDER BY SD2.SECUENCIA DESC ) ) " + _
        "else '' end ) " + _
        ",fecha_vencimiento=CAST(CONVERT(char(10),a.fecha_vencimiento,103) AS VARCHAR),dias_vence=(case when a.codigo_estado='12' then 0 else datediff(day,getdate(),a.fecha_vencimiento) end) * -1 " + _
        ",case when a.codigo_documento in ('003', '026', '069') then a.importe_total * -1 else a.importe_total end as importe_total,importe_devolucion = 0,case when a.codigo_documento in ('003', '026', '069' ) then isnull(a.importe_acuenta,0) * -1 else isnull(a.importe_acuenta,0) end as importe_amortizacion" + _
        ",vendedor = ISNULL( b.vendedor , 'VENDEDOR NO DEFINIDO' ) " + _
        ",persona = cast(a.idpersona as varchar) + ' ' + f.persona " + _
        ",case when a.codigo_documento in ('003', '026', '069' ) then (select sum(cantidad) from detalle_documento with(nolock) where idtransaccion=a.idtransaccion) * -1 when a.codigo_documento in ('012') then 0 else (select sum(cantidad) from detalle_documento with(nolock) where idtransaccion=a.idtransaccion) end as cantidad_unidades" + _
        ",banco= ( SELECT ABREVIADO FROM M_CAJABANCO WHERE CODIGO_BANCO IN ( SELECT TOP 1 SD3.CODIGO_BANCO FROM SEGUIMIENTO_DOCUMENTO SD3 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD3.IDTRANSACCION ORDER BY SD3.SECUENCIA DESC ) ) " + _
        ",numero_unico = (SELECT TOP 1 SD4.NUMERO_UNICO FROM SEGUIMIENTO_DOCUMENTO SD4 WITH (NOLOCK) WHERE A.IDTRANSACCION = SD4.IDTRANSACCION ORDER BY SD4.SECUENCIA DESC ) " + _
        ",importe_letra = 0 " + _
        ",modalidad_cobranza_por_letra='' " + _
        ",moneda=g.abreviado " + _
        ",cargo=isnull((select importe_total from cabecera_documento ax with(nolock) inner join documentos bx with(nolock) on ax.codigo_documento=bx.codigo_documento where bx.flag_notadebito='S' and ax.codigo_estado<>'05' and ax.idtransaccion = a.idtransaccion_origen and isnull(ax.FLAG_SALDO_ANTERIOR,'N')= CASE AX.CODIGO_DOCUMENTO WHEN '012' THEN 'N' ELSE (CASE WHEN AX.FECHA_DOCUMENTO < '20170901' THEN 'S' ELSE 'N' END ) END ),0) " + _
        ",saldo=(case when a.codigo_documento in ( '003', '026', '069' ) then ( a.importe_total - isnull(a.importe_acuenta,0) ) * -1 else ( a.importe_total - isnull(a.importe_acuenta,0) ) end ) " + _
        ",f.direccion_entrega " + _
        ",dpto = ISNULL(( SELECT D1.UBICACION_GEOGRAFICA FROM M_UBICACION_GEOGRAFICA D1 WITH (NOLOCK) WHERE D1.CODIGO_UBIGEO_REAL = LEFT(I.CODIGO_UBIGEO_REAL,2) + '0000' ), 'SIN REGISTRO DE DEPARTAMENTO') " + _
        ",provincia = ISNULL(( SELECT P1.UBICACION_GEOGRAFICA FROM M_UBICACION_GEOGRAFICA P1 WITH (NOLOCK) WHERE P1.CODIGO_UBIGEO_REAL = LEFT(I.CODIGO_UBIGEO_REAL,4) + '00' ), 'SIN REGISTRO DE PROVINCIA') " + _
        ",zona = isnull( ( SELECT Z1.ZONA FROM PLANIFICACION_ZONA Z1 WITH (NOLOCK) WHERE Z1.IDZONA IN ( SELECT TOP 1 Z2.IDZONA FROM M_PERSONAS_LOCALES Z2 WITH (NOLOCK) WHERE Z2.IDPERSONA = A.IDPERSONA ORDER BY Z2.SECUENCIA ) ), 'SIN REGISTRO DE ZONA') " + _
        ",codigo_ubigeo = ISNULL(CAST(I.CODIGO_UBIGEO_REAL AS VARCHAR(100)),'SIN REGISTRO DE UBIGEO') " + _
        ",distrito = ISNULL(I.UBICACION_GEOGRAFICA,'SIN REGISTRO DE DISTRITO') " + _
        ",ubigeo='' " + _
        ",codigo_cliente=f.idpersona " + _
        ",nombre_cliente=f.persona, " + _
        "nro_pedido = M.NUMERO_PEDIDO, " + _
        "estado_ped = (SELECT ESTADO FROM M_ESTADOS WITH(NOLOCK) Where CODIGO_ESTADO = m.CODIGO_ESTADO)," + _
        "nom_prod = p.PRODUCTO," + _
        "ma.MARCA," + _
        "fc.CATEGORIA" + _
        " from cabecera_Documento a with(nolock) " + _
        "left join M_PERSONAS_CLIENTES_CANAL_VENTA c with(nolock) on a.idpersona=c.idpersona " + _
        "inner join m_monedas g with(nolock) on a.codigo_moneda=g.codigo_moneda " + _
        "inner join m_estados d with(nolock) on a.codigo_estado=d.codigo_estado" + _
        " inner join documentos e with(nolock) on a.codigo_Documento = e.codigo_documento" + _
        " inner join m_personas f with(nolock) on a.idpersona = f.idpersona " + _
        "LEFT JOIN M_UBICACION_GEOGRAFICA I WITH (NOLOCK) ON F.UBIGEO = I.CODIGO_UBIGEO " + _
        "LEFT JOIN DETALLE_KARDEX_FACTURACION J WITH (NOLOCK) ON A.IDTRANSACCION = J.IDTRANSACCION " + _
        "LEFT JOIN CABECERA_KARDEX K WITH (NOLOCK) ON J.IDKARDEX = K.IDKARDEX " + _
        "LEFT JOIN REPOSICIONES_CABECERA L WITH (NOLOCK) ON K.IDREPOSICION = L.IDREPOSICION " + _
        "LEFT JOIN PEDIDO_CABECERA M WITH (NOLOCK) ON L.IDPEDIDO = M.IDPEDIDO " + _
        "LEFT JOIN CLIENTES_VENDEDORES b with(nolock) on M.idvendedor=b.idvendedor " + _
        "LEFT JOIN PEDIDO_DETALLE pd With(NoLock) On pd.IDPEDIDO = m.IDPEDIDO " + _
        "left join PRODUCTOS p With(NoLock) On p.CODIGO_PRODUCTO = pd.CODIGO_PRODUCTO " + _
        "left join M_MARCAS ma With(NoLock) On p.CODIGO_MARCA = ma.CODIGO_MARCA " + _
        "LEFT JOIN FAMILIA_CATEGORIAS fc With(NoLock) On fc.IDCATEGORIA = p.IDCATEGORIA " + _
        " where c.idcanal = 2 AND A.IDPERSONA <> 98679 and fecha_documento between '" & Fecha_Inicio.ToString("yyyyMMdd") & _
        "' and '" & Fecha_Fin.ToString("yyyyMMdd") & _
        "' and a.idempresa = @idempresa" & _
        " and a.codigo_estado<>'05' and a.codigo_estado<>'12' and a.codigo_documento not in ( '024', '025', '026', '006' ) "

        ' As in VerReporteMayorista, Filtro must supply its own leading " and ".
        If Filtro <> "" Then
            cad += Filtro
        End If


        ' Product, brand and category are part of the grouping, which is why the per-product rows
        ' described above are kept instead of being merged into one per document.
        cad += " GROUP BY A.CODIGO_DOCUMENTO, A.IDTRANSACCION, A.IDCREDITO, E.FLAG_VENTA, A.FECHA_DOCUMENTO, E.ABREVIADO, A.NUMERO_SERIE, A.NUMERO_DOCUMENTO, A.FECHA_VENCIMIENTO, A.CODIGO_ESTADO, A.IMPORTE_TOTAL, A.IMPORTE_ACUENTA, B.VENDEDOR, A.IDPERSONA, F.PERSONA, G.ABREVIADO, A.IDTRANSACCION_ORIGEN, F.direccion_entrega, I.CODIGO_UBIGEO_REAL, I.UBICACION_GEOGRAFICA, F.IDPERSONA, M.NUMERO_PEDIDO, m.CODIGO_ESTADO, p.PRODUCTO, ma.MARCA, fc.CATEGORIA "
        cad += " order by a.fecha_vencimiento, a.fecha_documento, e.abreviado, a.numero_documento asc "

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)
        db.AddInParameter(comando, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            comando.CommandTimeout = 100000000
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return db.ExecuteDataSet(comando).Tables(0)
    End Function

    ''' <summary>
    ''' Returns a DataSet whose single table has the report's column layout but no rows. Column
    ''' types come from the literals in the SELECT: '' gives text, 0 gives integer and 0.0 gives
    ''' decimal.
    ''' </summary>
    Public Function ListarReporteBlanco() As DataSet
        Dim cad As String
#Region "cad"
        ' A SELECT without FROM yields exactly one row, which is used only to obtain the columns.
        cad = "select codigo_documento = '' " + _
                ",credito= 0 " + _
                ",fecha_emision= '' " + _
                ",abreviado = '' " + _
                ",documento= '' " + _
                ",letra_estado = '' " + _
                ",fecha_vencimiento = '' " + _
                ",dias_vencimiento= 0 " + _
                ",importe_total = 0.0 " + _
                ",vendedor = '' " + _
                ",cliente = '' " + _
                ",cantidad_unidades=0 " + _
                ",letra_banco='' " + _
                ",letra_unico = '' " + _
                ",modalidad_cobranza_por_letra='' " + _
                ",moneda='' " + _
                ",importe_cargo=0.0 " + _
                ",importe_saldo=0.0 " + _
                ",fecha_consulta_inicio = '' " + _
                ",fecha_consulta_fin = '' " + _
                ",cliente_direccion = '' " + _
                ",importe_devolucion = 0.0 " + _
                ",importe_amortizacion = 0.0 " + _
                ",importe_letra = 0.0 " + _
                ",codigo_usuario = '' " + _
                ",ubigeo = '' " + _
                ",dpto = '' " + _
                ",provincia = '' " + _
                ",distrito = '' " + _
                ",zona = '' " + _
                ",empresa = '' "
#End Region

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(cad)

        Dim ds As New DataSet
        Try
            comando.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(comando)
            ' The single row is removed, and AcceptChanges then leaves the table with no pending
            ' changes.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' The table is named "VentaMayorista" so callers can look it up by that name.
            ds.Tables(0).TableName = "VentaMayorista"
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
