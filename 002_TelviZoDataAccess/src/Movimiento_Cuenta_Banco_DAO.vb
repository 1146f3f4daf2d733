Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration.ConfigurationManager
Imports TelviZo.BusinessEntities

Partial Public Class Movimiento_Cuenta_Banco_DAO
    ''' <summary>
    ''' Returns the bank account movements for the configured company, with each optional argument
    ''' narrowing the query only when set, and, when both dates are given, prepends an
    ''' opening-balance row and fills a running balance column named campo_calculado.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime, ByVal Anio As Int32, ByVal Mes As Int32, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Ingreso_Egreso As String, ByVal Filtro As String) As DataTable
        Dim Comando As DbCommand
        ' The CASE columns split importe into ingreso or egreso by the I/E flag, so each row has
        ' the amount in exactly one of them and 0.0 in the other; comprobante joins voucher month,
        ' book code and voucher number, padded, with zero defaults when the movement has no
        ' voucher.
        Dim Sql As String = "SELECT a.codigo_banco," & _
                                          "a.cuenta_banco," & _
                                          "a.movimiento," & _
                                          "a.fecha," & _
                                          "a.importe," & _
                                          "a.responsable," & _
                                          "ISNULL(a.idauditoria,0) AS idauditoria," & _
                                          "a.documento AS doc," & _
                                          "c.proyecto," & _
                                          "ISNULL(a.automatico,'N') AS automatico," & _
                                          "a.ingreso_egreso," & _
                                          "a.descripcion," & _
                                          "ingreso=CASE WHEN a.ingreso_egreso='I' THEN a.importe ELSE 0.0 END," & _
                                          "egreso=CASE WHEN a.ingreso_egreso='E' THEN a.importe ELSE 0.0 END," & _
                                          "ISNULL(a.idvoucher,0) AS idvoucher," & _
                                          "ISNULL(dbo.FormatNum(d.voucher,'0000'),'0000') AS voucher," & _
                                          "(ISNULL(dbo.FormatNum(d.mes,'00'),'00')+'-'+ISNULL(d.codigo_libro,'000')+'-'+ISNULL(dbo.FormatNum(d.voucher,'0000'),'0000')) AS comprobante," & _
                                          "ISNULL(d.idauditoria,0) AS idauditoria_vou," & _
                                          "(e.caja_banco + ' ' + g.abreviado + ' ' + f.descripcion) as cuenta_banco_desc " & _
                                   "FROM movimiento_cuenta_banco a  with (nolock) " & _
                                   "LEFT JOIN proyectos c  with (nolock) ON a.idproyecto=c.idproyecto " & _
                                   "LEFT JOIN cabecera_voucher d  with (nolock) ON a.idvoucher=d.idvoucher " & _
                                   "LEFT JOIN m_cajabanco e  with (nolock) ON a.codigo_banco=e.codigo_banco " & _
                                   "LEFT JOIN m_cuentabanco f  with (nolock) ON a.idempresa=f.idempresa AND a.codigo_banco=f.codigo_banco AND a.cuenta_banco=f.cuenta_banco " & _
                                   "LEFT JOIN m_moneda g  with (nolock) ON f.codigo_moneda=g.codigo_moneda " & _
                                   "WHERE a.idempresa=@idempresa "
        ' The date range applies only when both dates are set; the end is stretched to 23:59 of
        ' Fecha_Fin so movements later in that last day still fall inside.
        If Fecha_Inicio <> Date.MinValue And Fecha_Fin <> Date.MinValue Then
            Sql += "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Inicio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Zero for Anio or Mes means no filter on that part of the date.
        If Anio > 0 Then
            Sql += "AND YEAR(a.fecha)='" & Anio & "' "
        End If
        If Mes > 0 Then
            Sql += "AND MONTH(a.fecha)='" & Mes & "' "
        End If
        ' An empty string skips the filter; the matching parameter is added further down under the
        ' same condition, so the text and the parameters stay in step.
        If Codigo_Banco <> "" Then
            Sql += "AND a.codigo_banco=@codigo_banco "
        End If
        If Cuenta_Banco <> "" Then
            Sql += "AND a.cuenta_banco=@cuenta_banco "
        End If
        If Ingreso_Egreso <> "" Then
            Sql += "AND a.ingreso_egreso=@ingreso_egreso "
        End If
        ' Filtro is inserted verbatim after AND, so it must be a complete condition written
        ' against the aliases of this query.
        If Filtro <> "" Then
            Sql += "AND " & Filtro & " "
        End If
        ' Within one date, ingreso_egreso DESC puts 'I' rows before 'E' rows, and the running
        ' balance below follows this order.
        Sql += "ORDER BY a.fecha ASC,a.ingreso_egreso DESC"
        Dim db As New SqlDatabase(General.Conexion())
        Comando = db.GetSqlStringCommand(Sql)
        db.AddInParameter(Comando, "@idempresa", DbType.String, AppSettings("idempresa"))
        If Codigo_Banco <> "" Then db.AddInParameter(Comando, "@codigo_banco", DbType.String, Codigo_Banco)
        If Cuenta_Banco <> "" Then db.AddInParameter(Comando, "@cuenta_banco", DbType.String, Cuenta_Banco)
        If Ingreso_Egreso <> "" Then db.AddInParameter(Comando, "@ingreso_egreso", DbType.String, Ingreso_Egreso)
        Dim tb As New DataTable
        Dim tb_temp As New DataTable
        Dim ultimo_saldo As Decimal = 0.0
        Dim ultimo_ingreso As Decimal = 0.0
        Dim ultimo_egreso As Decimal = 0.0
        Dim mov_ultimo_saldo As New DataColumn

        Try
            ' The same timeout is set on every command in this class.
            Comando.CommandTimeout = 100000000
            tb = db.ExecuteDataSet(Comando).Tables(0)
            ' Only the date-range case computes an opening balance; without both dates the table
            ' is returned with no campo_calculado column and no balance row.
            If Fecha_Inicio <> Date.MinValue And Fecha_Fin <> Date.MinValue Then
                Sql = ""
                Comando.Dispose()
                ' Sums every movement dated before Fecha_Inicio for the same company, bank and
                ' account; an empty @codigo_banco or @cuenta_banco matches all values through the
                ' OR, and Anio, Mes, Ingreso_Egreso and Filtro are not applied here.
                Sql = "SELECT movimiento,ingreso_egreso,ingreso=CASE WHEN ingreso_egreso='I' THEN importe ELSE 0.0 END,egreso=CASE WHEN ingreso_egreso='E' THEN importe ELSE 0.0 END FROM movimiento_cuenta_banco  with (nolock) WHERE (@codigo_banco='' OR codigo_banco=@codigo_banco) AND (@cuenta_banco='' OR cuenta_banco=@cuenta_banco) AND idempresa=@idempresa AND fecha<'" & Definiciones.MiFecha(Fecha_Inicio.Date) & "'"
                Comando = db.GetSqlStringCommand(Sql)
                ' If(x, "") turns Nothing into an empty string, which the query above reads as any
                ' bank or account.
                db.AddInParameter(Comando, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                db.AddInParameter(Comando, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                db.AddInParameter(Comando, "@idempresa", DbType.String, AppSettings("idempresa"))
                Comando.CommandTimeout = 100000000
                tb_temp = db.ExecuteDataSet(Comando).Tables(0)
                ' Example: earlier rows I 500 and E 200 give ultimo_ingreso 500, ultimo_egreso 200
                ' and ultimo_saldo 300.
                For Each row As DataRow In tb_temp.Rows
                    If row("ingreso_egreso") = "I" Then
                        ultimo_ingreso += row("ingreso")
                        ultimo_saldo += row("ingreso")
                    ElseIf row("ingreso_egreso") = "E" Then
                        ultimo_egreso += row("egreso")
                        ultimo_saldo -= row("egreso")
                    End If
                Next
                ' The computed column is added to the main result only after the first query has
                ' filled it, so campo_calculado starts empty on every fetched row.
                mov_ultimo_saldo = New DataColumn
                mov_ultimo_saldo.DataType = Type.GetType("System.Decimal")
                mov_ultimo_saldo.ColumnName = "campo_calculado"
                tb.Columns.Add(mov_ultimo_saldo)
                ' The synthetic row has movimiento 0 and an empty ingreso_egreso, so the loop
                ' below skips both branches for it and keeps the opening balance in its
                ' campo_calculado.
                Dim fila_saldo As DataRow = tb.NewRow
                fila_saldo("movimiento") = 0
                fila_saldo("descripcion") = "ULTIMO SALDO"
                fila_saldo("ingreso_egreso") = ""
                fila_saldo("campo_calculado") = ultimo_saldo
                fila_saldo("ingreso") = ultimo_ingreso
                fila_saldo("egreso") = ultimo_egreso
                ' Inserting at position 0 makes this row the first one the running-balance loop
                ' visits, which seeds ultimo_saldo again with the same opening value.
                tb.Rows.InsertAt(fila_saldo, 0)
                tb.AcceptChanges()

                ' Each row's balance is the previous row's balance plus its income or minus its
                ' expense; with an opening balance of 300, a row I 100 gives 400 and a following
                ' row E 50 gives 350.
                For Each row As DataRow In tb.Rows
                    If row("ingreso_egreso") = "I" Then
                        row("campo_calculado") = ultimo_saldo + row("ingreso")
                    ElseIf row("ingreso_egreso") = "E" Then
                        row("campo_calculado") = ultimo_saldo - row("egreso")
                    End If
                    ' Carrying the value forward makes the next row build on this one, so the
                    ' order set by ORDER BY decides the balances.
                    ultimo_saldo = row("campo_calculado")
                Next

                ' AcceptChanges leaves the added row and the edited balances in the Unchanged
                ' state, so the table does not report them as pending changes.
                tb.AcceptChanges()
            End If
            Return tb
        Catch ex As Exception
            ' The new exception carries only the message of the original one.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of one movement, identified by company, bank, account and movement
    ''' number.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Movimiento As Int32) As DataTable
        Dim Comando As DbCommand
        ' codigo, descripcion and tipo follow one priority: a non-empty partida wins, then a
        ' non-zero codigo_concepto, then the accounting cuenta. For example, an empty partida with
        ' concepto 15 gives codigo "15" and tipo CONCEPTO. The account description is read from
        ' the chart of accounts linked to the company for the year of fecha_emision.
        Dim Sql As String = "SELECT a.secuencia," &
                                    "ISNULL(a.dh,'D') AS dh," &
                                    "ISNULL(a.glosa,'') AS glosa," &
                                    "codigo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN ISNULL(a.cuenta,'') ELSE CAST(a.codigo_concepto AS VARCHAR) END ELSE a.partida END," &
                                    "descripcion=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN ISNULL(e.descripcion,'') ELSE d.descripcion END ELSE c.partida_nombre END," &
                                    "tipo=CASE WHEN ISNULL(a.partida,'')='' THEN CASE WHEN ISNULL(a.codigo_concepto,0)=0 THEN 'CUENTA' ELSE 'CONCEPTO' END ELSE 'PARTIDA' END," &
                                    "ISNULL(a.partida,'') AS partida," &
                                    "ISNULL(a.codigo_concepto,0) AS codigo_concepto," &
                                    "ISNULL(a.cuenta,'') AS cuenta," &
                                    "a.importe," &
                                    "ISNULL((f.abreviado + ' ' + a.documento),'') AS doc," &
                                    "ISNULL(a.tipo_persona,'0') AS tipo_persona," &
                                    "ISNULL(a.idpersona,'') AS idpersona," &
                                    "ISNULL(b.persona,'') AS persona," &
                                    "ISNULL(a.centro_costo,'') AS centro_costo," &
                                    "a.fecha_emision," &
                                    "a.fecha_vence," &
                                    "ISNULL(a.analitico_contable,'') AS analitico_contable," &
                                    "ISNULL(a.codigo_documento,'') AS codigo_documento," &
                                    "ISNULL(a.documento,'') AS documento," &
                                    "ISNULL(a.idanexo,0) AS idanexo," &
                                    "ISNULL(i.anexo,'') AS anexo " &
                                    "FROM movimiento_cuenta_banco_detalle a  with (nolock) " &
                                    "LEFT JOIN m_personas b  with (nolock) ON a.idpersona=b.idpersona " &
                                    "LEFT JOIN m_partidas c  with (nolock) ON a.partida=c.partida " &
                                    "LEFT JOIN concepto_contable d  with (nolock) ON a.codigo_concepto=d.codigo_concepto " &
                                    "LEFT JOIN plan_contable_empresa_anio z  with (nolock) ON a.idempresa=z.idempresa AND YEAR(a.fecha_emision)=z.anio " &
                                    "LEFT JOIN plan_contable e  with (nolock) ON a.cuenta=e.cuenta AND z.idplancontable=e.idplancontable " &
                                    "LEFT JOIN documentos f  with (nolock) ON a.codigo_documento=f.codigo_documento " &
                                    "LEFT JOIN plan_contable_anexo i with (nolock)  ON a.idanexo=i.idanexo " &
                                    "WHERE a.idempresa=@idempresa AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco AND a.movimiento='" & Movimiento & "' "
        Dim db As New SqlDatabase(General.Conexion())
        Comando = db.GetSqlStringCommand(Sql)
        db.AddInParameter(Comando, "@idempresa", DbType.String, AppSettings("idempresa"))
        ' Here an empty bank or account is compared by equality, so it matches only rows whose
        ' stored value is empty, unlike the opening-balance query.
        db.AddInParameter(Comando, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(Comando, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Try
            Comando.CommandTimeout = 100000000
            ' Only the first table of the result set is returned.
            Return db.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the movements of one company, bank and account, narrowed further by an optional raw
    ''' condition in Filtro.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Filtro As String) As Integer
        Dim Comando As DbCommand
        ' COUNT(movimiento) ignores rows where movimiento is NULL.
        Dim Sql As String = "SELECT COUNT(movimiento) FROM movimiento_cuenta_banco  with (nolock) WHERE idempresa=@idempresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
        If Filtro <> "" Then
            Sql += "AND " & Filtro & " "
        End If
        Dim db As New SqlDatabase(General.Conexion())
        Comando = db.GetSqlStringCommand(Sql)
        db.AddInParameter(Comando, "@idempresa", DbType.String, AppSettings("idempresa"))
        ' Nothing is sent as an empty string, which must equal the stored value, as in
        ' Listar_Todos_Detalles.
        db.AddInParameter(Comando, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(Comando, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Try
            Comando.CommandTimeout = 100000000
            ' ExecuteScalar returns the single count as an Object, which is converted to Integer
            ' on return.
            Return db.ExecuteScalar(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
