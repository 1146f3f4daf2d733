Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration
Imports System
Imports System.Collections.Generic
Imports Utilitarios
Imports TelviZo.BusinessEntities.Documento_Transaccion_BE
Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Reads the retention of one transaction, joined with its movement rows and its document
    ''' header, keeping only rows with flag_retencion = 'S'. The query runs outside any transaction.
    ''' When several rows match, each one overwrites the same object, so the last row read wins.
    ''' When none match, a new Retencion_BE with its default values is returned rather than Nothing.
    ''' </summary>
    Public Shared Function traerRetencion(idtransaccion As Integer) As TelviZo.BusinessEntities.Retencion_BE

        ' idtransaccion is an Integer, so it is concatenated as a bare number. importe_documento
        ' carries the header's importe_total, and movimiento identifies the movement row that
        ' actualizaRetencionEcuador later updates.
        Dim Sql As String = "select idretencion, a.idtransaccion, a.numero_establecimiento, punto_emision, numero_retencion, a.autorizacion, rubro, a.importe, porcentaje,importe_documento=c.importe_total,b.movimiento from retencion_documento a left join movimiento_documento b on a.idtransaccion = b.idtransaccion left join cabecera_documento c on a.idtransaccion = c.idtransaccion where a.idtransaccion = " & idtransaccion & " and flag_retencion = 'S' "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        Dim _Retencion_BE As New TelviZo.BusinessEntities.Retencion_BE

        Try

            dbCommand.CommandTimeout = 100000000

            ' The reader is disposed when the Using block exits, including through the Return
            ' inside it.
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read

                        ' Each column replaces DBNull with a default: 0 for the numeric columns,
                        ' and "" for rubro, importe_documento and movimiento. IIf evaluates both
                        ' branches, but reading dr(...) on a DBNull column does not throw, so this
                        ' is harmless.
                        _Retencion_BE.Idtransaccion = IIf(IsDBNull(dr("idtransaccion")), 0, dr("idtransaccion"))
                        _Retencion_BE.Idretencion = IIf(IsDBNull(dr("idretencion")), 0, dr("idretencion"))
                        _Retencion_BE.Importe = IIf(IsDBNull(dr("importe")), 0, dr("importe"))
                        _Retencion_BE.Porcentaje = IIf(IsDBNull(dr("porcentaje")), 0, dr("porcentaje"))
                        _Retencion_BE.Numero_documento = IIf(IsDBNull(dr("numero_retencion")), 0, dr("numero_retencion"))
                        _Retencion_BE.Punto_emision = IIf(IsDBNull(dr("punto_emision")), 0, dr("punto_emision"))
                        _Retencion_BE.Autorizacion = IIf(IsDBNull(dr("autorizacion")), 0, dr("autorizacion"))
                        _Retencion_BE.Numero_establecimiento = IIf(IsDBNull(dr("numero_establecimiento")), 0, dr("numero_establecimiento"))
                        _Retencion_BE.Rubro = IIf(IsDBNull(dr("rubro")), "", dr("rubro"))
                        _Retencion_BE.Importe_documento = IIf(IsDBNull(dr("importe_documento")), "", dr("importe_documento"))
                        _Retencion_BE.Idmovimiento = IIf(IsDBNull(dr("movimiento")), "", dr("movimiento"))

                    End While
                End If
                Return _Retencion_BE
            End Using

        Catch ex As Exception

            ' Only the message is preserved when rethrowing, exactly as in the other methods of
            ' this class.
            Throw New Exception(ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Records a list of payment movements in a connection and transaction of its own. For each
    ''' item it ensures an audit record exists, logs an audit movement of kind 2 ("COBRANZA"), works
    ''' out the next movement number for that transaction, and queues an INSERT. After the loop it
    ''' rolls back if any item failed; otherwise it runs the whole batch and commits only if enough
    ''' rows were affected. With BE = Nothing nothing runs and False is returned.
    ''' </summary>
    Public Shared Function registraMovimientos(BE As List(Of MovimientoBE)) As Boolean


        Dim sqlMovimientos, sql, SQL_Maximo As String

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand

        Dim ok, r, fallo As Boolean, Max, movi As Integer
        ' ultimos is shared by every iteration and keyed by idtransaccion text. The INSERTs are
        ' only queued and not yet executed, so the MAX query for a second movement of the same
        ' transaction still sees the same database maximum as the first. The dictionary is handed
        ' to Util.SiguienteEnLote together with that number.
        Dim ultimos As New Dictionary(Of String, Integer)

        ok = False
        movi = 0
        Max = 0

        Try

            sqlMovimientos = ""

            If Not IsNothing(BE) Then

                Using dbConnection As DbConnection = db.CreateConnection

                    dbConnection.Open()

                    Using dbTransaction As DbTransaction = dbConnection.BeginTransaction

                        Try

                            For Each movimientoBe As MovimientoBE In BE


                                ' The audit record for MOVIMIENTO_DOCUMENTO is created inside this
                                ' method's transaction, so a later rollback also removes it.
                                If movimientoBe.idauditoria = 0 Then
                                    movimientoBe.idauditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_DOCUMENTO", dbTransaction)
                                End If

                                ' A failed audit step only sets fallo; the loop keeps going, and
                                ' the final check rolls everything back.
                                If movimientoBe.idauditoria > 0 Then
                                    Dim validacion As Boolean = False
                                    validacion = Auditoria_DAO.Nuevo_Movimientos(movimientoBe.idauditoria, 2, "COBRANZA", dbTransaction)
                                    If validacion Then
                                        ' movi counts the queued INSERTs and becomes the minimum
                                        ' row count the batch must report.
                                        movi = movi + 1
                                        ' Reads the highest existing movement number for the
                                        ' transaction, within the open transaction. If movements 1
                                        ' and 2 exist, Max becomes 3; if none exist, it becomes 1.
                                        SQL_Maximo = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & movimientoBe.idtransaccion & "' ORDER BY movimiento DESC"
                                        dbCommand = db.GetSqlStringCommand(SQL_Maximo)
                                        dbCommand.CommandTimeout = 100000000

                                        Using dr As DbDataReader = db.ExecuteReader(dbCommand, dbTransaction)
                                            If dr.HasRows Then
                                                While dr.Read
                                                    Max = dr("movimiento") + 1
                                                End While
                                            Else
                                                Max = 1
                                            End If
                                        End Using
                                        dbCommand.Dispose()
                                        ' The dictionary key is the transaction id as text, so all
                                        ' movements of one document share a single entry.
                                        Dim clave As String = CStr(movimientoBe.idtransaccion)
                                        Max = Util.SiguienteEnLote(ultimos, clave, Max)
                                        SQL_Maximo = ""
                                        ' secuencia and iddistribucion are written unquoted, as
                                        ' numeric literals. An empty flag_retencion is stored as
                                        ' 'N'. A fecha_cobranza equal to Nothing (the default
                                        ' date) becomes NULL; otherwise only the first eight
                                        ' characters of MiFecha's text are kept. The estado de
                                        ' cuenta queries compare against that same eight-character
                                        ' form.
                                        sqlMovimientos += "INSERT INTO movimiento_documento " & _
                                                          "(" & _
                                                          "idtransaccion," & _
                                                          "movimiento," & _
                                                          "codigo_banco," & _
                                                          "cuenta_banco," & _
                                                          "secuencia," & _
                                                          "fecha,importe," & _
                                                          "importe_mn,importe_me," & _
                                                          "tipo_cambio,dif_tc," & _
                                                          "codigo_moneda,idauditoria," & _
                                                          "idempresa," & _
                                                          "flag_retencion," & _
                                                          "documento_referencia," & _
                                                          "codigo_estado," & _
                                                          "iddistribucion," & _
                                                          "fecha_cobranza" & _
                                                          ")" & _
                                                          "VALUES (" & _
                                                         "'" & movimientoBe.idtransaccion & "'," & _
                                                         "'" & Max & "'," & _
                                                         "" & _
                                                         IIf(movimientoBe.codigo_banco = "", "NULL", "'" & Replace(movimientoBe.codigo_banco, "'", "''") & "'") & "," & _
                                                         "" & _
                                                         IIf(movimientoBe.cuenta_banco = "", "NULL", "'" & Replace(movimientoBe.cuenta_banco, "'", "''") & "'") & "," & _
                                                         "" & movimientoBe.secuencia & "," & _
                                                         "'" & MiFecha(movimientoBe.fecha.Date) & "','" & movimientoBe.importe & "'," & _
                                                         "'" & movimientoBe.importe_mn & "'," & _
                                                         "'" & movimientoBe.importe_me & "'," & _
                                                         "'" & movimientoBe.tipo_cambio & "'," & _
                                                         "'" & movimientoBe.dif_tc & "'," & _
                                                         "'" & Replace(movimientoBe.codigo_moneda, "'", "''") & "'," & _
                                                         "'" & movimientoBe.idauditoria & "'," & _
                                                         "'" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                                         "'" & IIf(movimientoBe.flag_retencion = "", "N", Replace(movimientoBe.flag_retencion, "'", "''")) & "'," & _
                                                         "'" & Replace(movimientoBe.documento_referencia, "'", "''") & "'," & _
                                                         "'" & Replace(movimientoBe.codigo_estado, "'", "''") & "'," & _
                                                         "" & movimientoBe.iddistribucion & "," & _
                                                         "" & _
                                                         IIf(movimientoBe.fecha_cobranza = Nothing, "NULL", "'" & Left(MiFecha(movimientoBe.fecha_cobranza), 8) & "'") & _
                                                         " " & _
                                                         "); "

                                    Else
                                        fallo = True
                                    End If
                                Else
                                    fallo = True
                                End If
                            Next


                            ' One failure anywhere in the list discards the whole list, including
                            ' every audit record created so far.
                            If fallo Then
                                ok = False
                                dbTransaction.Rollback()
                            ElseIf sqlMovimientos = "" Then
                                ok = True
                                dbTransaction.Commit()
                            Else
                                dbCommand = db.GetSqlStringCommand(sqlMovimientos)
                                dbCommand.CommandTimeout = 100000000

                                ' The batch's total affected rows must be at least the number of
                                ' queued INSERTs; any larger count is also accepted.
                                r = (db.ExecuteNonQuery(dbCommand, dbTransaction) >= movi)
                                If r = True Then
                                    ok = True
                                    dbTransaction.Commit()
                                Else
                                    ok = False
                                    dbTransaction.Rollback()
                                End If
                            End If

                        Catch ex As Exception
                            ' Rolls back before rethrowing; the outer Catch then wraps the message
                            ' a second time.
                            dbTransaction.Rollback()
                            Throw New Exception(ex.Message)
                        End Try

                    End Using
                End Using
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Lists the retentions whose document date falls between fechaInicio and fechaFin, inclusive
    ''' because BETWEEN is used, for the company configured in idempresa, ordered by document date.
    ''' The condition on b.idempresa sits in the WHERE clause, so a retention without a matching
    ''' header row is not returned even though the join is a LEFT JOIN.
    ''' </summary>
    Public Shared Function traerRetenciones(fechaInicio As DateTime, fechaFin As DateTime) As DataTable

        Dim resultado As DataTable
        Dim SQL As String
        SQL = "select idretencion " & _
              ",documento_retencion=('RET '+ dbo.formatnum(a.idretencion,'000000')) " & _
              ",documento_venta=(c.abreviado+' '+ dbo.FormatNum(b.numero_establecimiento,'000') + '-' + dbo.FormatNum(b.numero_punto_emision,'000')  +'-'+dbo.formatnum(b.numero_documento,'000000')) " & _
              ",fecha_documento " & _
              ",d.persona " & _
              ",a.idtransaccion " & _
              ",b.idauditoria " & _
              ",moneda = e.abreviado " & _
              ",a.importe " & _
              ",a.porcentaje " & _
              "from retencion_documento a " & _
              "left join cabecera_documento b on  a.idtransaccion = b.idtransaccion " & _
              "left join documentos c on b.codigo_documento = c.codigo_documento " & _
              "left join m_personas d on b.idpersona = d.idpersona " & _
              "left join m_moneda e on b.codigo_moneda = e.codigo_moneda " & _
              "where fecha_documento between '" & MiFecha(fechaInicio) & "' and '" & MiFecha(fechaFin) & "' and b.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " order by fecha_documento asc "

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used, since the query produces one
            ' result set.
            resultado = db.ExecuteDataSet(cmd).Tables(0)
            Return resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates one retention and the amount of its retention movement in a single batch, within its
    ''' own transaction. importe, importe_mn and importe_me of the movement are all set to
    ''' be.Importe. The movement is located by be.Idtransaccion, be.Idmovimiento and flag_retencion
    ''' = 'S'. rubro and autorizacion go in as parameters; If(x, "") substitutes "" when either is
    ''' Nothing.
    ''' </summary>
    Public Shared Function actualizaRetencionEcuador(be As Retencion_BE, bemov As List(Of MovimientoBE)) As Boolean

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        Dim sql As String
        Dim ok As Boolean
        Try

            Using dbConnection As DbConnection = db.CreateConnection()
                dbConnection.Open()
                Using dbTransaction As DbTransaction = dbConnection.BeginTransaction
                    'inicio de transacciones
                    'proceso para actualizar retencion

                    Try

                        ' Amounts and the percentage are formatted with InvariantCulture so the
                        ' SQL literal always uses a period, for example 12.5 rather than 12,5.
                        sql = "update movimiento_documento set " & _
                        "importe=" & Convert.ToString(be.Importe, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                        "importe_mn=" & Convert.ToString(be.Importe, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                        "importe_me=" & Convert.ToString(be.Importe, System.Globalization.CultureInfo.InvariantCulture) & " " & _
                        "where " & _
                        "idtransaccion=" & be.Idtransaccion & " and movimiento =" & be.Idmovimiento & _
                        " and flag_retencion='S' and idempresa=" + ConfigurationManager.AppSettings("idempresa")

                        sql = sql & ";update retencion_documento set " & _
                        "numero_establecimiento=" & be.Numero_establecimiento & "," & _
                        "punto_emision=" & be.Punto_emision & "," & _
                        "numero_retencion=" & be.Numero_documento & "," & _
                        "porcentaje=" & Convert.ToString(be.Porcentaje, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                        "rubro=@rubro," & _
                        "autorizacion=@autorizacion," & _
                        "importe=" & Convert.ToString(be.Importe, System.Globalization.CultureInfo.InvariantCulture) & "" & _
                        " where idretencion=" & be.Idretencion

                        dbCommand = db.GetSqlStringCommand(sql)
                        db.AddInParameter(dbCommand, "@rubro", DbType.String, If(be.Rubro, ""))
                        db.AddInParameter(dbCommand, "@autorizacion", DbType.String, If(be.Autorizacion, ""))
                        dbCommand.CommandTimeout = 100000000
                        ' The count is the sum over both UPDATE statements, so a single matching
                        ' row in either table is enough to commit.
                        Dim r As Boolean = (db.ExecuteNonQuery(dbCommand, dbTransaction) >= 1)

                        If r = True Then
                            dbTransaction.Commit() 'hacer proceso
                            ok = True
                        Else
                            dbTransaction.Rollback()
                            ok = False
                        End If

                    Catch ex As Exception
                        ' Any error undoes both updates before the message is rethrown.
                        dbTransaction.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ok
    End Function

#Region "Estados En Cuenta"

    ''' <summary>
    ''' Builds a customer's statement for documents dated desde..hasta, excluding codigo_estado
    ''' '05'. Movements join only when fecha_cobranza is on or before hasta, so later payments are
    ''' left out. A document yields one row per joined movement, or a single row with empty movement
    ''' columns when it has none. saldo uses the header's own importe_acuenta column, because a
    ''' select-list alias cannot be referenced within the same list.
    ''' </summary>
    Public Shared Function estadoCuentaPorPersona(ByVal idpersona As Integer, desde As Date, hasta As Date, filtro As String) As DataTable

        Dim Sql As String

        ' condicional para traer comprobantes y retenciones.
        Sql = "select a.idtransaccion " & _
            ",fecha_documento " & _
            ",fecha_cobranza " & _
            ",documento=e.abreviado +' '+dbo.formatnum(numero_serie,'000')+'-'+dbo.formatnum(numero_documento,'000000') " & _
            ",recibo_cobranza=b.documento_referencia" & _
            ",a.importe_total  " & _
            ",importe_acuenta=b.importe " & _
            ",moneda=c.abreviado " & _
            ",saldo = importe_total-importe_acuenta " & _
            ",tipo_documento = e.abreviado " & _
            ",fecha_cobranza =CASE WHEN b.FECHA_COBRANZA>'" & Left(MiFecha(hasta), 8) & "' THEN '' ELSE b.FECHA_COBRANZA end " & _
            ",f.estado " & _
            ",g.forma_pago " & _
            ",d.persona " & _
            ",h.vendedor " & _
        "from cabecera_documento a with (nolock) " & _
        "left join movimiento_documento b with (nolock) on a.idtransaccion = b.idtransaccion  and fecha_cobranza <= '" & Left(MiFecha(hasta), 8) & "' " & _
        "left join m_moneda c with (nolock) on a.codigo_moneda=c.codigo_moneda " & _
        "left join m_personas d with (nolock) on a.idpersona=d.idpersona " & _
        "left join documentos e with (nolock) on a.codigo_documento = e.codigo_documento " & _
        "left join m_estados f with (nolock) on a.codigo_estado=f.codigo_estado " & _
        "left join m_formapago g with (nolock) on a.codigo_forpag=g.codigo_forpag " & _
        "left join CLIENTES_VENDEDORES h with (nolock) on a.idvendedor=h.idvendedor " & _
        "where a.codigo_estado<>'05' AND  a.idpersona=" & idpersona & " and fecha_documento between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "' "

        ' filtro is appended verbatim after AND, so it must be a valid SQL condition written
        ' against this query's aliases (a through h).
        If filtro <> "" Then
            Sql += " and " & filtro
        End If

        ' Documents are ordered by date, and by document number within the same date.
        Sql += " order by fecha_documento,numero_documento asc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ResultadoSet As DataSet = db.ExecuteDataSet(dbCommand)
            Return ResultadoSet.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sums, per person and vendor, total minus amount on account for documents with payment form
    ''' '002' in the date range. The HAVING clause keeps only groups whose difference is greater
    ''' than zero, with NULL sums treated as 0. Because the filter on g.codigo_forpag is in the
    ''' WHERE clause, documents without a matching payment-form row are excluded.
    ''' </summary>
    Public Shared Function estadoCuentaPorVendedor(ByVal idvendedor As Integer, desde As Date, hasta As Date, filtro As String) As DataTable

        Dim resultado As DataTable

        Dim Sql As String

        ' condicional para traer comprobantes y retenciones.
        Sql = "select d.persona,h.vendedor " & _
            ",saldo=(sum(a.importe_total)-sum(a.importe_acuenta) )" & _
        "from cabecera_documento a with (nolock) " & _
        "left join movimiento_documento b with (nolock) on a.idtransaccion = b.idtransaccion " & _
        "left join m_moneda c with (nolock) on a.codigo_moneda=c.codigo_moneda " & _
        "left join m_personas d with (nolock) on a.idpersona=d.idpersona " & _
        "left join documentos e with (nolock) on a.codigo_documento = e.codigo_documento " & _
        "left join m_estados f with (nolock) on a.codigo_estado=f.codigo_estado " & _
        "left join m_formapago g with (nolock) on a.codigo_forpag=g.codigo_forpag " & _
        "left join CLIENTES_VENDEDORES h with (nolock) on a.idvendedor=h.idvendedor " & _
        "where g.codigo_forpag='002' and fecha_documento between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "' "

        ' As in estadoCuentaPorPersona, filtro is raw SQL added after AND and must use the query's
        ' aliases.
        If filtro <> "" Then
            Sql += " and " & filtro
        End If

        ' Grouping is by the persona and vendedor names, so two people or vendors sharing a name
        ' end up in one row.
        Sql += " group by persona,vendedor" & _
        " having (isnull(sum(a.importe_total),0) - isnull(sum(a.importe_acuenta),0))>0 "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim ResultadoSet As DataSet = db.ExecuteDataSet(dbCommand)
            Return ResultadoSet.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region


End Class
