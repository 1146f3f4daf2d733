Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.Common
Imports System.Configuration
Imports System.Collections.Generic
Partial Public Class Documento_Caja_DAO



    ''' <summary>
    ''' Saves a cash document's movements in one transaction. For each movement that references
    ''' another cash movement, it also writes a reverse row on that movement. When
    ''' BE_Mov_CajaVenta.Grabar is True, Movimiento_Caja_Venta_DAO.Nuevo runs first on the same
    ''' transaction; otherwise it is skipped. Returns True only after Commit; a failed count or DAO
    ''' call ends in Rollback and False.
    ''' </summary>
    Public Shared Function NuevoMovimiento(ByVal BE As Documento_Caja_BE, ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE) As Boolean


        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        ' Secuencia_Movimiento only counts the movements; the sequence actually written is each
        ' mov.Secuencia_Movimiento. Nro_NC_COV counts the reverse rows. Both counts feed the
        ' affected-row checks below.
        Dim Secuencia_Movimiento As Integer = 0, Nro_NC_COV As Integer = 0

        Try

            Using cn As DbConnection = db.CreateConnection

                cn.Open()

                Dim txn As DbTransaction

                txn = cn.BeginTransaction

                Try

                    Dim SQL_NC As String = ""
                    Dim SQL_COV As String = ""
                    Dim SQL_Auxiliar As String
                    ' Keyed by the referenced movement code and kept for the whole loop. The
                    ' lookup below sees only rows already in the database, not the reverse inserts
                    ' still being concatenated into SQL_COV.
                    Dim Secuencias_COV As New Dictionary(Of String, Integer)

                    ' One INSERT per movement is appended to SQL_NC. Comparing with Nothing tests
                    ' the type's default value, so a reference of 0 or an empty gift card is
                    ' stored as NULL. Text values have single quotes doubled before quoting.
                    For Each mov In BE.Movimientos

                        Secuencia_Movimiento += 1

                        'SQL_Nota_Credito
                        SQL_NC &= "INSERT INTO movimiento_documento_caja (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA," & _
                                    "SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO," & _
                                    "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                    "codigo_movimiento_caja_ref,codigo_transaccion_ref,flag_nc_otro_pos,flag_enviado," & _
                                    "gift_card,gift_saldo,gift_fecha," & _
                                    "nc_saldo,nc_documento,nc_fecha,nc_origen," & _
                                    "CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) " & _
                                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & _
                                    BE.Codigo_Movimiento_Caja & "'," & _
                                    "'" & mov.Secuencia_Movimiento & "','" & TelviZo.BusinessEntities.Definiciones.MiFecha(mov.Fecha.Date) & "','" & mov.Tipo_Cambio & "'," & _
                                    "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina() & "'," & _
                                    "" & IIf(mov.Codigo_Movimiento_Caja_Ref = Nothing, "NULL", "'" & mov.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                    "" & IIf(mov.Codigo_Transaccion_Ref = Nothing, "NULL", "'" & mov.Codigo_Transaccion_Ref & "'") & ",'" & _
                                    Replace(mov.Flag_NC_Otro_Pos, "'", "''") & "','N'," & _
                                    "" & IIf(mov.Gift_Card = "", "NULL", "'" & Replace(mov.Gift_Card, "'", "''") & "'") & "," & _
                                    "" & IIf(mov.Gift_Saldo = Nothing, "NULL", "'" & mov.Gift_Saldo & "'") & "," & _
                                    "" & IIf(mov.Gift_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(mov.Gift_Fecha) & "'") & "," & _
                                    "" & IIf(mov.NC_Saldo = Nothing, "NULL", "'" & mov.NC_Saldo & "'") & "," & _
                                    "" & IIf(mov.NC_Documento = "", "NULL", "'" & Replace(mov.NC_Documento, "'", "''") & "'") & "," & _
                                    "" & IIf(mov.NC_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(mov.NC_Fecha) & "'") & "," & _
                                    "" & IIf(mov.NC_Origen = "", "NULL", "'" & Replace(mov.NC_Origen, "'", "''") & "'") & "," & _
                                    "'" & Replace(mov.Codigo_Forma_PagoVenta, "'", "''") & "','" & Replace(mov.Codigo_Moneda, "'", "''") & "','" & mov.Importe_Total & "'); "

                    Next

                    For Each cov As Documento_Caja_BE.MovimientoBE In BE.Movimientos

                        SQL_Auxiliar = ""

                        ' Reverse rows exist only for movements with a non-zero reference. Each is
                        ' written under the referenced movement's code and points back to this
                        ' document through codigo_movimiento_caja_ref. It uses payment form '006',
                        ' the form ListaNotaCredito_Movimientos lists.
                        If cov.Codigo_Movimiento_Caja_Ref <> 0 Then

                            Nro_NC_COV += 1

                            SQL_Auxiliar = "select top 1 SECUENCIA_MOVIMIENTO from movimiento_documento_caja " & _
                                           "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_movimiento_caja='" & cov.Codigo_Movimiento_Caja_Ref & "' " & _
                                           "order by SECUENCIA_MOVIMIENTO desc"

                            Dim Secuencia_Movimiento_COV As Integer = 0

                            Dim cmd1 As DbCommand = db.GetSqlStringCommand(SQL_Auxiliar)
                            ' Read inside txn, so rows written earlier in this transaction count.
                            ' If the referenced movement holds sequences 1 to 5, TOP 1 DESC
                            ' returns 5 and the next is 6. With no rows the sequence starts at 1.
                            Dim dr As DbDataReader = CType(db.ExecuteReader(cmd1, txn), DbDataReader)

                            If dr.HasRows Then
                                While dr.Read
                                    Secuencia_Movimiento_COV = dr("SECUENCIA_MOVIMIENTO") + 1
                                End While
                            Else
                                Secuencia_Movimiento_COV = 1
                            End If
                            dr.Close()
                            cmd1.Dispose()

                            Dim Clave_Ref As String = CStr(cov.Codigo_Movimiento_Caja_Ref)
                            ' The database-derived number goes through Util.SiguienteEnLote with
                            ' Secuencias_COV and the reference key, and its result is the sequence
                            ' stored in the reverse row.
                            Secuencia_Movimiento_COV = Util.SiguienteEnLote(Secuencias_COV, Clave_Ref, Secuencia_Movimiento_COV)


                            SQL_COV &= "INSERT INTO movimiento_documento_caja (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA," & _
                                    "SECUENCIA_MOVIMIENTO,FECHA,TIPO_CAMBIO," & _
                                    "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                    "codigo_movimiento_caja_ref,flag_nc_otro_pos,flag_enviado," & _
                                    "CODIGO_FORMA_PAGOVENTA,CODIGO_MONEDA,IMPORTE_TOTAL) " & _
                                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & _
                                    cov.Codigo_Movimiento_Caja_Ref & "'," & _
                                    "'" & Secuencia_Movimiento_COV & "','" & TelviZo.BusinessEntities.Definiciones.MiFecha(cov.Fecha.Date) & "','" & cov.Tipo_Cambio & "'," & _
                                    "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina() & "'," & _
                                    "" & IIf(BE.Codigo_Movimiento_Caja = Nothing, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & ",'" & _
                                     Replace(cov.Flag_NC_Otro_Pos, "'", "''") & "','N'," & _
                                     "'006','" & Replace(cov.Codigo_Moneda, "'", "''") & "','" & cov.Importe_Total & "'); "

                        End If

                    Next

                    ' Both branches run the same two batches; they differ only in whether the sale
                    ' record is saved first. With Grabar True, a False from
                    ' Movimiento_Caja_Venta_DAO.Nuevo skips both batches and goes to rollback.
                    If Not BE_Mov_CajaVenta.Grabar Then

                        'GRABANDO EN SQLSERVER

                        cmd = db.GetSqlStringCommand(SQL_NC)

                        ' The reported affected-row count must equal exactly twice the movement
                        ' count: three movements need 6. Any other number, higher or lower, leads
                        ' to rollback.
                        If db.ExecuteNonQuery(cmd, txn) = (Secuencia_Movimiento * 2) Then

                            ' When no movement had a reference, SQL_COV is empty and the first
                            ' batch alone is enough to commit.
                            If SQL_COV <> "" Then

                                cmd = db.GetSqlStringCommand(SQL_COV)

                                ' The reverse rows follow the same exact-match rule: two
                                ' referenced movements must report 4 affected rows.
                                If db.ExecuteNonQuery(cmd, txn) = (Nro_NC_COV * 2) Then

                                    txn.Commit()
                                    Return True

                                End If

                            Else
                                txn.Commit()
                                Return True
                            End If

                        End If

                    Else

                        ' The sale record is written before either batch is sent, so a failure
                        ' here leaves no movement SQL executed.
                        If Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, BE.Codigo_Movimiento_Caja, txn) Then

                            'GRABANDO EN SQLSERVER

                            cmd = db.GetSqlStringCommand(SQL_NC)

                            If db.ExecuteNonQuery(cmd, txn) = (Secuencia_Movimiento * 2) Then

                                If SQL_COV <> "" Then

                                    cmd = db.GetSqlStringCommand(SQL_COV)

                                    If db.ExecuteNonQuery(cmd, txn) = (Nro_NC_COV * 2) Then

                                        txn.Commit()
                                        Return True

                                    End If

                                Else
                                    txn.Commit()
                                    Return True
                                End If

                            End If

                        End If

                    End If

                    ' Reached after any mismatched count or failed DAO call, undoing everything
                    ' executed in txn.
                    txn.Rollback()

                    Return False

                Catch ex As Exception

                    ' Rolls back before rethrowing; only the message survives in the new
                    ' Exception.
                    txn.Rollback()

                    Throw New Exception(ex.Message)

                End Try


            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists gift-card payment movements not yet sent (flag_enviado 'N'); the payment form comes
    ''' from the codigo_gift_card_pos setting. The WHERE tests on columns of b drop rows without a
    ''' matching header, despite the left join. They also exclude voided headers ('05') and credit
    ''' notes ('003'). documento gets an FT, BV or NC prefix by document code and is NULL for any
    ''' other code.
    ''' </summary>
    Public Shared Function ListarNoEnviados() As DataTable

        Dim SQL As String = "select a.codigo_movimiento_caja,a.gift_card,b.fecha,c.auxiliar,a.codigo_moneda,a.importe_total,a.fecha_creacion,a.usuario_creacion,a.maquina_creacion,a.secuencia_movimiento," & _
                            "documento=case " & _
                            "when b.codigo_documento='001' then " & _
                             "'FT ' + b.documento " & _
                             "when b.codigo_documento='002' then " & _
                             "'BV ' + b.documento " & _
                             "when b.codigo_documento='003' then " & _
                             "'NC ' + b.documento " & _
                            "END" & _
                            " from movimiento_documento_caja a " & _
                            "left join cabecera_documento_caja b " & _
                            "on a.codigo_empresa=b.codigo_empresa " & _
                            "and a.codigo_movimiento_caja=b.codigo_movimiento_caja " & _
                            "left join m_auxiliares c " & _
                            "on a.codigo_empresa=c.codigo_empresa " & _
                            "and b.tipo_auxiliar=c.tipo_auxiliar " & _
                            "and b.codigo_auxiliar=c.codigo_auxiliar " & _
                            "where b.codigo_estado<>'05' and b.codigo_documento<>'003' " & _
                            "and a.flag_enviado='N' " & _
                            "and a.codigo_forma_pagoventa='" & ConfigurationManager.AppSettings("codigo_gift_card_pos") & "' " & _
                            "and a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)

        Try

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists non-credit-note, non-voided documents in the date range whose pending amount is above
    ''' zero. Pending is the total, minus the importe_acuenta of active credit notes referencing the
    ''' document, minus the document's own importe_acuenta. Example: total 100, notes 30 and own 50
    ''' give 20. A NULL sum or amount counts as 0.
    ''' </summary>
    Public Shared Function Listar_DocsNoCancelados(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable

        ' The label prefix depends on flag_docmanual: 'S' gives FT, BV or NC, and anything else
        ' gives TF, TB or TN, followed by a space and the document number. The range end is moved
        ' to 23:59 of Fecha_Fin so that day's documents fall inside BETWEEN.
        Dim SQL As String = "SELECT a.codigo_movimiento_caja,a.fecha,b.auxiliar,c.abreviado AS mon,a.importe_total," & _
                            "ISNULL(a.importe_acuenta,0.0) AS importe_acuenta,d.estado,pendiente=(a.importe_total-" & _
                            "ISNULL((SELECT SUM(ISNULL(e.importe_acuenta,0.0)) FROM cabecera_documento_caja e " & _
                            "WHERE a.codigo_empresa=e.codigo_empresa AND e.codigo_documento='003' " & _
                            "AND e.codigo_estado<>'05' AND e.codigo_movimiento_caja_ref=a.codigo_movimiento_caja)," & _
                            "0.0) -ISNULL(a.importe_acuenta,0.0))," & _
                            "documento=CASE a.codigo_documento " & _
                            "WHEN '001' THEN CASE WHEN a.flag_docmanual='S' THEN 'FT' ELSE 'TF' END " & _
                            "WHEN '002' THEN CASE WHEN a.flag_docmanual='S' THEN 'BV' ELSE 'TB' END " & _
                            "WHEN '003' THEN CASE WHEN a.flag_docmanual='S' THEN 'NC' ELSE 'TN' END END + ' ' +  a.documento " & _
                            "FROM cabecera_documento_caja a " & _
                            "LEFT JOIN m_auxiliares b ON a.codigo_empresa=b.codigo_empresa " & _
                            "AND a.tipo_auxiliar=b.tipo_auxiliar AND a.codigo_auxiliar=b.codigo_auxiliar " & _
                            "LEFT JOIN m_moneda c ON a.codigo_moneda=c.codigo_moneda " & _
                            "LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado " & _
                            "WHERE a.codigo_estado<>'05' AND a.codigo_documento<>'003' " & _
                            "AND (a.importe_total-ISNULL((SELECT SUM(ISNULL(e.importe_acuenta,0.0)) " & _
                            "FROM cabecera_documento_caja e " & _
                            "WHERE a.codigo_empresa=e.codigo_empresa AND e.codigo_documento='003' " & _
                            "AND e.codigo_estado<>'05' AND e.codigo_movimiento_caja_ref=a.codigo_movimiento_caja)," & _
                            "0.0)-ISNULL(a.importe_acuenta,0.0))>0 " & _
                            "AND a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' " & _
                            "AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct series, meaning the first three characters of documento, for the given
    ''' manual flag and document code, highest first. Both filters are bound as parameters, and a
    ''' Nothing argument is sent as an empty string.
    ''' </summary>
    Public Shared Function ListaCBSerie(ByVal Flag_DocManual As String, _
                                        ByVal Codigo_Documento As String)

        Dim SQL As String = "select SUBSTRING(documento,1,3) as serie " & _
                            "from cabecera_documento_caja " & _
                            "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "and flag_docmanual=@Flag_DocManual " & _
                            "and codigo_documento=@Codigo_Documento " & _
                            "group by SUBSTRING(documento,1,3) order by serie desc"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)

        db.AddInParameter(cmd, "@Flag_DocManual", DbType.String, If(Flag_DocManual, ""))
        db.AddInParameter(cmd, "@Codigo_Documento", DbType.String, If(Codigo_Documento, ""))

        Try

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists credit notes from cabecera_documento, filtered by idempresa rather than
    ''' codigo_empresa. It keeps document code '069' or the two configured credit-note codes,
    ''' excludes voided notes, and requires importe_total times -1 minus the applied amount to be
    ''' above zero. For a note with nothing applied, only a negative importe_total passes.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Cabecera(ByVal filtro As String) As DataTable

        Dim SQL As String = "select " & _
                            "a.idtransaccion,documento=(e.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000'))," & _
                            "a.fecha_documento,a.codigo_documento,b.persona,c.abreviado as moneda,d.estado,a.importe_total," & _
                            "a.flag_pos_manual,isnull(a.importe_acuenta,0.0) as aplicado,(a.importe_total*-1 + isnull(a.importe_acuenta,0.0)) as saldo," & _
                            "a.codigo_moneda " & _
                            "from cabecera_documento a  with (nolock) " & _
                            "left join m_personas b  with (nolock) on a.idpersona=b.idpersona " & _
                            "left join m_moneda c  with (nolock) on a.codigo_moneda=c.codigo_moneda " & _
                            "left join m_estados d  with (nolock) on a.codigo_estado=d.codigo_estado " & _
                            "left join documentos e  with (nolock) on a.codigo_documento=e.codigo_documento " & _
                            "where a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " & _
                            "and a.codigo_estado<>'05' " & _
                            "and a.codigo_documento in ('069', '" & ConfigurationManager.AppSettings("doc_notacredito_manual") & "','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') " & _
                            "and (a.importe_total*-1 - isnull(a.importe_acuenta,0.0))>0 "

        ' filtro is appended verbatim after " and ", so it must be a complete SQL condition over
        ' the aliases a to e. An empty string leaves the base query unchanged.
        If filtro <> "" Then
            SQL += " and " & filtro
        End If

        SQL &= " order by a.fecha_documento desc"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)

        Dim dt As New DataTable
        Dim dc As New DataColumn

        Try

            dt = db.ExecuteDataSet(cmd).Tables(0)

            ' The Boolean column rpta is added after loading, so every row starts with DBNull in
            ' it.
            dc = New DataColumn
            dc.DataType = System.Type.GetType("System.Boolean")
            dc.ColumnName = "rpta"
            dt.Columns.Add(dc)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Lists one cash movement's payment-form '006' rows in sequence order. These are the reverse
    ''' rows the two save methods write under a referenced movement. The join through
    ''' codigo_movimiento_caja_ref brings in the document that created each row, with its FT, BV or
    ''' NC label and its state.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Movimientos(ByVal Codigo_Movimiento_Caja As Integer) As DataTable

        Dim SQL As String = "select a.secuencia_movimiento,a.fecha,b.codigo_documento,b.documento,a.nc_saldo," & _
                            "doc=case when b.codigo_documento='001' then 'FT ' + b.documento when b.codigo_documento='002' then 'BV ' + b.documento when b.codigo_documento='003' then 'NC ' + b.documento END,a.importe_total,a.usuario_creacion,a.maquina_creacion," & _
                            "c.estado from movimiento_documento_caja a  with (nolock) left join cabecera_documento_caja b  with (nolock) on a.codigo_empresa=b.codigo_empresa " & _
                            "and isnull(a.codigo_movimiento_caja_ref,0)=b.codigo_movimiento_caja left join m_estados c  with (nolock) on b.codigo_estado=c.codigo_estado " & _
                            "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "' " & _
                            "and a.codigo_forma_pagoventa='006'" & _
                            "order by a.secuencia_movimiento"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)

        Try

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
