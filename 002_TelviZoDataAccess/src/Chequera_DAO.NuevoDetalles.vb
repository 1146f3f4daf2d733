Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Chequera_DAO

    ''' <summary>
    ''' Creates one cheque entry and everything tied to it inside a single transaction. It fixes the
    ''' cheque number, then runs a chain of dependent inserts, each of which must succeed before the
    ''' next: provisions, provision movements, document movements, the listed bank movements, the
    ''' main bank movement, the voucher, the detalle_chequera row and finally its item rows. On full
    ''' success it commits and returns the cheque number. Any failed step rolls back and returns 0.
    ''' Exceptions are rolled back and rethrown as a new Exception that carries only the original
    ''' message.
    ''' </summary>
    Public Shared Function Nuevo_Detalles(ByVal BE As Chequera_BE.DetalleBE, ByVal BE_CtaBcoMov As Movimiento_Cuenta_Banco_BE, ByVal BE_Prov_Mov As List(Of Provision_BE.MovimientoBE), ByVal Be_Vou As Voucher_BE, ByVal BE_Prov As List(Of Provision_BE), ByVal BE_Doc_Mov As List(Of Documento_Transaccion_BE.MovimientoBE), ByVal BE_CtaBcoMov_I As List(Of Movimiento_Cuenta_Banco_BE)) As Integer
        Dim db As New SqlDatabase(Conexion)

        ' Counts the items processed. The same counter gives each item's parameter-name suffix and
        ' the number of item rows the final batch must affect.
        Dim cont_d As Integer = 0
        ' Holds the cheque number that every DAO call in the chain receives and that the method
        ' returns on success.
        Dim cheque As Integer = 0
        Dim sql_d As String
        Dim cd As DbCommand

        ' Receives the voucher id from Voucher_DAO.Nuevo. It is stored in the idvoucher column and
        ' must be positive for the chain to continue.
        Dim anexo As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' Every DAO call below gets this same transaction, so all rows written by the
                ' chain commit or roll back together.
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    ' An audit header is created only when the caller did not supply one. The new
                    ' id is written back into BE and later stored in the idauditoria column.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", tr)
                    End If

                    ' If no audit id could be obtained, every nested block is skipped and
                    ' execution reaches the rollback at the end, returning 0.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.Tipo_movimiento.INSERT, BE.Concepto, tr) = True Then
                            ' A Secuencia of -1 means the caller's own cheque number is used. Any
                            ' other sequence gets the next free number for that bank, account,
                            ' sequence and company.
                            If BE.Secuencia = -1 Then
                                cheque = BE.Cheque
                            Else

                                'Verificar si existe otro cheque con la misma secuencia
                                Dim sql_cheque As String = "SELECT TOP 1 cheque " &
                                              "FROM detalle_chequera WITH (UPDLOCK, HOLDLOCK) " &
                                              "WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND secuencia=@secuencia AND " &
                                              "idempresa=@idempresa ORDER BY cheque DESC"

                                ' UPDLOCK with HOLDLOCK keeps the read range locked until this
                                ' transaction ends. Another transaction asking for the next number
                                ' in the same sequence therefore waits instead of reading the same
                                ' maximum.
                                Dim cc As DbCommand = db.GetSqlStringCommand(sql_cheque)
                                cc.CommandTimeout = 100000000
                                db.AddInParameter(cc, "@codigo_banco", DbType.String, "" & BE.Codigo_Banco)
                                db.AddInParameter(cc, "@cuenta_banco", DbType.String, "" & BE.Cuenta_Banco)
                                db.AddInParameter(cc, "@secuencia", DbType.String, CStr(BE.Secuencia))
                                ' The company id comes from the idempresa application setting. The
                                ' same value is written into the header and item rows below.
                                db.AddInParameter(cc, "@idempresa", DbType.String, "" & ConfigurationManager.AppSettings("idempresa"))
                                Using dr As DbDataReader = db.ExecuteReader(cc, tr)
                                    ' TOP 1 with ORDER BY cheque DESC returns at most the highest
                                    ' existing number, so the loop body runs once. Example: if the
                                    ' highest cheque is 1045, cheque becomes 1046; with no rows
                                    ' the sequence starts at 1.
                                    If dr.HasRows = True Then
                                        Do While dr.Read()
                                            cheque = dr("cheque") + 1
                                        Loop
                                    Else
                                        cheque = 1
                                    End If
                                    dr.Close()
                                End Using
                                cc.Dispose()

                                sql_cheque = ""
                            End If

                            ' Each call below receives the cheque number and the shared
                            ' transaction. A False or non-positive result at any level skips the
                            ' rest and falls through to the final rollback.
                            If Provision_DAO.Nuevo(BE_Prov, cheque, 0, True, tr) Then
                                If Provision_DAO.Nuevo_Movimiento(BE_Prov_Mov, cheque, 0, 0, 0, True, tr) = True Then
                                    If Documento_Transaccion_DAO.Nuevo_Movimiento(BE_Doc_Mov, cheque, 0, 0, 0, True, tr) = True Then
                                        If Movimiento_Cuenta_Banco_DAO.Nuevo(BE_CtaBcoMov_I, cheque, True, 0, tr) = True Then
                                            'Crea un nuevo movimiento
                                            BE.Movimiento = Movimiento_Cuenta_Banco_DAO.Nuevo(BE_CtaBcoMov, cheque, True, tr)
                                            ' The call on the line above, unlike the one before
                                            ' it, returns the id of the new bank movement. That id
                                            ' is kept in BE.Movimiento for the movimiento column,
                                            ' and 0 or less stops the chain.
                                            If BE.Movimiento > 0 Then

                                                ' The voucher is created with the bank, account,
                                                ' sequence and cheque number, so it can be matched
                                                ' to this cheque entry.
                                                anexo = Voucher_DAO.Nuevo(Be_Vou, 0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, BE.Secuencia, cheque, 0, 0, 0, 0, 0, True, tr)

                                                If anexo > 0 Then
                                                    ' Free-text fields (bank, account, responsable,
                                                    ' concepto, person type and id) are bound as
                                                    ' parameters; numbers, dates and flags are
                                                    ' concatenated as quoted literals. IdProyecto 0 and
                                                    ' a Pago_Diferido equal to the default Date value
                                                    ' (#12:00:00 AM#) become NULL. IIf evaluates both
                                                    ' branches, so MiFecha(BE.Pago_Diferido) runs even
                                                    ' when NULL is chosen. The status column is fixed to
                                                    ' '04' and the creation user comes from the
                                                    ' usuario_id setting.
                                                    sql_d = "INSERT INTO detalle_chequera " &
                                                         "(" &
                                                         "idempresa,codigo_banco,cuenta_banco,secuencia,cheque,importe,tipo_cambio,imprimio_cheque," &
                                                         "imprimio_voucher,flag_emitido,flag_autorizado,flag_anulado,es_diferido,entregado,detraccion," &
                                                         "recibo,detalle_glosa,flag_contabilizado,imprime_responsable,flag_liquidacion,flag_firmado," &
                                                         "flag_conciliado,aplicar_retencion_igv,importe_retencion,forzar_retencion_igv,fecha_creacion," &
                                                         "usuario_creacion,maquina_creacion,idauditoria,codigo_estado,idproyecto,pago_diferido," &
                                                         "fecha_emision,responsable,concepto,tipo_persona,idpersona,movimiento,idvoucher" &
                                                         ") VALUES (" &
                                                         "'" & ConfigurationManager.AppSettings("idempresa") & "'," &
                                                         "@codigo_banco,@cuenta_banco," &
                                                         "'" & BE.Secuencia & "','" & cheque & "'," &
                                                         "'" & BE.Importe & "','" & BE.Tipo_Cambio & "','N','N'," &
                                                         "'S','N','N','N'," &
                                                         "'N','N','S','N'," &
                                                         "'N','N','N'," &
                                                         "'N','N','" & BE.Aplicar_Retencion_IGV & "'," &
                                                         "'" & BE.Importe_Retencion & "','N'," &
                                                         "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," &
                                                         "'" & BE.IdAuditoria & "','04'," &
                                                         "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," &
                                                         "" & IIf(BE.Pago_Diferido = #12:00:00 AM#, "NULL", "'" & MiFecha(BE.Pago_Diferido) & "'") & "," &
                                                         "" & "'" & MiFecha(BE.Fecha_Emision.Date) & "',@responsable,@concepto," &
                                                         "" & "@tipo_persona,@idpersona," &
                                                         "" & "'" & BE.Movimiento & "','" & anexo & "'" &
                                                         "); "

                                                    cd = db.GetSqlStringCommand(sql_d)
                                                    cd.CommandTimeout = 100000000
                                                    ' Prefixing with "" turns a Nothing property into an
                                                    ' empty string, so each parameter always gets a
                                                    ' string value.
                                                    db.AddInParameter(cd, "@responsable", DbType.String, "" & BE.Responsable)
                                                    db.AddInParameter(cd, "@concepto", DbType.String, "" & BE.Concepto)
                                                    db.AddInParameter(cd, "@codigo_banco", DbType.String, "" & BE.Codigo_Banco)
                                                    db.AddInParameter(cd, "@cuenta_banco", DbType.String, "" & BE.Cuenta_Banco)
                                                    db.AddInParameter(cd, "@tipo_persona", DbType.String, "" & BE.Tipo_Persona)
                                                    db.AddInParameter(cd, "@idpersona", DbType.String, "" & BE.IdPersona)
                                                    ' Exactly one header row must be inserted; any other
                                                    ' count falls through to the rollback.
                                                    If db.ExecuteNonQuery(cd, tr) = 1 Then
                                                        ' Every item INSERT is appended to one batch. glosas
                                                        ' keeps each gloss in item order so that index i
                                                        ' matches @glosa(i+1), and textos collects all other
                                                        ' parameter names and values produced by Texto.
                                                        Dim sql_items As String = ""
                                                        Dim glosas As New List(Of String)
                                                        Dim textos As New Dictionary(Of String, String)
                                                        For Each DetBE As Chequera_BE.DetalleBE.DetalleItemBE In BE.Items
                                                            ' Incremented before the item's SQL is built, so the
                                                            ' first item uses suffix 1. For example, the third
                                                            ' item binds @glosa3, @cuenta3 and @documento3.
                                                            cont_d += 1
                                                            glosas.Add("" & DetBE.Glosa)
                                                            ' @codigo_banco and @cuenta_banco have no suffix, so
                                                            ' every item reuses the same dictionary entry and
                                                            ' one shared parameter. IIf evaluates both branches,
                                                            ' so Texto registers @partidaN, @cuentaN and the
                                                            ' rest even when the column gets NULL. Zero ids and
                                                            ' a zero Tipo_Cambio_Original become NULL, and
                                                            ' codigo_estado is fixed to '01'.
                                                            sql_items += "" &
                                                                  "INSERT INTO detalle_chequera_item (" &
                                                                  "idempresa," &
                                                                  "codigo_banco,cuenta_banco," &
                                                                  "secuencia,cheque,item," &
                                                                  "partida," &
                                                                  "codigo_concepto," &
                                                                  "cuenta," &
                                                                  "tipo_persona,idpersona," &
                                                                  "glosa,tipo_cambio," &
                                                                  "codigo_documento," &
                                                                  "documento," &
                                                                  "codigo_banco_ref," &
                                                                  "cuenta_banco_ref," &
                                                                  "idprovision," &
                                                                  "codigo_moneda,transferencia," &
                                                                  "centro_costo," &
                                                                  "dh,importe,no_registrado," &
                                                                  "adelanto,codigo_estado," &
                                                                  "retencion,retencion_soles,retencion_dolares," &
                                                                  "retener_total,es_detraccion,analitico_contable," &
                                                                  "tipo_cambio_original," &
                                                                  "dtc,flag_fondo_garantia," &
                                                                  "fecha_creacion,usuario_creacion,maquina_creacion," &
                                                                  "redondeo_soles,redondeo_dolares," &
                                                                  "idanexo," &
                                                                  "idtransaccion) " &
                                                                  "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," &
                                                                  Texto(textos, "@codigo_banco", BE.Codigo_Banco) & "," & Texto(textos, "@cuenta_banco", BE.Cuenta_Banco) & "," &
                                                                  "'" & BE.Secuencia & "','" & cheque & "','" & DetBE.Item & "'," &
                                                                  "" & IIf(DetBE.Partida = "", "NULL", Texto(textos, "@partida" & cont_d, DetBE.Partida)) & "," &
                                                                  "" & IIf(DetBE.Codigo_Concepto = 0, "NULL", "'" & DetBE.Codigo_Concepto & "'") & "," &
                                                                  "" & IIf(DetBE.Cuenta = "", "NULL", Texto(textos, "@cuenta" & cont_d, DetBE.Cuenta)) & "," &
                                                                  Texto(textos, "@tipo_persona" & cont_d, DetBE.Tipo_Persona) & "," & Texto(textos, "@idpersona" & cont_d, DetBE.IdPersona) & "," &
                                                                  "@glosa" & cont_d & ",'" & DetBE.Tipo_Cambio & "'," &
                                                                  "" & IIf(DetBE.Codigo_Documento = "", "NULL", Texto(textos, "@codigo_documento" & cont_d, DetBE.Codigo_Documento)) & "," &
                                                                  "" & IIf(DetBE.Documento = "", "NULL", Texto(textos, "@documento" & cont_d, DetBE.Documento)) & "," &
                                                                  "" & IIf(DetBE.Codigo_Banco_Ref = "", "NULL", Texto(textos, "@codigo_banco_ref" & cont_d, DetBE.Codigo_Banco_Ref)) & "," &
                                                                  "" & IIf(DetBE.Cuenta_Banco_Ref = "", "NULL", Texto(textos, "@cuenta_banco_ref" & cont_d, DetBE.Cuenta_Banco_Ref)) & "," &
                                                                  "" & IIf(DetBE.IdProvision = 0, "NULL", "'" & DetBE.IdProvision & "'") & "," &
                                                                  "'" & DetBE.Codigo_Moneda & "','" & DetBE.Transferencia & "'," &
                                                                  "" & IIf(DetBE.Centro_Costo = "", "NULL", Texto(textos, "@centro_costo" & cont_d, DetBE.Centro_Costo)) & "," &
                                                                  "'" & DetBE.DH & "','" & DetBE.Importe & "','" & DetBE.No_Registrado & "'," &
                                                                  "'" & DetBE.Adelanto & "','01'," &
                                                                  "'" & DetBE.Retencion & "','" & DetBE.Retencion_Soles & "','" & DetBE.Retencion_Dolares & "'," &
                                                                  "'N','" & DetBE.Es_Detraccion & "','" & DetBE.Analitico_Contable & "'," &
                                                                  "" & IIf(Convert.ToDouble(DetBE.Tipo_Cambio_Original) = 0, "NULL", "'" & DetBE.Tipo_Cambio_Original & "'") & "," &
                                                                  "'" & DetBE.DTC & "','" & DetBE.Flag_Fondo_Garantia & "'," &
                                                                  "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," &
                                                                  "'" & DetBE.Redondeo_Soles & "','" & DetBE.Redondeo_Dolares & "'," &
                                                                  "" & IIf(DetBE.IdAnexo = 0, "NULL", "'" & DetBE.IdAnexo & "'") & "," &
                                                                  "" & IIf(DetBE.IdTransaccion = 0, "NULL", "'" & DetBE.IdTransaccion & "'") & "); "

                                                            ' An item flagged as detraction (Es_Detraccion "S"),
                                                            ' registered (No_Registrado "N") and linked to a
                                                            ' provision cancels that provision's detraction
                                                            ' inside the same transaction. If that fails, the
                                                            ' method rolls back at once and returns 0 without
                                                            ' running the item batch.
                                                            If DetBE.No_Registrado = "N" And DetBE.Es_Detraccion = "S" And DetBE.IdProvision > 0 Then
                                                                If Provision_DAO.Cancela_Detraccion(DetBE.IdProvision, DetBE.IdAuditoria_Provision, tr) = True Then
                                                                Else
                                                                    tr.Rollback()
                                                                    Return 0
                                                                End If
                                                            End If

                                                        Next

                                                        ' With no items, only the header row exists and it
                                                        ' is committed on its own.
                                                        If sql_items <> "" Then
                                                            Dim c As DbCommand = db.GetSqlStringCommand(sql_items)
                                                            c.CommandTimeout = 100000000
                                                            ' Gloss parameters are added by position, producing
                                                            ' @glosa1 up to @glosaN to match the suffixes used
                                                            ' while building the SQL.
                                                            For i As Integer = 0 To glosas.Count - 1
                                                                db.AddInParameter(c, "@glosa" & (i + 1), DbType.String, glosas(i))
                                                            Next
                                                            ' Each entry is added once, because the dictionary
                                                            ' holds one value per name even when Texto set the
                                                            ' name several times.
                                                            For Each kv As KeyValuePair(Of String, String) In textos
                                                                db.AddInParameter(c, kv.Key, DbType.String, kv.Value)
                                                            Next
                                                            ' The batch's total affected-row count must equal
                                                            ' the number of items. For example, 3 items need 3
                                                            ' rows; any other count falls through to the
                                                            ' rollback.
                                                            If db.ExecuteNonQuery(c, tr) = cont_d Then
                                                                tr.Commit()
                                                                Return cheque
                                                            End If
                                                        Else
                                                            tr.Commit()
                                                            Return cheque
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If

                    ' Reached whenever a step in the chain returned False, 0 or an unexpected row
                    ' count; the caller receives 0.
                    tr.Rollback()
                    Return 0
                Catch ex As Exception
                    ' Any exception undoes all work of the chain. The rethrown exception carries
                    ' only the message, not the original type or stack trace.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also wraps failures raised before the transaction exists, such as opening the
            ' connection.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stores the value in the dictionary under the given parameter name and returns that name, so
    ''' it can be placed directly in the SQL text. Concatenating with "" turns Nothing into an empty
    ''' string, and a repeated name overwrites the earlier value.
    ''' </summary>
    Private Shared Function Texto(ByVal valores As Dictionary(Of String, String), ByVal nombre As String, ByVal valor As String) As String
        valores(nombre) = "" & valor
        Return nombre
    End Function

End Class
