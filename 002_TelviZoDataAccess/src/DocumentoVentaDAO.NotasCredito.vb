' Writes cash-document movement lines and reads document headers and movements for listing
' screens. NuevoMovimiento builds one INSERT batch for the document's own movement lines and a
' second batch of counter lines, one under each movement that a line references. It runs both in a
' single transaction, optionally after Movimiento_Caja_Venta_DAO.Nuevo, and commits only when the
' affected-row counts match. Each listing function runs one SELECT filtered by the codigo_empresa
' app setting and returns the first result table. CrearComando binds the values collected for the
' batches as string parameters.
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Collections.Generic

Partial Public Class DocumentoVentaDAO


#Region "Notas de Crédito"
    ''' <summary>
    ''' Returns True only after a commit; any count mismatch rolls back and returns False, and any
    ''' exception rolls back and is rethrown.
    ''' </summary>
    Public Shared Function NuevoMovimiento(BE As Documento_Caja_BE, BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        ' cont counts every movement line and conta counts only lines that reference another
        ' movement; both number the parameter names and set the row counts expected later.
        Dim cont As Integer = 0
        Dim conta As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction()
                Try
                    Dim sqlq As String = ""
                    Dim sqlq2 As String = ""
                    ' parametros belongs to sqlq and parametros2 to sqlq2; each name carries the
                    ' counter suffix, so names stay unique within their own batch.
                    Dim parametros As New Dictionary(Of String, Object)
                    Dim parametros2 As New Dictionary(Of String, Object)
                    ' Holds sequence state per referenced movement code across this call, handed
                    ' to Util.SiguienteEnLote.
                    Dim secuenciasPadre As New Dictionary(Of String, Integer)
                    ' Builds a single multi-statement batch, with nothing run yet. A zero code, an
                    ' empty string or a Nothing date is written as SQL NULL instead of a value.
                    For Each M As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        cont += 1
                        sqlq = sqlq & "INSERT INTO movimiento_documento_caja (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA," &
                        "SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO," &
                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                        "codigo_movimiento_caja_ref,codigo_transaccion_ref,flag_nc_otro_pos,flag_enviado," &
                        "gift_card,gift_saldo,gift_fecha," &
                        "nc_saldo,nc_documento,nc_fecha,nc_origen," &
                        "CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) " &
                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & BE.Codigo_Movimiento_Caja & "'," &
                        "'" & M.Secuencia_Movimiento & "','" & MiFecha(M.Fecha.Date) & "','" & M.Tipo_Cambio & "'," &
                        "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," &
                        "" & IIf(M.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & M.Codigo_Movimiento_Caja_Ref & "'") & "," &
                        IIf(M.Codigo_Transaccion_Ref = 0, "NULL", "'" & M.Codigo_Transaccion_Ref & "'") & ",@flag" & cont & ",'N'," &
                        "" & IIf(M.Gift_Card = "", "NULL", "@gift" & cont) & "," & IIf(M.Gift_Saldo = 0, "NULL", "'" & M.Gift_Saldo & "'") & "," & IIf(M.Gift_Fecha = Nothing, "NULL", "'" & MiFecha(M.Gift_Fecha) & "'") & "," &
                        "" & IIf(M.NC_Saldo = 0, "NULL", "'" & M.NC_Saldo & "'") & "," & IIf(M.NC_Documento = "", "NULL", "@ncdoc" & cont) & "," & IIf(M.NC_Fecha = Nothing, "NULL", "'" & MiFecha(M.NC_Fecha) & "'") & "," & IIf(M.NC_Origen = "", "NULL", "@ncorigen" & cont) & "," &
                        "@forma" & cont & ",@moneda" & cont & ",'" & M.Importe_Total & "'); "
                        ' Every line adds all six parameters, even when the SQL above wrote NULL
                        ' in place of @gift or @ncdoc.
                        parametros.Add("@flag" & cont, M.Flag_NC_Otro_Pos)
                        parametros.Add("@gift" & cont, M.Gift_Card)
                        parametros.Add("@ncdoc" & cont, M.NC_Documento)
                        parametros.Add("@ncorigen" & cont, M.NC_Origen)
                        parametros.Add("@forma" & cont, M.Codigo_Forma_PagoVenta)
                        parametros.Add("@moneda" & cont, M.Codigo_Moneda)
                    Next

                    ' Second pass over the same lines. For example, with two lines where only the
                    ' second has Codigo_Movimiento_Caja_Ref = 500, cont ends at 2, conta at 1, and
                    ' sqlq2 holds one INSERT under movement 500.
                    For Each M As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        Dim sqlCaja As String = ""

                        ' *** VERIFICO SI EXISTE PADRE **** 
                        If Not M.Codigo_Movimiento_Caja_Ref = 0 Then
                            ' Lines with a zero reference are skipped, so conta and sqlq2 grow
                            ' only for referencing lines.
                            conta += 1
                            ' Reads the highest existing sequence of the referenced movement
                            ' inside the open transaction, so it sees rows written earlier in the
                            ' same transaction.
                            sqlCaja =
                            "select top 1 SECUENCIA_MOVIMIENTO from movimiento_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' " &
                            "and codigo_movimiento_caja='" & M.Codigo_Movimiento_Caja_Ref & "' order by SECUENCIA_MOVIMIENTO desc"
                            ' The sequence is read before any of the batched inserts run, so later
                            ' movements that reference the same parent continue from the earlier one.
                            Dim secuencia As Integer = 0

                            Dim sql As DbCommand = db.GetSqlStringCommand(sqlCaja)
                            Dim dr As DbDataReader = db.ExecuteReader(sql, trans)
                            If dr.HasRows Then
                                While dr.Read = True
                                    ' TOP 1 with descending order yields the maximum; if the last
                                    ' sequence is 3, the new one is 4.
                                    secuencia = dr.Item("SECUENCIA_MOVIMIENTO") + 1
                                End While
                            Else
                                ' A referenced movement with no lines yet starts at sequence 1.
                                secuencia = 1
                            End If
                            dr.Close()
                            sql.Dispose()
                            Dim clavePadre As String = M.Codigo_Movimiento_Caja_Ref.ToString()
                            ' The database value is passed with the parent key so the helper can
                            ' return the number to use within this batch.
                            secuencia = Util.SiguienteEnLote(secuenciasPadre, clavePadre, secuencia)
                            ' The counter line is stored under the referenced movement and points
                            ' back to BE.Codigo_Movimiento_Caja. It always uses payment form '006'
                            ' and carries the line's amount.
                            sqlq2 = sqlq2 & "INSERT INTO movimiento_documento_caja (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA," &
                        "SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO," &
                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                        "codigo_movimiento_caja_ref,flag_nc_otro_pos,flag_enviado," &
                        "CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) " &
                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & M.Codigo_Movimiento_Caja_Ref & "'," &
                        "'" & secuencia & "','" & MiFecha(M.Fecha.Date) & "','" & M.Tipo_Cambio & "'," &
                        "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," &
                        "" & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & ",@flag_r" & conta & ",'N'," &
                        "'006',@moneda_r" & conta & ",'" & M.Importe_Total & "'); "
                            ' Only the flag and the currency are bound as parameters here; the
                            ' other values are written straight into the statement text.
                            parametros2.Add("@flag_r" & conta, M.Flag_NC_Otro_Pos)
                            parametros2.Add("@moneda_r" & conta, M.Codigo_Moneda)
                        End If
                    Next

                    '---> se ejecuta el sql statement

                    'HABILITAR PARA QUE GRABE 
                    If BE_Mov_CajaVenta.Grabar = False Then
                        ' In this branch only the movement lines are written, without calling
                        ' Movimiento_Caja_Venta_DAO.
                        Dim sql As DbCommand = CrearComando(db, sqlq, parametros)
                        ' The batch must report twice as many affected rows as inserted lines;
                        ' with cont = 2 that is 4, and anything else falls through to the
                        ' rollback.
                        If db.ExecuteNonQuery(sql, trans) = cont * 2 Then
                            If Not sqlq2 = "" Then
                                Dim sql2 As DbCommand = CrearComando(db, sqlq2, parametros2)
                                ' Same check for the counter batch: with conta = 1, 2 rows are
                                ' expected.
                                If db.ExecuteNonQuery(sql2, trans) = conta * 2 Then
                                    trans.Commit()
                                    Return True
                                End If
                            Else
                                trans.Commit()
                                Return True

                            End If
                        End If
                    Else
                        ' The sale-movement record goes first, on the same transaction, so a
                        ' failure in either batch also undoes it.
                        Dim exito As Boolean = Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, BE.Codigo_Movimiento_Caja, trans)
                        If exito = True Then
                            Dim sql As DbCommand = CrearComando(db, sqlq, parametros)
                            If db.ExecuteNonQuery(sql, trans) = cont * 2 Then
                                If Not sqlq2 = "" Then
                                    Dim sql2 As DbCommand = CrearComando(db, sqlq2, parametros2)
                                    If db.ExecuteNonQuery(sql2, trans) = conta * 2 Then
                                        trans.Commit()
                                        Return True
                                    End If
                                Else
                                    trans.Commit()
                                    Return True

                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever any count check or the Nuevo call fails.
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    ' Callers receive a new Exception carrying only the original message.
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures to open the connection or begin the transaction, which the
            ' inner handler does not cover.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists movement lines with flag_enviado 'N' whose payment form equals the
    ''' codigo_gift_card_pos setting. Headers with state '05' or document code '003' are excluded.
    ''' Because the WHERE tests header columns, lines without a matching header drop out despite the
    ''' LEFT JOIN.
    ''' </summary>
    Public Shared Function ListarNoEnviados() As DataTable
        Dim sql As String = "select a.codigo_movimiento_caja,a.gift_card,b.fecha,c.auxiliar,a.codigo_moneda,a.importe_total," &
            "a.fecha_creacion,a.usuario_creacion,a.maquina_creacion,a.secuencia_movimiento," &
            "documento=case when b.codigo_documento='001' then 'FT ' + b.documento when b.codigo_documento='002' then 'BV ' + b.documento when b.codigo_documento='003' then 'NC ' + b.documento END " &
            "from movimiento_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and " &
            "a.codigo_movimiento_caja=b.codigo_movimiento_caja left join m_auxiliares c on a.codigo_empresa=c.codigo_empresa and " &
            "b.tipo_auxiliar=c.tipo_auxiliar and b.codigo_auxiliar=c.codigo_auxiliar where " &
            "b.codigo_estado<>'05' and b.codigo_documento<>'003' and a.flag_enviado='N' and a.codigo_forma_pagoventa='" & ConfigurationManager.AppSettings("codigo_gift_card_pos") & "' and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Return db.ExecuteDataSet(dbc).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' pendiente is importe_total minus the importe_acuenta of non-'05', code-'003' headers that
    ''' reference this document, minus its own importe_acuenta. For example, 100 - (20 + 30) - 10 =
    ''' 40. Only rows with a positive result within the date range are returned.
    ''' </summary>
    Public Shared Function Listar_DocsNoCancelados(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' The end date is extended to 23:59 of Fecha_Fin. The label prefix depends on
        ' flag_docmanual: 'S' gives FT/BV/NC, and any other value gives TF/TB/TN.
        Dim sql As String = "SELECT a.codigo_movimiento_caja,a.fecha,b.auxiliar,c.abreviado AS mon,a.importe_total," &
            "ISNULL(a.importe_acuenta,0.0) AS importe_acuenta,d.estado," &
            "pendiente=(a.importe_total-ISNULL((SELECT SUM(ISNULL(e.importe_acuenta,0.0)) FROM cabecera_documento_caja e WHERE a.codigo_empresa=e.codigo_empresa AND e.codigo_documento='003' AND e.codigo_estado<>'05' AND e.codigo_movimiento_caja_ref=a.codigo_movimiento_caja),0.0) -ISNULL(a.importe_acuenta,0.0)),documento=CASE a.codigo_documento WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento " &
            "FROM cabecera_documento_caja a LEFT JOIN m_auxiliares b ON a.codigo_empresa=b.codigo_empresa " &
            "AND a.tipo_auxiliar=b.tipo_auxiliar AND a.codigo_auxiliar=b.codigo_auxiliar LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado " &
            "WHERE a.codigo_estado<>'05' AND a.codigo_documento<>'003' AND (a.importe_total-ISNULL((SELECT SUM(ISNULL(e.importe_acuenta,0.0)) " &
            "FROM cabecera_documento_caja e WHERE a.codigo_empresa=e.codigo_empresa AND e.codigo_documento='003' AND e.codigo_estado<>'05' AND e.codigo_movimiento_caja_ref=a.codigo_movimiento_caja),0.0)-ISNULL(a.importe_acuenta,0.0))>0 AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND a.fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds.
            dbc.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbc).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct first three characters of documento, highest first, for the given
    ''' manual flag and document code.
    ''' </summary>
    Public Shared Function ListaCBSerie(ByVal Flag_DocManual As String, ByVal Codigo_Documento As String)
        Dim sql As String = "select SUBSTRING(documento,1,3) as serie from cabecera_documento_caja where " &
             "codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and flag_docmanual=@flag_docmanual and codigo_documento=@codigo_documento group by " &
             "SUBSTRING(documento,1,3) order by serie desc"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' A Nothing argument is bound as an empty string, which matches only rows whose column is
        ' empty.
        db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        Try
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns non-'05' headers with code '003' and a positive saldo, where saldo is importe_total
    ''' minus importe_acuenta; for example, 80 - 30 = 50. Results are newest first.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Cabecera() As DataTable
        Dim Sql As String = "select a.codigo_movimiento_caja,a.documento,a.fecha,a.codigo_documento,b.auxiliar," &
            "c.abreviado as moneda,d.estado,a.importe_total,a.flag_docmanual,isnull(a.importe_acuenta,0.0) as aplicado," &
            "(a.importe_total - isnull(a.importe_acuenta,0.0)) as saldo,a.codigo_moneda " &
            "from cabecera_documento_caja a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa " &
            "and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar " &
            "left join m_moneda c on a.codigo_moneda=c.codigo_moneda left join m_estados d " &
            "on a.codigo_estado=d.codigo_estado where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_estado<>'05' and a.codigo_documento='003' " &
            "and (a.importe_total - isnull(a.importe_acuenta,0.0))>0 order by a.fecha desc"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Dbc As DbCommand = Db.GetSqlStringCommand(Sql)
        Dim Dt As New DataTable
        Dim Dc As New DataColumn
        Try
            Dt = Db.ExecuteDataSet(Dbc).Tables(0)
            Dc = New DataColumn
            ' The added Boolean column "rpta" is never filled here, so every row starts with
            ' DBNull in it.
            Dc.DataType = System.Type.GetType("System.Boolean")
            Dc.ColumnName = "rpta"
            Dt.Columns.Add(Dc)
            Return Dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the payment-form '006' lines of one movement in sequence order, joined to the header
    ''' of the movement each line references. A null reference is joined as 0.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Movimientos(ByVal Codigo_Movimiento_Caja As Integer) As DataTable
        Dim Sql As String = "select a.secuencia_movimiento," &
            "a.fecha,b.codigo_documento,b.documento,a.nc_saldo," &
            "doc=case when b.codigo_documento='001' then 'FT ' + b.documento when b.codigo_documento='002' then 'BV ' + b.documento when b.codigo_documento='003' then 'NC ' + b.documento END," &
            "a.importe_total,a.usuario_creacion,a.maquina_creacion,c.estado " &
            "from movimiento_documento_caja a left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa " &
            "and isnull(a.codigo_movimiento_caja_ref,0)=b.codigo_movimiento_caja left join m_estados c on b.codigo_estado=c.codigo_estado " &
            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "' and a.codigo_forma_pagoventa='006'" &
            "order by a.secuencia_movimiento"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Dbc As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            Return Db.ExecuteDataSet(Dbc).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Every value is bound as DbType.String, and a Nothing value is sent as an empty string, so
    ''' numeric flags and codes reach SQL Server as text.
    ''' </summary>
    Private Shared Function CrearComando(db As SqlDatabase, sqlText As String, valores As Dictionary(Of String, Object)) As DbCommand
        Dim cmd As DbCommand = db.GetSqlStringCommand(sqlText)
        For Each p As KeyValuePair(Of String, Object) In valores
            db.AddInParameter(cmd, p.Key, DbType.String, If(Convert.ToString(p.Value), ""))
        Next
        Return cmd
    End Function
#End Region

End Class
