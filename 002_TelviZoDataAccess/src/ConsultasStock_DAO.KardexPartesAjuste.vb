Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class ConsultasStock_DAO
#Region "Movimientos"
    ''' <summary>
    ''' Runs the kardex viewer stored procedure for one product, warehouse and currency over a date
    ''' range. It then adds a decimal column, campo_calculado, holding each row's net movement. Only
    ''' the date part of each bound reaches the procedure, and the company code comes from the
    ''' idempresa app setting, so every caller works against that one company.
    ''' </summary>
    Public Shared Function Kardex_Producto(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Codigo_Almacen As String, ByVal Codigo_Producto As String, ByVal Codigo_Moneda As String) As DataTable
        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As System.Data.Common.DbCommand = Base_De_Datos.GetStoredProcCommand("USP_INVENTARIOS_VISOR_KARDEX_PRODUCTO")
        Dim Tabla As New DataTable
        Try
            Dim Codigo As New DataColumn
            ' CommandTimeout is in seconds, so this value lets the procedure run far longer than
            ' the 30-second default before the client gives up.
            Comando.CommandTimeout = 100000000
            Base_De_Datos.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            Base_De_Datos.AddInParameter(Comando, "@fecini", DbType.String, Definiciones.MiFecha(Fecha_Incio.Date))
            Base_De_Datos.AddInParameter(Comando, "@fecfin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date))
            Base_De_Datos.AddInParameter(Comando, "@idalmacen", DbType.String, Codigo_Almacen)
            Base_De_Datos.AddInParameter(Comando, "@codigo_producto", DbType.String, Codigo_Producto)
            Base_De_Datos.AddInParameter(Comando, "@codigo_moneda", DbType.String, Codigo_Moneda)
            ' Only the first result set is kept; any further result sets the procedure returns are
            ' discarded.
            Tabla = Base_De_Datos.ExecuteDataSet(Comando).Tables(0)
            Codigo = New DataColumn
            Codigo.DataType = System.Type.GetType("System.Decimal")
            Codigo.ColumnName = "campo_calculado"
            ' The column is added after the query, so it is not part of the procedure's output. If
            ' the procedure ever returns a column with this name, Add throws a duplicate-name
            ' error.
            Tabla.Columns.Add(Codigo)
            For Each Fila As DataRow In Tabla.Rows
                ' Null quantities count as zero. For example, Ingresos 10 with Salidas null gives
                ' 10, and Ingresos 4 with Salidas 7 gives -3. The result must contain columns
                ' named Ingresos and Salidas, or the field access throws.
                Fila!campo_calculado = IIf(IsDBNull(Fila!Ingresos), 0.0, Fila!Ingresos) - IIf(IsDBNull(Fila!Salidas), 0.0, Fila!Salidas)
            Next
            ' Marks the rows as Unchanged, so the computed values are not seen as pending edits by
            ' a later GetChanges or adapter update.
            Tabla.AcceptChanges()
            Return Tabla
        Catch ex As Exception
            ' Rethrows with only the message text; the original exception type and stack trace do
            ' not reach the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Kardex_Producto2(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Codigo_Almacen As String, ByVal Codigo_Producto As String, ByVal Codigo_Moneda As String) As DataTable
        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As System.Data.Common.DbCommand = Base_De_Datos.GetStoredProcCommand("USP_INVENTARIOS_VISOR_KARDEX_PRODUCTO")
        Dim Tabla As New DataTable
        Try
            Dim Codigo As New DataColumn
            Comando.CommandTimeout = 100000000
            Base_De_Datos.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            Base_De_Datos.AddInParameter(Comando, "@fecini", DbType.String, Definiciones.MiFecha(Fecha_Incio.Date))
            Base_De_Datos.AddInParameter(Comando, "@fecfin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date))
            Base_De_Datos.AddInParameter(Comando, "@idalmacen", DbType.String, Codigo_Almacen)
            Base_De_Datos.AddInParameter(Comando, "@codigo_producto", DbType.String, Codigo_Producto)
            Base_De_Datos.AddInParameter(Comando, "@codigo_moneda", DbType.String, Codigo_Moneda)
            ' An empty product code sends "*" and any other code sends "I". In Visual Basic a
            ' Nothing string also compares equal to "", so Nothing sends "*" as well.
            Base_De_Datos.AddInParameter(Comando, "@proceso", DbType.String, IIf(Codigo_Producto = "", "*", "I"))
            Tabla = Base_De_Datos.ExecuteDataSet(Comando).Tables(0)
            Codigo = New DataColumn
            Codigo.DataType = System.Type.GetType("System.Decimal")
            Codigo.ColumnName = "campo_calculado"
            Tabla.Columns.Add(Codigo)
            For Each Fila As DataRow In Tabla.Rows
                Fila!campo_calculado = IIf(IsDBNull(Fila!Ingresos), 0.0, Fila!Ingresos) - IIf(IsDBNull(Fila!Salidas), 0.0, Fila!Salidas)
            Next
            Tabla.AcceptChanges()
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Prepares kardex data for a yearly recalculation by running four SQL statements in a fixed
    ''' order. It deletes stale warehouse balances, copies header dates onto detail lines, fills
    ''' missing exchange rates, and pushes a header's state '05' down to its detail lines. It
    ''' returns True when all four succeed and False on the first failure. No transaction wraps
    ''' them, so statements already run stay applied.
    ''' </summary>
    Public Shared Function Kardex_Producto_Recalculo_Inicio(Anio As Integer) As Boolean
        Dim Obtener_Comando As DbCommand = Nothing
        Dim Actualizar_Comando As DbCommand = Nothing
        Dim Borrar_Saldos_almacen As DbCommand = Nothing
        Dim Actualizar_Comando_estados As DbCommand = Nothing
        Dim Obtener_sql As String

        ' Detail rows whose date is null or differs from their header take the header date. This
        ' runs before the exchange-rate update because that update looks up the rate by the detail
        ' line's date.
        Obtener_sql = "update detalle_kardex set fecha=c.fecha from detalle_kardex d inner join cabecera_kardex c on c.codigo_guia_almacen=d.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen and c.codigo_empresa=d.codigo_empresa Where d.Fecha <> c.Fecha or d.fecha is null "
        ' For each detail line not in state '05' that lacks a rate, takes tc_venta from the latest
        ' tipo_cambio row for currency '02' dated on or before the line's date. If no such row
        ' exists, the rate stays null.
        Dim Actualizar_sql = "Update detalle_kardex set tipo_cambio=(select top 1 tc_venta from tipo_cambio  with(nolock) where fecha<=d.fecha and codigo_moneda='02' order by fecha desc) from detalle_kardex d  with(nolock) Where IsNull(tipo_cambio, 0) = 0 and codigo_estado<>'05'"
        ' Only lines of the configured idempresa are touched here, whereas the date and rate
        ' updates run over all companies in the tables.
        Dim Actualizar_estados_sql = "Update detalle_kardex set codigo_estado='05' from detalle_kardex  d  with(nolock) inner join cabecera_kardex c on d.codigo_guia_almacen=c.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen and c.codigo_empresa=d.codigo_empresa where d.codigo_estado<>'05' and c.codigo_estado='05' and c.codigo_empresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "'"
        ' Deletes saldos_almacen rows with a nonzero stock_fecha whose product and warehouse have,
        ' for the given year, neither a kardex movement outside state '05' nor an active ('01')
        ' opening balance in saldos_iniciales. The outer filter reads the codigo_empresa app
        ' setting, while the subqueries read idempresa.
        Dim Borrar_sql = "Delete saldos_almacen from saldos_almacen s  with(nolock) Where IsNull(stock_fecha, 0) <> 0 and codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and not exists (select codigo_producto,d.codigo_almacen from detalle_kardex d  with(nolock) inner join cabecera_kardex c on c.codigo_empresa=d.codigo_empresa and c.codigo_guia_almacen=d.codigo_guia_almacen and c.codigo_almacen=d.codigo_almacen where c.codigo_empresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "' and c.codigo_estado<>'05' and year(c.fecha)= '" & Anio & "' and codigo_producto=s.codigo_producto and d.codigo_almacen=s.codigo_almacen group by codigo_producto,d.codigo_almacen Union select codigo_producto,codigo_almacen from saldos_iniciales  with(nolock) where codigo_estado='01' and anio='" & Anio & "' and codigo_empresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "' and codigo_producto=s.codigo_producto and codigo_almacen=s.codigo_almacen)"

        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Obtener_Comando = Base_De_Datos.GetSqlStringCommand(Obtener_sql)
        Actualizar_Comando = Base_De_Datos.GetSqlStringCommand(Actualizar_sql)
        Actualizar_Comando_estados = Base_De_Datos.GetSqlStringCommand(Actualizar_estados_sql)
        Borrar_Saldos_almacen = Base_De_Datos.GetSqlStringCommand(Borrar_sql)
        Try
            Borrar_Saldos_almacen.CommandTimeout = 100000000
            Obtener_Comando.CommandTimeout = 100000000
            Actualizar_Comando.CommandTimeout = 100000000
            Actualizar_Comando_estados.CommandTimeout = 100000000
            ' Balances are deleted first, so that step judges the year by header dates rather than
            ' by the detail dates rewritten in the next statement.
            Base_De_Datos.ExecuteNonQuery(Borrar_Saldos_almacen)
            Base_De_Datos.ExecuteNonQuery(Obtener_Comando)
            Base_De_Datos.ExecuteNonQuery(Actualizar_Comando)
            Base_De_Datos.ExecuteNonQuery(Actualizar_Comando_estados)
            Return True
        Catch ex As Exception
            ' Any exception ends up as a plain False, so the caller cannot tell which of the four
            ' statements failed.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the detail recalculation procedure for one product and warehouse in the year of
    ''' Fecha_Fin; Fecha_Incio is never sent. The company and warehouse codes are typed as Int32
    ''' parameters, so they must hold numeric text.
    ''' </summary>
    Public Shared Function Kardex_Producto_Recalculo(ByVal Codigo_Producto As String, ByVal Codigo_Almacen As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As Boolean
        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As System.Data.Common.DbCommand = Base_De_Datos.GetStoredProcCommand("USP_RECALCULA_DETALLE_KARDEX")
        Try
            Comando.CommandTimeout = 100000000
            Base_De_Datos.AddInParameter(Comando, "@idempresa", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            Base_De_Datos.AddInParameter(Comando, "@codigo_producto", DbType.String, Codigo_Producto)
            Base_De_Datos.AddInParameter(Comando, "@idalmacen", DbType.Int32, Codigo_Almacen)
            Base_De_Datos.AddInParameter(Comando, "@anio", DbType.Int32, Fecha_Fin.Year)
            Base_De_Datos.ExecuteNonQuery(Comando)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the valued kardex purchase entries of one product for the configured company: date,
    ''' document label, warehouse, quantity, unit cost and total cost. Because b.idempresa is tested
    ''' in WHERE, rows without a header are dropped, so the left join to cabecera_kardex behaves as
    ''' an inner join.
    ''' </summary>
    Public Shared Function costoPorProducto(ByVal codigo_producto As String) As DataTable
        Dim Sql As String
        Sql = "select " _
            & "a.fecha " _
            & ",documento=e.abreviado + ' '+dbo.formatnum(b.numero_documento,'0000000')" _
            & ",d.almacen " _
            & ",a.cantidad_compra " _
            & ",a.costo_unitario_compra " _
            & ",a.costo_compra " _
            & ",a.codigo_producto " _
        & "from kardex_valorizado a  with(nolock) left join cabecera_kardex b  with(nolock) " _
        & "on a.idkardex=b.idkardex " _
        & "left join detalle_kardex c  with(nolock) " _
        & "on b.idkardex = c.idkardex and a.codigo_producto=c.codigo_producto " _
        & "left join almacenes d  with(nolock) " _
        & "on b.idalmacen = d.idalmacen " _
        & "left join documentos e  with(nolock) " _
        & "on b.codigo_documento=e.codigo_documento " _
        & "where a.codigo_producto=@1 and b.idempresa=@2"
        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = Base_De_Datos.GetSqlStringCommand(Sql)
        Try
            ' Both values are bound as VarChar parameters instead of being concatenated into the
            ' SQL text.
            Comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            Comando.Parameters("@1").Value = codigo_producto
            Comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            Comando.Parameters("@2").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            Comando.CommandTimeout = 100000000
            Return Base_De_Datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "Consultas Almacen"
    ''' <summary>
    ''' Lists the warehouse documents of one warehouse in a date range, one row per document and
    ''' movement code. Each row carries the summed quantity, auxiliary name, state, and labelled
    ''' document numbers. Tipo_Mov_I_S "I" keeps entry movements ('01'), "S" keeps exit movements
    ''' ('02'), and any other value keeps both.
    ''' </summary>
    Public Shared Function PartesAlmacen(ByVal Codigo_Almacen As String, ByVal Tipo_Mov_I_S As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "select a.codigo_guia_almacen,a.fecha,b.auxiliar,a.glosa,a.codigo_estado" _
                  & ",e.estado,z.codigo_movimiento,a.numero_documento as nro" _
                  & ",numero_documento=case when c.tipo_movimiento_almacen='01' then 'PE 001-' + cast(a.numero_documento as varchar) when c.tipo_movimiento_almacen='02' then 'PS 001-' + cast(a.numero_documento as varchar) end" _
                  & ",documento=case when d.codigo_documento='001' then 'FT ' + d.documento when d.codigo_documento='002' then 'BV ' + d.documento when d.codigo_documento='003' then 'NC ' + d.documento END" _
                  & ",cantidad=case when a.codigo_estado='05' then 0.0 else sum(z.cantidad) end " _
                  & "from cabecera_kardex a  with(nolock) " _
                  & "left join detalle_kardex z  with(nolock) on a.codigo_empresa=z.codigo_empresa and a.codigo_guia_almacen = z.codigo_guia_almacen And a.codigo_almacen = z.codigo_almacen " _
                  & "left join m_auxiliares b  with(nolock) on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar = b.tipo_auxiliar And a.codigo_auxiliar = b.codigo_auxiliar " _
                  & "left join m_movimiento_almacenes c  with(nolock) on z.codigo_movimiento=c.codigo_movimiento " _
                  & "left join cabecera_documento_caja d  with(nolock) on a.codigo_empresa=d.codigo_empresa and a.codigo_movimiento_caja = d.codigo_movimiento_caja " _
                  & "left join m_estados e  with(nolock) on a.codigo_estado=e.codigo_estado where " _
                  & "a.codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and " _
                  & "a.Codigo_Almacen=@idalmacen and " _
                  & "a.fecha >= '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and a.fecha < '" & Definiciones.MiFecha(Fecha_Fin.Date.AddDays(1)) & "' and "
        If Tipo_Mov_I_S = "I" Then 'Son Partes de Entradas
            Sql = Sql & "c.tipo_movimiento_almacen='01' "
        ElseIf Tipo_Mov_I_S = "S" Then
            Sql = Sql & "c.tipo_movimiento_almacen='02' "
        Else
            ' Keeps the trailing "and" of the base text valid when no movement type is chosen.
            Sql = Sql & "1=1 "
        End If
        ' Every non-aggregated column used in the select list, including those inside the CASE
        ' expressions, must appear here. Adding a selected column means adding it to this list
        ' too.
        Sql = Sql & "group by a.codigo_guia_almacen,a.fecha,b.auxiliar,a.glosa,a.codigo_estado,e.estado,z.codigo_movimiento, c.tipo_movimiento_almacen, a.numero_documento, d.codigo_documento, d.documento"
        Dim Base_de_datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = Base_de_datos.GetSqlStringCommand(Sql)
        ' A Nothing warehouse code is sent as an empty string.
        Base_de_datos.AddInParameter(Comando, "@idalmacen", DbType.String, If(Codigo_Almacen, ""))
        Try
            Return Base_de_datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Compares system stock with a physical count for one inventory and warehouse as of Fecha, and
    ''' returns per-product adjustment quantities. The inner union adds three sources per product.
    ''' The first is kardex movements of Fecha's year up to Fecha (entries positive, exits negative)
    ''' plus the opening balance. The second is opening balances of products with no movements. The
    ''' third is counted quantities from the inventory detail, which feed inventario.
    ''' </summary>
    Public Shared Function Ajuste_Inventario(ByVal Codigo_Inventario As String, ByVal Codigo_Almacen As String, ByVal Flag_Diferecias As Boolean, ByVal Fecha As Date) As DataTable
        Dim Sql As String
        ' Costs are looked up with GETDATE(), so they reflect the current date rather than Fecha.
        ' The dollar cost divides that cost by the current sale exchange rate, and ISNULL turns a
        ' missing result into 0. The unit of measure defaults to '01'.
        Sql = "select codigo_producto,(select producto from productos where codigo_producto=ajuste.codigo_producto) as producto,(select isnull(codigo_unimed,'01') from productos  with(nolock) where codigo_producto=ajuste.codigo_producto) as codigo_unimed,(select isnull(flag_no_kardex,'') from productos  with(nolock) where codigo_producto=ajuste.codigo_producto) as flag_no_kardex,(select IsNull(IDITEM_OBSOLESCENCIA,'') from torberio_faro_reporting.dbo.DATAMART_LOGISTICA_PRODUCTOS With(NoLock) Where codigo_producto=ajuste.codigo_producto) As Vigencia,(select IsNull(TIPO_COMPRA,'') from torberio_faro_reporting.dbo.DATAMART_LOGISTICA_PRODUCTOS With(NoLock) Where codigo_producto=ajuste.codigo_producto) As Tipo_Compra,costo_movimiento =IsNull((select dbo.OBTIENECOSTOFECHA(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ",@idalmacen,GETDATE(),codigo_producto,'01')),0) " _
                & ",costo_movimientod=ISNULL((select dbo.OBTIENECOSTOFECHA(" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ",@idalmacen,GETDATE(),codigo_producto,'01') / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE())),0) " _
                & ",sistema,inventario" _
                & ",tipo_cambio = dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) " _
                & ",ingresos=case when sistema<inventario then inventario-sistema else 0 end" _
                & ",salidas=case when sistema>inventario then sistema-inventario else 0 end " _
                & "from ( " _
                & "select idempresa,codigo_producto,sum(cantidad) as sistema,sum(inventario) as inventario FROM ( " _
                & "SELECT " _
                & "C.IDempresa," _
                & "d.CODIGO_PRODUCTO ,CANTIDAD=SUM(CANTIDAD*CASE WHEN M.ENTRADA_SALIDA='E' THEN 1 ELSE -1 END) +isnull(" _
                & "(SELECT SUM(STOCK_INICIAL) FROM ALMACENES_SALDO_INICIAL_ANIO  with(nolock) WHERE ANIO=" & Fecha.Year & " AND CODIGO_PRODUCTO=d.CODIGO_PRODUCTO AND IDEMPRESA=C.IDEMPRESA AND IDALMACEN=C.IDalmacen AND FECHA_INICIAL<='" & Definiciones.MiFecha(Fecha.Date) & "') ,0) ,0 as inventario " _
                & "FROM DETALLE_KARDEX D with (nolock) " _
                & "left JOIN CABECERA_KARDEX C  with (nolock)  ON C.IDKARDEX=D.IDKARDEX  left join productos p with (nolock) on p.codigo_producto=d.codigo_producto left JOIN ALMACENES_MOVIMIENTOS M  with (nolock)  ON M.IDMOVIMIENTO=c.IDMOVIMIENTO WHERE " _
                & "C.CODIGO_ESTADO NOT IN ('05') AND YEAR(C.FECHA)=" & Fecha.Year & " AND C.FECHA<='" & Definiciones.MiFecha(Fecha.Date) & "' AND C.IDEMPRESA='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND isnull(C.IDALMACEN,'0')=@idalmacen GROUP BY C.IDEMPRESA,d.CODIGO_PRODUCTO ,C.IDalmacen " _
                & "Union All select s.IDempresa,s.codigo_producto,sum(stock_inicial) as cantidad,0 as inventario from ALMACENES_SALDO_INICIAL_ANIO S with (nolock) where s.IDempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'  and isnull(s.codigo_estado,'01')='01' AND ANIO=" & Fecha.Year & " AND IDALMACEN=@idalmacen and fecha_inicial<='" & Definiciones.MiFecha(Fecha.Date) & "' and " _
                & "not exists ( select top 1 codigo_producto from detalle_kardex d  with (nolock) inner join cabecera_kardex c  with (nolock)  on  c.IDKARDEX=d.IDKARDEX  Where C.IDempresa = s.IDEMPRESA And d.codigo_producto = s.codigo_producto AND c.IDALMACEN=s.IDalmacen and c.codigo_estado<>'05' and year(c.fecha)=s.anio and c.fecha<='" & Definiciones.MiFecha(Fecha.Date) & "') " _
                & "group by s.codigo_producto,s.IDempresa,anio,s.IDalmacen " _
                & "Union All " _
                & "select IDempresa,codigo_producto,0 as sistema,sum(cantidad) From ALMACENES_INVENTARIO_CABECERA ax with (nolock) LEFT JOIN ALMACENES_INVENTARIO_DETALLE bx WITH (nolock)  ON ax.IDINVENTARIO=bx.IDINVENTARIO  where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and ax.idinventario=@idinventario and idalmacen=@idalmacen group by idempresa,codigo_producto,idalmacen ) as inv group by idempresa,codigo_producto" _
                & " ) as ajuste"
        ' With the flag set, only products whose counted quantity differs from the system quantity
        ' remain. A product that was neither moved, opened nor counted is absent either way.
        If Flag_Diferecias = True Then Sql = Sql & " where sistema<>inventario"
        Dim Base_de_datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = Base_de_datos.GetSqlStringCommand(Sql)
        ' Nothing codes are sent as empty strings; the same @idalmacen value feeds the movement,
        ' opening-balance and count branches.
        Base_de_datos.AddInParameter(Comando, "@idalmacen", DbType.String, If(Codigo_Almacen, ""))
        Base_de_datos.AddInParameter(Comando, "@idinventario", DbType.String, If(Codigo_Inventario, ""))
        Try
            Comando.CommandTimeout = 100000000
            Return Base_de_datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "Analisis de Partidas"
    ''' <summary>
    ''' Lists detail lines of non-annulled documents with code '008' that carry a non-empty partida,
    ''' dated within a range and belonging to the configured company. Each row adds product
    ''' category, line, subline, unit, warehouse and a 'PS' document label. Because filters on h sit
    ''' in WHERE, lines without a header are dropped.
    ''' </summary>
    Public Shared Function AnalisisPartidas(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Filtro As String) As DataTable
        Dim Sql As String = "select a.codigo_producto " _
            & ",c.producto " _
            & ",d.categoria" _
            & ",e.linea" _
            & ",f.sublinea" _
            & ",tipoproducto" _
            & ",a.partida" _
            & ",partida_nombre" _
            & ",a.costo_movimiento" _
            & ",a.costo_movimientod" _
            & ",a.cantidad " _
            & ",unidad_medida=i.abreviado " _
            & ",almacen " _
            & ",h.fecha " _
            & ",documento='PS '+dbo.formatnum(h.numero_documento,'000000')" _
            & "from detalle_kardex a  with(nolock) " _
            & "left join m_partidas b  with(nolock) " _
            & "on a.partida = b.partida " _
            & "left join productos c  with(nolock) " _
            & "on a.codigo_producto=c.codigo_producto " _
            & "left join familia_categorias d  with(nolock) " _
            & "on c.idcategoria=d.idcategoria " _
            & "left join familia_lineas e  with(nolock) " _
            & "on c.idcategoria=e.idcategoria and c.idlinea=e.idlinea " _
            & "left join familia_sublineas f  with(nolock) " _
            & "on c.idcategoria=f.idcategoria and c.idlinea=f.idlinea and c.idsublinea=f.idsublinea " _
            & "left join tipo_producto g  with(nolock) " _
            & "on c.tipo_producto=g.idtipoproducto " _
            & "left join cabecera_kardex h   with(nolock) " _
            & "on  a.idkardex=h.idkardex " _
            & "left join m_unidadmedida i  with(nolock) " _
            & "on c.codigo_unimed=i.codigo_unimed " _
            & "left join almacenes j  with(nolock) " _
            & "on h.idalmacen = j.idalmacen " _
            & "where " _
            & " h.codigo_estado<>'05' and " _
            & " h.codigo_documento = '008' and " _
            & " isnull(a.partida,'')<>'' and " _
            & " h.fecha between '" & Left(Definiciones.MiFecha(Fecha_Incio), 8) & " ' and '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "'" _
            & " and h.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
            ""
        ' Filtro is appended verbatim after "and", so it must be a complete SQL condition over the
        ' query's aliases; an empty string adds nothing.
        If Filtro <> "" Then
            Sql = Sql & "and " & Filtro & " "
        End If

        Dim Base_de_datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = Base_de_datos.GetSqlStringCommand(Sql)
        Try
            ' The large timeout lets long scans over detalle_kardex finish instead of failing
            ' after the default 30 seconds.
            Comando.CommandTimeout = 100000000
            Return Base_de_datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
