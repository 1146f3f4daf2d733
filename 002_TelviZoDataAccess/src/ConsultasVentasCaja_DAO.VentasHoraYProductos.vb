' Builds and runs three read-only SQL reports over cash-register documents for the company set in
' the codigo_empresa app setting: individual sales documents in a date range, products sold summed
' per product, and products sold line by line with their discounts. Each method builds the SQL
' text, opens a SqlDatabase on General.Conexion, binds parameters and returns the first table of
' the result set. All three skip documents whose codigo_estado is '05'. The two product reports
' can narrow the range to a starting time of day and to one brand, and show document type '003'
' amounts as negatives.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

Partial Public Class ConsultasVentasCaja_DAO
#Region "Ventas Por Hora"
    ''' <summary>
    ''' Returns one row per header document. The document type code becomes a prefix, so '001' gives
    ''' FT, '002' gives BV and '003' gives NC. Any other code gives a NULL documento, because the
    ''' CASE has no ELSE.
    ''' </summary>
    Public Shared Function VentasHora(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim cmd As Common.DbCommand
        Dim db As SqlDatabase
        Dim str As String = "select a.fecha_creacion as rango,a.fecha_creacion as fecha,convert(varchar,a.fecha_creacion,108) as hora,documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,b.abreviado as mon,a.importe_total,c.auxiliar from cabecera_documento_caja a left join m_moneda b on a.codigo_moneda=b.codigo_moneda left join m_auxiliares c on a.codigo_empresa=c.codigo_empresa and a.tipo_auxiliar=c.tipo_auxiliar and a.codigo_auxiliar=c.codigo_auxiliar where a.codigo_empresa=@codigo_empresa and a.codigo_estado<>'05' and a.fecha_creacion between @fecha_inicio and @fecha_fin "
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)
        ' A missing codigo_empresa setting falls back to an empty string, which matches no company
        ' instead of raising an error.
        db.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        db.AddInParameter(cmd, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Incio.Date))
        ' The upper bound is the end date at 23:59, so the whole end day up to that minute is
        ' included.
        db.AddInParameter(cmd, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        Try
            ' Any failure is rethrown as a plain Exception that keeps only the message, so the
            ' original exception type and stack trace are lost to callers.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Productos Vendidos - Resumido"
    ''' <summary>
    ''' Sums quantities per product, with '003' documents subtracting, and adds the stock level from
    ''' saldos_almacen for the warehouse set in codigo_almacen_pos.
    ''' </summary>
    Public Shared Function ProductosVendidosResumen(ByVal Codigo_Marca As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Hora As Date) As DataTable
        Dim cmd As Common.DbCommand
        Dim db As SqlDatabase
        Dim str As String = "SELECT a.codigo_producto,b.producto,SUM(CASE WHEN g.codigo_documento='003' THEN a.cantidad * -1 ELSE a.cantidad END) AS cantidad,h.stock_fecha,c.categoria,d.linea,e.marca,f.temporada FROM detalle_documento_caja a LEFT JOIN m_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto LEFT JOIN m_familia_categorias c ON b.codigo_categoria=c.codigo_categoria LEFT JOIN m_familia_lineas d ON b.codigo_linea=d.codigo_linea AND b.codigo_categoria=d.codigo_categoria LEFT JOIN m_marcas e on b.codigo_marca=e.codigo_marca LEFT JOIN m_temporadas f ON b.codigotemporada=f.codigotemporada LEFT JOIN cabecera_documento_caja g ON a.codigo_empresa=g.codigo_empresa AND a.codigo_movimiento_caja=g.codigo_movimiento_caja LEFT JOIN saldos_almacen h on a.codigo_empresa=h.codigo_empresa AND h.codigo_almacen=@codigo_almacen AND a.codigo_producto=h.codigo_producto WHERE g.codigo_estado<>'05' AND a.codigo_empresa=@codigo_empresa AND "

        ' A Hora equal to the default Date selects the plain date filter on g.fecha. Any other
        ' value filters on creation timestamp and also requires the time of day to be at or after
        ' @hora on every day in the range.
        If Hora <> Nothing Then
            str = str & "g.fecha_creacion BETWEEN @fecha_inicio AND @fecha_fin and convert(varchar,g.fecha_creacion,108)>=@hora and convert(varchar,g.fecha_creacion,108)<='23:59:59' "
        Else
            str = str & "g.fecha BETWEEN @fecha_inicio AND @fecha_fin "
        End If
        ' A brand code of zero or below means all brands. The parameter is added only under the
        ' same test, so the SQL text and the parameters stay in step.
        If Codigo_Marca > 0 Then
            str = str & "AND b.codigo_marca=@codigo_marca "
        End If
        ' Stock, category, line, brand and season are grouped along with the product, so each
        ' product yields one row as long as those joins return a single match.
        str = str & "GROUP BY a.codigo_producto,b.producto,h.stock_fecha,c.categoria,d.linea,e.marca,f.temporada "
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)
        ' CInt runs outside the Try, so a non-numeric codigo_almacen_pos setting raises its own
        ' cast error here.
        db.AddInParameter(cmd, "@codigo_almacen", DbType.Int32, CInt(ConfigurationManager.AppSettings("codigo_almacen_pos")))
        db.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        If Hora <> Nothing Then
            ' The start bound keeps only the hour and minute of Hora. For example, with Hora at
            ' 14:30:15 the start becomes the start date at 14:30, while @hora below is '14:30:15'.
            db.AddInParameter(cmd, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Incio.Date.AddHours(Format(Hora, "HH")).AddMinutes(Format(Hora, "mm"))))
            db.AddInParameter(cmd, "@hora", DbType.AnsiString, Format(Hora, "HH") & ":" & Format(Hora, "mm") & ":" & Format(Hora, "ss"))
        Else
            db.AddInParameter(cmd, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Incio.Date))
        End If
        db.AddInParameter(cmd, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        If Codigo_Marca > 0 Then
            db.AddInParameter(cmd, "@codigo_marca", DbType.AnsiString, CStr(Codigo_Marca))
        End If
        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Productos Vendidos - Detallado"
    ''' <summary>
    ''' Returns one row per sale line, with no grouping. Quantity, price, both discounts and totals
    ''' are negated for '003' documents. The warehouse for stock comes from m_parametro_puntoventa,
    ''' not from an app setting.
    ''' </summary>
    Public Shared Function ProductosVendidosDetallado(ByVal Codigo_Marca As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Hora As Date) As DataTable
        Dim cmd As Common.DbCommand
        Dim db As SqlDatabase
        ' importe_total_general applies the line discount and then the header discount to the unit
        ' price, then multiplies by quantity. For example, price 100, line discount 10 and header
        ' discount 5 give 90, then 85.5, and 171 for a quantity of 2, or -171 on an NC document.
        Dim str As String = "select j.fecha,a.codigo_producto,cantidad=case when j.codigo_documento='003' then a.cantidad*-1 else a.cantidad end,precio_unitario=case when j.codigo_documento='003' then a.precio_unitario*-1 else a.precio_unitario end,porcentaje_descuento=case when j.codigo_documento='003' then isnull(a.porcentaje_descuento,0.0)*-1 else isnull(a.porcentaje_descuento,0.0) end,pre_publico=case when j.codigo_documento='003' then (a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario))*-1 else (a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario)) end,importe_total=case when j.codigo_documento='003' then a.importe_total*-1 else a.importe_total end,porcentaje_descuento_general=case when j.codigo_documento='003' then isnull(j.porcentaje_descuento,0.0)*-1 else isnull(j.porcentaje_descuento,0.0) end,importe_total_general=case when j.codigo_documento='003' then ((a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario)) - ((isnull(j.porcentaje_descuento,0.0)/100) * (a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario))))*-1 else ((a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario)) - ((isnull(j.porcentaje_descuento,0.0)/100) * (a.precio_unitario - ((isnull(a.porcentaje_descuento,0.0)/100) * a.precio_unitario)))) end * a.cantidad,h.stock_fecha,b.producto,documento=case when j.codigo_documento='001' then 'FT ' + j.documento when j.codigo_documento='002' then 'BV ' + j.documento when j.codigo_documento='003' then 'NC ' + j.documento END,c.categoria,d.linea,e.marca, f.temporada from detalle_documento_caja a left join m_productos b on a.codigo_empresa=b.codigo_empresa and a.codigo_producto=b.codigo_producto left join m_familia_categorias c on b.codigo_categoria=c.codigo_categoria left join m_familia_lineas d on b.codigo_linea=d.codigo_linea and b.codigo_categoria=d.codigo_categoria left join m_temporadas f on b.codigotemporada=f.codigotemporada left join m_marcas e on b.codigo_marca=e.codigo_marca left join cabecera_documento_caja j on a.codigo_empresa=j.codigo_empresa and a.codigo_movimiento_caja = j.codigo_movimiento_caja left join m_parametro_puntoventa g on a.codigo_empresa=g.codigo_empresa left join saldos_almacen h on a.codigo_empresa=h.codigo_empresa and g.codigo_almacen=h.codigo_almacen and a.codigo_producto=h.codigo_producto where a.codigo_empresa=@codigo_empresa and j.codigo_estado<>'05' and "
        If Hora <> Nothing Then
            ' In this branch the date range is checked against the line's a.fecha_creacion, while
            ' the time-of-day test uses the header's j.fecha_creacion.
            str = str & "a.fecha_creacion between @fecha_inicio and @fecha_fin and convert(varchar,j.fecha_creacion,108)>=@hora and convert(varchar,j.fecha_creacion,108)<='23:59:59' "
        Else
            str = str & "j.fecha between @fecha_inicio and @fecha_fin "
        End If
        ' For an Integer, comparing to Nothing is comparing to 0, so any nonzero brand code,
        ' negatives included, adds the brand filter.
        If Codigo_Marca <> Nothing Then
            str = str & "and b.codigo_marca=@codigo_marca "
        End If

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(str)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        If Hora <> Nothing Then
            ' The start bound and @hora are built from Hora in the same way as in
            ' ProductosVendidosResumen.
            db.AddInParameter(cmd, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Incio.Date.AddHours(Format(Hora, "HH")).AddMinutes(Format(Hora, "mm"))))
            db.AddInParameter(cmd, "@hora", DbType.AnsiString, Format(Hora, "HH") & ":" & Format(Hora, "mm") & ":" & Format(Hora, "ss"))
        Else
            db.AddInParameter(cmd, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Incio.Date))
        End If
        db.AddInParameter(cmd, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        If Codigo_Marca <> Nothing Then
            db.AddInParameter(cmd, "@codigo_marca", DbType.AnsiString, CStr(Codigo_Marca))
        End If
        Try
            ' The rows come back in whatever order the server returns them, because the query has
            ' no ORDER BY.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
