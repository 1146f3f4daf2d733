' Reads the payment movements recorded against one sales transaction and returns them as a
' DataTable for the caller to bind or process. Both functions run the same query over
' movimiento_documento, joined to its document header and, where present, to the payment-method
' and currency catalogues; the second also narrows the rows to a single movement date. Each call
' opens its own SqlDatabase from General.Conexion, binds the values as typed parameters and hands
' back the first result table, with no state shared between calls.
Imports TelviZo.BusinessEntities
Imports Utilitarios.Propiedades
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Newtonsoft.Json
Imports System.IO.Compression

Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Returns every movement of the given transaction that has a matching cabecera_documento row;
    ''' the inner join drops movements with no header. An id with no movements yields an empty
    ''' table, not Nothing.
    ''' </summary>
    Public Shared Function traerMovimientosPorID(ByVal idtransaccion As Integer) As DataTable
        Dim sql As String
        ' The '004' payment code is labelled "PAGO CON NC/" plus the credit-note number; any other
        ' code gets the method name plus the currency abbreviation. importe_total is stated in
        ' local currency: for currency '02', importe_me 10 with tipo_cambio 3.5 gives 35,
        ' otherwise importe_mn is used as is. The nc_saldo and gift_saldo balances are each
        ' repeated under several aliases, and flag_actualizado is always 'S'. The nolock hints let
        ' the query read rows from uncommitted transactions.
        sql = "SELECT ISNULL(a.codigo_forma_pagoventa,'') AS codigo_forma_pagoventa,cab.flag_notacredito,a.codigo_moneda,a.movimiento,a.fecha,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  isnull(a.nc_documento,'') ELSE b.forma_pagoventa + ' ' + c.abreviado END,abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  isnull(a.nc_documento,'') ELSE b.abreviado + ' ' + c.abreviado END,importe_total=(CASE WHEN a.codigo_moneda='02' THEN a.importe_me * a.tipo_cambio ELSE a.importe_mn END),a.tipo_cambio,a.importe AS importe,ISNULL(a.nc_documento,'') AS nc_documento,a.nc_fecha,ISNULL(a.gift_card,'') AS gift_card,a.gift_fecha,ISNULL(a.nc_origen,'') AS nc_origen,ISNULL(a.codigo_movimiento_caja_ref,0) AS codigo_movimiento_caja_ref,ISNULL(a.codigo_transaccion_ref,0) AS codigo_transaccion_ref,ISNULL(a.flag_nc_otro_pos,'N') AS flag_nc_otro_pos,ISNULL(a.nc_saldo,0.0) AS nc_importe_total,ISNULL(a.nc_saldo,0.0) AS flag_nc_saldo,a.nc_saldo,ISNULL(a.nc_saldo,0.0) AS nc_diferencia,ISNULL(a.gift_saldo,0.0) AS gift_importe_total,ISNULL(a.gift_saldo,0.0) AS gift_saldo,ISNULL(a.gift_saldo,0.0) AS gift_diferencia,'S' AS flag_actualizado,ISNULL(a.tarjeta_cuotas,0) AS tarjeta_cuotas,ISNULL(b.flag_credito,'N') AS flag_credito,ISNULL(b.flag_cheque,'N') AS flag_cheque,ISNULL(b.flag_venta_personal,'N') AS flag_venta_personal,ISNULL(b.flag_gift_card,'N') AS flag_gift_card,ISNULL(b.flag_vale,'N') AS flag_vale ,ISNULL(a.idvale,0) AS idvale ,flag_canje=isnull(b.flag_canje,'N') ,flag_notacredito=isnull(b.flag_notacredito,'N') FROM movimiento_documento a with(nolock) inner join cabecera_documento cab with(nolock) on a.idtransaccion = cab.idtransaccion LEFT JOIN m_forma_pagoventa b with(nolock) ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa LEFT JOIN m_moneda c with(nolock) ON a.codigo_moneda=c.codigo_moneda WHERE a.idtransaccion=@1"
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ' The timeout is in seconds, far beyond any normal query time, so long reads are not
            ' cut off by the client.
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idtransaccion

            ' A SELECT always produces a result set, so Tables(0) exists even when no row matches.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that holds only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same columns and joins as traerMovimientosPorID, but only movements whose fecha equals
    ''' Fecha_Cobranza are returned.
    ''' </summary>
    Public Shared Function traerMovimientosPorIDCredito(ByVal idtransaccion As Integer, ByVal Fecha_Cobranza As Date) As DataTable
        Dim sql As String
        sql = "SELECT ISNULL(a.codigo_forma_pagoventa,'') AS codigo_forma_pagoventa,cab.flag_notacredito,a.codigo_moneda,a.movimiento,a.fecha,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  isnull(a.nc_documento,'') ELSE b.forma_pagoventa + ' ' + c.abreviado END,abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  isnull(a.nc_documento,'') ELSE b.abreviado + ' ' + c.abreviado END,importe_total=(CASE WHEN a.codigo_moneda='02' THEN a.importe_me * a.tipo_cambio ELSE a.importe_mn END),a.tipo_cambio,a.importe AS importe,ISNULL(a.nc_documento,'') AS nc_documento,a.nc_fecha,ISNULL(a.gift_card,'') AS gift_card,a.gift_fecha,ISNULL(a.nc_origen,'') AS nc_origen,ISNULL(a.codigo_movimiento_caja_ref,0) AS codigo_movimiento_caja_ref,ISNULL(a.codigo_transaccion_ref,0) AS codigo_transaccion_ref,ISNULL(a.flag_nc_otro_pos,'N') AS flag_nc_otro_pos,ISNULL(a.nc_saldo,0.0) AS nc_importe_total,ISNULL(a.nc_saldo,0.0) AS flag_nc_saldo,a.nc_saldo,ISNULL(a.nc_saldo,0.0) AS nc_diferencia,ISNULL(a.gift_saldo,0.0) AS gift_importe_total,ISNULL(a.gift_saldo,0.0) AS gift_saldo,ISNULL(a.gift_saldo,0.0) AS gift_diferencia,'S' AS flag_actualizado,ISNULL(a.tarjeta_cuotas,0) AS tarjeta_cuotas,ISNULL(b.flag_credito,'N') AS flag_credito,ISNULL(b.flag_cheque,'N') AS flag_cheque,ISNULL(b.flag_venta_personal,'N') AS flag_venta_personal,ISNULL(b.flag_gift_card,'N') AS flag_gift_card,ISNULL(b.flag_vale,'N') AS flag_vale ,ISNULL(a.idvale,0) AS idvale ,flag_canje=isnull(b.flag_canje,'N') ,flag_notacredito=isnull(b.flag_notacredito,'N') FROM movimiento_documento a with(nolock) inner join cabecera_documento cab with(nolock) on a.idtransaccion = cab.idtransaccion LEFT JOIN m_forma_pagoventa b with(nolock) ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa LEFT JOIN m_moneda c with(nolock) ON a.codigo_moneda=c.codigo_moneda WHERE a.idtransaccion=@1 and a.fecha = @2"
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idtransaccion
            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.DateTime))
            ' The equality test compares the whole DateTime value that is passed, time part
            ' included, so a date at midnight only matches rows stored with that same time.
            dbCommand.Parameters("@2").Value = Fecha_Cobranza

            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
