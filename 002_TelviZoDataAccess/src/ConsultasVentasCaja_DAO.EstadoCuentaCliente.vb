Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Partial Public Class ConsultasVentasCaja_DAO

    ''' <summary>
    ''' Builds an account statement for one client between two dates: rows of cash documents with
    ''' their amounts, plus one decimal column for each active payment form holding what was paid
    ''' with it. Two TOP 1 queries first find the lowest and highest movement ids of the client's
    ''' documents in the range, and those bounds limit the payment query. Payment rows of form '000'
    ''' are folded into the '001' row of the same movement and then removed. Columns are then
    ''' created from the payment form list, and each document row is filled from its payments. The
    ''' bank filter applies only when both bank arguments are non-empty, and then to the bound
    ''' queries and the document query alike.
    ''' </summary>
    Public Shared Function estadoCuentaCliente(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal idcliente As Integer, filtro As String) As DataTable
        ' Inicio and Fin bound the movement ids whose payments query2 reads later.
        Dim Inicio, Fin As Integer

        Dim query As String = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_auxiliar = " & idcliente & " and fecha  between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        ' Both values must be non-empty for the bank condition to be added. The same test guards
        ' the parameters below, so the SQL text and the parameter list stay in step.
        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            query &= "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If

        query &= "order by codigo_movimiento_caja asc"

        Dim SqlDatabase As New SqlDatabase(General.Conexion())
        Dim sqlCommand As Common.DbCommand
        sqlCommand = SqlDatabase.GetSqlStringCommand(query)

        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            SqlDatabase.AddInParameter(sqlCommand, "@codigo_banco", DbType.String, Codigo_Banco)
            SqlDatabase.AddInParameter(sqlCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        Dim row As System.Data.Common.DbDataReader
        row = SqlDatabase.ExecuteReader(sqlCommand)

        ' TOP 1 with ascending order yields the lowest id, so the loop reads at most one row.
        If row.HasRows Then
            While row.Read
                Inicio = row("codigo_movimiento_caja")
            End While
        Else
            ' With no matching document both bounds fall back to 1, so the payment query covers
            ' only movement 1 and the document query has no rows to fill.
            Inicio = 1
        End If

        ' The reader is closed and the command disposed before the variable is reused for the
        ' descending query.
        row.Close()
        sqlCommand.Dispose()

        query = ""

        query = "select top 1 codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_auxiliar = " & idcliente & " and  fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            query &= "and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco "
        End If

        ' Descending order gives the highest id, which is stored in Fin.
        query &= "order by codigo_movimiento_caja desc"

        sqlCommand = SqlDatabase.GetSqlStringCommand(query)

        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            SqlDatabase.AddInParameter(sqlCommand, "@codigo_banco", DbType.String, Codigo_Banco)
            SqlDatabase.AddInParameter(sqlCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        row = SqlDatabase.ExecuteReader(sqlCommand)

        If row.HasRows Then
            While row.Read
                Fin = row("codigo_movimiento_caja")
            End While
        Else
            Fin = 1
        End If

        row.Close()

        ' Amount columns and Cant. are 0.0 for state '05' and negated for code '003'. Cant. sums
        ' the document's detail quantities through a subquery. Documento is NULL for codes other
        ' than '001' to '003'. Ticket is 'S' unless flag_docmanual is 'S'. Hora uses style 108,
        ' hh:mm:ss.
        Dim query1 As String = "select a.codigo_auxiliar,a.codigo_movimiento_caja,a.fecha as Fecha,Documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END,b.auxiliar as Auxiliar,a.flag_adelanto,a.codigo_gift,[Cant.]=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja)*-1 else (select sum(e.cantidad) from detalle_documento_caja e where a.codigo_empresa=e.codigo_empresa and a.codigo_movimiento_caja=e.codigo_movimiento_caja) end,c.abreviado as [Mon.],Total=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_total,0.0)*-1 else isnull(a.importe_total,0.0) end,ACuenta=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_acuenta,0.0)*-1 else isnull(a.importe_acuenta,0.0) end,Afecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_afecto,0.0)*-1 else isnull(a.importe_afecto,0.0) end,Inafecto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_inafecto,0.0)*-1 else isnull(a.importe_inafecto,0.0) end,Impuesto=case when a.codigo_estado='05' then 0.0 when a.codigo_documento='003' then isnull(a.importe_impuesto,0.0)*-1 else isnull(a.importe_impuesto,0.0) end,d.estado as Estado,f.vendedor as Vendedor,Ticket=case when a.flag_docmanual='S' then 'N' else 'S' end,a.flag_venta_personal as [Vta.Per.],convert(varchar,a.fecha_creacion,108) as Hora,a.usuario_creacion as [Creado por],a.motivo_anulacion as [Motivo Anulacion],a.tipo_cambio as [T.C.] from cabecera_documento_caja a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar = b.codigo_auxiliar left join m_moneda c on a.codigo_moneda=c.codigo_moneda left join m_estados d on a.codigo_estado=d.codigo_estado left join m_vendedores f on a.codigo_empresa=f.codigo_empresa and a.codigo_vendedor_caja=f.codigo_vendedor where a.codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and a.codigo_auxiliar = " & idcliente & " and  a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            query1 &= "and a.codigo_banco=@codigo_banco and a.cuenta_banco=@cuenta_banco"
        End If

        ' filtro is appended as raw SQL after the other conditions, so it must be a complete
        ' condition, and it may use the alias a and the other joined aliases.
        If filtro <> "" Then
            query1 &= " and  " + filtro
        End If

        ' Payments are selected only by client and id range, not by date or bank, so they may
        ' belong to movements absent from query1; those are never matched below. A NULL form code
        ' becomes '' so later string comparisons never meet DBNull. Amounts are negated only for
        ' '003' documents in state '12'.
        Dim query2 As String = "select a.codigo_movimiento_caja,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa,a.codigo_moneda,importe_total=case when b.codigo_documento='003' and b.codigo_estado='12' then a.importe_total*-1 else a.importe_total end,a.tipo_cambio from movimiento_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja = b.codigo_movimiento_caja where a.codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and b.codigo_auxiliar = " & idcliente & " and  a.codigo_movimiento_caja>='" & Inicio & "' and  a.codigo_movimiento_caja<='" & Fin & "'"

        ' Only active forms ('01') other than '000' become columns, in code order.
        Dim query3 As String = "select codigo_forma_pagoventa,forma_pagoventa,abreviado from m_forma_pagoventa with (nolock) where codigo_estado='01' and codigo_forma_pagoventa<>'000' order by codigo_forma_pagoventa asc "

        Dim sqlCommand1 As Common.DbCommand
        sqlCommand1 = SqlDatabase.GetSqlStringCommand(query1)

        If (Not Cuenta_Banco = "") And (Not Codigo_Banco = "") Then
            SqlDatabase.AddInParameter(sqlCommand1, "@codigo_banco", DbType.String, Codigo_Banco)
            SqlDatabase.AddInParameter(sqlCommand1, "@cuenta_banco", DbType.String, Cuenta_Banco)
        End If

        Dim sqlCommand2 As Common.DbCommand
        sqlCommand2 = SqlDatabase.GetSqlStringCommand(query2)

        Dim sqlCommand3 As Common.DbCommand
        sqlCommand3 = SqlDatabase.GetSqlStringCommand(query3)

        Dim oDataTable, oDataTable1, oDataTable2, oDataTable3 As New DataTable
        Dim oDataColumn As New DataColumn

        Try

            ' sqlCommand2 runs twice to give two independent tables. oDataTable1 is changed below,
            ' while oDataTable2 stays the unchanged source of the '000' rows.
            oDataTable = SqlDatabase.ExecuteDataSet(sqlCommand1).Tables(0)
            oDataTable1 = SqlDatabase.ExecuteDataSet(sqlCommand2).Tables(0)
            oDataTable2 = SqlDatabase.ExecuteDataSet(sqlCommand2).Tables(0)
            oDataTable3 = SqlDatabase.ExecuteDataSet(sqlCommand3).Tables(0)
            'Aqui obtenemos que lo que nos indican los vouchers

            For Each fila0 As DataRow In oDataTable2.Select("codigo_forma_pagoventa='000'")

                For Each fila1 As DataRow In oDataTable1.Rows

                    ' Each '000' amount goes into the first '001' row of the same movement. If
                    ' that movement has no '001' row in currency '01' or '02', the amount is lost
                    ' when the '000' rows are deleted.
                    If fila1("codigo_movimiento_caja") = fila0("codigo_movimiento_caja") And fila1("codigo_forma_pagoventa") = "001" And fila1("codigo_moneda") = "01" Then
                        fila1("importe_total") += fila0("importe_total")
                        Exit For
                    ElseIf fila1("codigo_movimiento_caja") = fila0("codigo_movimiento_caja") And fila1("codigo_forma_pagoventa") = "001" And fila1("codigo_moneda") = "02" Then
                        ' A currency '02' row receives the amount converted at its own rate: 10 at
                        ' 3.5 plus 7 gives (35 + 7) / 3.5 = 12.
                        fila1("importe_total") = ((fila1("importe_total") * fila1("tipo_cambio")) + fila0("importe_total")) / fila1("tipo_cambio")
                        Exit For
                    End If

                Next
            Next

            oDataTable1.AcceptChanges()

            For Each fila2 As DataRow In oDataTable1.Select("codigo_forma_pagoventa='000'")
                fila2.Delete()
            Next

            ' AcceptChanges removes the rows marked as deleted, so no '000' payment remains for
            ' the matching loop.
            oDataTable1.AcceptChanges()

            'Crear las columnas

            For Each fila3 As DataRow In oDataTable3.Rows

                ' '001' gets three columns. '001' holds the total in currency '01' terms, '001_S'
                ' holds the currency '01' part and '001_D' holds the currency '02' part as paid.
                If fila3("codigo_forma_pagoventa") = "001" Then
                    oDataColumn = New DataColumn
                    oDataColumn.DataType = System.Type.GetType("System.Decimal")
                    oDataColumn.ColumnName = fila3("codigo_forma_pagoventa")
                    oDataTable.Columns.Add(oDataColumn)

                    oDataColumn = New DataColumn
                    oDataColumn.DataType = System.Type.GetType("System.Decimal")
                    oDataColumn.ColumnName = "001_S"
                    oDataTable.Columns.Add(oDataColumn)

                    oDataColumn = New DataColumn
                    oDataColumn.DataType = System.Type.GetType("System.Decimal")
                    oDataColumn.ColumnName = "001_D"
                    oDataTable.Columns.Add(oDataColumn)
                Else
                    oDataColumn = New DataColumn
                    oDataColumn.DataType = System.Type.GetType("System.Decimal")
                    oDataColumn.ColumnName = fila3("codigo_forma_pagoventa")


                    ' Namespace is set to abreviado when it is present and non-empty, otherwise to
                    ' forma_pagoventa.
                    If Not IsDBNull(fila3("abreviado")) AndAlso fila3("abreviado") <> "" Then
                        oDataColumn.Namespace = fila3("abreviado")
                    Else
                        oDataColumn.Namespace = fila3("forma_pagoventa")
                    End If

                    oDataTable.Columns.Add(oDataColumn)
                End If


            Next

            oDataTable.AcceptChanges()

            For Each fila4 As DataRow In oDataTable.Rows

                ' Documents in state '05' have Total 0.0 from query1, so they and any zero-total
                ' document keep DBNull in every payment column.
                If fila4("Total") <> 0.0 Then

                    ' The movement id is compared as text in the DataTable filter expression.
                    Dim vou() As DataRow = oDataTable1.Select("codigo_movimiento_caja='" & fila4("codigo_movimiento_caja") & "' ")
                    ' añadir los importes a la fila

                    For Each fila5 As DataRow In vou

                        If fila5("codigo_forma_pagoventa") = "001" And fila5("codigo_moneda") = "01" Then
                            ' Empty cells start from 0.0. A currency '01' payment adds the same
                            ' amount to both '001' and '001_S'.
                            fila4.Item("" & fila5("codigo_forma_pagoventa") & "") = (IIf(IsDBNull(fila4.Item("" & fila5("codigo_forma_pagoventa") & "")), 0.0, fila4.Item("" & fila5("codigo_forma_pagoventa") & "")) + fila5("importe_total"))
                            fila4("001_S") = (IIf(IsDBNull(fila4("001_S")), 0.0, fila4("001_S")) + fila5("importe_total"))
                        ElseIf fila5("codigo_forma_pagoventa") = "001" And fila5("codigo_moneda") = "02" Then
                            ' A currency '02' payment of 20 at rate 3.4 adds 68 to '001' and 20 to
                            ' '001_D'.
                            fila4.Item("" & fila5("codigo_forma_pagoventa") & "") = (IIf(IsDBNull(fila4.Item("" & fila5("codigo_forma_pagoventa") & "")), 0.0, fila4.Item("" & fila5("codigo_forma_pagoventa") & "")) + (fila5("importe_total") * fila5("tipo_cambio")))
                            fila4("001_D") = (IIf(IsDBNull(fila4("001_D")), 0.0, fila4("001_D")) + fila5("importe_total"))
                        Else

                            ' Other forms are matched by column name. A code with no column, or a
                            ' currency other than '01' or '02', adds nothing.
                            For Each fila6 As DataColumn In oDataTable.Columns
                                If fila5("codigo_forma_pagoventa") = fila6.ColumnName And fila5("codigo_moneda") = "01" Then
                                    fila4.Item("" & fila5("codigo_forma_pagoventa") & "") = (IIf(IsDBNull(fila4.Item("" & fila5("codigo_forma_pagoventa") & "")), 0.0, fila4.Item("" & fila5("codigo_forma_pagoventa") & "")) + fila5("importe_total"))
                                    Exit For
                                ElseIf fila5("codigo_forma_pagoventa") = fila6.ColumnName And fila5("codigo_moneda") = "02" Then
                                    fila4.Item("" & fila5("codigo_forma_pagoventa") & "") = (IIf(IsDBNull(fila4.Item("" & fila5("codigo_forma_pagoventa") & "")), 0.0, fila4.Item("" & fila5("codigo_forma_pagoventa") & "")) + (fila5("importe_total") * fila5("tipo_cambio")))
                                    Exit For
                                End If
                            Next

                        End If

                    Next

                End If

            Next


            oDataTable.AcceptChanges()

            Return oDataTable

        Catch ex As Exception
            ' Only failures inside the Try block are rewrapped as a plain Exception carrying the
            ' message. Errors from the two bound queries above reach the caller unchanged.
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
