' Records a new bank-account movement in one database transaction. It reserves the next movement
' number for the company, bank and account, and optionally creates a linked voucher through
' Voucher_DAO. It then inserts the header row. When a transaction id is set, it also registers a
' payment movement through Documento_Transaccion_DAO and adjusts CABECERA_DOCUMENTO. Last, it
' inserts all detail rows in a single batch. Every command shares transactionx, so a failed count
' check or an exception rolls the whole set back, and a caller-supplied transaction is never
' committed here.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Movimiento_Cuenta_Banco_DAO
    ''' <summary>
    ''' Returns the new movement number, or 0 when a row count does not match. Be_Vou may be
    ''' Nothing; then no voucher is created and idvoucher is stored as NULL. When transactionx is
    ''' passed, every command runs on it and it is rolled back here on failure, but committing it is
    ''' left to the caller.
    ''' </summary>
    Public Shared Function Nuevo(BE As Movimiento_Cuenta_Banco_BE,
                               Be_Vou As Voucher_BE,
                               BEVentas As DocumentoVenta_BE,
                              Optional transactionx As System.Data.Common.DbTransaction = Nothing) As Integer

        Dim Detalles As Movimiento_Cuenta_Banco_BE.DetalleBE

        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())

        Dim dbcommand As System.Data.Common.DbCommand
        Dim secuenciadetalles As Integer = 0
        Dim correlativo As Integer = 0
        Dim idvoucher As Integer = 0
        ' True means this method began the transaction itself and is therefore the one that must
        ' commit it.
        Dim flagtransaction As Boolean = True

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection

                cn.Open()
                If Not IsNothing(transactionx) Then
                    flagtransaction = False
                Else
                    flagtransaction = True
                    ' When the caller supplies a transaction, the commands below run on that
                    ' transaction's connection, and cn is only opened and closed.
                    transactionx = cn.BeginTransaction
                End If
                Try

                    ' Resets the value on the caller's object; the header row then stores '0' in
                    ' idauditoria.
                    BE.IdAuditoria = 0
                    ' The updlock and holdlock hints keep the read range locked until the
                    ' transaction ends. A concurrent call for the same account therefore waits
                    ' instead of reading the same last number and producing a duplicate.
                    Dim ssql As String = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco  with (updlock, holdlock) " _
                    & "WHERE idempresa=@idempresa" _
                    & " AND codigo_banco=@codigo_banco" _
                    & " AND cuenta_banco=@cuenta_banco ORDER BY movimiento DESC"
                    dbcommand = db.GetSqlStringCommand(ssql)
                    db.AddInParameter(dbcommand, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                    db.AddInParameter(dbcommand, "@codigo_banco", DbType.String, BE.Codigo_Banco)
                    db.AddInParameter(dbcommand, "@cuenta_banco", DbType.String, BE.Cuenta_Banco)
                    dbcommand.CommandTimeout = 100000000
                    Using readerx As System.Data.Common.DbDataReader = db.ExecuteReader(dbcommand, transactionx)
                        ' TOP 1 with ORDER BY DESC yields at most one row. For example, a last
                        ' movement of 41 gives 42. An account with no movements yet starts at 1.
                        If readerx.HasRows Then
                            While readerx.Read()
                                correlativo = readerx("movimiento") + 1
                            End While
                        Else
                            correlativo = 1
                        End If
                        readerx.Close()
                    End Using

                    If IsNothing(Be_Vou) Then
                        idvoucher = 0
                    Else
                        ' Passes correlativo so the voucher refers to the movement number reserved
                        ' above. The call runs inside the same transaction.
                        idvoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, 0, 0, 0, correlativo, 0, 0, 0, False, transactionx)
                    End If

                    ' Continues only when a voucher was created with a positive id, or when none
                    ' was requested. A requested voucher that comes back as 0 or less skips
                    ' straight to the rollback and returns 0.
                    If idvoucher > 0 Or (idvoucher = 0 And IsNothing(Be_Vou)) Then
                        dbcommand.Dispose()

                        ssql = ""
                        ' The movement number, dates, amounts and the optional ids are
                        ' concatenated as quoted literals, while text fields go through
                        ' parameters. Tipo_Persona, IdPersona, idvoucher and IdProyecto equal to 0
                        ' are written as NULL. flag_conciliado and flag_contabilizado always start
                        ' as 'N'.
                        ssql += "INSERT INTO movimiento_cuenta_banco (idempresa,codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,descripcion," _
                       & "tipo_cambio,importe,codigo_concepto_movimiento,codigo_documento,documento,flag_conciliado,flag_contabilizado," _
                       & "flag_inicial,automatico,codigo_moneda,tipo_persona,idpersona,responsable,fecha_documento_caja,idauditoria,idvoucher," _
                       & "idproyecto,fecha_creacion,usuario_creacion,maquina_creacion,anticipo_regularizacion) " _
                       & "VALUES (@idempresa," _
                       & "@codigo_banco,@cuenta_banco," _
                       & "'" & correlativo & "','" _
                       & Definiciones.MiFecha(BE.Fecha.Date) & "',@ingreso_egreso,@descripcion," _
                       & "'" & BE.Tipo_Cambio & "','" & BE.Importe & "'," _
                       & "@codigo_concepto_movimiento," _
                       & "@codigo_documento," _
                       & "@documento," _
                       & "'N','N',@flag_inicial," _
                       & "@automatico,@codigo_moneda," _
                       & "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," _
                       & "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," _
                       & "@responsable,'" _
                       & Definiciones.MiFecha(BE.Fecha_Documento_Caja.Date) & "','" _
                       & BE.IdAuditoria & "'," _
                       & "" & IIf(idvoucher = 0, "NULL", "'" & idvoucher & "'") & "," _
                       & "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," _
                       & "" & "'" & Definiciones.MiFecha(Now) & "',@usuario_creacion,@maquina_creacion," _
                       & "@anticipo_regularizacion) "

                        dbcommand = db.GetSqlStringCommand(ssql)
                        dbcommand.CommandTimeout = 100000000
                        db.AddInParameter(dbcommand, "@idempresa", DbType.String, Texto(System.Configuration.ConfigurationManager.AppSettings("idempresa")))
                        db.AddInParameter(dbcommand, "@codigo_banco", DbType.String, Texto(BE.Codigo_Banco))
                        db.AddInParameter(dbcommand, "@cuenta_banco", DbType.String, Texto(BE.Cuenta_Banco))
                        db.AddInParameter(dbcommand, "@ingreso_egreso", DbType.String, Texto(BE.Ingreso_Egreso))
                        db.AddInParameter(dbcommand, "@descripcion", DbType.String, Texto(BE.Descripcion))
                        db.AddInParameter(dbcommand, "@codigo_concepto_movimiento", DbType.String, Texto(BE.Codigo_Concepto_Movimiento))
                        ' An empty code or document number is stored as NULL rather than as an
                        ' empty string.
                        db.AddInParameter(dbcommand, "@codigo_documento", DbType.String, IIf(BE.Codigo_Documento = "", DBNull.Value, Texto(BE.Codigo_Documento)))
                        db.AddInParameter(dbcommand, "@documento", DbType.String, IIf(BE.Documento = "", DBNull.Value, Texto(BE.Documento)))
                        db.AddInParameter(dbcommand, "@flag_inicial", DbType.String, Texto(BE.Flag_Inicial))
                        db.AddInParameter(dbcommand, "@automatico", DbType.String, Texto(BE.Automatico))
                        ' A trailing space is appended to the currency code before it is stored.
                        db.AddInParameter(dbcommand, "@codigo_moneda", DbType.String, Texto(BE.Codigo_Moneda) & " ")
                        db.AddInParameter(dbcommand, "@responsable", DbType.String, Texto(BE.Responsable))
                        db.AddInParameter(dbcommand, "@usuario_creacion", DbType.String, Texto(System.Configuration.ConfigurationManager.AppSettings("usuario_id")))
                        db.AddInParameter(dbcommand, "@maquina_creacion", DbType.String, Texto(Definiciones.Maquina))
                        db.AddInParameter(dbcommand, "@anticipo_regularizacion", DbType.String, Texto(BE.Anticipo_regularizacion))

                        ' The header insert must report exactly one row; any other count falls
                        ' through to the rollback at the end.
                        If db.ExecuteNonQuery(dbcommand, transactionx) = 1 Then
                            ' Cleared so that from here on ssql holds only the detail batch. If it
                            ' is still empty at the commit step, there were no details.
                            ssql = ""
                            Dim parametrosDetalle As New List(Of KeyValuePair(Of String, Object))
                            If Not IsNothing(BE.Detalles) Then

                                ' Each detail gets parameter names suffixed with a running
                                ' counter. With three details, for example, the batch uses
                                ' @d_glosa1, @d_glosa2 and @d_glosa3, so the names never collide
                                ' within the one command.
                                For Each Detalles In BE.Detalles

                                    secuenciadetalles += 1

                                    ' The movimiento column takes correlativo, and secuencia takes
                                    ' the detail's own Secuencia value. The counter only names
                                    ' parameters and counts the rows expected later.
                                    ssql += "INSERT INTO movimiento_cuenta_banco_detalle (" _
                               & "idempresa," _
                               & "codigo_banco,cuenta_banco," _
                               & "movimiento,secuencia," _
                               & "partida," _
                               & "codigo_concepto," _
                               & "cuenta," _
                               & "tipo_persona," _
                               & "idpersona," _
                               & "glosa,codigo_moneda," _
                               & "codigo_documento," _
                               & "documento," _
                               & "centro_costo," _
                               & "dh,importe," _
                               & "importe_soles,importe_dolares," _
                               & "fecha_emision,fecha_vence," _
                               & "analitico_contable," _
                               & "idanexo) " _
                               & "VALUES (@d_idempresa" & secuenciadetalles & "," _
                               & "@d_codigo_banco" & secuenciadetalles & ",@d_cuenta_banco" & secuenciadetalles & "," _
                               & "'" & correlativo & "','" _
                               & Detalles.Secuencia & "'," _
                               & "@d_partida" & secuenciadetalles & "," _
                               & "" & IIf(Detalles.Codigo_Concepto = 0, "NULL", "'" & Detalles.Codigo_Concepto & "'") & "," _
                                & "@d_cuenta" & secuenciadetalles & "," _
                             & "" & IIf(Detalles.Tipo_Persona = 0, "NULL", "'" & Detalles.Tipo_Persona & "'") & "," _
                             & "" & IIf(Detalles.IdPersona = 0, "NULL", "'" & Detalles.IdPersona & "'") & "," _
                             & "@d_glosa" & secuenciadetalles & ",@d_codigo_moneda" & secuenciadetalles & "," _
                             & "@d_codigo_documento" & secuenciadetalles & "," _
                            & "@d_documento" & secuenciadetalles & "," _
                            & "@d_centro_costo" & secuenciadetalles & "," _
                            & "@d_dh" & secuenciadetalles & ",'" & Detalles.Importe & "'," _
                            & "'" & Detalles.Importe_Soles & "','" & Detalles.Importe_Dolares & "'," _
                             & "'" & Definiciones.MiFecha(Detalles.Fecha_Emision.Date) & "','" & Definiciones.MiFecha(Detalles.Fecha_Vence.Date) & "'," _
                             & "@d_analitico_contable" & secuenciadetalles & "," _
                              & "" & IIf(Detalles.IdAnexo = 0, "NULL", "'" & Detalles.IdAnexo & "'") & "); "

                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_idempresa" & secuenciadetalles, Texto(System.Configuration.ConfigurationManager.AppSettings("idempresa"))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_codigo_banco" & secuenciadetalles, Texto(BE.Codigo_Banco)))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_cuenta_banco" & secuenciadetalles, Texto(BE.Cuenta_Banco)))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_partida" & secuenciadetalles, IIf(Detalles.Partida = "", DBNull.Value, Texto(Detalles.Partida))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_cuenta" & secuenciadetalles, IIf(Detalles.Cuenta = "", DBNull.Value, Texto(Detalles.Cuenta))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_glosa" & secuenciadetalles, Texto(Detalles.Glosa)))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_codigo_moneda" & secuenciadetalles, Texto(Detalles.Codigo_Moneda)))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_codigo_documento" & secuenciadetalles, IIf(Detalles.Codigo_Documento = "", DBNull.Value, Texto(Detalles.Codigo_Documento))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_documento" & secuenciadetalles, IIf(Detalles.Documento = "", DBNull.Value, Texto(Detalles.Documento))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_centro_costo" & secuenciadetalles, IIf(Detalles.Centro_Costo = "", DBNull.Value, Texto(Detalles.Centro_Costo))))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_dh" & secuenciadetalles, Texto(Detalles.DH)))
                                    parametrosDetalle.Add(New KeyValuePair(Of String, Object)("@d_analitico_contable" & secuenciadetalles, Texto(Detalles.Analitico_Contable)))

                                Next
                            End If


                            ' The list carries a single movement, built from the header amounts
                            ' and handed to Documento_Transaccion_DAO.
                            Dim me_Movimiento As New List(Of Documento_Transaccion_BE.MovimientoBE)
                            Dim MOV_BE As New Documento_Transaccion_BE.MovimientoBE

                            MOV_BE = New Documento_Transaccion_BE.MovimientoBE
                            MOV_BE.codigo_banco = BE.Codigo_Banco
                            MOV_BE.cuenta_banco = BE.Cuenta_Banco
                            MOV_BE.importe = BE.Importe
                            MOV_BE.codigo_moneda = BE.Codigo_Moneda
                            MOV_BE.idtransaccion = BE.Idtransaccion
                            ' For currency "01", Importe is the mn amount and is divided by the
                            ' rate for me; otherwise it is the me amount and is multiplied. For
                            ' example, 370 at 3.7 gives me 100, and 100 at 3.7 in the other
                            ' currency gives mn 370.
                            If BE.Codigo_Moneda = "01" Then
                                MOV_BE.importe_mn = BE.Importe
                                MOV_BE.importe_me = BE.Importe / BE.Tipo_Cambio
                            Else
                                MOV_BE.importe_mn = BE.Importe * BE.Tipo_Cambio
                                MOV_BE.importe_me = BE.Importe
                            End If

                            ' When tipo_nc is 2, the movement also receives the header date,
                            ' payment form "020" and FLAG_DEVOLUCION_DINERO "S"; otherwise these
                            ' fields stay unset.
                            If BE.tipo_nc = 2 Then
                                MOV_BE.fecha = BE.Fecha.Date
                                MOV_BE.codigo_forma_pagoventa = "020"
                                MOV_BE.FLAG_DEVOLUCION_DINERO = "S"
                            End If


                            me_Movimiento.Add(MOV_BE)


                            ' Registers the movement only when the header is linked to a
                            ' transaction, and does so within the same transaction so it is undone
                            ' with everything else.
                            If BE.Idtransaccion > 0 Then
                                Documento_Transaccion_DAO.Nuevo_Movimiento(me_Movimiento, 0, 0, 0, 0, False, transactionx)
                            End If

                            If BE.Idtransaccion > 0 Then

                                Dim se_actualiza As Integer
                                ' Subtracts the document's IMPORTE_TOTAL from its IMPORTE_ACUENTA
                                ' for that transaction id. The id is concatenated as integer text.
                                Dim addsql As String = "UPDATE CABECERA_DOCUMENTO SET IMPORTE_ACUENTA = IMPORTE_ACUENTA - IMPORTE_TOTAL WHERE IDTRANSACCION = " & BE.Idtransaccion.ToString
                                dbcommand = db.GetSqlStringCommand(addsql)
                                dbcommand.CommandTimeout = 100000000
                                se_actualiza = db.ExecuteNonQuery(dbcommand, transactionx)

                            End If

                            ' With no details to insert, the work is finished: commit only if this
                            ' method owns the transaction, then return the number.
                            If ssql = "" Then
                                If flagtransaction = True Then
                                    transactionx.Commit()
                                End If
                                Return correlativo
                            Else
                                dbcommand = db.GetSqlStringCommand(ssql)
                                dbcommand.CommandTimeout = 100000000
                                ' Every detail parameter is added as String. Values already
                                ' replaced by DBNull still reach the database as NULL.
                                For Each parametro As KeyValuePair(Of String, Object) In parametrosDetalle
                                    db.AddInParameter(dbcommand, parametro.Key, DbType.String, parametro.Value)
                                Next


                                ' The batch's reported row count must equal the number of details.
                                ' Three details must report 3; any other result falls through to
                                ' the rollback.
                                If db.ExecuteNonQuery(dbcommand, transactionx) = secuenciadetalles Then
                                    If flagtransaction = True Then
                                        transactionx.Commit()
                                    End If
                                    Return correlativo
                                End If
                            End If
                        End If

                    End If

                    ' Reached whenever a count check fails. This rolls back even a caller-supplied
                    ' transaction, then signals failure with 0.
                    transactionx.Rollback()
                    Return 0
                Catch ex As Exception
                    ' The rollback comes before rethrowing. The new exception carries only the
                    ' original message, not its type or stack trace.
                    transactionx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures while opening the connection or beginning the transaction, and
            ' wraps the message again in a plain Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string. Missing values therefore become empty
    ''' text, not NULL, unless the caller above maps "" to DBNull.
    ''' </summary>
    Private Shared Function Texto(valor As Object) As String
        Return Convert.ToString(valor)
    End Function
End Class
