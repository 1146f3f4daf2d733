' Builds empty DataSets whose tables give the column layouts for logistics, purchasing, inventory,
' sales and label reports. Each shared function sends SQL Server a SELECT of literal placeholder
' values with no FROM clause, so the single row that comes back carries only column names and SQL
' types. The function then removes that row, commits the table's state and renames the table,
' returning a zero-row table that a caller or report can bind to and fill. No state is shared
' between calls: each function builds its own Database object from the connection string in
' TelviZo.BusinessEntities.General.Conexion, so the functions can be called in any order and any
' number of times.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


''' <summary>
''' Every member is Shared, so the class is used without an instance. Every function runs the same
''' sequence: execute the query, clear the row, accept changes, rename the table. They differ only
''' in the column list and the table name, so a new layout is added by copying one function and
''' changing those two parts.
''' </summary>
Public Class Rpt_Logistica_DAO
    ''' <summary>
    ''' Returns a zero-row table named TB_SOLICITUDES for request documents: company and project
    ''' text, a request date and a delivery date, item and sequence numbers, a quantity, and the
    ''' names of who requested and who approved.
    ''' </summary>
    Public Shared Function Listar_Solicitud() As DataSet
        ' The types of the placeholders, not their values, are what matter here. In SQL Server,
        ' CAST('' AS VARCHAR) with no length is varchar(30), CAST(0.0 AS DECIMAL) is decimal(18,0)
        ' and GETDATE() is datetime. Through SqlClient these become String, Decimal and DateTime
        ' columns. The trailing forms such as precio_unitario=0.0 and codigo_compra='' use T-SQL's
        ' alias = expression syntax and behave like "0.0 AS precio_unitario".
        Dim _strsql As String = "SELECT CAST('' AS VARCHAR) AS empresa," +
                                "CAST('' AS VARCHAR) AS ruc," +
                                "CAST('' AS VARCHAR) AS documento," +
                                "GETDATE() AS fecha," +
                                "GETDATE() AS fecha_entrega," +
                                "CAST('' AS VARCHAR) AS proyecto," +
                                "CAST('' AS VARCHAR) AS area_trabajo," +
                                "CAST('' AS VARCHAR) AS codigo_producto," +
                                "CAST('' AS VARCHAR) AS producto," +
                                "CAST('' AS VARCHAR) AS um," +
                                "CAST(0.0 AS DECIMAL) AS cantidad," +
                                "CAST('' AS VARCHAR) AS obs_det," +
                                "CAST('' AS VARCHAR) AS partida_nombre," +
                                "CAST(0 AS INT) AS item," +
                                "CAST(0 AS INT) AS secuencia, " +
                                "CAST('' AS VARCHAR) AS almacen," +
                                "CAST('' AS VARCHAR) AS centro_costo, " +
                                "CAST('' AS VARCHAR) AS solicitado_por," +
                                "CAST('' AS VARCHAR) AS aprobado_por,cast('' as varchar) as linea ," +
                                "precio_unitario=0.0,importe_total_item=0.0,codigo_compra='',observacion='',titulo_uso='' "

        ' A new SqlDatabase is built on every call from the connection string in
        ' TelviZo.BusinessEntities.General.Conexion. Nothing is cached, so a change to that value
        ' takes effect on the next call.
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        ' The text becomes a plain SQL command with no parameters. The statement is a fixed string
        ' with no values taken from outside.
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            ' CommandTimeout is measured in seconds. The statement reads no table, so it does not
            ' wait on table data or locks.
            dbc.CommandTimeout = 100000000
            ' ExecuteDataSet opens the connection, runs the batch and fills a new DataSet. A
            ' single SELECT yields a single result set, so the DataSet holds one table with the
            ' library's default name and exactly one placeholder row.
            dsDatos = db.ExecuteDataSet(dbc)
            ' Clearing removes the placeholder row but keeps the columns and their types. For
            ' example, the table keeps its columns with cantidad as Decimal and item as Int32,
            ' while Rows.Count drops from 1 to 0.
            dsDatos.Tables(0).Rows.Clear()
            ' After AcceptChanges the empty table has no pending changes. A later GetChanges or
            ' adapter update therefore sees only the rows the caller adds afterwards.
            dsDatos.Tables(0).AcceptChanges()
            ' The default table name is replaced with TB_SOLICITUDES. Callers and report
            ' definitions that look the table up by name depend on this exact string, so renaming
            ' it means changing them as well.
            dsDatos.Tables(0).TableName = "TB_SOLICITUDES"
            Return dsDatos
        Catch ex As Exception
            ' The original exception is replaced by a plain Exception that carries only its
            ' message. Callers cannot catch SqlException specifically, and the inner exception and
            ' the original stack trace are not passed along. A failed connection and a SQL error
            ' therefore reach the caller in the same form.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named TB_ORDEN_COMPRA for purchase orders. It has the widest layout
    ''' in the class: company, supplier and payment header fields, line-item columns, header totals,
    ''' retention fields, and image columns for logos and signatures.
    ''' </summary>
    Public Shared Function Listar_Orden_Compra() As DataSet
        ' Each cast('' as image) column (empresa_logo, firma1, firma2, firma_comprador, logo)
        ' comes back as a Byte() column, so the caller can store picture bytes there. Several
        ' columns whose names suggest numbers or dates, such as porcentaje_igv,
        ' porcentaje_descuento and fecha_entrega_item, are varchar and come back as String.
        ' Amounts such as cab_importe_total are Decimal, while cajas and botellas are Int32.
        Dim _strsql As String = "SELECT CAST('' AS VARCHAR) AS empresa,cast('' as image) as empresa_logo," +
                                "CAST('' AS VARCHAR) AS ruc," +
                                "CAST('' AS VARCHAR) AS documento," +
                                "CAST('' AS VARCHAR) AS proyecto," +
                                "GETDATE() AS fecha," +
                                "CAST('' AS VARCHAR) AS proyecto_direccion," +
                                "CAST('' AS VARCHAR) AS moneda_oc," +
                                "cast('' as varchar) as moneda_abreviado," +
                                "CAST('' AS VARCHAR) AS responsable_proyecto," +
                                "CAST('' AS VARCHAR) AS usuario_aprobador," +
                                "CAST('' AS VARCHAR) AS proveedor," +
                                "CAST('' AS VARCHAR) AS proveedor_representante_legal," +
                                "CAST('' AS VARCHAR) AS proveedor_representante_ruc," +
                                "CAST('' AS VARCHAR) AS proveedor_direccion," +
                                "CAST('' AS VARCHAR) AS proveedor_telefono," +
                                "CAST('' AS VARCHAR) AS proveedor_celular," +
                                "GETDATE() AS fecha_entrega," +
                                "CAST('' AS VARCHAR) AS centro_costos," +
                                "CAST('' AS VARCHAR) AS tipo_compra," +
                                "CAST('' AS VARCHAR) AS forma_pago," +
                                "CAST('' AS VARCHAR) AS condicion_pago," +
                                "CAST(0 AS INT) AS item," +
                                "CAST('' AS VARCHAR) AS codigo_producto," +
                                "CAST('' AS VARCHAR) AS producto," +
                                "CAST('' AS VARCHAR) AS um," +
                                "CAST(0.0 AS DECIMAL) AS cantidad," +
                                "CAST('' AS VARCHAR) AS compra_directa," +
                                "CAST('' AS VARCHAR) AS obs_det," +
                                "CAST('' AS VARCHAR) AS partida_nombre," +
                                "CAST(0.0 AS DECIMAL) AS precio_unitario," +
                                "CAST(0.0 AS DECIMAL) AS det_porc_descuento," +
                                "CAST(0.0 AS DECIMAL) AS porc_impuesto," +
                                "CAST(0.0 AS DECIMAL) AS det_importe_total," +
                                "CAST(0.0 AS DECIMAL) AS tipo_cambio," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_subtotal," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_descuento," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_neto," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_impuesto," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_total," +
                                "CAST(0.0 AS DECIMAL) AS cab_importe_percepcion," +
                                "CAST('' AS VARCHAR) AS numeros_letras," +
                                "CAST('' AS VARCHAR) AS empresa_direccion," +
                                "CAST('' AS VARCHAR) AS empresa_telefono," +
                                "CAST('' AS VARCHAR) AS cab_observacion," +
                                "GETDATE() AS fecha_vencimiento, " +
                                "CAST('' AS VARCHAR) AS proveedor_cuenta," +
                                "CAST('' AS VARCHAR) AS proveedor_email," +
                                "CAST('' AS VARCHAR) AS referencia," +
                                "CAST('' AS VARCHAR) AS fecha_entrega_item, " +
                                "CAST(0.0 AS DECIMAL) AS importe_subtotal_item," +
                                "CAST(0.0 AS DECIMAL) AS importe_descuento_global, " +
                                "cast('' as varchar) as proveedor_contacto," +
                                "CAST(0 AS INT) AS idalmacen," +
                                "CAST('' AS varchar) AS almacen_abreviado, " +
                                "cast('' as varchar) as proveedor_cuenta_moneda," +
                                "cast('' as varchar) as proveedor_cuenta_banco," +
                                "cast('' as varchar) as lista_almacenes," +
                                "CAST('' AS varchar) AS comprador," +
                                "CAST('' AS varchar) AS titulo_uso," +
                                "CAST('' AS varchar) AS porcentaje_igv," +
                                " cast('' as varchar) as porcentaje_descuento," +
                                "cast('' as varchar) as marca_producto,cast('' as varchar) as descripcion_tecnica, " +
                                "cast('' as varchar) as cuenta,cast('' as varchar) as mes_gasto, cast('' as varchar) as codigo_compra," +
                                "cast(0 as int) as cajas,cast(0 as int) as botellas,0.0 as cab_importe_inafecto,cast('' as varchar)  as equipo ," +
                                "cast('' as image) as firma1 ,cast('' as image) as firma2,cast('' as image) as firma_comprador ,cast('' as image) as logo," +
                                "flag_agente_retencion='' ,tipo_documento='',area_trabajo='',flag_gran_comprador='',cab_porc_retencion=0.00," +
                                "cab_importe_retencion=0.00,partida='' ,criterios_exterior='',centro_costo='',solicitante='', oc_origen = '' "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            ' CommandTimeout is in seconds, as in the other functions; the statement again reads
            ' no table.
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            ' Only the placeholder row is removed; the image and amount columns stay in place for
            ' the caller to fill.
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The default table name is replaced with TB_ORDEN_COMPRA, which is the name consumers
            ' use to find this table.
            dsDatos.Tables(0).TableName = "TB_ORDEN_COMPRA"
            Return dsDatos
        Catch ex As Exception
            ' As in the other functions, the caller receives only the message text of the original
            ' exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named TB_REQUERIMIENTO_KARDEX for requirement lines. Each line
    ''' carries a quantity together with a StockDisponible column, so both figures can be shown side
    ''' by side.
    ''' </summary>
    Public Shared Function Listar_Requerimiento_Kardex() As DataSet
        ' glosa='' uses the alias syntax and gives a String column. StockDisponible and cantidad
        ' are decimal(18,0) in SQL but plain Decimal in the DataTable.
        Dim _strsql As String = "SELECT CAST('' AS VARCHAR) AS empresa," +
                                "CAST('' AS VARCHAR) AS ruc," +
                                "CAST('' AS VARCHAR) AS documento," +
                                "GETDATE() AS fecha," +
                                "GETDATE() AS fecha_entrega," +
                                "CAST('' AS VARCHAR) AS proyecto," +
                                "CAST('' AS VARCHAR) AS area_trabajo," +
                                "CAST('' AS VARCHAR) AS codigo_producto," +
                                "CAST('' AS VARCHAR) AS producto," +
                                "CAST(0.0 AS DECIMAL) AS cantidad," +
                                "CAST('' AS VARCHAR) AS partida_nombre," +
                                "CAST(0 AS INT) AS item," +
                                "CAST('' AS VARCHAR) AS almacen," +
                                "CAST('' AS VARCHAR) AS centro_costo,glosa=''," +
                                "CAST(0.0 AS DECIMAL) AS StockDisponible "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is TB_REQUERIMIENTO_KARDEX.
            dsDatos.Tables(0).TableName = "TB_REQUERIMIENTO_KARDEX"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named TB_PARTE for stock movement documents. Unit prices and totals
    ''' come in soles/dolares pairs, alongside order, delivery and signature fields.
    ''' </summary>
    Public Shared Function Listar_Parte() As DataSet
        ' Although tipo_cambio and the pu_ columns are decimal(18,0) in the SQL, that scale does
        ' not limit the DataTable column, which is plain Decimal. A caller can store a tipo_cambio
        ' of 3.75 unchanged. The 0.0 literal columns such as importe_total_soles are also Decimal,
        ' cajas and botellas are Int32, and firma is Byte().
        Dim _strsql As String = "SELECT CAST('' AS VARCHAR) AS empresa," +
                                "CAST('' AS VARCHAR) AS ruc," +
                                "CAST('' AS VARCHAR) AS movimiento," +
                                "CAST('' AS VARCHAR) AS documento," +
                                "cast('' as varchar) as serie," +
                                "CAST('' AS VARCHAR) AS almacen," +
                                "GETDATE() AS fecha," +
                                "CAST('' AS VARCHAR) AS glosa," +
                                "CAST('' AS VARCHAR) AS razon_social," +
                                "cast('' as varchar) as ruc_auxiliar, " +
                                "CAST(0.0 AS DECIMAL) AS tipo_cambio," +
                                "CAST('' AS VARCHAR) AS moneda," +
                                "CAST('' AS VARCHAR) AS documento_factura," +
                                "CAST('' AS VARCHAR) AS documento_referencia," +
                                "CAST('' AS VARCHAR) AS codigo_producto," +
                                "CAST('' AS VARCHAR) AS producto," +
                                "CAST('' AS VARCHAR) AS um," +
                                "CAST(0.0 AS DECIMAL) AS cantidad," +
                                "CAST('' AS VARCHAR) AS partida," +
                                "CAST(0 AS INT) AS item," +
                                "CAST(0.0 AS DECIMAL) AS pu_soles," +
                                "CAST(0.0 AS DECIMAL) AS pu_dolares," +
                                "CAST(0.0 AS DECIMAL) AS total_soles," +
                                "CAST(0.0 AS DECIMAL) AS total_dolares, " +
                                "cast('' as varchar) as orden_compra ," +
                                "cast('' as varchar) as entregado,cast('' as varchar) as recibido," +
                                "cast('' as varchar) as linea,cast('' as varchar) as codigo_referencia  ," +
                                "cast('' as varchar) as maquinaria, " +
                                "0.0 as importe_impuesto_soles, " +
                                "0.0 as importe_impuesto_dolares, " +
                                "0.0 as importe_total_soles, " +
                                "0.0 as importe_total_dolares ," +
                                "cast(0 as int) as cajas,cast(0 as int) as botellas,cast('' as image) as firma," +
                                "usuario_referencia='',importe_descuento_global_soles=0.0,importe_descuento_global_dolares=0.0  " +
                                ",importe_subtotal_dolares=0.0,importe_subtotal_soles=0.0,porc_descuento=0.0,precio_unitario=0.0,importe_total=0.0,importe_subtotal_item=0.0,importe_total_item=0.0"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is TB_PARTE.
            dsDatos.Tables(0).TableName = "TB_PARTE"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With no As clause, this function's declared return type is Object, although the value it
    ''' returns is a DataSet. Under Option Strict On a caller has to cast the result with CType(...,
    ''' DataSet). The table, ANALISIS_LIQUIDACION, tracks product quantities by distribution.
    ''' </summary>
    Public Shared Function analisisLiquidacion()
        ' Here cantidad is CAST(0 AS INT) and comes back as Int32, not Decimal. The box and bottle
        ' counts come in total, salida, entrada and saldo variants, all Int32, alongside the
        ' separate saldo_cajas and saldo_botellas columns.
        Dim _strsql As String = "select " +
                                "CAST('' AS VARCHAR) as numero_documento," +
                                "CAST('' AS VARCHAR) as empresa_rs," +
                                "CAST('' AS VARCHAR) as empresa_ruc  ," +
                                "CAST('' AS VARCHAR) as tipo_documento  ," +
                                "CAST('' AS VARCHAR) as persona  ," +
                                "GETDATE() as fecha_emision,GETDATE() as fecha_distribucion  ," +
                                "CAST('' AS VARCHAR) as vendedor," +
                                "CAST('' AS VARCHAR) as codigo_producto," +
                                "CAST(0 AS INT) as cantidad," +
                                "CAST(0 AS INT) as iddistribucion ," +
                                "CAST('' AS VARCHAR) as producto ," +
                                "CAST('' AS VARCHAR) as tipo_movimiento ," +
                                "CAST('' AS VARCHAR) as categoria  ," +
                                "CAST('' AS VARCHAR) as linea  ," +
                                "CAST('' AS VARCHAR) as sublinea ," +
                                "CAST('' AS VARCHAR) as unidad_medida ," +
                                "CAST(0 as int) as botellas ," +
                                "CAST(0 as int) as cajas," +
                                "CAST(0 as int) as botellas_salida ," +
                                "CAST(0 as int) as cajas_salida," +
                                "CAST(0 as int) as botellas_entrada ," +
                                "CAST(0 as int) as cajas_entrada," +
                                "CAST(0 as int) as botellas_saldo ," +
                                "CAST(0 as int) as cajas_saldo ," +
                                "CAST('' as VARCHAR) as codigo_unimed ," +
                                "CAST(0 as int) as saldo_cajas ," +
                                "CAST(0 as int) as saldo_botellas ," +
                                "CAST('' as varchar) as observacion ," +
                                "CAST('' as varchar) as zona ," +
                                "CAST('' as varchar) as codigo_barras "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is ANALISIS_LIQUIDACION.
            dsDatos.Tables(0).TableName = "ANALISIS_LIQUIDACION"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding a DataSet. The table,
    ''' CUADRO_COMPARATIVO, is a supplier comparison: one row per supplier and product, with the
    ''' supplier's total, the item total and the currency symbol.
    ''' </summary>
    Public Shared Function cuadroComparativo()
        ' The CAST columns and the alias columns are mixed in one list. cuadro_numero is Int32,
        ' while importe_total (0.0) and cantidad=0.0 come back as Decimal and the '' aliases as
        ' String.
        Dim _strsql As String = "select " +
                                "CAST('' AS VARCHAR) as empresa_nombre," +
                                "CAST('' AS VARCHAR) as empresa_ruc," +
                                "CAST('' AS VARCHAR) as empresa_direccion  ," +
                                "CAST('' AS VARCHAR) as empresa_telefono," +
                                "CAST('' AS VARCHAR) as usuario_solicitante ," +
                                "CAST('' AS VARCHAR) as numero_proforma," +
                                "GETDATE() as fecha_emision,cast(0 as int) as cuadro_numero ," +
                                "cast('' as varchar) as proveedor," +
                                "proveedor_abreviado='', " +
                                "0.0 as importe_total," +
                                "cast('' as varchar) as simbolo_moneda ," +
                                "codigo_producto='',producto='' ,cantidad=0.0 ,importe_total_item=0.0 ,glosa='' ,unidad_medida='' "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is CUADRO_COMPARATIVO.
            dsDatos.Tables(0).TableName = "CUADRO_COMPARATIVO"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding a DataSet. The table,
    ''' INVENTARIOS, lists stock per product and warehouse, with category, line and sub-line text
    ''' and a titulo column.
    ''' </summary>
    Public Shared Function reportStock()
        ' cantidad comes from a 0.0 literal and is Decimal. fecha is a datetime column taken from
        ' GETDATE().
        Dim _strsql As String = "select CAST('' AS VARCHAR) as codigo_producto," +
                                "CAST('' AS VARCHAR) as almacen," +
                                "CAST('' AS VARCHAR) as categoria  ," +
                                "CAST('' AS VARCHAR) as linea," +
                                "CAST('' AS VARCHAR) as sublinea ," +
                                "GETDATE() as fecha,0.0 as cantidad,cast('' as varchar) as unidad_medida," +
                                "cast('' as varchar) as descripcion ,cast('' as varchar) as titulo "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is INVENTARIOS.
            dsDatos.Tables(0).TableName = "INVENTARIOS"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named RESUMEN_OC that summarises purchase orders by supplier. Each
    ''' row carries unit price, discount and total, along with the fecha_desde and fecha_hasta
    ''' period that the summary covers.
    ''' </summary>
    Public Shared Function resumenCompras() As DataSet
        ' numero_orden=0 is an integer literal and comes back as Int32. precio_unitario, descuento
        ' and precio_total use 0.0 and come back as Decimal. The three date columns are datetime.
        Dim _strsql As String = "select proveedor='' ,empresa_nombre='' ,empresa_direccion='' ," +
                                "empresa_telefono='' ," +
                                "CAST('' AS VARCHAR) as codigo_producto ," +
                                "CAST('' AS VARCHAR) as unidad_medida ," +
                                "cantidad=0.0 ," +
                                "GETDATE() as fecha_emision ," +
                                "numero_orden=0," +
                                "CAST('' AS VARCHAR) as forma_pago ," +
                                "GETDATE() as fecha_desde ," +
                                "GETDATE() as fecha_hasta ," +
                                "cast('' as varchar) as descripcion," +
                                "precio_unitario=0.0 ," +
                                "descuento=0.0 ," +
                                "precio_total=0.0 ," +
                                "categoria='' ," +
                                "linea='' "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is RESUMEN_OC.
            dsDatos.Tables(0).TableName = "RESUMEN_OC"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named COMISIONES for salesperson commissions. It splits quantities
    ''' and amounts into cash (contado), credit and promotion, then gives totals and the commission
    ''' amounts from gross to net.
    ''' </summary>
    Public Shared Function ComisionesTalratro() As DataSet
        ' The placeholder literal decides each column's type. Count columns written =0, such as
        ' cajas_total and botellas_credito, become Int32. Money columns written =0.0, such as
        ' importe_total and comision_neta, become Decimal. Writing 0 for an amount here would make
        ' that column integer-typed.
        Dim _strsql As String = "select vendedor='' ,empresa_rs='' ,empresa_ruc='' " +
                                ",CAST('' AS VARCHAR) as codigo_producto " +
                                ",CAST('' AS VARCHAR) as unidad_medida " +
                                ",cajas_contado=0 ,botellas_contado=0 " +
                                ",cajas_credito=0 ,botellas_credito=0 " +
                                ",cajas_promocion=0 ,botellas_promocion=0 " +
                                ",cajas_total=0 ,botellas_total=0 " +
                                ",importe_contado=0.0 ,importe_credito=0.0 ," +
                                "importe_promocion=0.0 ,importe_total=0.0 " +
                                ",comision_total=0.0 ,GETDATE() as fecha_inicio " +
                                ",GETDATE() as fecha_fin ,CAST('' AS VARCHAR) as forma_pago ,GETDATE() as fecha_desde ,GETDATE() as fecha_hasta " +
                                ",cast('' as varchar) as descripcion" +
                                ",valor_comision=0.0 ,comision_venta_contado=0.0 " +
                                ",comision_credito=0.0 ,comision_bruta=0.0 ,comision_auxiliar=0.0 ,comision_neta=0.0" +
                                " "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is COMISIONES.
            dsDatos.Tables(0).TableName = "COMISIONES"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named FICHA_TECNICA for product technical sheets. All columns are
    ''' text except stock and costo.
    ''' </summary>
    Public Shared Function FichaTecnica() As DataSet
        ' Only stock=0.0 and costo=0.0 are Decimal. Attributes such as ancho, rendimiento and
        ' densidad are '' literals and come back as String, so they hold text rather than numbers.
        ' The column numerio_orden is spelled exactly as written here and must be referenced by
        ' that name.
        Dim _strsql As String = "select proveedor='' ,empresa_rs='' ,codigo_padre='' ,descripcion='' ,unidad_medida='' ," +
                                "temporada='' ,fabricante='' ,ancho='' ,rendimiento='' ,composicion='' ,marca='' ," +
                                "numerio_orden='' ,caracteristicas='' ,codigo_producto='' ,color='' ,stock=0.0 ," +
                                "costo=0.0 ,observacion='' ,tipo_tela='' ,categoria='' ,linea='' ,documento_referencia='' ,densidad='' ,almacen='' ,simbolo_moneda='' ,titulo_uso='' "

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is FICHA_TECNICA.
            dsDatos.Tables(0).TableName = "FICHA_TECNICA"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named CUENTA_CORRIENTE_CLIENTES for customer account statements.
    ''' Each document row has its dates, a collection receipt, the amounts paid and the balance
    ''' before and after.
    ''' </summary>
    Public Shared Function CuentaCorrienteCliente() As DataSet
        ' idtransaccion=0 comes back as Int32, and every saldo and importe column comes from 0.0
        ' as Decimal. fecha_documento, fecha_desde, fecha_hasta and fecha_cobranza are datetime.
        Dim _strsql As String = "select empresa_ruc='' ,empresa_rs='' ,vendedor='' ,cliente='' ," +
                                "GETDATE() as fecha_documento ,GETDATE() as fecha_desde ,GETDATE() as fecha_hasta ,tipo_documento='' ,documento='' ,forma_pago='' ,getdate() as fecha_cobranza " +
                                ",recibo_cobranza='' ,saldo=0.0,importe_total=0.0,importe_acuenta=0.0,importe_contado=0.0,importe_promocion=0.0,saldo_final=0.0,idtransaccion=0"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            dsDatos.Tables(0).TableName = "CUENTA_CORRIENTE_CLIENTES"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table for stock reservations per warehouse. Each row sets the requested
    ''' quantity against available stock and the amounts served and returned.
    ''' </summary>
    Public Shared Function Separaciones() As DataSet
        ' cantidad, stock_disponible, cantidad_atendida and cantidad_devuelta all come from 0.0
        ' literals and are Decimal. codigo and descripcion are String.
        Dim _strsql As String = "select empresa_rs='' ,empresa_ruc='' ,almacen='' ,responsable='' ," +
                                "GETDATE() as fecha ,glosa='' ,codigo='' ,unidad_medida='' ,cantidad=0.0 ,descripcion='' " +
                                ",stock_disponible=0.0 ,cantidad_atendida=0.0 ,cantidad_devuelta=0.0 "
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            dsDatos.Tables(0).TableName = "CUENTA_CORRIENTE_CLIENTES"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named CONSUMO_PARTIDAS for material consumption by budget item
    ''' (partida). It holds a start and end date, a quantity, two cost columns and a company logo
    ''' column.
    ''' </summary>
    Public Shared Function consumoPartidas() As DataSet
        ' costo_movimiento and costo_movimientod are both Decimal. empresa_logo is cast to image
        ' and comes back as Byte().
        Dim _strsql As String = "SELECT GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,codigo_producto='',producto='',cantidad=0.0,costo_movimiento=0.0,costo_movimientod=0.0,partida='',partida_nombre='',categoria='',linea='',sublinea='',tipoproducto='',almacen='',empresa_nombre='',empresa_ruc='',cast('' as image) as empresa_logo,unidad_medida=''"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is CONSUMO_PARTIDAS.
            dsDatos.Tables(0).TableName = "CONSUMO_PARTIDAS"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named DETALLE_MOVIMIENTOS for movement detail by product over a
    ''' date range. Cost is given in both soles and dolares, and the company logo is an image
    ''' column.
    ''' </summary>
    Public Shared Function detalleMovimientos() As DataSet
        ' costo_soles and costo_dolares are Decimal. linea_contable is String, and empresa_logo
        ' comes back as Byte().
        Dim _strsql As String = "SELECT GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,codigo_producto='',descripcion='',cantidad=0.0,costo_soles=0.0,costo_dolares=0.0,categoria='',linea='',sublinea='',linea_contable='',almacen='',empresa_nombre='',empresa_ruc='',cast('' as image) as empresa_logo,unidad_medida=''"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            dsDatos.Tables(0).TableName = "DETALLE_MOVIMIENTOS"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table for a product ranking over a date range, with quantity and amounts
    ''' in soles and dolares, and company address, telephone and logo.
    ''' </summary>
    Public Shared Function RankingProductos() As DataSet
        ' importe_soles and importe_dolares come from 0.0 literals and are Decimal. empresa_logo
        ' is cast to image and comes back as Byte().
        Dim _strsql As String = "SELECT GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,codigo_producto='',descripcion='',cantidad=0.0,importe_soles=0.0,importe_dolares=0.0,categoria='',linea='',sublinea='',empresa_nombre='',empresa_ruc='',empresa_direccion='',empresa_telefono='',cast('' as image) as empresa_logo,unidad_medida=''"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            dsDatos.Tables(0).TableName = "DETALLE_MOVIMIENTOS"
            Return dsDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a zero-row table named TB_ROTULO for printed product labels. Each row has a barcode,
    ''' parent and product codes, a quantity, document and series, and a guide number with its date.
    ''' </summary>
    Public Shared Function Listar_Rotulo_Impresion() As DataSet
        ' The column names are upper case here, unlike the other layouts, and report fields must
        ' use them as written. CAST(NULL AS date) still gives the column a type: SqlClient maps
        ' date to DateTime, and because the row is cleared the NULL value never reaches the
        ' caller.
        Dim _strsql As String = "SELECT CAST('' AS varchar) AS EMPRESA ,GETDATE() AS FECHA_IMPRESION ,CAST('' AS varchar) AS CODIGO_BARRAS ,CAST('' AS varchar) AS CODIGO_PADRE ,CAST('' AS varchar) AS CODIGO_PRODUCTO ,CAST('' AS varchar) AS PRODUCTO ,CAST(0.0 AS decimal) AS CANTIDAD ,CAST('' AS varchar) AS DOCUMENTO ,CAST('' AS varchar) AS SERIE ,CAST('' AS varchar) AS GUIA ,CAST(NULL AS date) AS FECHA_GR "
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(_strsql)

        Dim dsDatos As DataSet = New DataSet()
        Try
            dbc.CommandTimeout = 100000000
            dsDatos = db.ExecuteDataSet(dbc)
            dsDatos.Tables(0).Rows.Clear()
            dsDatos.Tables(0).AcceptChanges()
            ' The table name that consumers match on is TB_ROTULO.
            dsDatos.Tables(0).TableName = "TB_ROTULO"
            Return dsDatos
        Catch ex As Exception
            ' The caller receives only the message text of the original exception, as in every
            ' other function here.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
