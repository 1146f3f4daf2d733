' Stores and removes per-unit distribution rows for purchase orders, records order approvals and
' rejections, and lists the orders waiting for a given approver. Each insert and delete method
' opens its own connection from General.Conexion, runs one statement inside its own transaction
' and commits before returning, so calls share no state and need no fixed order. The approval and
' rejection writers first log a movement through Auditoria_DAO on the same transaction, so the log
' entry and the status change commit together. The listing methods run one query and return its
' first table, and every failure comes back as a new Exception holding only the original message
' text.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports SPM.Data


Partial Public Class Compra_Orden_DAO

#Region "DISTRIBUCION COMPRAS ORDEN"

    ''' <summary>
    ''' Inserts one distribution row built from BE on a dedicated transaction. It returns True once
    ''' the insert commits. Every value is sent as DbType.String, so SQL Server converts the text to
    ''' each column's type.
    ''' </summary>
    Public Shared Function Nuevo_Compras_Orden_Detalle_Dist_Unidades(ByVal BE As Compras_Orden_Detalle_Dist_Unidades_BE) As Boolean
        Dim sSQLTable As String = ""
        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        Try
            Using mConnection As System.Data.Common.DbConnection = odatabase.CreateConnection
                mConnection.Open()
                Dim mtran As System.Data.Common.DbTransaction = mConnection.BeginTransaction()
                Try

                    ' The column list and the VALUES list must stay in the same order. Adding a
                    ' column means adding a placeholder here and a matching AddInParameter call
                    ' below.
                    sSQLTable = "insert into " _
                    & "compras_orden_detalle_dist_unidades (" _
                    & "idorden, codigo_producto, secuencia, idempresa, codigo_marca, cantidad, porcentaje, responsable,IDCATEGORIA,idlinea) " _
                    & "values(" _
                    & "@idorden,@codigo_producto,@secuencia," _
                    & "@idempresa,@codigo_marca,@cantidad," _
                    & "@porcentaje,@responsable,@IDCATEGORIA,@idlinea)"

                    cmd = odatabase.GetSqlStringCommand(sSQLTable)
                    ' ValorTexto turns null fields into "" instead of sending a null parameter.
                    ' For example, an idorden of 125 is sent as "125".
                    odatabase.AddInParameter(cmd, "@idorden", DbType.String, ValorTexto(BE.idorden))
                    ' codigo_producto and responsable are already strings, so they only need the
                    ' null-to-"" coalesce and not the ValorTexto conversion.
                    odatabase.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.codigo_producto, ""))
                    odatabase.AddInParameter(cmd, "@secuencia", DbType.String, ValorTexto(BE.secuencia))
                    odatabase.AddInParameter(cmd, "@idempresa", DbType.String, ValorTexto(BE.idempresa))
                    odatabase.AddInParameter(cmd, "@codigo_marca", DbType.String, ValorTexto(BE.codigo_marca))
                    odatabase.AddInParameter(cmd, "@cantidad", DbType.String, ValorTexto(BE.cantidad))
                    odatabase.AddInParameter(cmd, "@porcentaje", DbType.String, ValorTexto(BE.porcentaje))
                    odatabase.AddInParameter(cmd, "@responsable", DbType.String, If(BE.responsable, ""))
                    odatabase.AddInParameter(cmd, "@IDCATEGORIA", DbType.String, ValorTexto(BE.IDCATEGORIA))
                    odatabase.AddInParameter(cmd, "@idlinea", DbType.String, ValorTexto(BE.idlinea))
                    cmd.CommandTimeout = 100000000
                    ' ExecuteNonQuery returns the affected row count, so an insert that adds a row
                    ' (count 1) passes this test and commits.
                    If odatabase.ExecuteNonQuery(cmd, mtran) >= 0 Then
                        mtran.Commit()
                        Return True
                    Else
                        mtran.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Rolls back before rethrowing, so a failed insert leaves no partial row.
                    ' Callers receive a plain Exception with only the message text.
                    mtran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Converts any field value to text for a string parameter. For example, 5 becomes "5" and
    ''' Nothing becomes "". The If guard makes the result non-null even if Convert.ToString returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function ValorTexto(ByVal valor As Object) As String
        Return If(Convert.ToString(valor), "")
    End Function

    ''' <summary>
    ''' Deletes every store-distribution row of one order in its own transaction.
    ''' </summary>
    Public Shared Function EliminarDistribucionTienda(ByVal idOrden As Integer) As Boolean
        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim sSQL As String = ""
        Try
            Using mConnection As System.Data.Common.DbConnection = odatabase.CreateConnection
                mConnection.Open()
                Dim mtran As System.Data.Common.DbTransaction = mConnection.BeginTransaction()
                Try
                    ' idOrden is an Integer, so concatenating it puts only a numeric literal into
                    ' the statement text.
                    sSQL = "Delete from compras_orden_distribucion_tienda where idorden = " & idOrden
                    cmd = odatabase.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000

                    ' Deleting zero rows returns 0, which still passes the >= 0 test. The method
                    ' therefore returns True even when the order had no distribution rows.
                    If odatabase.ExecuteNonQuery(cmd, mtran) >= 0 Then
                        mtran.Commit()
                        Return True
                    Else
                        mtran.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    mtran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the unit-distribution rows of one product within one order. Callers can use it to
    ''' clear a product's rows before inserting new ones through
    ''' Nuevo_Compras_Orden_Detalle_Dist_Unidades.
    ''' </summary>
    Public Shared Function Eliminar_Compras_Orden_Detalle_Dist_Unidades(ByVal idOrden As Integer, codigo_producto As String) As Boolean
        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim sSQL As String = ""
        Try
            Using mConnection As System.Data.Common.DbConnection = odatabase.CreateConnection
                mConnection.Open()
                Dim mtran As System.Data.Common.DbTransaction = mConnection.BeginTransaction()
                Try
                    ' The order id is concatenated as a number, while the product code goes
                    ' through the @codigo_producto parameter.
                    sSQL = "Delete from compras_orden_detalle_dist_unidades where idorden = " & idOrden & " and codigo_producto = @codigo_producto"
                    cmd = odatabase.GetSqlStringCommand(sSQL)
                    ' A null product code is sent as "", so only rows with an empty product code
                    ' would match.
                    odatabase.AddInParameter(cmd, "@codigo_producto", DbType.String, If(codigo_producto, ""))
                    cmd.CommandTimeout = 100000000

                    If odatabase.ExecuteNonQuery(cmd, mtran) >= 0 Then
                        mtran.Commit()
                        Return True
                    Else
                        mtran.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    mtran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Marks approval-tray detail rows as approved for tray idbandeja. When requerido is "S", every
    ''' still-pending row of the tray is approved and the order approval then runs. Otherwise only
    ''' the row of the user configured in the usuario_id app setting is approved. It returns True
    ''' only when at least one row changed and the transaction committed.
    ''' </summary>
    Public Shared Function aprobacionPorUsuarioOC(ByVal idbandeja As Integer, ByVal idorden As Integer, ByVal idauditoria As Integer, ByVal requerido As String) As Boolean
        Dim sSQL As String

        If requerido = "S" Then
            ' flag_aprobado<>'S' limits the update to rows not yet approved. The approval date is
            ' the text Definiciones.MiFecha builds from the current time, placed inside quotes in
            ' the statement.
            sSQL = "update bandeja_aprobacion_detalle set flag_aprobado='S', fecha_aprobacion = '" + Definiciones.MiFecha(Now) + "' where idbandeja='" & idbandeja & "' and flag_aprobado<>'S'"
        Else
            ' In this branch the user code comes from the application's configuration, not from
            ' the caller. The update therefore applies to the configured user's row in the tray.
            sSQL = "update bandeja_aprobacion_detalle set flag_aprobado='S', fecha_aprobacion = '" + Definiciones.MiFecha(Now) + "' where idbandeja=" & idbandeja & " and codigo_usuario='" & ConfigurationManager.AppSettings("usuario_id") & "'"
        End If

        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = odatabase.GetSqlStringCommand(sSQL)
        Dim flag As Boolean = False

        Try
            Using mConnection As System.Data.Common.DbConnection = odatabase.CreateConnection
                mConnection.Open()
                Dim mtran As System.Data.Common.DbTransaction = mConnection.BeginTransaction()

                ' The audit movement (type 7, naming the configured user) is written on the same
                ' transaction as the update. If Nuevo_Movimientos returns False, the update is
                ' skipped and the method returns False.
                If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "APROBACION DE OC POR " & ConfigurationManager.AppSettings("usuario_id"), mtran) Then
                    cmd.CommandTimeout = 100000000
                    ' Requires at least one updated row. If the tray had no matching pending row,
                    ' the transaction is rolled back, which also discards the audit movement.
                    If odatabase.ExecuteNonQuery(cmd, mtran) >= 1 Then
                        flag = True
                        mtran.Commit()

                        If requerido = "S" Then
                            ' aprobarOC runs after the commit, so its work is outside this
                            ' transaction. Its return value does not affect flag.
                            aprobarOC(idorden, idauditoria)
                        End If
                    Else
                        flag = False
                        mtran.Rollback()
                    End If

                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag

    End Function

    ''' <summary>
    ''' Rejects one order: stores the comment in obs_rechazado, sets codigo_estado to '26' and
    ''' flag_aprobado to 'N', and logs the change in the audit trail. It returns True only when
    ''' exactly one order row was updated and committed.
    ''' </summary>
    Public Shared Function desaprobarOC(ByVal idOrden As Integer, ByVal idAuditoria As Integer, ByVal comentario As String) As Boolean

        Dim sSQL As String = "update compras_orden_cabecera set obs_rechazado=@comentario ,codigo_estado = '26', flag_aprobado='N' where idorden=" & idOrden
        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = odatabase.GetSqlStringCommand(sSQL)
        ' The comment is passed as a parameter, so its text needs no quoting. A null comment is
        ' stored as "".
        odatabase.AddInParameter(cmd, "@comentario", DbType.String, If(comentario, ""))
        Dim flag As Boolean = False

        Try
            Using mConnection As System.Data.Common.DbConnection = odatabase.CreateConnection
                mConnection.Open()
                Dim mtran As System.Data.Common.DbTransaction = mConnection.BeginTransaction()

                ' When the order has no audit header yet (idAuditoria 0), one is created on the
                ' same transaction. A result of 0 or less skips both the movement and the update.
                If idAuditoria = 0 Then idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA - DESAPROBACION DE OC", mtran)

                If idAuditoria > 0 Then
                    ' Movement type 2 records the change to the rejected state, in the same
                    ' transaction as the header update.
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "CAMBIO AL ESTADO DESAPROBADO", mtran) Then
                        cmd.CommandTimeout = 100000000
                        ' Requires exactly one row. If idOrden matches no order (0 rows), no
                        ' commit is issued and the method returns False.
                        If odatabase.ExecuteNonQuery(cmd, mtran) = 1 Then
                            flag = True
                            mtran.Commit()
                        End If
                    End If
                End If

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return flag
    End Function

    ''' <summary>
    ''' Lists orders in state '29' for the company set in the idempresa app setting. Passing "Q"
    ''' returns the orders of every approver; any other code keeps only orders whose
    ''' usuario_aprobacion equals it.
    ''' </summary>
    Public Shared Function aprobacionesPedientesPorUsuario(ByVal codigo_usuario As String) As DataTable
        ' Amounts are shown in both currencies using the order's own tipo_cambio. A rate of 0 is
        ' replaced by 1. For example, importe_total 100 in currency '02' with tipo_cambio 3.5
        ' gives importe_soles 350 and importe_dolares 100. With a rate of 0, both columns are 100.
        ' cantidad_atendida counts null quantities as 0, and mes_ppto maps mes_gasto 1 to 12 to
        ' month names, leaving other values NULL.
        Dim sSQL As String = "SELECT a.titulo_uso,a.idorden,b.persona," _
        & "a.fecha_emision,a.fecha_entrega,a.fecha_vencimiento," _
        & "d.abreviado AS mon,f.estado,a.codigo_estado,(dbo.FormatNum(a.numero_orden,'000000')) AS documento," _
        & "ISNULL(a.idauditoria,0) AS idauditoria," _
        & "ISNULL(a.flag_aprobado,'N') AS flag_aprobado,(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WHERE a.idorden=g.idorden) AS cantidad," _
        & "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h" _
        & " WHERE a.idorden=h.idorden) AS cantidad_atendida," _
        & "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE " _
        & "a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END," _
        & "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_total ELSE " _
        & " a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END, " _
        & "impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE " _
        & "a.importe_impuesto * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END,impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE " _
        & " a.importe_impuesto / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END ,area_trabajo=(select descripcion from m_area_trabajo where area_trabajo=a.area_trabajo and codigo_estado='01') " _
        & ",usuario=(select u.nombre from sys_usuarios u LEFT JOIN auditoria_movimientos am on u.codigo_usuario=am.usuario " _
        & "where am.idestado=1 and am.idauditoria = a.idauditoria  ) " _
        & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' " _
        & "when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' " _
        & "when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end " _
        & ",proyecto FROM compras_orden_cabecera a with (nolock)" _
        & " LEFT JOIN m_personas b with (nolock) ON a.idpersona=b.idpersona" _
        & " LEFT JOIN m_moneda d with (nolock) ON a.codigo_moneda=d.codigo_moneda" _
        & " LEFT JOIN m_estados f with (nolock) ON a.codigo_estado=f.codigo_estado left join proyectos e with (nolock) on a.idproyecto = e.idproyecto" _
        & " WHERE a.codigo_estado = '29' and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' The filter and its parameter are added under the same condition. Otherwise the statement
        ' would reference an undeclared @codigo_usuario, or carry an unused parameter.
        If codigo_usuario <> "Q" Then sSQL = sSQL & " and usuario_aprobacion = @codigo_usuario"

        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = odatabase.GetSqlStringCommand(sSQL)
        If codigo_usuario <> "Q" Then odatabase.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = odatabase.ExecuteDataSet(cmd)

            ' Returns only the first table of the DataSet, which is the one result set of this
            ' single SELECT.
            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same listing as aprobacionesPedientesPorUsuario, with three differences: it filters on
    ''' usuario_aprobador_ppto, adds idbandeja (0 when null), and takes exchange rates from the
    ''' tipo_cambio table instead of the order.
    ''' </summary>
    Public Shared Function aprobacionesPedientesPorUsuarioPPTO(ByVal codigo_usuario As String) As DataTable
        ' The conversion uses the currency '02' rate recorded for the order's fecha_emision:
        ' tc_venta to multiply into importe_soles, tc_compra to divide into importe_dolares. For
        ' example, 1000 in currency '01' with tc_compra 3.8 gives importe_dolares of about 263.16.
        ' If no rate row exists for that date, the subquery yields NULL and so do the converted
        ' amounts.
        Dim sSQL As String = "SELECT a.titulo_uso,a.idorden,b.persona," _
        & "a.fecha_emision,a.fecha_entrega,a.fecha_vencimiento," _
        & "d.abreviado AS mon,f.estado,a.codigo_estado,(dbo.FormatNum(a.numero_orden,'000000')) AS documento," _
        & "ISNULL(a.idauditoria,0) AS idauditoria," _
        & "ISNULL(a.flag_aprobado,'N') AS flag_aprobado,(SELECT SUM(g.cantidad) FROM compras_orden_detalle g WHERE a.idorden=g.idorden) AS cantidad," _
        & "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h" _
        & " WHERE a.idorden=h.idorden) AS cantidad_atendida," _
        & "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE " _
        & "a.importe_total * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio where codigo_moneda='02' and fecha = a.fecha_emision) END," _
        & "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_total ELSE " _
        & " a.importe_total / (select top 1  isnull(tc_compra,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END, " _
        & "impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE " _
        & "a.importe_impuesto * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END,impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE " _
        & " a.importe_impuesto / (select top 1 isnull(tc_compra,0) as tc_compra from tipo_cambio where codigo_moneda='02' and  fecha = a.fecha_emision) END ,area_trabajo=(select descripcion from m_area_trabajo where area_trabajo=a.area_trabajo and codigo_estado='01') " _
        & ",usuario=(select top 1 u.nombre from sys_usuarios u LEFT JOIN auditoria_movimientos am on u.codigo_usuario=am.usuario " _
        & "where am.idestado=1 and am.idauditoria = a.idauditoria  ) " _
        & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' " _
        & "when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' " _
        & "when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end " _
        & ",isnull(a.idbandeja,0) as idbandeja " _
        & ",proyecto FROM compras_orden_cabecera a LEFT JOIN m_personas b ON a.idpersona=b.idpersona" _
        & " LEFT JOIN m_moneda d ON a.codigo_moneda=d.codigo_moneda" _
        & " LEFT JOIN m_estados f ON a.codigo_estado=f.codigo_estado left join proyectos e on a.idproyecto = e.idproyecto" _
        & " WHERE a.codigo_estado = '29' and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' "Q" again disables the approver filter. The parameter below is added under the same test
        ' so the two stay in step.
        If codigo_usuario <> "Q" Then sSQL = sSQL & " and usuario_aprobador_ppto = @codigo_usuario"

        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = odatabase.GetSqlStringCommand(sSQL)
        If codigo_usuario <> "Q" Then odatabase.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = odatabase.ExecuteDataSet(cmd)

            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the orders whose approval tray still has a pending ('N') detail row for
    ''' codigo_usuario. Only codigo_documento "013" builds a query; for any other code, sSQL stays
    ''' "" and that empty text is used as the command. When flag_corporativo is False, the subquery
    ''' is limited to the configured company.
    ''' </summary>
    Public Shared Function aprobacionesMultiplesPorUsuario(ByVal codigo_usuario As String, ByVal codigo_documento As String, ByVal flag_corporativo As Boolean) As DataTable
        Dim sSQL As String = ""
        Select Case codigo_documento
            Case "013"
                ' Joining the tray detail on h.codigo_usuario yields one row per pending detail
                ' row of this user. Each row carries the tray's requerido and nivel values for the
                ' approval step. The flag_ppto test keeps orders whose budget flag agrees with
                ' whether a budget approver is set: with no usuario_aprobador_ppto, flag_ppto must
                ' be 'N', and with one set it must be 'S'.
                sSQL = "SELECT a.titulo_uso,a.idorden,b.persona," _
                       & "a.fecha_emision,a.fecha_entrega,a.fecha_vencimiento," _
                       & "d.abreviado AS mon,f.estado,a.codigo_estado,(dbo.FormatNum(a.numero_orden,'000000')) AS documento," _
                       & "ISNULL(a.idauditoria,0) AS idauditoria," _
                       & "ISNULL(a.flag_aprobado,'N') AS flag_aprobado,(SELECT SUM(g.cantidad) FROM compras_orden_detalle g with (nolock) WHERE a.idorden=g.idorden) AS cantidad," _
                       & "(SELECT SUM(ISNULL(h.cantidad_atendida,0.0)) FROM compras_orden_detalle h with (nolock)" _
                       & " WHERE a.idorden=h.idorden) AS cantidad_atendida," _
                       & "importe_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_total ELSE " _
                       & "a.importe_total * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio with (nolock) where codigo_moneda='02' and  fecha = a.fecha_emision) END," _
                       & "importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_total ELSE " _
                       & " a.importe_total / (select top 1  isnull(tc_compra,0) as tc_compra from tipo_cambio with (nolock) where codigo_moneda='02' and  fecha = a.fecha_emision) END, " _
                       & "impuesto_soles=CASE WHEN a.codigo_moneda='01' THEN a.importe_impuesto ELSE " _
                       & "a.importe_impuesto * (select top 1 isnull(tc_venta,0) as tc_compra from tipo_cambio with (nolock) where codigo_moneda='02' and  fecha = a.fecha_emision) END,impuesto_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_impuesto ELSE " _
                       & " a.importe_impuesto / (select top 1  isnull(tc_compra,0) as tc_compra from tipo_cambio with (nolock) where codigo_moneda='02' and  fecha = a.fecha_emision) END ,area_trabajo=(select descripcion from m_area_trabajo with (nolock) where area_trabajo=a.area_trabajo and codigo_estado='01') " _
                       & ",usuario=(select u.nombre from sys_usuarios u with (nolock) LEFT JOIN auditoria_movimientos am with (nolock) on u.codigo_usuario=am.usuario " _
                       & "where am.idestado=1 and am.idauditoria = a.idauditoria  ) " _
                       & ",a.idbandeja,h.requerido,h.nivel,isnull(a.flag_ppto,'N') as flag_ppto,isnull(usuario_aprobador_ppto,'') as  usuario_aprobador_ppto " _
                       & ",mes_ppto=case mes_gasto when 1 then 'ENERO' when 2 then 'FEBRERO' when 3 then 'MARZO' when 4 then 'ABRIL' " _
                       & "when 5 then 'MAYO' when 6 then 'JUNIO' when 7 then 'JULIO' when 8 then 'AGOSTO' when 9 then 'SETIEMBRE' " _
                       & "when 10 then 'OCTUBRE' when 11 then 'NOVIEMBRE' when 12 then 'DICIEMBRE' end " _
                       & ",proyecto ,g.idaprobacion FROM compras_orden_cabecera a with (nolock)" _
                       & " LEFT JOIN m_personas b with (nolock) ON a.idpersona=b.idpersona" _
                       & " LEFT JOIN m_moneda d with (nolock) ON a.codigo_moneda=d.codigo_moneda" _
                       & " LEFT JOIN m_estados f with (nolock) ON a.codigo_estado=f.codigo_estado " _
                       & " left join bandeja_aprobacion_cabecera g with (nolock) on a.idbandeja=g.idbandeja " _
                       & " left join bandeja_aprobacion_detalle h with (nolock) on g.idbandeja=h.idbandeja " _
                       & " left join proyectos e with (nolock) on a.idproyecto = e.idproyecto" _
                       & " WHERE a.codigo_estado in ('29','33')" _
                       & " and h.flag_aprobado='N' and h.codigo_usuario = @codigo_usuario" _
                       & " and isnull(flag_ppto,'N')=(case when isnull(usuario_aprobador_ppto,'')='' then 'N' else 'S' end) " _
                       & "and idorden in (select iddocumento from bandeja_aprobacion_cabecera a with (nolock) " _
                       & "left join bandeja_aprobacion_detalle b with (nolock) on a.idbandeja=b.idbandeja " _
                       & "where codigo_documento='013' and codigo_usuario = @codigo_usuario and codigo_estado='01' "
                ' The company filter is appended before the closing parenthesis, so it lands
                ' inside the IN subquery. There, a.idempresa resolves against that subquery's own
                ' alias a, the tray header, not the order header.
                If Not flag_corporativo Then
                    sSQL = sSQL & " and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
                End If
                ' Closes the IN subquery opened in the statement above. It must run whether or not
                ' the company filter was added.
                sSQL = sSQL & ")"
        End Select

        Dim odatabase As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = odatabase.GetSqlStringCommand(sSQL)
        ' The query references @codigo_usuario twice, in the outer WHERE and in the subquery. SQL
        ' Server binds both references to this single named parameter.
        odatabase.AddInParameter(cmd, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = odatabase.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
