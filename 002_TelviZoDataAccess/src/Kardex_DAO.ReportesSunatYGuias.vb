Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class Kardex_DAO
    Public Shared Function Listar_Sunat_12_1_Inventario_Permanente_Unidad_Fisica(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Store As String) As DataSet
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim ds As New DataSet
        Try
            cmd = db.GetStoredProcCommand(Store)
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES", DbType.Int32, Mes)
            db.AddInParameter(cmd, "@P_VALORIZADO", DbType.String, "N")
            ds = db.ExecuteDataSet(cmd)
            ds.Tables(0).AcceptChanges()
            ' AcceptChanges marks every row Unchanged. Only the first table is renamed; any
            ' further result sets keep their default names.
            ds.Tables(0).TableName = "TB_SUNAT_12_1_INVENTARIO_PERMANENTE_UNIDAD_FISICA"
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    Public Shared Function Listar_Sunat_13_1_Inventario_Permanente_Valorizado(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Store As String) As DataSet
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand
        Dim ds As New DataSet
        Try
            cmd = db.GetStoredProcCommand(Store)
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@P_IDEMPRESA", DbType.Int32, Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(cmd, "@P_MES", DbType.Int32, Mes)
            db.AddInParameter(cmd, "@P_VALORIZADO", DbType.String, "S")
            ds = db.ExecuteDataSet(cmd)
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_SUNAT_13_1_INVENTARIO_PERMANENTE_VALORIZADO"
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    Public Shared Function Lista_CB_Detalles(Filtro As String) As DataTable
        ' descripcion is "(idlibro.idformato) " followed by the text of formato after its en dash.
        ' SUBSTRING starts two characters past the dash, which skips the dash and the character
        ' after it. For idlibro 12, idformato ' 1 ' and formato 'Registro – Unidades', the dash is
        ' at position 10, reading starts at 12, and the result is '(12.1) Unidades'. Without a
        ' dash, the whole formato is used.
        Dim cmdtexto As String = "SELECT idlibro,idformato,formato,ISNULL(store,'') AS store,ISNULL(store_ple,'') AS store_ple,descripcion='(' + CAST(idlibro AS VARCHAR) + '.' + LTRIM(RTRIM(idformato)) + ') ' + (CASE WHEN CHARINDEX('–',formato)=0 THEN formato ELSE SUBSTRING(formato,CHARINDEX('–',formato)+2,LEN(formato)-CHARINDEX('–',formato))END)FROM libros_sunat_detalle "
        ' Filtro is inserted as written between FROM and ORDER BY, so it must be a complete clause
        ' that carries its own keyword, such as WHERE.
        If Filtro <> "" Then
            cmdtexto += Filtro + " "
        End If
        ' Rows sort by the number formed by writing idlibro and the trimmed idformato side by
        ' side, not by book and then format. (3,'2') gives 32 and (12,'1') gives 121, so 3.2 comes
        ' before 12.1. (3,'10') gives 310, so 3.10 sorts after 12.1. An idformato that is not all
        ' digits makes the cast fail.
        cmdtexto += "ORDER BY CAST(CAST(idlibro AS VARCHAR) + LTRIM(RTRIM(idformato)) AS integer)"
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = sqldb.GetSqlStringCommand(cmdtexto)

        Dim dt As New DataTable
        Dim dcol As New DataColumn
        Dim index As Integer = 0
        Try
            dbCommand.CommandTimeout = 100000000
            dt = sqldb.ExecuteDataSet(dbCommand).Tables(0)
            ' indice is numbered from 1 in the order the rows came back, so it follows the ORDER
            ' BY. The second AcceptChanges clears the Modified state that filling the column sets.
            dcol = New DataColumn()
            dcol.DataType = System.Type.GetType("System.Int32")
            dcol.ColumnName = "indice"
            dt.Columns.Add(dcol)
            dt.AcceptChanges()
            For Each row As DataRow In dt.Rows
                index += 1
                row("indice") = index
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' In one transaction, this method makes sure the header has an audit id, records audit
    ''' movement 2, and then sets the header's document code to '005', with series, number, date and
    ''' transfer date taken from BE. All steps share dbTransaction, so they commit or roll back
    ''' together. It returns True only after Commit. Any failed step rolls back and returns False,
    ''' and an exception rolls back and is rethrown.
    ''' </summary>
    Public Shared Function convertirAGuiaRemision(ByVal BE As Kardex_BE) As Boolean
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim result As Integer = 0
        Dim cmdTransaccion As Common.DbConnection 'definimos una transaccion
        Try
            cmdTransaccion = sqldb.CreateConnection()
            Using cmdTransaccion 'creamos un bloque using y usamos la transaccion, using se encarga de liberar recursos
                cmdTransaccion.Open() 'abrimos la transaccion
                Dim dbTransaction As System.Data.Common.DbTransaction 'definimos el tipo de transacion
                dbTransaction = cmdTransaccion.BeginTransaction() 'empezamos la transaccion
                Try
                    Dim cadenasql As String
                    ' A header with no audit id gets a new CABECERA_KARDEX audit record inside the
                    ' same transaction, and BE takes the new id.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", dbTransaction)
                    End If
                    ' If Nuevo gave no positive id, nothing is updated, and control falls through
                    ' to the rollback below.
                    If BE.IdAuditoria > 0 Then
                        Dim EsAuditoriaReg As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "SE CONVIRTIO EL PS A GR", dbTransaction)
                        If EsAuditoriaReg Then
                            cadenasql = "UPDATE cabecera_kardex SET fecha=@2,CODIGO_DOCUMENTO=@3,numero_serie=@4 ,numero_documento=@5,fecha_traslado=@6 WHERE idkardex=@1"
                            dbCommand = sqldb.GetSqlStringCommand(cadenasql)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbCommand.Parameters("@1").Value = BE.IdKardex
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            ' Only the first eight characters of Definiciones.MiFecha's text are
                            ' sent, and the same cut is applied to Fecha_traslado for @6.
                            dbCommand.Parameters("@2").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(BE.Fecha), 8)
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            dbCommand.Parameters("@3").Value = "005"
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            dbCommand.Parameters("@4").Value = BE.Numero_Serie
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            dbCommand.Parameters("@5").Value = BE.Numero_Documento
                            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            dbCommand.Parameters("@6").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(BE.Fecha_traslado), 8)

                            ' Success now means exactly one row was updated. An idkardex that
                            ' matches no row rolls back and also undoes the audit movement.
                            EsAuditoriaReg = (sqldb.ExecuteNonQuery(dbCommand, dbTransaction) = 1)

                            If EsAuditoriaReg Then
                                dbTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    dbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of every stock movement whose header has this idot, together with
    ''' product, purchase code, unit and document type data. The WHERE on f.idot drops lines without
    ''' a matching header, so the left join to cabecera_kardex acts as an inner join. cantidad_oc,
    ''' cantidad_req and stock_botellas are fixed zeros. Under default null concatenation, documento
    ''' is NULL when abreviado is NULL.
    ''' </summary>
    Public Shared Function traerConsumosPorOT(Idot As Integer) As DataTable
        Dim cadsql As String = "SELECT a.secuencia,a.codigo_producto,b.producto,a.cantidad,a.precio_unitario,a.precio_venta,ISNULL(a.codigo_unimed,'') AS codigo_unimed,costo_movimiento,costo_movimientod,0.0 AS cantidad_oc,ISNULL(a.cantidad_atendida_orden_compra,0.0) AS cantidad_atendida_orden_compra,ISNULL(a.idorden,0) AS idorden,ISNULL(a.idrequerimiento,0) AS idrequerimiento,0.0 AS cantidad_req,ISNULL(a.cantidad_atendida_requerimiento,0.0) AS cantidad_atendida_requerimiento,0 AS stock_botellas,ISNULL(a.partida,'') AS partida,ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra,e.abreviado as unidad_medida,idsolicitud ,a.idmaquinaria,isnull(b.codigo_barras,'NO DEFINIDO') as codigo_barras ,isnull(porc_descuento,0) as porc_descuento,isnull(a.flag_inafecto,'N') as flag_inafecto,idguia=isnull(idguia,0) ,isnull(glosa_detalle,'') as glosa_detalle ,isnull(valor_manual,'N') as valor_manual ,generico=isnull((select producto from productos  with(nolock) where flag_padre='S' and codigo_producto=b.codigo_padre),'') ,codigo_padre=isnull(codigo_padre,'') ,documento=(g.abreviado + ' ' + dbo.formatnum(f.numero_serie,'000')+'-'+dbo.formatnum(f.numero_documento,'000000'))  ,a.idkardex " & _
"FROM detalle_kardex a with (nolock) left join cabecera_kardex f with (nolock)  on a.idkardex = f.idkardex LEFT JOIN productos b " & _
" with (nolock) ON a.codigo_producto=b.codigo_producto LEFT JOIN productos_compras d   with (nolock) ON a.codigo_producto=d.codigo_producto left join m_unidadmedida e   with (nolock) on b.codigo_unimed=e.codigo_unimed  left join documentos g   with (nolock) on f.codigo_documento =g.codigo_documento WHERE f.idot='" & CStr(Idot) & "' "
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = sqldb.GetSqlStringCommand(cadsql)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim dsx As DataSet = sqldb.ExecuteDataSet(dbCommand)
            Return dsx.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets a guide's state from how much of it has been invoiced. The query has no FROM, so it
    ''' always returns one row. Invoiced quantities from documents in state '05' are left out. Lines
    ''' with no matching document are also left out, because that test sits in the WHERE. With 10 on
    ''' the guide and 4 invoiced, cantidad_por_facturar is 6 and the state becomes '09'. With 10
    ''' invoiced it is 0 and the state becomes '10'. Invoicing 12 gives -2, so the state stays '09'.
    ''' A guide with no detail lines gives NULL, which becomes 0, so it is marked '10'.
    ''' </summary>
    Public Shared Function atiendaGuiaRemision(ByVal id As Integer, glosa As String, Optional transaccion As System.Data.Common.DbTransaction = Nothing) As Boolean
        Dim sql As String = " select cantidad_facturada=isnull((select sum(cantidad) from detalle_kardex_facturacion ax WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=" & id & "),0) " & _
",cantidad_por_facturar=isnull((select sum(cantidad) from detalle_kardex ax WITH (nolock) where ax.idkardex=" & id & ")-isnull((select sum(cantidad) from detalle_kardex_facturacion ax  WITH (nolock) left join cabecera_documento bx WITH (nolock) on ax.idtransaccion=bx.idtransaccion where bx.codigo_estado<>'05' and ax.idkardex=" & id & "),0),0) "
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = sqldb.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Try
            dbCommand.CommandTimeout = 100000000
            ' The quantities are read on a separate connection, outside transaccion. Only the
            ' cambiaEstado call receives the caller's transaction.
            dt = sqldb.ExecuteDataSet(dbCommand).Tables(0)
            If dt.Rows.Count > 0 Then
                If dt.Rows(0)("cantidad_por_facturar") = 0 Then
                    'atendida
                    Return cambiaEstado(id, "10", "CAMBIO AL ESTADO ATENDIDO", transaccion)
                Else
                    'pendiente
                    Return cambiaEstado(id, "09", "CAMBIO AL ESTADO PENDIENTE", transaccion)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the opening cost for the year of hasta to the movement cost from January 1 of that year
    ''' through hasta. Entries (entrada_salida 'E') add costo_movimiento, every other movement
    ''' subtracts it, and costo_ajuste is added on top. Rows in state '05' are ignored. Only lines
    ''' with a nonzero costo_movimiento count, so their costo_ajuste counts only then. An opening
    ''' cost of 100, an entry of 30 and an exit of 20 give 110. idalmacen is written into the IN
    ''' lists as digits.
    ''' </summary>
    Public Shared Function obtenerCostoPorCodigoHasta(codigo_producto As String, idalmacen As Integer, hasta As Date) As Decimal
        Dim sql As String = "Select costo_inicial=sum(isnull(s.costo_mn,0))+isnull((select isnull(sum(case when m.entrada_salida='E' then costo_movimiento else costo_movimiento*-1 end),0)+sum(isnull(costo_ajuste,0)) from detalle_kardex d with (nolock) inner join CABECERA_KARDEX c  with (nolock) on c.idkardex=d.IDKARDEX inner join ALMACENES_MOVIMIENTOS m  with (nolock) on m.idmovimiento=c.idmovimiento where isnull(costo_movimiento,0)<>0 and d.CODIGO_ESTADO<>'05' and c.CODIGO_ESTADO<>'05' and c.idempresa=@idempresa and (idalmacen in ( " & idalmacen & " )) and c.FECHA between '" & hasta.Year & "0101' and '" & Definiciones.MiFecha(hasta) & "' and codigo_producto=s.codigo_producto ),0) from ALMACENES_SALDO_INICIAL_ANIO s with (nolock) where s.CODIGO_ESTADO<>'05' and s.idempresa=@idempresa  and (idalmacen in (" & idalmacen & ")) and anio=" & hasta.Year & " and codigo_producto=@codigo_producto group by s.CODIGO_PRODUCTO "
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = sqldb.GetSqlStringCommand(sql)
        sqldb.AddInParameter(dbCommand, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        sqldb.AddInParameter(dbCommand, "@codigo_producto", DbType.String, codigo_producto)
        Try
            dbCommand.CommandTimeout = 100000000
            ' If the product has no opening row for that year, GROUP BY yields no row,
            ' ExecuteScalar returns Nothing and CDec turns it into 0. In that case the product's
            ' movements are not counted either.
            Return CDec(sqldb.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Passes the start and end dates as text from Definiciones.MiFecha and returns only the first
    ''' result set.
    ''' </summary>
    Public Shared Function Listar_Analisis_RQ(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = sqldb.GetStoredProcCommand("usp_analisis_RQ")
        Try
            dbCommand.CommandTimeout = 100000000
            sqldb.AddInParameter(dbCommand, "@fecini", DbType.String, Definiciones.MiFecha(Fecha_Inicio))
            sqldb.AddInParameter(dbCommand, "@fecfin", DbType.String, Definiciones.MiFecha(Fecha_Fin))
            Dim ds As DataSet = sqldb.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' StockActual is an instance method, so callers need a Kardex_DAO object. valor "M" and "R"
    ''' each pick their own procedure, and any other value, including "", uses
    ''' USP_STOCK_DISPONIBLE_CD. Each procedure gets today's date from the local clock. idalmacen is
    ''' passed only for "R" and is ignored otherwise.
    ''' </summary>
    Public Function StockActual(ByVal valor As String, Optional idalmacen As Integer = 0) As DataTable
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As Common.DbCommand

        If valor = "M" Then
            cmd = db.GetStoredProcCommand("USP_STOCK_DISPONIBLE_CD_MAYORISTA")
            db.AddInParameter(cmd, "@fecha", DbType.String, BusinessEntities.Definiciones.MiFecha(Now.Date))
        ElseIf valor = "R" Then
            cmd = db.GetStoredProcCommand("USP_STOCK_DISPONIBLE_CD_REQUERIMIENTO")
            db.AddInParameter(cmd, "@fecha", DbType.String, BusinessEntities.Definiciones.MiFecha(Now.Date))
            db.AddInParameter(cmd, "@idalmacen", DbType.Int32, idalmacen)
        Else
            cmd = db.GetStoredProcCommand("USP_STOCK_DISPONIBLE_CD")
            db.AddInParameter(cmd, "@fecha", DbType.String, BusinessEntities.Definiciones.MiFecha(Now.Date))
        End If
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This one-argument overload writes BE's date, document code, series, number and transfer date
    ''' into the REPOSICIONES_CABECERA row whose idkardex is BE.IdKardex. It runs in its own
    ''' transaction and commits only when exactly one row changed. No audit record is written here.
    ''' </summary>
    Public Shared Function cambiaEstado(ByVal BE As Kardex_BE) As Boolean
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim result As Integer = 0
        Dim cmdTransaccion As Common.DbConnection 'definimos una transaccion
        Try
            cmdTransaccion = sqldb.CreateConnection()
            Using cmdTransaccion 'creamos un bloque using y usamos la transaccion, using se encarga de liberar recursos
                cmdTransaccion.Open() 'abrimos la transaccion
                Dim dbTransaction As System.Data.Common.DbTransaction 'definimos el tipo de transacion
                dbTransaction = cmdTransaccion.BeginTransaction() 'empezamos la transaccion
                Try
                    Dim cadenasql As String
                    cadenasql = "UPDATE REPOSICIONES_CABECERA SET fecha=@2,CODIGO_DOCUMENTO=@3,numero_serie=@4 ,numero_documento=@5,fecha_traslado=@6 WHERE idkardex=@1"
                    dbCommand = sqldb.GetSqlStringCommand(cadenasql)
                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbCommand.Parameters("@1").Value = BE.IdKardex
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    dbCommand.Parameters("@2").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(BE.Fecha), 8)
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    dbCommand.Parameters("@3").Value = BE.Codigo_Documento
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                    dbCommand.Parameters("@4").Value = BE.Numero_Serie
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                    dbCommand.Parameters("@5").Value = BE.Numero_Documento
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                    dbCommand.Parameters("@6").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(BE.Fecha_traslado), 8)
                    result = sqldb.ExecuteNonQuery(dbCommand, dbTransaction)
                    If result = 1 Then
                        dbTransaction.Commit()
                        Return True
                    Else
                        dbTransaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction and hands them, with the header and the detail list, to
    ''' Reposiciones_DAO.RegistrarTransferencias. This method calls Rollback only when that call
    ''' returns False. On True it returns without calling Commit itself, so what is kept depends on
    ''' how RegistrarTransferencias uses the transaction.
    ''' </summary>
    Public Shared Function GenerarTransferencia(ByVal BE As ReposicionesCabecera_BE, ByVal BEDet As List(Of ReposicionesDetalle_BE)) As Boolean
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim result As Integer = 0
        Dim cmdTransaccion As Common.DbConnection 'definimos una transaccion
        Try
            cmdTransaccion = sqldb.CreateConnection()
            Using cmdTransaccion 'creamos un bloque using y usamos la transaccion, using se encarga de liberar recursos
                cmdTransaccion.Open() 'abrimos la transaccion
                Dim dbTransaction As System.Data.Common.DbTransaction 'definimos el tipo de transacion
                dbTransaction = cmdTransaccion.BeginTransaction() 'empezamos la transaccion
                If Reposiciones_DAO.RegistrarTransferencias(BE, dbTransaction, BEDet) Then
                    Return True
                Else
                    dbTransaction.Rollback()
                End If
            End Using
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums quantity per product and line date for one stock movement and orders the rows by parent
    ''' code. filtro is appended after " and ", so it must be a bare condition on the aliases a and
    ''' b.
    ''' </summary>
    Public Shared Function Listar_Rotulo(ByVal IdKardex As Integer, Optional filtro As String = "") As DataTable
        Dim cmdTexto As String = "SELECT b.CODIGO_PADRE ,a.CODIGO_PRODUCTO ,b.PRODUCTO ,CANTIDAD=(SUM(a.CANTIDAD)) ,a.FECHA " & _
                                 "FROM detalle_kardex a with (nolock) LEFT JOIN productos b  with(nolock) " & _
                                 "ON a.codigo_producto=b.codigo_producto WHERE a.idkardex='" & CStr(IdKardex) & "' "
        If filtro <> "" Then
            cmdTexto += " and " & filtro
        End If
        cmdTexto += " GROUP BY b.CODIGO_BARRAS,a.CODIGO_PRODUCTO,b.PRODUCTO,b.CODIGO_PADRE,a.FECHA order by b.CODIGO_PADRE "
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        dbCommand = sqldb.GetSqlStringCommand(cmdTexto)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim dsx As DataSet = sqldb.ExecuteDataSet(dbCommand)
            Return dsx.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    Public Shared Function Listar_Muestra(ByVal IdPersona As Integer, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal IdAlmacen As String) As DataTable
        Dim cmdtexto As String = " EXEC USP_CONSULTAR_MUESTRA " & IdPersona & ",'" & BusinessEntities.Definiciones.MiFecha(Fecha_Inicio.Date) & "','" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date) & "',@idalmacen "
        Dim sqldb As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand

        Try

            Using sqlcn = sqldb.CreateConnection
                sqlcn.Open()
                Dim transaccion As System.Data.Common.DbTransaction = sqlcn.BeginTransaction

                Try
                    dbCommand = sqldb.GetSqlStringCommand(cmdtexto)
                    sqldb.AddInParameter(dbCommand, "@idalmacen", DbType.String, IdAlmacen & ",")
                    dbCommand.CommandTimeout = 100000000
                    Dim Result As Integer = sqldb.ExecuteNonQuery(dbCommand, transaccion)

                    If Result >= 1 Then
                        transaccion.Commit()
                        Dim dsx As DataSet = sqldb.ExecuteDataSet(dbCommand)
                        Return dsx.Tables(0)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
