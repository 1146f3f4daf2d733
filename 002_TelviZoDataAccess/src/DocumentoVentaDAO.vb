' Reads sales-document data from SQL Server into DataTables for DocumentoVentaDAO: the product
' lines of a saved transaction, their discount breakdown, an empty line template, today's reserved
' temporary lines, and payment movements. Each method builds one SQL text, opens a SqlDatabase on
' General.Conexion, runs it through ExecuteDataSet and returns the first table, so no state is
' kept between calls. Company and warehouse come from the idempresa and idalmacen appSettings,
' which are read again on every call. Any failure reaches the caller as a plain Exception holding
' only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Partial Public Class DocumentoVentaDAO

#Region "Datos"

    ''' <summary>
    ''' Returns one row per line of detalle_documento for the transaction, ordered by secuencia. The
    ''' join to productos is an inner join, so a line whose product code is missing from productos
    ''' is not returned. Products flagged as donations ('S') are filtered out. Columns such as
    ''' codigo_producto_new, cantidad_new, Precio, Oferta and PrecioEditado are fixed empty or zero
    ''' values that exist only so callers find them in the table, and saldo starts equal to
    ''' cantidad.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(idtransaccion As Integer) As DataTable

        ' descuento is the per-unit discount amount, rounded to two decimals: porc_descuento 10 on
        ' precio_unitario 25.50 gives 0.10 * 25.50 = 2.55. costo_unitariod is the same cost
        ' divided by today's sale exchange rate, and a NULL cost becomes 0. codigo_unimed_sunat
        ' falls back to 'NIU' when no unit code is found. Stock comes from a LEFT JOIN on the
        ' configured company and warehouse, so a product without a saldos row shows 0.0.
        Dim sSQL As String = "SELECT  a.secuencia,a.codigo_producto,codigo_producto_new='',ISNULL(b.producto,'') AS producto,producto_new='',ISNULL(b.flag_inafecto,'N') AS flag_inafecto," &
        "ISNULL(b.flag_icbper,'N') AS flag_icbper,b.flag_consignacion,IsNull(b.flag_donacion,'N') As flag_donacion,IsNull(b.flag_dscto,'S') As flag_dscto,IsNull(b.codigo_amarre,'') As codigo_amarre ,a.cantidad,a.cantidad AS saldo, cantidad_new=0.00,a.precio_unitario,a.porc_descuento,a.importe_subtotal," &
        "a.importe_impuesto,a.importe_total,ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex,CONVERT(decimal(18,2),ROUND(((a.porc_descuento/100)*a.precio_unitario),2) ) AS descuento," &
        "ISNULL(b.codigo_unimed,'') AS codigo_unimed,0.0 AS total_afecto,0.0 AS total_inafecto,ISNULL(a.cantidad_regalo,0.0) AS cantidad_regalo,a.precio_unitario_real,a.porc_descuento_real," &
        "ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,ISNULL(a.glosa_descuento,'') AS glosa_descuento " &
        ",isnull(flag_dscto_preferencial,'N') as flag_dscto_preferencial,idliquidacion=isnull(idliquidacion,0) " &
        ",idcategoria=0 ,TemporadaIdItem =0,TipoCompraIdItem =0,idlinea =0,b.codigo_padre,cant_devolver='' ,codigo_marca =0,a.porc_descuento as 'porc_descuento_back' " &
        ",costo_unitario  = ISNULL((" &
         "Select dbo.OBTIENECOSTOFECHA(" & Configuration.ConfigurationManager.AppSettings("idempresa") & "," & Configuration.ConfigurationManager.AppSettings("idalmacen") & ",getdate(),a.codigo_producto,'01')),0) " &
        ",costo_unitariod = ISNULL((" &
         "Select dbo.OBTIENECOSTOFECHA(" & Configuration.ConfigurationManager.AppSettings("idempresa") & "," & Configuration.ConfigurationManager.AppSettings("idalmacen") & ",getdate(),a.codigo_producto,'01')) / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()),0) " &
        ",costo_movimiento = 0, costo_movimientod = 0, idmotor=0  , Precio=0.00, [En Oferta]='', Oferta=0.00, Dscto=0.00, PrecioEditado='0', ImporteDscto=0.00 " &
        ",isnull((select top 1 x1.codigo_sunat from m_unidadmedida x1 with (nolock) where x1.codigo_unimed in ( select top 1 x2.codigo_unimed from productos x2 with (nolock) where x2.codigo_producto = a.codigo_producto ) ),'NIU') as 'codigo_unimed_sunat' " &
        ",isnull(a.PORC_DESCUENTO1,0) as PORC_DESCUENTO1,isnull(a.PORC_DESCUENTO2,0) as PORC_DESCUENTO2,isnull(a.IDMOTOR1,0) as IDMOTOR1,isnull(a.IDMOTOR2,0) as IDMOTOR2 " &
        "FROM detalle_documento a with(nolock) INNER JOIN productos b with(nolock)  " &
        "ON a.codigo_producto=b.codigo_producto " &
        "LEFT JOIN almacenes_saldos d with(nolock)  ON d.idempresa='" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND d.idalmacen='" & Configuration.ConfigurationManager.AppSettings("idalmacen") & "' AND a.codigo_producto=d.codigo_producto " &
        "WHERE a.idtransaccion='" & idtransaccion & "' And Isnull(b.flag_donacion,'N') <> 'S'  order by a.SECUENCIA"

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            ' CommandTimeout is measured in seconds, so this value lets the query run for
            ' practically any length of time.
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            ' A new Exception is built from the message alone, so callers cannot catch the
            ' original exception type or read its inner details.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Each saved discount row can yield up to two result rows. The first half reads IDMOTOR with
    ''' PROCENTAJE1 and IMPORTE_DESCUENTO1, and the second half reads IDMOTOR2 with PROCENTAJE2 and
    ''' IMPORTE_DESCUENTO2. Because both halves use inner joins to the motor list, a motor id that
    ''' is neither in PROMOCION_MOTOR_CABECERA nor one of the four fixed ids produces no row.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Descuentos(idtransaccion As Integer) As DataTable

        ' The four fixed ids 9999 to 9996 are added to the motor list with the labels written
        ' here, so those discounts still get a DESCRIPCION. DISTINCT removes duplicates only
        ' within each half, while UNION ALL keeps rows that repeat across the two halves.
        Dim sSQL As String = "select distinct IDTRANSACCION,CODIGO_PRODUCTO,IMPORTE_DESCUENTO,a.IDMOTOR as IDMOTOR,PROCENTAJE1 as PROCENTAJE ,IMPORTE_DESCUENTO1 as IMPORTE_DESCUENTO ,b.DESCRIPCION from CABECERA_DOCUMENTO_DETALLE_DESCUENTO a inner join ( SELECT IDMOTOR, DESCRIPCION FROM PROMOCION_MOTOR_CABECERA UNION " &
                             "ALL SELECT '9999' AS IDMOTOR, 'DESC PREFERENCIAL' AS DESCRIPCION UNION ALL SELECT '9998' AS IDMOTOR, 'PRECIO BLANCO' AS DESCRIPCION UNION " &
                             "ALL SELECT '9997' AS IDMOTOR, 'DESC PRECIO OFERTA' AS DESCRIPCION UNION ALL SELECT '9996' AS IDMOTOR, 'DESC LISTA PRECIO' AS DESCRIPCION  ) " &
                             "b on a.IDMOTOR=b.IDMOTOR where idtransaccion='" & idtransaccion & "'" &
                            "union all select distinct IDTRANSACCION,CODIGO_PRODUCTO,IMPORTE_DESCUENTO,a.IDMOTOR2 as IDMOTOR,PROCENTAJE2 as PROCENTAJE ,IMPORTE_DESCUENTO2 as IMPORTE_DESCUENTO ,b.DESCRIPCION from CABECERA_DOCUMENTO_DETALLE_DESCUENTO a inner join " &
                            "( SELECT IDMOTOR, DESCRIPCION FROM PROMOCION_MOTOR_CABECERA UNION ALL SELECT '9999' AS IDMOTOR, 'DESC PREFERENCIAL' AS DESCRIPCION UNION " &
                             "ALL SELECT '9998' AS IDMOTOR, 'PRECIO BLANCO' AS DESCRIPCION UNION ALL SELECT '9997' AS IDMOTOR, 'DESC PRECIO OFERTA' AS DESCRIPCION UNION " &
                             "ALL SELECT '9996' AS IDMOTOR, 'DESC LISTA PRECIO' AS DESCRIPCION  ) " &
                             "b on a.IDMOTOR2=b.IDMOTOR where idtransaccion='" & idtransaccion & "'"
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Builds an empty detail-line table that serves as a schema template, with the discount,
    ''' promotion-slot and codigoGS1 columns that the other queries do not return. A SELECT with no
    ''' FROM yields one row of literals, and each literal fixes its column's type: 0 gives an
    ''' integer column, 0.00 a decimal column and '' a string column.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Vacio() As DataTable

        Dim sSQL As String = "SELECT secuencia ='' ,codigo_producto='',producto='',flag_inafecto='',flag_dscto='',flag_donacion='',flag_icbper='',codigo_amarre='',cantidad=0,saldo=0,precio_unitario=0.00,porc_descuento=0.00,importe_subtotal=0.00," &
        "importe_impuesto=0.00,importe_total=0.00,flag_no_kardex='',descuento=0.00,codigo_unimed='',total_afecto=0.00,total_inafecto=0.00,cantidad_regalo=0,precio_unitario_real=0.00,porc_descuento_real=0.00," &
        "stock_fecha=0,stock=0,glosa_descuento='',flag_dscto_preferencial='',idliquidacion=0,idcategoria=0,TemporadaIdItem =0,TipoCompraIdItem =0,idlinea =0,codigo_padre = '',codigo_marca =0,porc_descuento_back=0.00," &
        "costo_unitario=0.00, costo_unitariod=0.00, costo_movimiento=0.00, costo_movimientod=0.00, idmotor=0  , Precio=0.00, [En Oferta]='', Oferta=0.00, Dscto=0.00, PrecioEditado='0', ImporteDscto=0.00 , codigo_unimed_sunat = '' , flag_consignacion=''" &
        " ,porc_descuento1=0.00,porc_descuento2=0.00,idmotor2=0,glosa_descuento1='',glosa_descuento2='',descuento1=0.0,descuento2=0.0" &
        ",PRO_2X1='NO',P_2x1=0.0,idmotor_2x1=0,proc_descuento_2x1=0.0,descuento_2x1=0.0,glosa_descuento_2x1='',PRO_3X1='NO',P_3x1=0.0,idmotor_3x1=0,proc_descuento_3x1=0.0,descuento_3x1=0.0,glosa_descuento_3x1='',PRO_3X2='NO',P_3x2=0.0,idmotor_3x2=0,proc_descuento_3x2=0.0,descuento_3x2=0.0,glosa_descuento_3x2='',PRO_4X1='NO',P_4x1=0.0,idmotor_4x1=0,proc_descuento_4x1=0.0,descuento_4x1=0.0,glosa_descuento_4x1='',PRO_4X2='NO',P_4x2=0.0,idmotor_4x2=0,proc_descuento_4x2=0.0,descuento_4x2=0.0,glosa_descuento_4x2='',PRO_4X3='NO',P_4x3=0.0,idmotor_4x3=0,proc_descuento_4x3=0.0,descuento_4x3=0.0,glosa_descuento_4x3=''" &
        ",ORD2='NO',PRO2='NO',P_2=0.0,idmotor_2=0,proc_descuento_2=0.0,descuento_2=0.0,glosa_descuento_2='',ORD3='NO',PRO3='NO',P_3=0.0,idmotor_3=0,proc_descuento_3=0.0,descuento_3=0.0,glosa_descuento_3='',ORD4='NO',PRO4='NO',P_4=0.0,idmotor_4=0,proc_descuento_4=0.0,descuento_4=0.0,glosa_descuento_4='',PRO2DO='NO',PRO2DO_1='NO',PRO2DO_2='NO',P2DO=0.0,proc_descuento_2DO_Motor=0.0,idmotor_2DO=0,proc_descuento_2DO=0.0,descuento_2DO=0.0,codigoGS1=''" &
        " ,glosa_descuento_2DO=''"

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim ds As New DataSet
        Try
            dbCommand.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dbCommand)
            ' The single row of defaults is removed, and AcceptChanges then clears the pending
            ' deletion, so the table starts with no rows and GetChanges reports nothing.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' The table is renamed CABECERA_DOCUMENTO, replacing the default name that
            ' ExecuteDataSet gives it.
            ds.Tables(0).TableName = "CABECERA_DOCUMENTO"
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the lines of tmp_detalle_documento that were reserved today under the given glosa
    ''' and hora. A Nothing argument is sent as an empty string, so it matches only rows whose
    ''' stored value is empty, never rows holding NULL. Products are joined with a LEFT JOIN, so a
    ''' reserved line is kept even when its product is unknown, and producto then reads ''.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles_Temporal(HoraReserva As String, GlosaReserva As String) As DataTable

        ' The company code is compared with "0" prefixed to the configured idempresa, e.g. "1"
        ' becomes "01". The stock row is picked by the line's own idalmacen, not the configured
        ' one. The reservation date is matched against this machine's clock, read once.
        Dim hoy As DateTime = Now
        ' Matching year, month and day separately accepts a reservation made at any time of day on
        ' today's date. porc_descuento is copied into porc_descuento_back, porc_descuento1 and
        ' descuento1, and Precio starts as PRECIO_UNITARIO, so all of these begin equal.
        Dim sSQL As String = "SELECT " &
        "a.secuencia AS codigo_detalle,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(b.flag_inafecto,'N') AS flag_inafecto,a.cantidad,a.precio_unitario," &
        "a.porc_descuento,porc_descuento_back = a.porc_descuento, a.importe_subtotal,a.importe_impuesto,a.importe_total," &
        "ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex,ISNULL(b.codigo_unimed,'') AS codigo_unimed,0.0 AS total_afecto,0.0 AS total_inafecto," &
        "codigo_unimed_sunat='',ISNULL(a.cantidad_regalo,0.0) AS cantidad_regalo,a.precio_unitario_real,a.porc_descuento_real," &
        "ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,0 AS codigo_ubicacion,ISNULL(a.codigo_producto,'') AS codigo_producto," &
        "ISNULL(a.glosa_descuento,'') AS glosa_descuento ,isnull(flag_dscto_preferencial,'N') as flag_dscto_preferencial," &
        "idliquidacion=isnull(idliquidacion,0),porc_descuento1 = porc_descuento, descuento1 = porc_descuento, porc_descuento2=0, descuento2=0,glosa_descuento1=''" &
        " ,idcategoria=0, TemporadaIdItem =0,TipoCompraIdItem =0 ,idlinea =0 ,codigo_padre = '', codigo_marca =0, a.costo_unitario, a.costo_unitariod, a.costo_movimiento, a.costo_movimientod, " &
        "idmotor=0, idmotor2 = 0 , Precio=PRECIO_UNITARIO, [En Oferta]='', Oferta=0.00, Dscto=ISNULL(DESCUENTO,0), PrecioEditado='0', ImporteDscto=0.00 ,a.flag_consignacion " &
        "FROM tmp_detalle_documento a with (nolock)  " &
        "LEFT JOIN productos b with (nolock)  ON a.codigo_producto=b.codigo_producto  " &
        "LEFT JOIN almacenes_saldos d with (nolock)  ON a.idalmacen=d.idalmacen AND a.codigo_producto=d.codigo_producto " &
        "WHERE a.codigo_empresa='0" & Configuration.ConfigurationManager.AppSettings("idempresa") & "' " &
        "AND YEAR(a.fecha_reserva)='" & hoy.Year & "' " &
        "AND MONTH(a.fecha_reserva)='" & hoy.Month & "' " &
        "AND DAY(a.fecha_reserva)='" & hoy.Day & "' " &
        "AND a.glosa_reserva=@glosa_reserva " &
        "AND a.hora_reserva=@hora_reserva"

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        ' Glosa and hora are the only values passed as parameters, so they are matched exactly as
        ' given, including any spaces or case the database collation distinguishes.
        db.AddInParameter(dbCommand, "@glosa_reserva", DbType.String, If(GlosaReserva, ""))
        db.AddInParameter(dbCommand, "@hora_reserva", DbType.String, If(HoraReserva, ""))
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Valor selects how the importe column is filled. With "1" it holds the stored amount. With
    ''' "2", rows whose currency code is '02' are divided by tipo_cambio, so 370.00 at 3.70 gives
    ''' 100.00. Any other value leaves the importe column out of the result. importe_total always
    ''' applies the "2" conversion.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos(Valor As String, idtransaccion As Integer, Fecha_Incio As Date, Fecha_Fin As Date) As DataTable

        ' For payment code '004' the label is 'PAGO CON NC/' followed by nc_documento. Otherwise
        ' it joins the payment name, the gift card number when flag_gift_card is 'S', and the
        ' currency abbreviation. In SQL Server, joining strings with + yields NULL when any joined
        ' part is NULL.
        Dim sSQL As String = "SELECT " &
        "ISNULL(a.codigo_forma_pagoventa,'') AS codigo_forma_pagoventa,flag_notacredito," &
        "a.codigo_moneda,a.movimiento,a.fecha,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.forma_pagoventa +' '+(case when b.flag_gift_card='S' then a.gift_Card+' ' else '' end) + c.abreviado END," &
        "abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.abreviado + ' ' + c.abreviado END,importe_total=(CASE WHEN a.codigo_moneda='02' THEN a.importe / a.tipo_cambio ELSE a.importe END),a.tipo_cambio"

        If Valor = "1" Then
            sSQL += ",a.importe AS importe"
        ElseIf Valor = "2" Then
            sSQL += ",(CASE WHEN a.codigo_moneda='02' THEN a.importe / a.tipo_cambio ELSE a.importe END) AS importe"
        End If
        ' nc_saldo is copied into nc_importe_total, flag_nc_saldo and nc_diferencia, and
        ' gift_saldo into gift_importe_total and gift_diferencia, so each of these columns starts
        ' equal to its saldo. The gift card subquery must return at most one row, or SQL Server
        ' raises an error for the whole query.
        sSQL += ",ISNULL(a.nc_documento,'') AS nc_documento,a.nc_fecha,ISNULL(a.gift_card,'') AS gift_card,a.gift_fecha," &
        "ISNULL(a.nc_origen,'') AS nc_origen,ISNULL(a.codigo_movimiento_caja_ref,0) AS codigo_movimiento_caja_ref,ISNULL(a.codigo_transaccion_ref,0) AS codigo_transaccion_ref," &
        "ISNULL(a.flag_nc_otro_pos,'N') AS flag_nc_otro_pos,ISNULL(a.nc_saldo,0.0) AS nc_importe_total,ISNULL(a.nc_saldo,0.0) AS flag_nc_saldo,a.nc_saldo," &
        "ISNULL(a.nc_saldo,0.0) AS nc_diferencia,ISNULL(a.gift_saldo,0.0) AS gift_importe_total,ISNULL(a.gift_saldo,0.0) AS gift_saldo,ISNULL(a.gift_saldo,0.0) AS gift_diferencia,'S' AS flag_actualizado," &
        "ISNULL(a.tarjeta_cuotas,0) AS tarjeta_cuotas,ISNULL(b.flag_credito,'N') AS flag_credito,ISNULL(b.flag_cheque,'N') AS flag_cheque," &
        "ISNULL(b.flag_venta_personal,'N') AS flag_venta_personal,ISNULL(b.flag_gift_card,'N') AS flag_gift_card,ISNULL(b.flag_vale,'N') AS flag_vale ,ISNULL(a.idvale,0) AS idvale " &
        ", ISNULL(Codigo_AP,'') as Codigo_AP " &
        ",idtransaccion_giftcard_detalle=isnull((select idtransaccion from detalle_gift_card with(nolock)  where gift_card=a.gift_card and idtransaccion=a.idtransaccion),0) " &
        "FROM movimiento_documento a with(nolock) " &
        "LEFT JOIN m_forma_pagoventa b  with(nolock) ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa " &
        "LEFT JOIN m_moneda c with(nolock)  ON a.codigo_moneda=c.codigo_moneda " &
        "WHERE a.idtransaccion='" & idtransaccion & "' "

        ' The date filter applies only when both dates differ from Nothing, meaning
        ' DateTime.MinValue. The upper bound moves to 23:59 of the end day, so Fecha_Fin at 10:15
        ' becomes that same day at 23:59 and later movements that day are still included.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            sSQL += "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        ' Movements are returned in movimiento order, which callers receive as the payment
        ' sequence.
        sSQL += " order by a.movimiento "

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the same rows as the Valor "1" overload, with the stored amount in importe. Here
    ''' Codigo_AP comes before idvale, so code that reads columns by position sees a different order
    ''' than in the other overload.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos(idtransaccion As Integer, Fecha_Incio As Date, Fecha_Fin As Date) As DataTable

        Dim sSQL As String = "SELECT ISNULL(a.codigo_forma_pagoventa,'') AS codigo_forma_pagoventa,flag_notacredito,a.codigo_moneda,a.movimiento,a.fecha,forma_pagoventa=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.forma_pagoventa +' '+(case when b.flag_gift_card='S' then a.gift_Card+' ' else '' end) + c.abreviado END,abreviado=CASE WHEN a.codigo_forma_pagoventa='004' THEN 'PAGO CON NC/' +  a.nc_documento ELSE b.abreviado + ' ' + c.abreviado END,importe_total=(CASE WHEN a.codigo_moneda='02' THEN a.importe / a.tipo_cambio ELSE a.importe END),a.tipo_cambio,a.importe AS importe,ISNULL(a.nc_documento,'') AS nc_documento,a.nc_fecha,ISNULL(a.gift_card,'') AS gift_card,a.gift_fecha,ISNULL(a.nc_origen,'') AS nc_origen,ISNULL(a.codigo_movimiento_caja_ref,0) AS codigo_movimiento_caja_ref,ISNULL(a.codigo_transaccion_ref,0) AS codigo_transaccion_ref,ISNULL(a.flag_nc_otro_pos,'N') AS flag_nc_otro_pos,ISNULL(a.nc_saldo,0.0) AS nc_importe_total,ISNULL(a.nc_saldo,0.0) AS flag_nc_saldo,a.nc_saldo,ISNULL(a.nc_saldo,0.0) AS nc_diferencia,ISNULL(a.gift_saldo,0.0) AS gift_importe_total,ISNULL(a.gift_saldo,0.0) AS gift_saldo,ISNULL(a.gift_saldo,0.0) AS gift_diferencia,'S' AS flag_actualizado,ISNULL(a.tarjeta_cuotas,0) AS tarjeta_cuotas,ISNULL(b.flag_credito,'N') AS flag_credito,ISNULL(b.flag_cheque,'N') AS flag_cheque,ISNULL(b.flag_venta_personal,'N') AS flag_venta_personal,ISNULL(b.flag_gift_card,'N') AS flag_gift_card,ISNULL(b.flag_vale,'N') AS flag_vale , ISNULL(Codigo_AP,'') as Codigo_AP ,ISNULL(a.idvale,0) AS idvale ,idtransaccion_giftcard_detalle=isnull((select idtransaccion from detalle_gift_card with(nolock)  where gift_card=a.gift_card and idtransaccion=a.idtransaccion),0) FROM movimiento_documento a with(nolock) LEFT JOIN m_forma_pagoventa b  with(nolock) ON a.codigo_forma_pagoventa=b.codigo_forma_pagoventa LEFT JOIN m_moneda c with(nolock)  ON a.codigo_moneda=c.codigo_moneda WHERE a.idtransaccion='" & idtransaccion & "' "

        ' Uses the same both-dates-required rule and 23:59 end-of-day bound as the other overload.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            sSQL += "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        sSQL += " order by a.movimiento "

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
