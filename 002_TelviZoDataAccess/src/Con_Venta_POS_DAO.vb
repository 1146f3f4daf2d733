Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
''' <summary>
''' Runs read-only sales reports for the point of sale against SQL Server: a product ranking, a
''' customer ranking, one customer's documents, and a line-level analysis. Each method builds its
''' SQL text, opens its own SqlDatabase from General.Conexion, and binds the company code from
''' appSettings and a date range as text parameters. The methods share no state and can be called in
''' any order. Each method returns the first table of the result set, and each turns a failure into
''' a plain Exception that keeps only the message. Listar_Ranking_Clientes and
''' Listar_Ranking_Clientes_Detallado work as a pair: a codigo_auxiliar from the first query's rows
''' can be passed to the second.
''' </summary>
Public Class Con_Venta_POS_DAO

#Region "Ranking Ventas"

    ''' <summary>
    ''' Ranks products sold between the two dates by net amount or net quantity, with category,
    ''' brand and stock columns, and adds a 1-based "indice" column holding each row's rank.
    ''' </summary>
    Public Shared Function Listar_Ranking_Ventas(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal Top As Integer, ByVal Importe_Cantidad As String, ByVal Asc_Desc As String) As DataTable

        ' Ordering falls back rather than failing: any Importe_Cantidad other than "I" sorts by
        ' cantidad, and any Asc_Desc other than "A" sorts DESC, so ("C","X") yields "ORDER BY
        ' cantidad DESC". HAVING drops products whose net quantity is not above zero, so a product
        ' sold 2 and returned 2 is left out. The WHERE tests on i.* discard lines with no matching
        ' header, because NULL fails those tests. h.stock_fecha is a GROUP BY column, so a product
        ' gets one row for each distinct stock value it joins to.
        Dim Sql As String

        ' Top is concatenated into the text and cannot be a parameter. Lines on documents with
        ' code '003' are negated, so returns offset sales. As a worked number, 3 units at 50 with
        ' 10% off give dscto 3 * (0.10 * 50) = 15, or -15 on a '003' document.
        Sql = "SELECT TOP " & Top & " " & _
                  "a.codigo_producto,b.producto," & _
                  "ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras," & _
                  "ISNULL(b.codigo_generico,'NO DEFINIDO') AS codigo_generico," & _
                  "SUM(a.cantidad * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS cantidad," & _
                  "SUM(a.importe_total * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total," & _
                  "SUM(a.cantidad * ((a.porcentaje_descuento/100) * a.precio_unitario) * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END) AS dscto," & _
                  "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria," & _
                  "ISNULL(d.linea,'SIN LINEA') AS linea," & _
                  "ISNULL(e.marca,'SIN MARCA') AS marca," & _
                  "ISNULL(f.temporada,'SIN TEMPORADA') AS temporada," & _
                  "ISNULL(h.stock_fecha,0.0) AS stock_fecha," & _
                  "ISNULL(j.generico,'NO DEFINIDO') AS generico " & _
              "FROM detalle_documento_caja a " & _
              "LEFT JOIN m_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto " & _
              "LEFT JOIN m_familia_categorias c ON b.codigo_categoria=c.codigo_categoria " & _
              "LEFT JOIN m_familia_lineas d ON b.codigo_linea=d.codigo_linea AND b.codigo_categoria=d.codigo_categoria " & _
              "LEFT JOIN m_marcas e ON b.codigo_marca=e.codigo_marca " & _
              "LEFT JOIN m_temporadas f ON b.codigotemporada=f.codigotemporada " & _
              "LEFT JOIN m_parametro_puntoventa g ON a.codigo_empresa=g.codigo_empresa " & _
              "LEFT JOIN saldos_almacen h ON a.codigo_empresa=h.codigo_empresa AND g.codigo_almacen=h.codigo_almacen AND a.codigo_producto=h.codigo_producto " & _
              "LEFT JOIN cabecera_documento_caja i ON a.codigo_empresa=i.codigo_empresa AND a.codigo_movimiento_caja=i.codigo_movimiento_caja " & _
              "LEFT JOIN m_generico_productos j ON a.codigo_empresa=j.codigo_empresa AND b.codigo_generico=j.codigo_generico " & _
              "WHERE a.codigo_empresa=@codigo_empresa AND " & _
              "i.codigo_estado<>'05' AND " & _
              "i.fecha BETWEEN @fecha_inicio AND @fecha_fin " & _
              "GROUP BY a.codigo_producto,b.producto,h.stock_fecha,c.categoria,d.linea,e.marca,f.temporada," & _
              "b.codigo_generico,j.generico,b.codigo_barras " & _
              "HAVING SUM(a.cantidad * CASE WHEN i.codigo_documento='003' THEN -1 ELSE 1 END)>0 " & _
              "ORDER BY " & IIf(Importe_Cantidad = "I", "importe_total", "cantidad") & " " & IIf(Asc_Desc = "A", "ASC", "DESC") & ""


        ' Each call builds its own SqlDatabase, so nothing is shared between calls.
        Dim Database As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = Database.GetSqlStringCommand(Sql)
        ' Every query is limited to the company code read from the appSettings key codigo_empresa.
        Database.AddInParameter(comando, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa"))
        ' Both bounds are sent as text from Definiciones.MiFecha rather than as date parameters.
        ' Fecha_Inicio.Date drops any time part, so the range starts at midnight.
        Database.AddInParameter(comando, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Inicio.Date))
        ' The range ends at 23:59 of Fecha_Fin, so the last day is covered up to that minute.
        Database.AddInParameter(comando, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Dim dt As New DataTable
        ' This placeholder column is replaced before use.
        Dim col As New DataColumn
        Dim count As Integer = 0
        Try
            ' CommandTimeout is in seconds, so 100000000 allows over three years (about 1157 days)
            ' before the command times out.
            comando.CommandTimeout = 100000000
            ' Tables(0) is the single result set of the SELECT.
            dt = Database.ExecuteDataSet(comando).Tables(0)

            col = New DataColumn()
            col.DataType = System.Type.GetType("System.Int32")
            col.ColumnName = "indice"
            ' The new column is NULL in every row until the loop below fills it.
            dt.Columns.Add(col)
            ' AcceptChanges after adding the column and again after numbering leaves every row
            ' Unchanged rather than Modified.
            dt.AcceptChanges()


            ' Numbering follows the ORDER BY row order, so indice 1 is the first-ranked product.
            For Each item As DataRow In dt.Rows
                count = count + 1
                item("indice") = count

            Next
            dt.AcceptChanges()
            Return dt

        Catch ex As Exception
            ' Callers receive a plain Exception with the original message only, not the original
            ' exception type.
            Throw New Exception(ex.Message)
        End Try
       
    End Function

    ''' <summary>
    ''' Totals per customer for the range, with code '003' documents subtracted, sorted by amount,
    ''' highest first.
    ''' </summary>
    Public Shared Function Listar_Ranking_Clientes(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim Sql As String
        ' Only documents with tipo_auxiliar '01' and codigo_auxiliar above zero are counted.
        ' imp_xCobrar is the signed total minus the signed amount on account, with NULL counted as
        ' 0. Total 200 and acuenta 50 give 150. A '003' document with total 80 and NULL acuenta
        ' gives -80, because NULL * -1 stays NULL and ISNULL then makes it 0. ubicacion_geografica
        ' is NULL unless the ubigeo matches one of the two prefixes and has tipo_ubigeo 3. NOLOCK
        ' reads take no shared locks, so uncommitted rows can be included.
        Sql = "SELECT " & _
              "a.codigo_auxiliar,b.auxiliar,c.identidad,b.numero_identidad,ISNULL(b.flag_madre,'N') AS flag_madre,d.ubicacion_geografica,b.direccion,b.telefono," & _
              "b.email1," & _
              "SUM(a.importe_total * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total," & _
              "SUM((importe_total * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END)-ISNULL(importe_acuenta * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END,0)) AS imp_xCobrar " & _
              "FROM cabecera_documento_caja a with (nolock) " & _
              "LEFT JOIN m_auxiliares b with (nolock) ON a.codigo_empresa=b.codigo_empresa AND a.tipo_auxiliar=b.tipo_auxiliar AND a.codigo_auxiliar=b.codigo_auxiliar " & _
              "LEFT JOIN m_tipo_identidad c with (nolock) ON a.codigo_empresa=c.codigo_empresa AND b.tipo_identidad=c.tipo_identidad " & _
              "LEFT JOIN m_ubicacion_geografica d with (nolock) ON b.codigo_ubigeo=d.codigo_ubigeo AND (d.codigo_ubigeo_real like '1501%' OR d.codigo_ubigeo_real like '0701%') AND d.tipo_ubigeo=3 " & _
              "WHERE a.codigo_empresa=@codigo_empresa AND " & _
              "a.codigo_auxiliar>0 AND a.tipo_auxiliar='01' AND a.codigo_estado<>'05' AND " & _
              "a.fecha BETWEEN @fecha_inicio AND @fecha_fin " & _
              "GROUP BY a.codigo_auxiliar,b.auxiliar,c.identidad,b.numero_identidad,b.direccion,b.telefono,b.email1,b.flag_madre,d.ubicacion_geografica " & _
              "ORDER BY importe_total DESC "


        Dim Database As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = Database.GetSqlStringCommand(Sql)
        ' This method uses the same company and date binding as the product ranking.
        Database.AddInParameter(comando, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa"))
        Database.AddInParameter(comando, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Inicio.Date))
        ' As in the other methods, the end bound is Fecha_Fin at 23:59.
        Database.AddInParameter(comando, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            comando.CommandTimeout = 100000000
            ' Rows arrive already sorted by the SQL and are not post-processed.
            Return Database.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists one customer's documents in the range, newest first, with amounts negated on '003'
    ''' documents.
    ''' </summary>
    Public Shared Function Listar_Ranking_Clientes_Detallado(ByVal Codigo_Auxiliar As Integer, ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim Sql As String
        ' The documento label joins a two-letter prefix, chosen by codigo_documento and
        ' flag_docmanual, to the document number. For example, '001' with flag 'S' gives "FT "
        ' followed by the number. A code outside '000' to '003' makes the CASE NULL, and NULL +
        ' text is NULL, so the label is NULL. Style 108 renders fecha_creacion as hh:mi:ss. Rows
        ' with the same fecha come back in no fixed order.
        Sql = "SELECT " & _
              "a.codigo_movimiento_caja,a.fecha,b.abreviado AS mon,(a.importe_total * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_total,c.estado," & _
              "(a.total_afecto * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS total_afecto," & _
              "(a.total_inafecto * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS total_inafecto," & _
              "(a.importe_impuesto * CASE WHEN a.codigo_documento='003' THEN -1 ELSE 1 END) AS importe_impuesto,a.codigo_estado," & _
              "documento=CASE a.codigo_documento WHEN '000' THEN CASE WHEN a.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' + " & _
              " a.documento,CONVERT(VARCHAR,a.fecha_creacion,108) AS hora," & _
              "ISNULL(a.idauditoria,0) AS idauditoria " & _
              "FROM cabecera_documento_caja a " & _
              "LEFT JOIN m_moneda b ON a.codigo_moneda=b.codigo_moneda " & _
              "LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado " & _
              "WHERE a.codigo_empresa=@codigo_empresa AND " & _
              "a.codigo_auxiliar=@codigo_auxiliar AND a.tipo_auxiliar='01' AND a.codigo_estado<>'05' AND " & _
              "a.fecha BETWEEN @fecha_inicio AND @fecha_fin " & _
              "ORDER BY a.fecha DESC"

        Dim Database As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = Database.GetSqlStringCommand(Sql)
        ' This is scoped to the same company as the customer ranking, so codes taken from that
        ' ranking match here.
        Database.AddInParameter(comando, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa"))
        ' The integer code is sent as text and compared against a.codigo_auxiliar.
        Database.AddInParameter(comando, "@codigo_auxiliar", DbType.AnsiString, CStr(Codigo_Auxiliar))
        Database.AddInParameter(comando, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Inicio.Date))
        ' The end bound is 23:59 of Fecha_Fin, the same as in the ranking, so the detail rows
        ' cover the same documents.
        Database.AddInParameter(comando, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            comando.CommandTimeout = 100000000
            ' This returns the header rows only. Line detail is not joined.
            Return Database.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per sale line with signed quantity and amount for analysis. There is no
    ''' ORDER BY, so row order is not fixed.
    ''' </summary>
    Public Shared Function Listar_Analisis_Ventas(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim Sql As String
        ' Each sale line is its own row, with no grouping, so a product sold on three documents
        ' appears three times. The signs match the ranking queries, so summing cantidad here for a
        ' product gives the ranking's net quantity. The WHERE tests on j.* leave out lines whose
        ' header is missing. The documento label uses the same CASE as the detailed customer
        ' query, so unknown codes give NULL.
        Sql = "SELECT " & _
       "j.fecha,a.codigo_producto,b.producto,b.codigo_generico,c.categoria,d.linea,e.vendedor,f.temporada, g.marca, h.modelo, i.sublinea,k.auxiliar," & _
       "documento=CASE j.codigo_documento WHEN '000' THEN CASE WHEN j.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN j.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN j.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN j.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  j.documento," & _
       "cantidad=CASE WHEN j.codigo_documento='003' THEN a.cantidad*-1 ELSE a.cantidad END,importe_total=CASE WHEN j.codigo_documento='003' THEN a.importe_total*-1 ELSE a.importe_total END " & _
       "from detalle_documento_caja a " & _
       "left join m_productos b on a.codigo_empresa=b.codigo_empresa and a.codigo_producto=b.codigo_producto " & _
       "left join m_familia_categorias c on b.codigo_categoria=c.codigo_categoria " & _
       "left join m_familia_lineas d on b.codigo_categoria=d.codigo_categoria and b.codigo_linea=d.codigo_linea " & _
       "LEFT JOIN m_vendedores e on a.codigo_empresa=e.codigo_empresa and a.codigo_vendedor=e.codigo_vendedor " & _
       "LEFT JOIN m_temporadas f on b.codigotemporada=f.codigotemporada " & _
       "LEFT JOIN m_marcas g on b.codigo_marca=g.codigo_marca " & _
       "LEFT JOIN m_modelos h on b.codigo_modelo=h.codigo_modelo " & _
       "LEFT JOIN m_familia_sublineas i on b.codigo_categoria=i.codigo_categoria and b.codigo_linea=i.codigo_linea and  b.codigo_sublinea=i.codigo_sublinea " & _
       "LEFT JOIN cabecera_documento_caja j on a.codigo_empresa=j.codigo_empresa and a.codigo_movimiento_caja=j.codigo_movimiento_caja " & _
       "LEFT JOIN m_auxiliares k ON j.codigo_empresa=k.codigo_empresa AND j.tipo_auxiliar=k.tipo_auxiliar AND j.codigo_auxiliar=k.codigo_auxiliar " & _
       "WHERE a.codigo_empresa=@codigo_empresa and j.codigo_estado<>'05' and j.fecha between @fecha_inicio and @fecha_fin "


        Dim Database As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = Database.GetSqlStringCommand(Sql)
        ' Scoping by company and date is identical to the other three queries, so the results can
        ' be compared across reports.
        Database.AddInParameter(comando, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa"))
        Database.AddInParameter(comando, "@fecha_inicio", DbType.AnsiString, Definiciones.MiFecha(Fecha_Inicio.Date))
        Database.AddInParameter(comando, "@fecha_fin", DbType.AnsiString, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            comando.CommandTimeout = 100000000
            ' With no ORDER BY, callers that need a stable order must sort the returned table
            ' themselves.
            Return Database.ExecuteDataSet(comando).Tables(0)

        Catch ex As Exception
            ' Errors surface the same way as in the other methods, as a plain Exception with the
            ' message.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
