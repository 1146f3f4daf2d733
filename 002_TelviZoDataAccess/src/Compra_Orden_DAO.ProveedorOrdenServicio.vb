Imports System.Data
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports TelviZo.BusinessEntities
Imports Utilitarios


Partial Public Class Compra_Orden_DAO


    ''' <summary>
    ''' Lists one person's bank accounts in one currency whose flag_detraccion is 'N' and that have
    ''' an account number or a CCI. Currency and bank names come from left joins, so an account
    ''' without a matching m_moneda or m_cajabanco row still appears, with NULL there. NULL flags in
    ''' the select list come back as 'N'.
    ''' </summary>
    Public Shared Function ObtenerProveedor(ByVal IdPersona As Integer, ByVal codigo_moneda As String) As System.Data.DataTable
        Dim Sql As String

        ' The WHERE tests flag_detraccion = 'N' directly, so rows with NULL there are left out
        ' even though the select list maps NULL to 'N'. An account qualifies with either a
        ' non-empty numero_cuenta or a non-empty cci.
        Sql = " SELECT p.idpersona , secuencia,p.codigo_banco,c.caja_banco as banco," +
              "p.codigo_moneda,m.moneda,numero_cuenta,p.codigo_estado,ISNULL(flag_detraccion,'N') AS flag_detraccion,ISNULL(tipo_cuenta,'') AS tipo_cuenta " +
              ",flag_compras=ISNULL(flag_compras,'N') " +
              " ,ISNULL(m.codigo_sunat, '') As codigo_sunat " +
                ",flag_proveedores=isnull(p.flag_proveedores,'N') " +
              ",flag_cts=isnull(p.flag_cts,'N') " +
              ",cci=isnull(cci,'') " +
              "FROM m_personas_cuenta_banco p " +
              "left join m_moneda m " +
              "on p.codigo_moneda =m.codigo_moneda " +
              "left join m_cajabanco c " +
              "on p.codigo_banco = c.codigo_banco " +
              "WHERE p.idpersona ='" & IdPersona & "' " +
              " and p.codigo_moneda = @codigo_moneda " +
              " and  flag_detraccion = 'N' " +
              " and (isnull(NUMERO_CUENTA,'') <> '' " +
              " or isnull(CCI,'') <> ''  )  "


        ' Each call builds its own SqlDatabase from General.Conexion; these methods share no
        ' connection or state.
        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        ' A codigo_moneda of Nothing is sent as "", which matches only accounts stored with an
        ' empty currency code.
        db.AddInParameter(DbCommand, "@codigo_moneda", DbType.String, If(codigo_moneda, ""))
        Try
            DbCommand.CommandTimeout = 100000000
            ' The query returns a single result set, read as the first table of the DataSet; only
            ' the exception message is rethrown on failure.
            Return db.ExecuteDataSet(DbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns every person's bank accounts with no filter, adding the estado text and the owner's
    ''' persona, numero_identidad and nombre_comercial. Left joins keep accounts whose lookups have
    ''' no match, and a NULL currency code is returned as ''.
    ''' </summary>
    Public Shared Function ObtenerProveedoresXCuentaBanco() As System.Data.DataTable
        Dim Sql As String

        Sql = " SELECT p.idpersona , secuencia,p.codigo_banco,c.caja_banco as banco," +
              "isnull(p.codigo_moneda,'') as codigo_moneda,m.moneda,numero_cuenta,p.codigo_estado,ISNULL(flag_detraccion,'N') AS flag_detraccion,ISNULL(tipo_cuenta,'') AS tipo_cuenta " +
              ",flag_compras=ISNULL(flag_compras,'N') " +
              " ,ISNULL(m.codigo_sunat, '') As codigo_sunat " +
                ",flag_proveedores=isnull(p.flag_proveedores,'N') " +
              ",flag_cts=isnull(p.flag_cts,'N') " +
              ",cci=isnull(cci,'') " + _
              ", e.estado  " + _
              ", pe.persona, pe.numero_identidad, pe.nombre_comercial " + _
              " FROM m_personas_cuenta_banco p " +
              "left join m_moneda m " +
              "on p.codigo_moneda =m.codigo_moneda " +
              "left join m_cajabanco c " +
              "on p.codigo_banco = c.codigo_banco " + _
              "left join m_estados  e on e.CODIGO_ESTADO = p.CODIGO_ESTADO " + _
              "left join m_personas  pe on pe.IDPERSONA= p.IDPERSONA "


        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            DbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(DbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the price of a list row whose product is the parent (codigo_padre) of codigoProd, or
    ''' 0 when no row matches. TOP 1 has no ORDER BY, so when several lists match, which price comes
    ''' back is up to the server. The NOLOCK hints read without waiting for locks, so uncommitted
    ''' prices may be seen.
    ''' </summary>
    Public Shared Function ObtenerPrecio(ByVal codigoProd As String, ByVal filtro As String) As Decimal

        Dim Sql As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim precio2 As Decimal = 0

        Sql = " SELECT top 1 isnull(precio,0) as precio FROM LISTA_PRECIOS_DETALLE_ITEM  a with(nolock) INNER JOIN PRODUCTOS b  with(nolock) " _
              & " on a.CODIGO_PRODUCTO = b.CODIGO_PADRE inner join lista_precio_cabecera c  with(nolock) " _
              & " on a.idlista = c.idlista " _
            & " where b.CODIGO_PRODUCTO = @codigoProd"
        ' filtro is appended verbatim after "and", so it must be a complete SQL condition over the
        ' aliases a, b and c, e.g. "c.idlista = 5". An empty filtro adds nothing.
        If filtro <> "" Then
            Sql = Sql & " and " & filtro
        End If


        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(DbCommand, "@codigoProd", DbType.String, If(codigoProd, ""))
        Try
            DbCommand.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(DbCommand).Tables(0)

            For Each dr In dt.Select

                ' The first row returns at once; a NULL price, already mapped to 0 by ISNULL in
                ' the query, also gives 0 here.
                precio2 = CDec(IIf(IsDBNull(dr.Item("precio")) = True, 0, dr.Item("precio")))
                Return precio2
            Next
            ' No matching row leaves precio2 at 0.
            Return precio2


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links an order to an OT by setting idot on its header, together with an audit movement, in
    ''' one transaction. Returns True only when the update touched exactly one header row. If the
    ''' audit record cannot be created or the movement fails, neither Commit nor Rollback is called
    ''' here. The pending transaction is rolled back when the connection is disposed, and False is
    ''' returned.
    ''' </summary>
    Public Shared Function asociar_ot(ByVal idot As Integer, _
                                   ByVal idauditoria As Integer, _
                                   ByVal idorden As Integer _
                                     ) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand
        Dim sql As String
        Dim lExito As Boolean = False


        Dim DbTransaction As DbTransaction
        Dim DbConnection As DbConnection
        Try
            DbConnection = db.CreateConnection

            Try

                DbConnection.Open()
                DbTransaction = DbConnection.BeginTransaction

                ' Without an audit id, a new audit record is created in this transaction; the
                ' update below then points the header at it.
                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", DbTransaction)
                End If

                If idauditoria > 0 Then
                    ' Movement type 2 is written before the update, so a failed update undoes this
                    ' movement too.
                    Dim exito_movimien As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2,
                          "Asociar OT", DbTransaction)
                    If exito_movimien = True Then
                        sql = "update compras_orden_cabecera " +
                              "set idot='" & idot & "' " +
                              ",idauditoria = '" & idauditoria & "' " +
                              "where idorden='" & idorden & "'"


                        DbCommand = db.GetSqlStringCommand(sql)
                        DbCommand.CommandTimeout = 100000000

                        ' A count other than 1 means idorden matched no header or more than one,
                        ' and the rollback also removes the movement.
                        If db.ExecuteNonQuery(DbCommand, DbTransaction) = 1 Then
                            lExito = True
                            DbTransaction.Commit()
                        Else
                            DbTransaction.Rollback()
                            lExito = False
                        End If

                    End If

                End If



            Finally
                ' Runs on every path, exceptions included, so the connection is released whether
                ' or not the transaction was committed.
                If (Not DbConnection Is Nothing) Then
                    DirectCast(DbConnection, IDisposable).Dispose()
                End If
            End Try


        Catch ex As Exception
            lExito = False
            Throw New Exception(ex.Message)
        End Try
        Return lExito
    End Function

    ''' <summary>
    ''' Mirror of asociar_ot that sets idot to NULL on the order header under a type 2 audit
    ''' movement. Transaction, result and failure handling are the same.
    ''' </summary>
    Public Shared Function desasociar_ot(ByVal idot As Integer, _
                                    ByVal idauditoria As Integer, _
                                    ByVal idorden As Integer _
                                      ) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand
        Dim sql As String
        Dim lExito As Boolean = False

        Dim DbTransaction As DbTransaction
        Dim DbConnection As DbConnection
        Try
            DbConnection = db.CreateConnection

            Try

                DbConnection.Open()
                DbTransaction = DbConnection.BeginTransaction

                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", DbTransaction)
                End If

                If idauditoria > 0 Then
                    Dim exito_movimien As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, _
                          "Asociar OT", DbTransaction)
                    If exito_movimien = True Then
                        sql = "update compras_orden_cabecera " +
                              "set idot= NULL " +
                              ",idauditoria = '" & idauditoria & "' " +
                              "where idorden='" & idorden & "'"


                        DbCommand = db.GetSqlStringCommand(sql)
                        DbCommand.CommandTimeout = 100000000

                        ' Exactly one header row must change; otherwise the movement is rolled
                        ' back along with the update.
                        If db.ExecuteNonQuery(DbCommand, DbTransaction) = 1 Then
                            lExito = True
                            DbTransaction.Commit()
                        Else
                            DbTransaction.Rollback()
                            lExito = False
                        End If

                    End If

                End If



            Finally
                If (Not DbConnection Is Nothing) Then
                    DirectCast(DbConnection, IDisposable).Dispose()
                End If
            End Try


        Catch ex As Exception
            lExito = False
            Throw New Exception(ex.Message)
        End Try
        Return lExito
    End Function
    ''' <summary>
    ''' Lists the order headers of the configured company with supplier, currency, state, totals,
    ''' requested and attended quantities summed from the lines, and audit users. An idpersona above
    ''' 0 keeps that supplier's orders whose document has flag_os 'S' and that have no OT yet. An
    ''' idot above 0 keeps the orders of that OT. Both filters can apply together, and 0 for both
    ''' returns every order of the company, by numero_orden ascending.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera_Orden_Servicio(ByVal idpersona As Integer, ByVal idot As Integer) As System.Data.DataTable

        Dim DbCommand As DbCommand

        Dim sql As String
        ' dias_restantes counts days from now to fecha_entrega, floored at 0: a date 3 days ahead
        ' gives 3, one 5 days past gives 0. importe_soles multiplies importe_total by tipo_cambio
        ' unless codigo_moneda is '01'. importe_dolares divides it when the code is '01'. A
        ' tipo_cambio of 0 counts as 1, so 100 at 3.5 gives 350 or about 28.57.
        sql = "SELECT a.titulo_uso,a.idorden,a.numero_orden " +
              ",b.persona" +
              ",a.fecha_emision,a.fecha_entrega" + _
              ",dias_restantes=(case when (DATEDIFF(day,GETDATE(), a.fecha_entrega))<0" & _
               " then 0 else (DATEDIFF(day,GETDATE(), a.fecha_entrega)) end) " + _
                ",a.fecha_vencimiento" + _
              ",d.abreviado AS mon" + _
              ",f.estado,a.codigo_estado,observacion" +
              ",(dbo.FormatNum(a.numero_orden,'000000')) AS documento" +
              ",ISNULL(a.idauditoria,0) AS idauditoria" +
              ",ISNULL(a.flag_aprobado,'N') AS flag_aprobado" +
              ",(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WHERE a.idorden=g.idorden) AS cantidad" +
              ",(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h WHERE a.idorden=h.idorden) AS cantidad_atendida" +
              ",importe_soles=CASE WHEN a.codigo_moneda='01'" +
              " THEN a.importe_total " +
              "ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END" +
              ",importe_dolares=CASE WHEN a.codigo_moneda<>'01' " +
              "                     THEN a.importe_total ELSE a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END " +
              ",usuario = (select top 1 sux.nombre from auditoria_movimientos amx left join sys_usuarios sux" +
              " on amx.USUARIO = sux.CODIGO_USUARIO" +
              " where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria " +
              " ) " +
               ",idusuario = (select top 1 sux.codigo_usuario from auditoria_movimientos amx left join sys_usuarios sux" +
              " on amx.USUARIO = sux.CODIGO_USUARIO" +
              " where amx.IDESTADO=1 and amx.idauditoria=a.idauditoria " +
              " ) " +
              ",aprobador=(select top 1 nombre from sys_usuarios where codigo_usuario = a.usuario_aprobacion ) "

        ' The area code is replaced by the description from a m_area_trabajo row with
        ' codigo_estado '01'; with no such row the column is NULL.
        sql = sql + ",area_trabajo= (select top 1 descripcion from m_area_trabajo" & _
              " where area_trabajo=a.area_trabajo and codigo_estado='01')"

        ' mes_gasto 1 to 12 becomes the Spanish month name; any other value gives NULL.
        ' impuesto_dolares divides whenever codigo_moneda is not '02', whereas importe_dolares
        ' tests against '01'. A NULL codigo_documento is looked up as '013' for tipo_documento.
        sql = sql + ",isnull(flag_comparativo,'N') as flag_comparativo" & _
                ",a.codigo_moneda" & _
                ",isnull(a.idbandeja,0) as idbandeja " & _
                ",isnull(flag_ppto,'N') as flag_ppto" & _
                ",usuario_aprobador_ppto=(select top 1 nombre from sys_usuarios where codigo_usuario = a.usuario_aprobador_ppto)" & _
                " ,mes_ppto=case mes_gasto " & _
                "when 1 then 'ENERO' " & _
                "when 2 then 'FEBRERO' " & _
                "when 3 then 'MARZO' " & _
                "when 4 then 'ABRIL' " & _
                "when 5 then 'MAYO' " & _
                "when 6 then 'JUNIO' " & _
                "when 7 then 'JULIO' " & _
                "when 8 then 'AGOSTO' " & _
                "when 9 then 'SETIEMBRE' " & _
                "when 10 then 'OCTUBRE' " & _
                "when 11 then 'NOVIEMBRE' " & _
                "when 12 then 'DICIEMBRE' end" & _
                " ,obs_cerrado" & _
               " ,obs_rechazado" & _
                " ,obs_atendido" & _
        " ,impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE a.importe_impuesto *  (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END" & _
                " ,impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE  a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END" & _
                " ,proyecto" & _
                " ,tipo_documento=(select top 1 abreviado from documentos where codigo_documento=isnull(a.codigo_documento,'013')) " & _
                ",local_exterior " & _
                ",a.codigo_documento " & _
              ",a.tipo_cambio " & _
              ",a.idot " & _
              "FROM compras_orden_cabecera a " +
              "LEFT JOIN m_personas b ON a.idpersona=b.idpersona " +
              "LEFT JOIN m_moneda d ON a.codigo_moneda=d.codigo_moneda" +
              " LEFT JOIN m_estados f ON a.codigo_estado=f.codigo_estado" +
              " left join proyectos e on a.idproyecto = e.idproyecto" +
              " LEFT JOIN auditoria_movimientos am on a.idauditoria = am.idauditoria and  am.idestado=1 and am.secuencia=(select min(secuencia) from auditoria_movimientos where idauditoria=a.idauditoria and idestado=1)" +
              " LEft JOIN sys_usuarios su on su.codigo_usuario=am.usuario" +
              " LEFT JOIN documentos doc on a.codigo_documento=doc.codigo_documento" + _
                " left join CABECERA_PRODUCCION x on a.idot=x.idot" + _
              " WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'"
        ' Both filters are appended with AND after the idempresa condition, so they only narrow
        ' the list.
        If idpersona > 0 Then
            sql = sql + "AND  a.idpersona = '" & idpersona & "'" & _
                  " and isnull(doc.flag_os,'N') = 'S' and isnull(a.idot,0)=0 "
        End If

        If idot > 0 Then
            sql = sql & "AND  a.idot = '" & idot & "' "
        End If

        sql = sql & " order by a.numero_orden asc"


        Dim db As New SqlDatabase(General.Conexion)
        DbCommand = db.GetSqlStringCommand(sql)
        Try
            DbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(DbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the unit distribution rows of one order line. Inner joins drop rows without a
    ''' matching company, brand, category or line, and cantatendida and stockfecha come back as
    ''' constant 0 in every row.
    ''' </summary>
    Public Shared Function Listar_compras_orden_detalle_dist_unidades(ByVal idorden As Integer, ByVal codigo_producto As String) As DataTable

        Dim Sql As String

        Sql = "select a.idorden" + _
                ", a.codigo_producto" + _
                ", a.secuencia" + _
                ", " + _
                " a.idempresa" + _
                ", b.empresa" + _
                ", a.codigo_marca" + _
                ", c.marca" + _
                ", a.cantidad" + _
                ", " + _
                " a.porcentaje" + _
                ", a.responsable " + _
                ",  0 as cantatendida" + _
                ", 0 as stockfecha " + _
                " , fc.IDCATEGORIA, fc.CATEGORIA , a.idlinea,fl.linea  " + _
                " from compras_orden_detalle_dist_unidades a " + _
                " inner join empresas b on b.IDEMPRESA = a.IDEMPRESA " + _
                " inner join m_marcas c on c.codigo_marca = a.codigo_marca " + _
                " inner join FAMILIA_CATEGORIAS fc on fc.IDCATEGORIA = a.IDCATEGORIA  " + _
                " inner join FAMILIA_LINEAS fl on fl.IDLINEA = a.IDLINEA " + _
                " where a.idorden=  " & idorden & _
                " and a.codigo_producto=@codigo_producto"


        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        ' A codigo_producto of Nothing is sent as "", matching only rows stored with an empty
        ' product code.
        db.AddInParameter(DbCommand, "@codigo_producto", DbType.String, If(codigo_producto, ""))
        Dim dt As DataTable
        Try
            DbCommand.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(DbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt

    End Function
    ''' <summary>
    ''' Returns stock_fecha for one product, warehouse and company as an Integer, or 0 when no row
    ''' exists. The query runs twice, once to count rows and once to read the value. CInt rounds
    ''' halves to the even integer, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Shared Function Get_Stock_Fecha(ByVal codigo_producto As String, ByVal idAlmacen As Integer, ByVal idEmpresa As Integer) As Integer

        Dim Sql As String
        Dim entro As Integer

        Sql = "select top 1 isnull(stock_fecha,0) as stock_fecha " + _
            " from almacenes_saldos " + _
            " where codigo_producto = @codigo_producto " + _
            " and idalmacen = " & idAlmacen & _
            " and idempresa = " & idEmpresa
        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(DbCommand, "@codigo_producto", DbType.String, If(codigo_producto, ""))
        Try
            DbCommand.CommandTimeout = 100000000

            If db.ExecuteDataSet(DbCommand).Tables(0).Rows.Count > 0 Then

                entro = CInt(db.ExecuteDataSet(DbCommand).Tables(0).Rows(0).Item("stock_fecha"))
            Else
                entro = 0
            End If

            Return entro

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Sets flag_sin_interface and fecha_entrega on the order header of the configured company, and
    ''' fecha_entrega on every line of the order. Both updates run as one batch, inside one
    ''' transaction, after an audit movement. Returns True when the batch reports at least one
    ''' affected row, which the line update alone can satisfy; otherwise False.
    ''' </summary>
    Public Shared Function ActualizaOC_EdicionRapida(ByVal idOrden As Integer, _
                                   ByVal idAuditoria As Integer, _
                                   ByVal fecha_entrega As Date, _
                                   ByVal sin_interface As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand
        Dim Sql As String
        Dim exito As Boolean
        Sql = "update compras_orden_cabecera set" & _
            " FLAG_SIN_INTERFACE = @sin_interface," & _
            " FECHA_ENTREGA = @fecha_entrega" & _
            " where idorden=" & idOrden & _
            " and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'"

        ' The line update filters only by idorden, with no idempresa condition.
        Sql = Sql & ";update compras_orden_detalle set" & _
                " FECHA_ENTREGA = @fecha_entrega" & _
                " where idorden=" & idOrden & ""


        DbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(DbCommand, "@sin_interface", DbType.String, If(sin_interface, ""))
        ' Both statements share the single @fecha_entrega parameter, so header and lines get the
        ' same value, sent as DateTime with its time part.
        db.AddInParameter(DbCommand, "@fecha_entrega", DbType.DateTime, fecha_entrega)
        exito = False
        Dim DbTransaction As DbTransaction
        Dim DbConnection As DbConnection
        Try
            DbConnection = db.CreateConnection
            Try
                DbConnection.Open()
                DbTransaction = DbConnection.BeginTransaction
                ' No audit record is created here: an idAuditoria of 0 writes nothing and returns
                ' False.
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, _
                              "ACTUALIZA FECHA ENTREGA - OC", DbTransaction) = True Then
                        DbCommand.CommandTimeout = 100000000
                        ' When no row is affected, no Commit runs, and the pending transaction,
                        ' movement included, is rolled back when the connection is disposed in
                        ' Finally.
                        If db.ExecuteNonQuery(DbCommand, DbTransaction) >= 1 Then
                            exito = True
                            DbTransaction.Commit()
                        End If
                    End If
                End If

            Finally
                If (Not DbConnection Is Nothing) Then
                    DirectCast(DbConnection, IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
        Return exito

    End Function
    ''' <summary>
    ''' Sums costo_movimiento and costo_movimientod over the kardex rows of the order with
    ''' codigo_estado '01'. An aggregate without GROUP BY always yields one row, and ISNULL turns
    ''' the totals of an order with no such rows into 0.0.
    ''' </summary>
    Public Shared Function ObtenerCostoRecepcionadoSolesyDolaresPorOC(ByVal idorden As Integer) As System.Data.DataTable


        Dim Sql As String

        Sql = "select  " +
        " isnull(sum(costo_movimiento),0.0) total_soles_recepcionado  " +
        " ,isnull(sum(costo_movimientod),0.0) as total_dolares_recepcionado " +
        " from detalle_kardex " +
        " where codigo_estado='01' and idorden=  " & idorden

        Dim db As New SqlDatabase(General.Conexion)
        Dim DbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            DbCommand.CommandTimeout = 100000000

            ' The returned table therefore always has exactly one row with the two totals.
            Return db.ExecuteDataSet(DbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
