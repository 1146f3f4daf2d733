' Shared functions read kardex headers, the documents tied to one kardex, and the warehouse list
' from SQL Server. Each returns the first table of the DataSet its query produces. Every call
' builds its own SqlDatabase from General.Conexion(), so no connection or state carries over
' between calls. The IDKARDEX column returned by Listar_Partes_Entrada is the key that
' Listar_Facturas and Listar_Notas_Credito filter on. Those two queries differ only in the
' document code they match and in the name of their summed quantity column.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities
Public Class NotasCredito_DAO
    ''' <summary>
    ''' Returns one row per kardex header with code '007' in the given warehouse whose FECHA lies
    ''' between desde and hasta, both ends included by BETWEEN. CantKardex is the sum of that
    ''' header's detail quantities.
    ''' </summary>
    Public Shared Function Listar_Partes_Entrada(ByVal idAlmacen As Integer, ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim ConexionSql As New SqlDatabase(General.Conexion())
        ' The inner joins drop any header that has no DETALLE_KARDEX row, no matching DOCUMENTOS
        ' code or no matching movement. The dates go into the text through MiFecha, while the
        ' warehouse id is sent as a parameter. DOCUMENTO joins abbreviation, series and number:
        ' series 1 and number 25 give 'abbreviation - 1 - 25'.
        Dim strSql As String = "select ck.IDKARDEX,ck.NUMERO_SERIE, ck.NUMERO_DOCUMENTO, ck.FECHA, ck.NOMBRE, ck.IDMOVIMIENTO , d.ABREVIADO," _
                               + " (d.ABREVIADO + ' - ' + CAST(ck.NUMERO_SERIE as varchar) + ' - ' + CAST(NUMERO_DOCUMENTO as varchar)) as DOCUMENTO ," _
                               + " am.MOVIMIENTO_ALMACEN, sum(dk.cantidad) as CantKardex" _
                               + " from CABECERA_KARDEX ck with (nolock) inner join DETALLE_KARDEX dk with (nolock) on dk.IDKARDEX = ck.IDKARDEX" _
                               + " inner join DOCUMENTOS d on d.CODIGO_DOCUMENTO = ck.CODIGO_DOCUMENTO" _
                               + " inner join almacenes_movimientos am on am.idmovimiento = ck.idmovimiento" _
                               + " where ck.CODIGO_DOCUMENTO = '007' and ck.IDALMACEN= @idAlmacen" _
                               + " and ck.FECHA between '" + MiFecha(desde) + "' and '" + MiFecha(hasta) _
                               + "' group by ck.IDKARDEX, ck.NUMERO_SERIE, ck.NUMERO_DOCUMENTO, ck.FECHA," _
                               + " ck.NOMBRE, ck.IDMOVIMIENTO ,d.ABREVIADO, DOCUMENTO, am.MOVIMIENTO_ALMACEN" _
                               + " order by ck.IDKARDEX"
        Dim SqlComando As DbCommand = ConexionSql.GetSqlStringCommand(strSql)
        ' The parameter name must match the @idAlmacen placeholder in the query text.
        ConexionSql.AddInParameter(SqlComando, "@idAlmacen", DbType.Int32, idAlmacen)
        Try
            SqlComando.CommandTimeout = 100000000
            Return ConexionSql.ExecuteDataSet(SqlComando).Tables(0)
        Catch ex As Exception
            ' The new exception keeps only the caught message, so callers receive a plain
            ' Exception rather than the provider's exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Lists the document lines with code '001' for one kardex. Each line's product must appear in
    ''' that kardex's detail, and its document's IDPERSONA must equal the kardex header's.
    ''' </summary>
    Public Shared Function Listar_Facturas(ByVal idKardex As Integer) As DataTable
        Dim ConexionSql As New SqlDatabase(General.Conexion())

        ' Grouping is by transaction, product, kardex quantity, series, number, price and amounts.
        ' So cantFactura adds only lines identical in those columns: two lines of one product in
        ' one transaction, with quantities 3 and 2 and the same price and amounts, become one row
        ' with cantFactura 5.
        Dim strSql As String = "select dd.CODIGO_PRODUCTO, dk.CANTIDAD, cd.IDTRANSACCION, sum(dd.cantidad) as cantFactura," _
                             + " (cast(cd.NUMERO_SERIE as varchar)+ ' - '+ cast(cd.NUMERO_DOCUMENTO as varchar)) as FACTURA,dd.PRECIO_UNITARIO, dd.IMPORTE_SUBTOTAL, dd.IMPORTE_IMPUESTO, dd.IMPORTE_TOTAL" _
                             + " from CABECERA_KARDEX ck with (nolock) inner join DETALLE_KARDEX dk with (nolock) on dk.IDKARDEX = ck.IDKARDEX" _
                             + " inner join CABECERA_DOCUMENTO cd with (nolock) on  cd.IDKARDEX = ck.IDKARDEX" _
                             + " inner join DETALLE_DOCUMENTO dd with (nolock) on dd.IDTRANSACCION = cd.IDTRANSACCION" _
                             + " where ck.CODIGO_DOCUMENTO = '007' and cd.CODIGO_DOCUMENTO='001' " _
                             + " and cd.IDTRANSACCION = dd.IDTRANSACCION " _
                             + " and dd.CODIGO_PRODUCTO = dk.CODIGO_PRODUCTO " _
                             + " and ck.IDKARDEX=@idKardex " _
                             + " and cd.IDPERSONA = ck.IDPERSONA group by cd.IDTRANSACCION, dd.CODIGO_PRODUCTO, dk.CANTIDAD" _
                             + ", cd.NUMERO_SERIE, cd.NUMERO_DOCUMENTO, dd.PRECIO_UNITARIO, dd.IMPORTE_SUBTOTAL, dd.IMPORTE_IMPUESTO, dd.IMPORTE_TOTAL"

        Dim SqlComando As DbCommand = ConexionSql.GetSqlStringCommand(strSql)
        ConexionSql.AddInParameter(SqlComando, "@idKardex", DbType.Int32, idKardex)
        Try
            SqlComando.CommandTimeout = 100000000
            Return ConexionSql.ExecuteDataSet(SqlComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same joins, filters and grouping as Listar_Facturas, but it matches documents with code
    ''' '003' and names the sum CantNotaCredito. The label column is still called FACTURA, so
    ''' callers read it by that name from both result sets.
    ''' </summary>
    Public Shared Function Listar_Notas_Credito(ByVal idKardex As Integer) As DataTable

        Dim ConexionSql As New SqlDatabase(General.Conexion())
        Dim strSql As String = "select dd.CODIGO_PRODUCTO, dk.CANTIDAD, cd.IDTRANSACCION, sum(dd.cantidad) as CantNotaCredito," _
                             + " (cast(cd.NUMERO_SERIE as varchar)+ ' - '+ cast(cd.NUMERO_DOCUMENTO as varchar)) as FACTURA," _
                             + "dd.PRECIO_UNITARIO, dd.IMPORTE_SUBTOTAL, dd.IMPORTE_IMPUESTO, " _
                             + "dd.IMPORTE_TOTAL " _
                             + "from CABECERA_KARDEX ck with (nolock) inner join DETALLE_KARDEX dk with (nolock) on dk.IDKARDEX = ck.IDKARDEX" _
                             + " inner join CABECERA_DOCUMENTO cd with (nolock) on  cd.IDKARDEX = ck.IDKARDEX" _
                             + " inner join DETALLE_DOCUMENTO dd with (nolock) on dd.IDTRANSACCION = cd.IDTRANSACCION" _
                             + " where ck.CODIGO_DOCUMENTO = '007' and cd.CODIGO_DOCUMENTO='003' " _
                             + " and cd.IDTRANSACCION = dd.IDTRANSACCION " _
                             + " and dd.CODIGO_PRODUCTO = dk.CODIGO_PRODUCTO " _
                             + " and ck.IDKARDEX=@idKardex " _
                             + " and cd.IDPERSONA = ck.IDPERSONA group by cd.IDTRANSACCION, dd.CODIGO_PRODUCTO, dk.CANTIDAD" _
                             + ", cd.NUMERO_SERIE, cd.NUMERO_DOCUMENTO,dd.PRECIO_UNITARIO, dd.IMPORTE_SUBTOTAL, dd.IMPORTE_IMPUESTO, dd.IMPORTE_TOTAL"

        Dim SqlComando As DbCommand = ConexionSql.GetSqlStringCommand(strSql)
        ' As in the other detail query, only the kardex id is parameterised; the document codes
        ' are fixed in the text.
        ConexionSql.AddInParameter(SqlComando, "@idKardex", DbType.Int32, idKardex)
        Try
            SqlComando.CommandTimeout = 100000000
            Return ConexionSql.ExecuteDataSet(SqlComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns every warehouse id and name, with no filter, no ordering and no parameters.
    ''' </summary>
    Public Shared Function Listar_Almacen() As DataTable
        Dim ConexionSql As New SqlDatabase(General.Conexion())
        Dim strSql As String = "SELECT IDALMACEN, ALMACEN FROM ALMACENES"
        Dim SqlComando As DbCommand = ConexionSql.GetSqlStringCommand(strSql)
        Try
            SqlComando.CommandTimeout = 100000000
            ' Only the first table is returned; on failure the catch below rethrows with the
            ' message alone, as in the other functions.
            Return ConexionSql.ExecuteDataSet(SqlComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
