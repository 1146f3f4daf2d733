' Builds and runs read-only SQL Server queries for a cash-closing report and returns their results
' as DataTables through the Enterprise Library SqlDatabase over General.Conexion. Most methods
' take a date range and filter by the company code read from the codigo_empresa app setting. Dates
' become SQL literals through Definiciones.MiFecha, and the end date is moved to 23:59 so that the
' last day's hours fall inside BETWEEN. The methods share no state, each builds its own
' SqlDatabase, and they can be called in any order. Failures during execution are rethrown as a
' plain Exception that holds only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Partial Public Class ConsultasVentasCaja_DAO

#Region "TelviZo20130414"
    ''' <summary>
    ''' Returns one row per document code in the range and skips codigo_estado '05'. The CASE is
    ''' evaluated per group, so rows for code '003' put their summed quantity in cant_dev and every
    ''' other code puts it in cant_vend. Example: code '001' lines summing 10 and code '003' lines
    ''' summing 2 give rows (10, 0.0) and (0.0, 2), so callers add each column across the rows. A
    ''' header with no detail lines adds NULL to its sum through the LEFT JOIN.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Existencias(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "SELECT cant_vend=CASE WHEN a.codigo_documento='003' THEN 0.0 ELSE SUM(b.cantidad) END,cant_dev=CASE WHEN a.codigo_documento='003' THEN SUM(b.cantidad) ELSE 0.0 END FROM cabecera_documento_caja a LEFT JOIN detalle_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja WHERE a.codigo_estado<>'05' AND a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' GROUP BY a.codigo_documento "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Try
            ' The timeout is in seconds. It is set very high so that long ranges are not stopped
            ' by the provider's default limit, and most methods below use the same value.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message survives here. The original exception type and stack trace are
            ' dropped, so callers can only catch a general Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists code '003' headers with their movement rows for payment form '001', skipping state 05,
    ''' and filters on the movement date b.fecha rather than the header date. The WHERE tests
    ''' columns of b, so headers with no matching movement are dropped even though the join is LEFT.
    ''' There is one row per matching movement, with the currency abbreviation taken from m_moneda.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Devolucion_Dinero(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "" 'declaracion de variable
        Sql &= "SELECT a.documento,a.fecha_creacion,c.abreviado as mon,b.importe_total,b.usuario_creacion" 'select
        Sql &= " FROM cabecera_documento_caja a LEFT JOIN movimiento_documento_caja b on a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja" 'from
        Sql &= " LEFT JOIN m_moneda c on a.codigo_moneda=c.codigo_moneda" 'join 
        Sql &= " WHERE a.codigo_documento='003' AND b.codigo_forma_pagoventa='001' AND a.codigo_estado<>05 AND a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'" 'where 
        Sql &= " AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " 'where 
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct codigo_movimiento_caja values for one document code and manual flag.
    ''' The GROUP BY collapses the duplicates the join makes when a header has several movement
    ''' rows.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Documento(ByVal Codigo_Documento As String, ByVal Flag_DocManual As String, ByVal Anulado As Boolean, ByVal Otro_Pago As Boolean, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "" 'declaracion de variable
        Sql &= "SELECT a.codigo_movimiento_caja" 'select
        Sql &= " FROM cabecera_documento_caja a LEFT JOIN movimiento_documento_caja b on a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja" 'from
        ' A header whose flag_docmanual is NULL counts as 'N', so passing "N" matches both an
        ' explicit 'N' and a missing flag.
        Sql &= " WHERE a.codigo_documento=@codigo_documento AND ISNULL(a.flag_docmanual,'N')=@flag_docmanual AND a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'" 'where 
        ' With Otro_Pago the range applies to the movement date, and only movements whose datetime
        ' differs from the header's are kept. The comparison uses the full value, so a payment at
        ' another time on the same day also passes.
        If Otro_Pago Then
            Sql &= " AND a.fecha<>b.fecha AND b.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " 'where 
        Else
            Sql &= " AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " 'where 
        End If

        ' With Anulado only state '05' rows are kept. Without it no state filter is added at all,
        ' so both annulled and other rows are returned. The fragment has no leading space and
        ' relies on the date fragment before it ending with one.
        If Anulado Then
            Sql &= "AND a.codigo_estado='05' "  'where 
        End If

        Sql &= "GROUP BY a.codigo_movimiento_caja " 'group 
        Sql &= "ORDER BY a.codigo_movimiento_caja " 'order
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        ' A Nothing argument becomes an empty string rather than a NULL parameter, because
        ' comparing with = against NULL would match no rows.
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists detail lines whose unit price differs from precio_unitario_real, with no state filter.
    ''' Each line gets a two-letter prefix plus the document number. For example, '001' with flag
    ''' 'S' gives 'FT ' + documento, while any other flag, NULL included, gives 'TF '. Codes other
    ''' than '000' to '003' make the CASE NULL, and with SQL Server's default null concatenation the
    ''' whole documento label is then NULL.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Cambio_Precio(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "" 'declaracion de variable
        Sql &= "SELECT documento=CASE a.codigo_documento WHEN '000' THEN CASE WHEN a.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento,c.abreviado AS mon,b.codigo_producto,b.precio_unitario,b.precio_unitario_real" 'select
        Sql &= " FROM cabecera_documento_caja a LEFT JOIN detalle_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja" 'from
        Sql &= " LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda" 'join
        Sql &= " WHERE b.precio_unitario<>b.precio_unitario_real AND a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'" 'where 
        Sql &= " AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " 'where 
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Dim t As DataTable
        Try
            dbCommand.CommandTimeout = 100000000
            t = db.ExecuteDataSet(dbCommand).Tables(0)
            Return t
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as the price query, but selects lines whose porcentaje_descuento differs
    ''' from porc_descuento_real. The documento label CASE is a copy of the one in the price query.
    ''' </summary>
    Public Shared Function Listar_Cierre_Caja_Cambio_Descuento(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "" 'declaracion de variable
        Sql &= "SELECT documento=CASE a.codigo_documento WHEN '000' THEN CASE WHEN a.flag_docmanual='S' THEN 'GC' ELSE 'TG' END WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento,c.abreviado AS mon,b.codigo_producto,b.porcentaje_descuento,b.porc_descuento_real" 'select
        Sql &= " FROM cabecera_documento_caja a LEFT JOIN detalle_documento_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_movimiento_caja=b.codigo_movimiento_caja" 'from
        Sql &= " LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda" 'join
        Sql &= " WHERE b.porcentaje_descuento<>b.porc_descuento_real AND a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'" 'where 
        Sql &= " AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " 'where 
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Dim t As DataTable
        Try
            dbCommand.CommandTimeout = 100000000
            t = db.ExecuteDataSet(dbCommand).Tables(0)
            Return t
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the payment movements of one cash movement for one client, with column aliases meant
    ''' for display. Callers see the alias [Forma Pagp] exactly as written. There is no As clause,
    ''' so the declared return type is Object even though a DataTable is returned, and callers under
    ''' Option Strict must cast. This query has no company filter and no custom timeout, so the
    ''' provider's default applies.
    ''' </summary>
    Public Shared Function movimientoCuentaCliente(ByVal codigo_mivimiento_caja As Integer, ByVal idCliente As Integer)
        ' Both arguments are Integers joined in as numbers, so this text can only hold digits and
        ' a sign.
        Dim Sql As String = "select mdc.fecha as Fecha,documento as Documento,forma_pagoventa as [Forma Pagp],moneda as Moneda,mdc.importe_total as Importe,mdc.tipo_cambio as TC from movimiento_documento_caja mdc left join m_forma_pagoventa fp on mdc.codigo_forma_pagoventa = fp.codigo_forma_pagoventa left join cabecera_documento_caja cdc on mdc.codigo_movimiento_caja = cdc.codigo_movimiento_caja left join m_moneda m on mdc.codigo_moneda = m.codigo_moneda where  cdc.codigo_auxiliar = " & idCliente & " and cdc.codigo_movimiento_caja = " & codigo_mivimiento_caja
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Dim t As DataTable
        Try
            t = db.ExecuteDataSet(dbCommand).Tables(0)
            Return t
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function CierreCaja_DocEmitidos(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Groups documents not in state '05' by code and by series, which is the first three
        ' characters of documento. It sums importe_total and negates the sum for code '003'.
        ' Example: a series with '001' totalling 500 and '003' totalling 40 gives imp values of
        ' 500 and -40. Codes other than those three get a NULL doc label.
        Dim Sql As String = "select a.codigo_documento,doc=case when a.codigo_documento='001' then 'FT' when a.codigo_documento='002' then 'BV' when a.codigo_documento='003' then 'NC' end,imp=case when a.codigo_documento='003' then sum(a.importe_total)*-1 else sum(a.importe_total) end,substring(a.documento,1,3) as serie from cabecera_documento_caja a where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_estado<>'05' and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' group by a.codigo_documento,substring(a.documento,1,3) order by a.codigo_documento"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        ' These initial instances are replaced before they are used.
        Dim dt As New DataTable
        Dim dc As New DataColumn

        Try
            dt = db.ExecuteDataSet(dbCommand).Tables(0)
            ' Two string columns are added to the fetched table for the highest and lowest
            ' document numbers. AcceptChanges here and again after the loop leaves every row
            ' Unchanged, so the returned table carries no pending edits.
            dc = New DataColumn
            dc.DataType = Type.GetType("System.String")
            dc.ColumnName = "numero_mayor"
            dt.Columns.Add(dc)

            dc = New DataColumn
            dc.DataType = Type.GetType("System.String")
            dc.ColumnName = "numero_menor"
            dt.Columns.Add(dc)
            dt.AcceptChanges()
            Dim s1, s2 As String
            Dim ds1, ds2 As String
            Dim sqlbc1, sqlbc2 As System.Data.Common.DbCommand
            Dim dr1, dr2 As System.Data.Common.DbDataReader
            s1 = ""
            s2 = ""
            Dim r As DataRow
            For Each r In dt.Rows
                ds1 = ""
                ds2 = ""
                ' For each code and series, two TOP 1 queries take characters 5 to 11 of
                ' documento. They sort descending for numero_mayor and ascending for numero_menor.
                ' The sort is on text, so it matches numeric order only when numbers have the same
                ' width: '0000123' sorts above '0000099', but an unpadded '99' would sort above
                ' '123'. Unlike the grouping query, these lookups do not skip state '05', so those
                ' documents can also set the range.
                s1 = "select top 1 substring(a.documento,5,7) as numero from cabecera_documento_caja a where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and " & "a.codigo_documento='" & r("codigo_documento") & "' and substring(a.documento,1,3)='" & r("serie") & "' and " & "a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & "order by substring(a.documento,5,7) desc"
                s2 = "select top 1 substring(a.documento,5,7) as numero from cabecera_documento_caja a where a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and " & "a.codigo_documento='" & r("codigo_documento") & "' and substring(a.documento,1,3)='" & r("serie") & "' and " & "a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & "order by substring(a.documento,5,7) asc"
                sqlbc1 = db.GetSqlStringCommand(s1)
                sqlbc2 = db.GetSqlStringCommand(s2)
                ' Each reader is closed in Finally even if reading fails, and this happens before
                ' the second query runs.
                dr1 = db.ExecuteReader(sqlbc1)
                Try
                    If dr1.HasRows Then
                        Do While dr1.Read
                            ' TOP 1 yields at most one row, so the loop assigns at most once. A
                            ' DBNull value or an empty result leaves the value as "", which is
                            ' reset at the start of each row.
                            ds1 = IIf(IsDBNull(dr1("numero")), "", dr1("numero"))
                        Loop
                    End If
                Finally
                    dr1.Close()
                End Try
                dr2 = db.ExecuteReader(sqlbc2)
                Try
                    If dr2.HasRows Then
                        Do While dr2.Read
                            ds2 = IIf(IsDBNull(dr2("numero")), "", dr2("numero"))
                        Loop
                    End If
                Finally
                    dr2.Close()
                End Try
                r("numero_mayor") = ds1
                r("numero_menor") = ds2

            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums subtotal, IGV and total per client from cabecera_documento, skipping state '05', and
    ''' negates amounts for codes '003', '004' and '026'. Example: a client with a 100 total under
    ''' another code and a 30 total under '003' gets a Total of 70. There is no codigo_empresa
    ''' filter here, and clients are ordered by name. ISNULL keeps codigo_sunat from ever being
    ''' NULL.
    ''' </summary>
    Public Shared Function ListaVentasXCliente(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' Style 112 turns fecha_documento into yyyymmdd text, and each bound is the first eight
        ' characters of MiFecha's result. The match therefore needs MiFecha to begin with that
        ' same form. Comparing whole-day strings already includes the full last day without the
        ' 23:59 step.
        Dim Sql As String = "select c.identidad as 'Tipo Doc.', " _
                           & "b.numero_identidad as 'Nro. Ident.', " _
                            & "b.persona as Cliente, " _
                                       & "ISNULL(c.codigo_sunat,'') AS codigo_sunat," _
                                       & "sum( CASE " _
                                       & "WHEN CODIGO_DOCUMENTO = '003'" _
                                       & " OR CODIGO_DOCUMENTO = '004'" _
                                       & " OR CODIGO_DOCUMENTO = '026'" _
                                       & " THEN (a.importe_subtotal)*-1" _
                                       & " ELSE a.importe_subtotal" _
                                       & " END) as SubTotal," _
                                       & " sum( CASE " _
                                       & "WHEN CODIGO_DOCUMENTO = '003'" _
                                       & " OR CODIGO_DOCUMENTO = '004'" _
                                       & " OR CODIGO_DOCUMENTO = '026'" _
                                       & " THEN (a.importe_igv)*-1" _
                                       & " ELSE a.importe_igv" _
                                       & " END) as Igv," _
                                       & " sum( CASE " _
                                       & "WHEN CODIGO_DOCUMENTO = '003'" _
                                       & " OR CODIGO_DOCUMENTO = '004'" _
                                       & " OR CODIGO_DOCUMENTO = '026'" _
                                       & " THEN (a.importe_total)*-1" _
                                       & " ELSE a.importe_total" _
                                       & " END) as Total" _
                                       & " from cabecera_documento a" _
                                       & " left join m_personas b" _
                                       & " on a.idpersona = b.idpersona" _
                                       & " left join m_tipo_identidad c" _
                                       & " on b.tipo_identidad = c.tipo_identidad" _
                                       & " where a.codigo_estado <> '05'" _
                                       & " and convert(varchar(10),a.fecha_documento,112) between '" & Left(Definiciones.MiFecha(Fecha_Incio), 8) & "'" _
                                       & " and '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "'" _
                                       & " group by c.identidad, b.numero_identidad, b.persona, c.codigo_sunat" _
                                       & " order by b.persona"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
