' Runs sales-report queries and single-row updates against the document header
' (cabecera_documento), detail (detalle_documento), movement (movimiento_documento) and
' movement-voucher tables through Enterprise Library's SqlDatabase, with each method building its
' own SqlDatabase from BusinessEntities.General.Conexion. Two report methods return per-product
' amount and quantity totals for a date range, split by the payment codes '001', '002' and '003';
' one filters documents by c.idvendedor and the other by c.idpersona. Most write methods open
' their own connection and transaction and commit only when at least one row changes.
' Cambio_Periodo instead runs on a transaction the caller owns and leaves the commit to the
' caller. Company-scoped statements read the company id from the appSettings key idempresa, and
' every method rethrows failures as a new plain Exception carrying only the original message.
Imports TelviZo.BusinessEntities
Imports TelviZo.Contabilidad.BusinessEntities
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Documento_Transaccion_DAO

    Public Shared Function ComisionesPorVendedorPorFechas(ByVal idvendedor As Integer, ByVal desde As DateTime, ByVal hasta As DateTime) As System.Data.DataTable
        ' Example: a product sold by vendor 4 within the range on two lines, 10.00 under '001' and
        ' 5.00 under '004', gives importe_contado 10.00, importe_credito 0, importe_promocion 0
        ' and importe_total 15.00, so the total need not equal the sum of the three split columns.
        ' Because the WHERE clause tests c columns, a detail line with no matching header is
        ' dropped even though the join is a LEFT JOIN. A product with NULL idcategoria is excluded
        ' too, since NOT IN yields unknown for NULL.
        Dim strSQL As String = "SELECT  b.producto,b.codigo_producto ,b.codigo_unimed,unidad_medida=u.abreviado,b.comision,factor   " &
        ",importe_contado=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='001' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_credito=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='002' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_promocion=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='003' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_total=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and  c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_contado=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='001' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_credito=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='002' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_promocion=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='003' and c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_total=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                        " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and  c.idvendedor=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        "FROM productos b   with(nolock)   " &
        "left join m_unidad_medida u  with(nolock) on b.codigo_unimed=u.codigo_unimed    " &
        "WHERE b.idcategoria not in (6) and codigo_producto  in (select codigo_producto from detalle_documento  with(nolock)  where codigo_producto<>'') "

        ' A new SqlDatabase is created on each call from the connection string in
        ' BusinessEntities.General.Conexion; the methods here share no connection or command.
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1157 days, which in practice
            ' removes any client-side limit on this long correlated-subquery report.
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idvendedor
            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ' Both range bounds are sent as text: the first eight characters of the string MiFecha
            ' returns. Anything in that string past the eighth character takes no part in the
            ' BETWEEN comparison.
            dbCommand.Parameters("@2").Value = Left(MiFecha(desde), 8)
            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
            dbCommand.Parameters("@3").Value = Left(MiFecha(hasta), 8)
            ' The result is the first table of the DataSet; when no product qualifies it is an
            ' empty table, not Nothing.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' The original exception is not attached as InnerException, so callers get only its
            ' message, wrapped in a plain Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same report as ComisionesPorVendedorPorFechas, but the value passed as idvendedor is matched
    ''' against c.idpersona rather than c.idvendedor.
    ''' </summary>
    Public Shared Function recordPorClientesPorFechas(ByVal idvendedor As Integer, ByVal desde As DateTime, ByVal hasta As DateTime) As System.Data.DataTable
        ' The column list, the '05' state exclusion and the payment codes match those in
        ' ComisionesPorVendedorPorFechas, so both methods return tables with the same columns.
        Dim strSQL As String = "SELECT  b.producto,b.codigo_producto ,b.codigo_unimed,unidad_medida=u.abreviado,b.comision,factor   " &
        ",importe_contado=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='001' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_credito=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='002' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_promocion=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c with(nolock)  on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='003' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",importe_total=isnull((select sum(isnull(a.importe_total,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and  c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_contado=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='001' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_credito=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='002' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_promocion=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                       " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and c.codigo_forpag='003' and c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        ",cantidad_total=isnull((select sum(isnull(a.cantidad,0))                      " &
        "from detalle_documento a  with(nolock)                       " &
        "Left Join cabecera_documento c  with(nolock) on a.idtransaccion=c.idtransaccion                        " &
        "WHERE codigo_producto<>'' and   c.codigo_estado<>'05'                        " &
        "and  c.idpersona=@1 and c.fecha_documento between @2 and @3 and a.codigo_producto=b.codigo_producto),0)  " &
        "FROM productos b   with(nolock)   " &
        "left join m_unidad_medida u on b.codigo_unimed=u.codigo_unimed   " &
        "WHERE b.idcategoria not in (6) and codigo_producto  in (select codigo_producto from detalle_documento where codigo_producto<>'') "

        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idvendedor
            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            dbCommand.Parameters("@2").Value = Left(MiFecha(desde), 8)
            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
            dbCommand.Parameters("@3").Value = Left(MiFecha(hasta), 8)
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the product code recorded for an alternate code (codigo_alterno) on detail lines of
    ''' documents with codigo_documento '006' that are not in state '05'. Of the returned
    ''' Producto_BE, only Codigo_Producto is set. It holds the found code, or an empty string when
    ''' there is no match or the stored code is NULL, so callers test for "" rather than Nothing.
    ''' </summary>
    Public Shared Function buscaSkuPedidoInterno(ByVal sku As String) As Producto_BE
        ' TOP 1 without ORDER BY returns any one matching line, so when several lines share the
        ' alternate code, the code returned is not tied to a particular document.
        Dim strSQL As String = "select top 1 codigo_alterno,codigo_producto from detalle_documento d  with(nolock) inner join cabecera_documento c  with(nolock) on c.idtransaccion=d.idtransaccion where c.codigo_estado<>'05' and codigo_documento='006' and codigo_alterno=@1"
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Dim producto As New Producto_BE
        Try

            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            ' A Nothing sku is sent as an empty string, which then matches only lines whose
            ' codigo_alterno is ''.
            dbCommand.Parameters("@1").Value = If(sku, "")
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    ' TOP 1 limits the reader to a single row, so the loop body runs at most once.
                    Do While dr.Read

                        producto.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")), "", dr.Item("codigo_producto"))
                    Loop
                    Return producto
                End If
            End Using

            ' Reached only when the query returned no rows.
            producto.Codigo_Producto = ""
            Return producto
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the movement rows with the given transaction id and movement number inside a
    ''' transaction of its own. It returns True only when at least one row was deleted; when no row
    ''' is deleted it rolls back and returns False without raising an exception.
    ''' </summary>
    Public Shared Function EliminaMovimiento(ByVal IdTransaccion As Integer, ByVal movimiento As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim resultado As Boolean = False
        Dim tr As Common.DbTransaction
        Dim dbCommand As Common.DbCommand
        Try
            Dim strSQL As String

            ' The connection is opened only to start the transaction. Passing tr to
            ' ExecuteNonQuery runs the command on that transaction's connection, and the Using
            ' block closes the connection afterwards.
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                tr = cn.BeginTransaction

                Try
                    strSQL = "delete from movimiento_documento where idtransaccion=@1 and movimiento=@2"
                    dbCommand = db.GetSqlStringCommand(strSQL)
                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    dbCommand.Parameters("@1").Value = IdTransaccion
                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    dbCommand.Parameters("@2").Value = movimiento
                    ' Example: idtransaccion 120 with movimiento 3, matching no row, deletes 0
                    ' rows, so the empty transaction is rolled back and False is returned.
                    If db.ExecuteNonQuery(dbCommand, tr) >= 1 Then
                        tr.Commit()
                        resultado = True

                    Else
                        tr.Rollback()
                        resultado = False
                    End If

                Catch ex As Exception
                    ' On a database error the transaction is rolled back before the exception is
                    ' rethrown, so resultado is not returned in that case.
                    tr.Rollback()
                    resultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado

    End Function
    ''' <summary>
    ''' Sets fecha_vencimiento, fecha_entrega and fecha_documento to the same date and
    ''' flag_venta_finanzas to 'S'. It runs on the caller's transaction and never commits or rolls
    ''' back, so the caller decides whether the change is kept. It returns True whenever the
    ''' statement runs, however many rows it touched.
    ''' </summary>
    Public Shared Function Cambio_Periodo(ByVal Fecha As DateTime, ByVal IdCredito As Integer, ByVal transaction As Common.DbTransaction) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim StrSql As String = ""
        Try
            StrSql = "UPDATE cabecera_documento SET fecha_vencimiento=@1,fecha_entrega=@1,fecha_documento=@1,flag_venta_finanzas='S' WHERE idempresa=@2 "
            ' The idcredito filter is added only for a positive IdCredito; with 0 or a negative
            ' value, every document of the configured company is updated.
            If IdCredito > 0 Then
                StrSql = StrSql & "AND idcredito=@3 "
            End If
            StrSql = StrSql & "; "


            Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(StrSql)
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            ' Only the date part of Fecha is used, and the full MiFecha string is sent here,
            ' unlike the eight-character bounds used by the report methods.
            dbCommand.Parameters("@1").Value = MiFecha(Fecha.Date)
            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ' The company id comes from the idempresa appSetting. When that key is absent, an
            ' empty string is sent, so only rows whose idempresa is '' are updated.
            dbCommand.Parameters("@2").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
            ' @3 is always added, even when the SQL text does not reference it; SQL Server accepts
            ' the unused parameter.
            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            dbCommand.Parameters("@3").Value = IdCredito
            db.ExecuteNonQuery(dbCommand, transaction)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts movement rows whose header belongs to the configured company, narrowed to one
    ''' transaction or one credit only when the matching argument is positive. Example:
    ''' IdTransaccion 0 and IdCredito 7 count every movement of company documents with idcredito 7;
    ''' with both arguments 0, all movements of the company are counted. Because the WHERE clause
    ''' tests b, movements without a matching header are not counted.
    ''' </summary>
    Public Shared Function Contar_Registro_Movimientos(ByVal IdTransaccion As Integer, ByVal IdCredito As Integer) As Integer
        Dim StrSql As String = "SELECT COUNT(a.movimiento) FROM movimiento_documento a  with(nolock) LEFT JOIN cabecera_documento b  with(nolock) ON a.idtransaccion=b.idtransaccion WHERE b.idempresa=@1 "
        If IdTransaccion > 0 Then
            StrSql = StrSql & "AND b.idtransaccion=@2 "
        End If
        If IdCredito > 0 Then
            StrSql = StrSql & "AND b.idcredito=@3 "
        End If
        StrSql = StrSql & "; "

        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(StrSql)

        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            dbCommand.Parameters("@1").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            dbCommand.Parameters("@2").Value = IdTransaccion
            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            dbCommand.Parameters("@3").Value = IdCredito
            ' ExecuteScalar returns the COUNT as an Object, which is converted implicitly to the
            ' Integer return type.
            Return db.ExecuteScalar(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links a document to an accounting voucher by setting idvoucher and flag_contabilizado 'S' in
    ''' a transaction of its own. True means the row was updated and committed; when no header has
    ''' that idtransaccion, nothing is committed and False is returned.
    ''' </summary>
    Public Shared Function actualizaVoucher(ByVal IdTransaccion As Integer, ByVal Idvoucher As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim resultado As Boolean = False
        Dim tr As Common.DbTransaction
        Dim strSQL As String = "update cabecera_documento set idvoucher=@1,flag_contabilizado='S' WHERE idtransaccion=@2 "
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Try


            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                tr = cn.BeginTransaction
                Try

                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    dbCommand.Parameters("@1").Value = Idvoucher
                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    dbCommand.Parameters("@2").Value = IdTransaccion
                    ' There is no Else branch: when no row changes, the transaction is neither
                    ' committed nor rolled back here, and it ends uncommitted when the Using block
                    ' closes the connection.
                    If db.ExecuteNonQuery(dbCommand, tr) >= 1 Then
                        tr.Commit()
                        resultado = True
                    End If

                Catch ex As Exception
                    tr.Rollback()
                    resultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Records a collection voucher in two independent steps. First it sets idvoucher_cobranza on
    ''' the header in one transaction; then it updates or inserts the matching
    ''' movimiento_documento_voucher row in a second transaction. The second step runs whatever the
    ''' first returned, and each step commits on its own, so a failure in the second step leaves the
    ''' header change in place. The method returns True when either step changed at least one row,
    ''' and False when neither did.
    ''' </summary>
    Public Shared Function actualizaVoucherCobranza(ByVal IdTransaccion As Integer, ByVal Movimiento As Integer, ByVal Idvoucher As Integer, ByVal Fecha As DateTime) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim resultado As Boolean = False
        Dim tr As Common.DbTransaction
        Dim strSQL As String = "update cabecera_documento set idvoucher_cobranza=@1 WHERE idtransaccion=@2 "
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Try


            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                tr = cn.BeginTransaction
                Try

                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    dbCommand.Parameters("@1").Value = Idvoucher
                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    dbCommand.Parameters("@2").Value = IdTransaccion
                    If db.ExecuteNonQuery(dbCommand, tr) >= 1 Then
                        tr.Commit()
                        resultado = True
                    End If

                Catch ex As Exception
                    tr.Rollback()
                    resultado = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        'validar si ya tiene uno para actualizar o graba
        Dim strSQlItem As String = "Select fecha from movimiento_documento_voucher  with(nolock) where idtransaccion = @1 and fecha = (select fecha_documento from cabecera_documento with(nolock) where idtransaccion = @1)"
        ' The lookup key is the transaction id plus the header's current fecha_documento, so an
        ' existing voucher row is found only when its fecha equals that date; otherwise the Else
        ' branch inserts a new row.
        Dim dbCommandItem As Common.DbCommand = db.GetSqlStringCommand(strSQlItem)

        Try
            dbCommandItem.CommandTimeout = 100000000
            dbCommandItem.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dbCommandItem.Parameters("@1").Value = IdTransaccion
            ' The reader stays open while the update or insert runs on a separate connection,
            ' cnItem, with its own transaction.
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommandItem)
                If dr.HasRows = True Then
                    ' The update rewrites movimiento, idvoucher and fecha on the rows the lookup
                    ' found; assigning idtransaccion = @4 leaves that column unchanged.
                    strSQlItem = "update movimiento_documento_voucher set movimiento = @1, idvoucher = @2, fecha = @3, idtransaccion = @4 where idtransaccion = @4 and fecha = (select fecha_documento from cabecera_documento where idtransaccion = @4)"

                    Dim dbCommandInsertar As Common.DbCommand = db.GetSqlStringCommand(strSQlItem)

                    Try

                        Using cnItem As Common.DbConnection = db.CreateConnection
                            cnItem.Open()
                            tr = cnItem.BeginTransaction
                            Try

                                dbCommandInsertar.CommandTimeout = 100000000
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@1").Value = Movimiento
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@2").Value = Idvoucher
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                                ' In this update @3 is the date and @4 the transaction id; the
                                ' insert below numbers its parameters differently.
                                dbCommandInsertar.Parameters("@3").Value = MiFecha(Fecha)
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@4").Value = IdTransaccion
                                If db.ExecuteNonQuery(dbCommandInsertar, tr) >= 1 Then
                                    tr.Commit()
                                    resultado = True
                                End If

                            Catch ex As Exception
                                tr.Rollback()
                                resultado = False
                                Throw New Exception(ex.Message)
                            End Try
                        End Using
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try
                Else

                    ' The insert names no columns, so the values are matched by position to the
                    ' table's declared column order, which decides where IdTransaccion,
                    ' Movimiento, Idvoucher and the MiFecha date, bound in that order, are stored.
                    strSQlItem = "insert into movimiento_documento_voucher values (@1,@2,@3,@4)"

                    Dim dbCommandInsertar As Common.DbCommand = db.GetSqlStringCommand(strSQlItem)

                    Try

                        Using cnItem As Common.DbConnection = db.CreateConnection
                            cnItem.Open()
                            tr = cnItem.BeginTransaction
                            Try

                                dbCommandInsertar.CommandTimeout = 100000000
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@1").Value = IdTransaccion
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@2").Value = Movimiento
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                                dbCommandInsertar.Parameters("@3").Value = Idvoucher
                                dbCommandInsertar.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                                dbCommandInsertar.Parameters("@4").Value = MiFecha(Fecha)
                                ' As in the other writes, the commit happens only when a row was
                                ' actually inserted.
                                If db.ExecuteNonQuery(dbCommandInsertar, tr) >= 1 Then
                                    tr.Commit()
                                    resultado = True
                                End If

                            Catch ex As Exception
                                tr.Rollback()
                                resultado = False
                                Throw New Exception(ex.Message)
                            End Try
                        End Using
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado
    End Function

End Class
