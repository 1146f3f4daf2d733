' Records cash-document movements, together with their counter-movements on referenced documents,
' and reads how much of a sale is still outstanding after its credit notes. Nuevo_Movimiento
' builds two batches of INSERT statements and reads the next sequence numbers for referenced
' documents. It then runs both batches and two other DAO saves inside one transaction, and commits
' only if every step succeeds. ListaDetalleNotaCredito loads a transaction's detail lines and
' subtracts the quantities of every active credit note that references it.
Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Returns True after commit and False after rollback when a step affects too few rows or a
    ''' called DAO returns False. Any exception rolls back and is rethrown as a new Exception
    ''' carrying only the original message.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As TelviZo.BusinessEntities.Documento_Caja_BE, _
                                            ByVal BE_Mov_CajaVenta As TelviZo.BusinessEntities.Movimiento_Caja_Venta_BE, _
                                            ByVal BE_Mov_CajaVenta_Cuotas As List(Of TelviZo.BusinessEntities.Movimiento_Caja_Venta_Cuotas_BE)) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand
        Dim secuencia As Integer = 0
        Dim secuencia2 As Integer = 0
        Dim sec_ref As Integer = 0
        ' Keyed by referenced movement code, so later references to the same document in this call
        ' can continue its numbering.
        Dim ultimaSecRef As New Dictionary(Of String, Integer)
        Dim Sql_sec As String
        Dim Sql As String
        Dim Sql_mov As String
        ' Parameter names carry a numeric suffix, so both batches can hold one set of parameters
        ' per movement without clashing names.
        Dim parametros As New List(Of KeyValuePair(Of String, Object))
        Dim parametrosMov As New List(Of KeyValuePair(Of String, Object))

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' Every read, insert and the two DAO calls below share this transaction, so a
                ' False or an exception at any point undoes all of them.
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    Sql = ""
                    Sql_mov = ""
                    ' First pass only builds SQL text and parameters; nothing is executed until
                    ' both passes have finished.
                    For Each mov_det As TelviZo.BusinessEntities.Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        ' This counter only makes parameter names unique and counts the rows
                        ' expected from the first batch. The stored secuencia_movimiento comes
                        ' from the movement itself.
                        secuencia += 1

                        ' Numeric fields equal to 0 and dates equal to Date.MinValue are written
                        ' as SQL NULL. Other values are inlined as quoted text.
                        Sql = Sql & "INSERT INTO movimiento_documento_caja (" & _
                            "codigo_empresa," & _
                            "codigo_movimiento_caja,secuencia_movimiento," & _
                            "fecha,tipo_cambio," & _
                            "fecha_creacion,usuario_creacion,maquina_creacion," & _
                            "codigo_movimiento_caja_ref," & _
                            "codigo_transaccion_ref," & _
                            "flag_nc_otro_pos,flag_enviado," & _
                            "gift_card," & _
                            "gift_saldo," & _
                            "gift_fecha," & _
                            "nc_saldo," & _
                            "nc_documento," & _
                            "nc_fecha," & _
                            "nc_origen," & _
                            "tarjeta_cuotas," & _
                            "codigo_forma_pagoventa,codigo_moneda,importe_total) " & _
                          "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                                  "'" & BE.Codigo_Movimiento_Caja & "','" & mov_det.Secuencia_Movimiento & "'," & _
                                  "'" & Definiciones.MiFecha(mov_det.Fecha.Date) & "','" & mov_det.Tipo_Cambio & "'," & _
                                  "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                  "" & IIf(mov_det.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & mov_det.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                  "" & IIf(mov_det.Codigo_Transaccion_Ref = 0, "NULL", "'" & mov_det.Codigo_Transaccion_Ref & "'") & "," & _
                                  "@flag_nc_otro_pos" & secuencia & ",'N'," & _
                                  "@gift_card" & secuencia & "," & _
                                  "" & IIf(mov_det.Gift_Saldo = 0, "NULL", "'" & mov_det.Gift_Saldo & "'") & "," & _
                                  "" & IIf(mov_det.Gift_Fecha = Date.MinValue, "NULL", "'" & Definiciones.MiFecha(mov_det.Gift_Fecha) & "'") & "," & _
                                  "" & IIf(mov_det.NC_Saldo = 0, "NULL", "'" & mov_det.NC_Saldo & "'") & "," & _
                                  "@nc_documento" & secuencia & "," & _
                                  "" & IIf(mov_det.NC_Fecha = Date.MinValue, "NULL", "'" & Definiciones.MiFecha(mov_det.NC_Fecha) & "'") & "," & _
                                  "@nc_origen" & secuencia & "," & _
                                  "" & IIf(mov_det.Tarjeta_Cuotas = 0, "NULL", "'" & mov_det.Tarjeta_Cuotas & "'") & "," & _
                                   "@codigo_forma_pagoventa" & secuencia & ",@codigo_moneda" & secuencia & ",'" & mov_det.Importe_Total & "'); "

                        ' Empty strings for gift card, credit-note document and origin become
                        ' DBNull, so those columns get NULL rather than an empty string.
                        parametros.Add(New KeyValuePair(Of String, Object)("@flag_nc_otro_pos" & secuencia, mov_det.Flag_NC_Otro_Pos))
                        parametros.Add(New KeyValuePair(Of String, Object)("@gift_card" & secuencia, If(mov_det.Gift_Card = "", DBNull.Value, CObj(mov_det.Gift_Card))))
                        parametros.Add(New KeyValuePair(Of String, Object)("@nc_documento" & secuencia, If(mov_det.NC_Documento = "", DBNull.Value, CObj(mov_det.NC_Documento))))
                        parametros.Add(New KeyValuePair(Of String, Object)("@nc_origen" & secuencia, If(mov_det.NC_Origen = "", DBNull.Value, CObj(mov_det.NC_Origen))))
                        parametros.Add(New KeyValuePair(Of String, Object)("@codigo_forma_pagoventa" & secuencia, mov_det.Codigo_Forma_PagoVenta))
                        parametros.Add(New KeyValuePair(Of String, Object)("@codigo_moneda" & secuencia, mov_det.Codigo_Moneda))
                    Next

                    ' Second pass handles only movements that reference another cash document,
                    ' adding one counter-movement row to that document.
                    For Each mov_det As TelviZo.BusinessEntities.Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        Sql_sec = ""
                        If mov_det.Codigo_Movimiento_Caja_Ref > 0 Then
                            sec_ref += 1

                            ' Runs inside the transaction and reads the highest existing sequence
                            ' for the referenced document. No row from this call's own batches has
                            ' been inserted yet.
                            Sql_sec = "SELECT TOP 1 secuencia_movimiento FROM movimiento_documento_caja with (nolock) WHERE codigo_movimiento_caja='" & mov_det.Codigo_Movimiento_Caja_Ref & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY secuencia_movimiento DESC"
                            Dim dbCmd2 As DbCommand = db.GetSqlStringCommand(Sql_sec)
                            dbCmd2.CommandTimeout = 100000000
                            Using traerFila2 As DbDataReader = db.ExecuteReader(dbCmd2, tx)
                                If traerFila2.HasRows Then
                                    While traerFila2.Read
                                        ' With TOP 1 the loop reads one row. If the referenced
                                        ' document's last sequence is 3, the counter-movement
                                        ' starts at 4.
                                        secuencia2 = traerFila2("secuencia_movimiento") + 1
                                    End While
                                Else
                                    ' A referenced document with no movements yet starts its
                                    ' numbering at 1.
                                    secuencia2 = 1
                                End If
                                traerFila2.Close()
                            End Using
                            dbCmd2.Dispose()

                            ' Counter-movements are inserted only after every read, so a document
                            ' referenced again in this batch continues from the number given here.
                            secuencia2 = Util.SiguienteEnLote(ultimaSecRef, CStr(mov_det.Codigo_Movimiento_Caja_Ref), secuencia2)

                            ' The counter-movement is stored under the referenced document and
                            ' points back to this document's code. Payment form is fixed to '006',
                            ' and the amount is the same Importe_Total as the original movement.
                            Sql_mov = Sql_mov & "INSERT INTO movimiento_documento_caja (" & _
                       "codigo_empresa," & _
                       "codigo_movimiento_caja,secuencia_movimiento," & _
                       "fecha,tipo_cambio," & _
                       "fecha_creacion,usuario_creacion,maquina_creacion," & _
                       "codigo_movimiento_caja_ref," & _
                       "flag_nc_otro_pos,flag_enviado,codigo_forma_pagoventa," & _
                       "codigo_moneda,importe_total) " & _
                     "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                             "'" & mov_det.Codigo_Movimiento_Caja_Ref & "','" & secuencia2 & "'," & _
                             "'" & Definiciones.MiFecha(mov_det.Fecha.Date) & "','" & mov_det.Tipo_Cambio & "'," & _
                             "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                             "" & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & "," & _
                             "@flag_nc_otro_pos_ref" & sec_ref & ",'N','006'," & _
                              "@codigo_moneda_ref" & sec_ref & ",'" & mov_det.Importe_Total & "'); "

                            ' sec_ref both suffixes these parameters and counts the rows expected
                            ' from the second batch.
                            parametrosMov.Add(New KeyValuePair(Of String, Object)("@flag_nc_otro_pos_ref" & sec_ref, mov_det.Flag_NC_Otro_Pos))
                            parametrosMov.Add(New KeyValuePair(Of String, Object)("@codigo_moneda_ref" & sec_ref, mov_det.Codigo_Moneda))

                        End If
                    Next
                    Dim flag As Integer = 0
                    If Sql <> "" Then
                        dbCmd = db.GetSqlStringCommand(Sql)
                        For Each p As KeyValuePair(Of String, Object) In parametros
                            ' Every parameter is sent as DbType.String, including the flag and
                            ' codes, so the database converts them to the column types.
                            db.AddInParameter(dbCmd, p.Key, DbType.String, p.Value)
                        Next
                        dbCmd.CommandTimeout = 100000000
                        flag = db.ExecuteNonQuery(dbCmd, tx)
                    End If

                    ' ExecuteNonQuery returns the rows affected across the whole batch. It must
                    ' reach the number of movements built. With no movements both are 0, so the
                    ' check passes and the flow continues.
                    If flag >= secuencia Then

                        Dim flag2 As Integer = 0
                        If Sql_mov <> "" Then
                            dbCmd = db.GetSqlStringCommand(Sql_mov)
                            For Each p As KeyValuePair(Of String, Object) In parametrosMov
                                db.AddInParameter(dbCmd, p.Key, DbType.String, p.Value)
                            Next
                            dbCmd.CommandTimeout = 100000000
                            flag2 = db.ExecuteNonQuery(dbCmd, tx)
                        End If

                        ' Same row-count check for the counter-movements. When none were built,
                        ' both values are 0 and it passes.
                        If flag2 >= sec_ref Then

                            ' Installments are saved first, then the sale movement. Both receive
                            ' the document code and the open transaction, so their writes commit
                            ' or roll back with the movements.
                            If Movimiento_Caja_Venta_Cuotas_DAO.Nuevo(BE_Mov_CajaVenta_Cuotas, BE.Codigo_Movimiento_Caja, tx) = True Then
                                If Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, BE.Codigo_Movimiento_Caja, tx) Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If

                        End If
                    End If


                    ' Reached when a row count falls short or either DAO returns False. Nothing
                    ' from this call remains in the database.
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rollback runs before the Using block closes the connection, then the error
                    ' travels up to the outer Catch.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of a transaction with saldo and cantidad reduced by the quantities
    ''' on credit notes that reference it. With no such notes, the lines come back as
    ''' Listar_Todos_Detalles returned them.
    ''' </summary>
    Public Shared Function ListaDetalleNotaCredito(ByVal idtransaccion As Integer) As DataTable 'Agregado 05/06/2014

        Dim traerFila As DataRow
        ' Selects credit-note headers of codes '003', '069' or the configured ticket code,
        ' excluding state '05', whose reference equals idtransaccion. ISNULL makes an
        ' idtransaccion of 0 also match headers with no reference.
        Dim sSQL As String = "SELECT idtransaccion FROM cabecera_documento WITH (NOLOCK) WHERE codigo_documento in ('003','069','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "') AND codigo_estado<>'05' AND ISNULL(idtransaccion_referencia,0)='" & idtransaccion & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim dtCabecera As New DataTable
        Dim dtDetalle As New DataTable
        Dim dt As DataTable

        dt = New DataTable

        Try
            dbCmd.CommandTimeout = 100000000
            dtCabecera = db.ExecuteDataSet(dbCmd).Tables(0)
            ' The original lines are loaded before the credit notes are applied, and this same
            ' table is modified in place and returned.
            dt = Listar_Todos_Detalles(idtransaccion)
            If dtCabecera.Rows.Count > 0 Then
                Dim Sql As String
                For Each traerFila In dtCabecera.Rows
                    Sql = "SELECT codigo_producto,cantidad from detalle_documento WITH (NOLOCK) where  idtransaccion='" & traerFila("idtransaccion") & "'"

                    Dim dbCmd2 As DbCommand = db.GetSqlStringCommand(Sql)
                    dtDetalle = db.ExecuteDataSet(dbCmd2).Tables(0)
                    For Each TRow As DataRow In dtDetalle.Rows
                        For Each Trow2 As DataRow In dt.Rows
                            ' Each matching product's quantity is overwritten with its remaining
                            ' balance, so several notes subtract cumulatively. For example, with a
                            ' quantity of 10, a note for 3 leaves 7 and a later note for 2 leaves
                            ' 5.
                            If Trow2.Item("codigo_producto") = TRow.Item("codigo_producto") Then
                                Trow2.Item("saldo") = Trow2.Item("cantidad") - TRow.Item("cantidad")
                                Trow2.Item("cantidad") = Trow2.Item("saldo")
                            End If
                        Next
                    Next
                Next
                ' Marks the edited rows as unchanged, so callers see the adjusted quantities as
                ' the table's current state rather than pending edits.
                dt.AcceptChanges()

                Return dt
            Else
                ' With no referencing credit notes, the unadjusted detail table is returned.
                Return dt
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
