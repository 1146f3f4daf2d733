' Reads point-of-sale sales documents for the company code taken from the "codigo_empresa" app
' setting, or an empty string if the setting is missing. Each shared function builds SQL text,
' opens a SqlDatabase on BusinessEntities.General.Conexion, and binds @codigo_empresa plus date
' bounds produced by MiFecha as AnsiString parameters. Each returns the first table of the result.
' Movimiento_VentasReg also runs three queries and pivots per-document payment lines into one
' decimal column per active payment method. Any failure is rethrown as a plain Exception that
' keeps only the original message.
#Region "Imports"

Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

#End Region


Partial Public Class ConsultasVentasCaja_DAO

#Region "Listar"

#Region "Listado"

    ''' <summary>
    ''' Returns one row per document dated on the given day, then adds a decimal column for each
    ''' active payment method and fills it from that document's payment lines.
    ''' </summary>
    Public Shared Function Movimiento_VentasReg(ByVal Fecha As Date) As DataTable
        ' The CASE prefixes document codes 001, 002 and 003 with FT, BV and NC; any other code
        ' yields NULL because there is no ELSE. Total is forced to 0.0 for state '05', and the
        ' fill loop below uses that to skip the row.
        Dim sql As String = "select a.codigo_movimiento_caja,Documento=case when a.codigo_documento='001' then 'FT ' + a.documento " & _
        "when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END," & _
        "Total=case when a.codigo_estado='05' then 0.0 else a.importe_total end,a.tipo_cambio as  [T.C.] " & _
        "from cabecera_documento_caja a " & _
        "where a.codigo_empresa=@codigo_empresa and " & _
        "a.fecha between @fecha_inicio and @fecha_fin "


        ' This query has no date filter, so it loads every payment line of the company except
        ' method '000'. Lines are matched to header rows later, in memory, by
        ' codigo_movimiento_caja.
        Dim _sql_det_mov As String = "select a.codigo_movimiento_caja,a.codigo_forma_pagoventa,a.codigo_moneda,a.importe_total,a.tipo_cambio " & _
        "from movimiento_documento_caja a " & _
        "where a.codigo_empresa=@codigo_empresa and a.codigo_forma_pagoventa<>'000' "

        ' Lists active ('01') payment methods other than '000' in code order, and this order fixes
        ' the order of the columns appended to Dt.
        Dim _sql As String = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa with (nolock)" & _
            " where codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "

        Dim Db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(sql)
        Dim _Cmd_det_mov As DbCommand = Db.GetSqlStringCommand(_sql_det_mov)
        Dim _Cmd As DbCommand = Db.GetSqlStringCommand(_sql)

        Db.AddInParameter(Cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        Db.AddInParameter(Cmd, "@fecha_inicio", DbType.AnsiString, MiFecha(Fecha.Date))
        ' The bounds run from midnight to 23:59 of Fecha's own day, whatever time of day Fecha
        ' carries.
        Db.AddInParameter(Cmd, "@fecha_fin", DbType.AnsiString, MiFecha(Fecha.Date.AddHours(23).AddMinutes(59)))
        ' Only the header and detail commands take the company parameter; the payment-method query
        ' has none.
        Db.AddInParameter(_Cmd_det_mov, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))

        Dim Dt As New DataTable
        Dim _Dt_det_mov As New DataTable
        Dim _Dt As New DataTable

        ' This one variable is reassigned to a fresh DataColumn before each Add, so no column
        ' object is shared between columns.
        Dim column As New DataColumn

        Try
            Dt = Db.ExecuteDataSet(Cmd).Tables(0)
            _Dt_det_mov = Db.ExecuteDataSet(_Cmd_det_mov).Tables(0)
            _Dt = Db.ExecuteDataSet(_Cmd).Tables(0)

            For Each dr As DataRow In _Dt.Rows

                ' Method '001' gets three columns: "001" holds the total in currency '01' terms,
                ' "001_S" holds currency '01' amounts and "001_D" holds currency '02' amounts
                ' unconverted.
                If dr("codigo_forma_pagoventa") = "001" Then
                    column = New DataColumn
                    column.DataType = System.Type.GetType("System.Decimal")
                    column.ColumnName = dr("codigo_forma_pagoventa")
                    Dt.Columns.Add(column)


                    column = New DataColumn
                    column.DataType = System.Type.GetType("System.Decimal")
                    column.ColumnName = "001_S"
                    Dt.Columns.Add(column)

                    column = New DataColumn
                    column.DataType = System.Type.GetType("System.Decimal")
                    column.ColumnName = "001_D"
                    Dt.Columns.Add(column)
                Else
                    column = New DataColumn
                    column.DataType = System.Type.GetType("System.Decimal")
                    column.ColumnName = dr("codigo_forma_pagoventa")
                    ' Namespace carries the display label: abreviado if it is non-null and
                    ' non-empty, otherwise the full forma_pagoventa name.
                    If Not IsDBNull(dr("abreviado")) AndAlso dr("abreviado") <> "" Then
                        column.Namespace = dr("abreviado")
                    Else
                        column.Namespace = dr("forma_pagoventa")
                    End If

                    Dt.Columns.Add(column)
                End If


            Next

            ' Every added column starts as DBNull in all existing rows until a matching payment
            ' line is summed into it.
            Dt.AcceptChanges()


            For Each r As DataRow In Dt.Rows
                ' Rows whose Total is 0 skip the fill, so annulled documents and zero-total
                ' documents keep DBNull in every payment column.
                If r("Total") <> 0.0 Then

                    ' The filter is built by concatenating the row's movement code between single
                    ' quotes.
                    Dim rw() As DataRow = _Dt_det_mov.Select("codigo_movimiento_caja='" & r("codigo_movimiento_caja") & "' ")

                    For Each x As DataRow In rw

                        ' Currency '01' amounts are added as they are. Currency '02' amounts are
                        ' converted with the line's tipo_cambio into "001" but kept raw in
                        ' "001_D". For example, a line of 10 in currency '02' at 3.5 adds 35 to
                        ' "001" and 10 to "001_D". Lines in any other currency add nothing.
                        If x("codigo_forma_pagoventa") = "001" And x("codigo_moneda") = "01" Then
                            ' A DBNull cell counts as 0.0, so the first matching line starts the
                            ' running sum and later lines accumulate onto it.
                            r("" & x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(r("" & x("codigo_forma_pagoventa") & "")), 0.0, r("" & x("codigo_forma_pagoventa") & "")) + x("importe_total")
                            r("001_S") = IIf(IsDBNull(r("001_S")), 0.0, r("001_S")) + x("importe_total")

                        ElseIf x("codigo_forma_pagoventa") = "001" And x("codigo_moneda") = "02" Then
                            r("" & x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(r("" & x("codigo_forma_pagoventa") & "")), 0.0, r("" & x("codigo_forma_pagoventa") & "")) + (x("importe_total") * x("tipo_cambio"))
                            r("001_D") = IIf(IsDBNull(r("001_D")), 0.0, r("001_D")) + (x("importe_total"))
                        Else

                            ' Looks for a column named with the line's method code. A method with
                            ' no column, such as one not active in m_forma_pagoventa, matches
                            ' nothing and its amount is dropped. Exit For stops at the first
                            ' match.
                            For Each c As DataColumn In Dt.Columns
                                If x("codigo_forma_pagoventa") = c.ColumnName And x("codigo_moneda") = "01" Then
                                    r("" & x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(r("" & x("codigo_forma_pagoventa") & "")), 0.0, r("" & x("codigo_forma_pagoventa") & "")) + x("importe_total")
                                    Exit For
                                ElseIf x("codigo_forma_pagoventa") = c.ColumnName And x("codigo_moneda") = "02" Then
                                    r("" & x("codigo_forma_pagoventa") & "") = IIf(IsDBNull(r("" & x("codigo_forma_pagoventa") & "")), 0.0, r("" & x("codigo_forma_pagoventa") & "")) + (x("importe_total") * x("tipo_cambio"))
                                    Exit For
                                End If
                            Next

                        End If

                    Next

                End If

            Next
            ' Commits the filled amounts so the returned table carries no pending row changes.
            Dt.AcceptChanges()

            Return Dt


        Catch ex As Exception
            ' Only the message survives; the original exception type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists discounted detail lines (porcentaje_descuento not 0) of documents not in state '05',
    ''' with customer and product names. Because the WHERE tests b.codigo_estado, lines with no
    ''' matching header are dropped despite the left join.
    ''' </summary>
    Public Shared Function DescuentosReg(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim sql As String = "select b.fecha,Documento=case when b.codigo_documento='001' then 'FT ' + b.documento " & _
        "when b.codigo_documento='002' then 'BV ' + b.documento when b.codigo_documento='003' then 'NC ' + b.documento END," & _
        "a.codigo_producto, a.porc_descuento_real, a.porcentaje_descuento, c.auxiliar, d.producto,a.glosa_descuento " & _
        "from detalle_documento_caja a " & _
        "left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja " & _
        "left join m_auxiliares c on a.codigo_empresa=c.codigo_empresa and b.tipo_auxiliar=c.tipo_auxiliar and b.codigo_auxiliar=c.codigo_auxiliar " & _
        "left join m_productos d on a.codigo_empresa=d.codigo_empresa and a.codigo_producto=d.codigo_producto " & _
        "where a.codigo_empresa=@codigo_empresa and b.codigo_estado<>'05' and a.porcentaje_descuento<>0.0 and a.fecha_creacion >= @fecha_inicio and a.fecha_creacion < @fecha_fin "

        Dim Db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(sql)

        Db.AddInParameter(Cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        Db.AddInParameter(Cmd, "@fecha_inicio", DbType.AnsiString, MiFecha(Fecha_Incio.Date))
        ' The range is half-open: from midnight of Fecha_Incio up to, but excluding, midnight
        ' after Fecha_Fin. A range from the 1st to the 3rd therefore covers every creation time
        ' through the end of the 3rd.
        Db.AddInParameter(Cmd, "@fecha_fin", DbType.AnsiString, MiFecha(Fecha_Fin.Date.AddDays(1)))

        Try
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists credit notes (document '003') with customer, currency abbreviation and state name. A
    ''' correlated subquery builds the FT/BV/NC label of the referenced document from
    ''' codigo_movimiento_caja_ref.
    ''' </summary>
    Public Shared Function NotasCredito(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Opcion As Integer) As DataTable

        Dim sql As String = "select a.codigo_movimiento_caja,a.fecha,('NC ' + a.documento) as Documento,b.auxiliar,c.abreviado as [Mon.]," & _
                            "importe_total=case when a.codigo_estado='05' then 0.0 else a.importe_total end," & _
                            "(select Documento=case when z.codigo_documento='001' then 'FT ' + z.documento " & _
                            "when z.codigo_documento='002' then 'BV ' + z.documento when z.codigo_documento='003' then 'NC ' + z.documento END" & _
                            " from cabecera_documento_caja z where a.codigo_empresa=z.codigo_empresa and a.codigo_movimiento_caja_ref=z.codigo_movimiento_caja ) as [Doc.Ref.]," & _
                            "a.tipo_cambio, flag_otrolocal, a.flag_docmanual, d.estado, a.usuario_creacion, a.maquina_creacion" & _
                            " from cabecera_documento_caja a" & _
                            " left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa" & _
                            " and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar" & _
                            " left join m_moneda c on a.codigo_moneda=c.codigo_moneda" & _
                            " left join m_estados d on a.codigo_estado=d.codigo_estado" & _
                            " where a.codigo_empresa=@codigo_empresa and a.codigo_documento='003' "

        ' The date filter is appended only when neither date equals Nothing, which is Date's
        ' default value. Both date parameters are still bound below even when the text does not
        ' use them.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            sql = sql & "and a.fecha between @fecha_inicio and @fecha_fin "
        End If

        ' Opcion 1 excludes state '05', 2 keeps only '01', and 3 keeps '14' or '12'. Any other
        ' value adds no state filter.
        If Opcion = 1 Then ' doumentos vigentes
            sql = sql & "and a.codigo_estado<>'05'"
        ElseIf Opcion = 2 Then
            sql = sql & "and a.codigo_estado='01'"
        ElseIf Opcion = 3 Then
            sql = sql & "and (a.codigo_estado='14' or a.codigo_estado='12')"
        End If

        Dim Db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(sql)

        Db.AddInParameter(Cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        Db.AddInParameter(Cmd, "@fecha_inicio", DbType.AnsiString, MiFecha(Fecha_Incio.Date))
        Db.AddInParameter(Cmd, "@fecha_fin", DbType.AnsiString, MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per document not in state '05' created in the range. For credit notes
    ''' ('003'), imp and the summed detail cantidad are negated so that totals over the rows net
    ''' them out. Grouping by movement code lets sum(b.cantidad) add up each document's detail
    ''' lines. A document with no detail lines gets NULL cantidad.
    ''' </summary>
    Public Shared Function VentasDia(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim sql As String = "select imp=case when a.codigo_documento='003' then - a.importe_total else a.importe_total end,cantidad=case when a.codigo_documento='003' then - sum(b.cantidad) else sum(b.cantidad) end,a.fecha_creacion as fecha " & _
        "from cabecera_documento_caja a left join detalle_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja " & _
        "where a.codigo_empresa=@codigo_empresa and a.codigo_estado<>'05' and a.fecha_creacion >= @fecha_inicio and a.fecha_creacion < @fecha_fin group by a.codigo_movimiento_caja,a.fecha_creacion,a.codigo_documento,case when a.codigo_documento='003' then - a.importe_total else a.importe_total end "

        Dim Db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(sql)

        Db.AddInParameter(Cmd, "@codigo_empresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("codigo_empresa"), String.Empty))
        Db.AddInParameter(Cmd, "@fecha_inicio", DbType.AnsiString, MiFecha(Fecha_Incio.Date))
        ' Uses the same half-open range as DescuentosReg, so the whole of Fecha_Fin's day is
        ' included.
        Db.AddInParameter(Cmd, "@fecha_fin", DbType.AnsiString, MiFecha(Fecha_Fin.Date.AddDays(1)))

        Try
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#End Region

End Class
