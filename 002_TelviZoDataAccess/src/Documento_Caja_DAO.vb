' Reads cash-document data from SQL Server into DataTables for the point-of-sale layer. Each
' shared function builds a SELECT text and runs it through an Enterprise Library SqlDatabase
' opened on General.Conexion(). It returns the first table of the resulting DataSet. Rows are
' limited to one company from appSettings: "idempresa" for saved detail lines, and
' "codigo_empresa" for temporary reservations and payment movements. The functions share no state
' and need no call order.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports System.Configuration

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities


Partial Public Class Documento_Caja_DAO



#Region "Consultas"

    ''' <summary>
    ''' Returns the saved line items of one transaction, joined to its kardex header, the product
    ''' master and the balance of that header's warehouse. The WHERE test on e.idempresa drops lines
    ''' that have no kardex header, even though the join is LEFT.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Movimiento_Caja As Int32) As DataTable
        Dim sSql As String = "SELECT a.secuencia,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(b.flag_inafecto,'N') AS flag_inafecto,"
        sSql &= "a.cantidad,a.cantidad AS saldo,a.precio_unitario,a.porc_descuento,a.importe_subtotal,a.importe_impuesto,a.importe_total,"
        ' descuento is a per-unit amount: with porc_descuento 10 and precio_unitario 50, it is
        ' (10/100)*50 = 5.
        sSql &= "ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex,((a.porc_descuento/100)*a.precio_unitario) AS descuento,"
        sSql &= "ISNULL(a.codigo_vendedor,0) AS codigo_vendedor,a.usuario_creacion,a.maquina_creacion,a.fecha_creacion,ISNULL(b.codigo_unimed,'') AS codigo_unimed,"
        ' saldo repeats cantidad and stock repeats stock_fecha. total_afecto, total_inafecto and
        ' codigo_ubicacion come back as constants.
        sSql &= "0.0 AS total_afecto,0.0 AS total_inafecto,ISNULL(a.cantidad_regalo,0.0) AS cantidad_regalo,a.precio_unitario_real,a.porc_descuento_real,"
        sSql &= "ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,0 AS codigo_ubicacion,ISNULL(b.codigo_padre,'') AS codigo_padre,ISNULL(a.glosa_descuento,'') AS glosa_descuento "
        sSql &= "FROM detalle_documento a left join cabecera_kardex e on a.idtransaccion=e.idtransaccion LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto "
        sSql &= "LEFT JOIN almacenes_saldos d ON e.idalmacen=d.idalmacen AND a.codigo_producto=d.codigo_producto "
        ' The transaction number goes into the text as a quoted literal, and the company code is
        ' read from appSettings on every call.
        sSql &= "WHERE a.idtransaccion='" & Codigo_Movimiento_Caja & "' AND e.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        Dim db As New SqlDatabase(General.Conexion())
        With db
            Dim cmd As DbCommand = .GetSqlStringCommand(sSql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteDataSet(cmd).Tables(0)
            Catch ex As Exception
                ' Only the message is carried into the new exception, so the original exception
                ' type and stack are not kept.
                Throw New Exception(ex.Message)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns today's reserved lines from the temporary table, matched exactly on reservation
    ''' gloss and hour. Stock comes from the warehouse named in the company's point-of-sale
    ''' parameter row.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Temporal(ByVal HoraReserva As String, ByVal GlosaReserva As String) As DataTable
        Dim sSql As String = "SELECT a.secuencia AS codigo_detalle,a.codigo_producto,ISNULL(b.producto,'') AS producto,"
        sSql &= "ISNULL(b.flag_inafecto,'N') AS flag_inafecto,a.cantidad,a.precio_unitario,"
        sSql &= "a.porc_descuento AS porcentaje_descuento,a.importe_subtotal,a.importe_impuesto,a.importe_total,"
        sSql &= "ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex,"
        sSql &= "ISNULL(b.codigo_unimed,'') AS codigo_unimed,"
        sSql &= "0.0 AS total_afecto,0.0 AS total_inafecto,ISNULL(a.cantidad_regalo,0.0) AS cantidad_regalo,"
        sSql &= "a.precio_unitario_real,a.porc_descuento_real,ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,"
        sSql &= "0 AS codigo_ubicacion,ISNULL(b.codigo_generico,'') AS codigo_generico,ISNULL(a.glosa_descuento,'') AS glosa_descuento "
        sSql &= "FROM tmp_detalle_documento a LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa "
        sSql &= "LEFT JOIN m_parametro_puntoventa c ON a.codigo_empresa=c.codigo_empresa "
        sSql &= "LEFT JOIN saldos_almacen d ON a.codigo_empresa=d.codigo_empresa AND c.codigo_almacen=d.codigo_almacen AND a.codigo_producto=d.codigo_producto "
        ' Now is read once, so year, month and day all come from the same instant. The filter
        ' keeps rows whose fecha_reserva falls on the current local calendar date.
        Dim hoy As DateTime = Now
        sSql &= "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND YEAR(a.fecha_reserva)='" & hoy.Year & "' AND MONTH(a.fecha_reserva)='" & hoy.Month & "' AND DAY(a.fecha_reserva)='" & hoy.Day & "' AND a.glosa_reserva=@glosa_reserva AND a.hora_reserva=@hora_reserva"

        Dim db As New SqlDatabase(General.Conexion())
        With db
            Dim cmd As DbCommand = .GetSqlStringCommand(sSql)
            ' Nothing is sent as an empty string, so the parameters are never null. A Nothing
            ' argument then matches only rows whose stored value is empty.
            .AddInParameter(cmd, "@glosa_reserva", DbType.String, If(GlosaReserva, String.Empty))
            .AddInParameter(cmd, "@hora_reserva", DbType.String, If(HoraReserva, String.Empty))
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteDataSet(cmd).Tables(0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns the payment lines of one cash movement. Rows with payment form '004' are labelled
    ''' "PAGO CON NC/" plus the note document. Rows with currency '02' have importe_total multiplied
    ''' by tipo_cambio (100 at 3.7 gives 370), while importe keeps the original 100.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos(ByVal Codigo_Movimiento_Caja As Int32, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        Dim sSql As String = "SELECT ISNULL(a.codigo_forma_pagoventa,'') AS codigo_forma_pagoventa,a.codigo_moneda,a.secuencia_movimiento,"
        sSql &= "a.fecha,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.forma_pagoventa + ' ' + c.abreviado END,"
        sSql &= "abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.abreviado + ' ' + c.abreviado END,"
        sSql &= "importe_total=CASE WHEN a.codigo_moneda='02' THEN a.importe_total * a.tipo_cambio ELSE a.importe_total END,a.tipo_cambio,a.importe_total AS importe,"
        sSql &= "ISNULL(a.nc_documento,'') AS nc_documento,a.nc_fecha,ISNULL(a.gift_card,'') AS gift_card,a.gift_fecha,"
        sSql &= "ISNULL(a.nc_origen,'') AS nc_origen,ISNULL(a.codigo_movimiento_caja_ref,0) AS codigo_movimiento_caja_ref,ISNULL(a.codigo_transaccion_ref,0) AS codigo_transaccion_ref,ISNULL(a.flag_nc_otro_pos,'N') AS flag_nc_otro_pos,"
        ' The total, saldo and diferencia columns for notes and gift cards all start from the same
        ' stored saldo value.
        sSql &= "ISNULL(a.nc_saldo,0.0) AS nc_importe_total,ISNULL(a.nc_saldo,0.0) AS nc_saldo,ISNULL(a.nc_saldo,0.0) AS nc_diferencia,"
        sSql &= "ISNULL(a.gift_saldo,0.0) AS gift_importe_total,ISNULL(a.gift_saldo,0.0) AS gift_saldo,ISNULL(a.gift_saldo,0.0) AS gift_diferencia,"
        sSql &= "'S' AS flag_actualizado,ISNULL(a.tarjeta_cuotas,0) AS tarjeta_cuotas,"
        sSql &= "ISNULL(b.flag_credito,'N') AS flag_credito,ISNULL(b.flag_cheque,'N') AS flag_cheque,ISNULL(b.flag_venta_personal,'N') AS flag_venta_personal,"
        sSql &= "ISNULL(b.flag_gift_card,'N') AS flag_gift_card,ISNULL(b.flag_vale,'N') AS flag_vale "
        sSql &= "FROM movimiento_documento_caja a LEFT JOIN m_forma_pagoventa b ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa "
        sSql &= "LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda "
        sSql &= "WHERE a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "' AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' The date range is applied only when neither date is the default DateTime value. If
        ' either one is the default, every date is returned. The bounds are the start day at 00:00
        ' and the end day at 23:59:00, both inclusive, whatever time of day was passed in.
        If Fecha_Incio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            sSql &= "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        Dim db As New SqlDatabase(General.Conexion())
        With db
            Dim cmd As DbCommand = .GetSqlStringCommand(sSql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteDataSet(cmd).Tables(0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End With
    End Function

#End Region

End Class
