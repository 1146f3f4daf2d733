' Records a quick sale inside a single SQL Server transaction. The document header is inserted
' first, and its identity value links the detail lines and payment movements that follow. Payment
' movements that point at an earlier cash movement also get a matching row under that referenced
' transaction, numbered after that transaction's last movement. Each insert batch must affect at
' least as many rows as were queued, and the separation-document update must succeed, before the
' commit. Otherwise the whole transaction is rolled back.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Data.OleDb

Partial Public Class DocumentoVentaDAO


    ''' <summary>
    ''' Returns the new header identity as text once everything commits. Returns "" when any step
    ''' reports failure, and rethrows on error; in both cases the transaction is rolled back first.
    ''' </summary>
    Public Shared Function NuevoComercialMF(ByVal BE As DocumentoVenta_BE, ByVal BE_Kardex As Kardex_BE, ByVal BE_Mov_CuentaBanco As Movimiento_Cuenta_Banco_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal BE_GiftPos As Gift_Pos_BE, ByVal Amortizacion_Sep As Boolean) As String
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        ' n holds the next codigo_transaccion. The cont_ counters number the queued rows, give
        ' each its own parameter suffix, and set the minimum row counts the batches must reach.
        Dim n As Integer = 0
        Dim cont_Det As Integer = 0
        Dim cont_Mov As Integer = 0
        Dim cont_Ref As Integer = 0
        Dim ultimo_mov As Integer = 0

        ' Keeps the header identity so Documento_Separacion_DAO.ActualizaEstado can link the
        ' separation document to this sale.
        Dim idcabecera As Integer

        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' Every command and every DAO call below gets this same tx, so the audit rows,
                ' header, details and movements commit or roll back as one unit.
                Dim tx As DbTransaction = cn.BeginTransaction()

                Try
                    Dim ok As Boolean

                    BE.IdAuditoria = 0
                    ' IdAuditoria is reset on the line above, so a new audit record is always
                    ' created here. A value of zero or less skips the whole save and falls through
                    ' to the rollback.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", tx)

                    If BE.IdAuditoria > 0 Then
                        ok = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "VENTA RAPIDA", tx)

                        If ok Then
                            Dim sql As String
                            Dim sql_det As String
                            Dim sql_mov As String
                            Dim sql_movRef As String
                            Dim sql_MovCaja_Cuotas As String

                            'SELECT CON EL QUE SE INSERTA LA CABECERA
                            sql = "select isnull(max(codigo_transaccion),0)+1 from cabecera_documento with (updlock, holdlock) "
                            Dim dbCmd As DbCommand = db.GetSqlStringCommand(sql)
                            dbCmd.CommandTimeout = 100000000

                            ' updlock/holdlock keeps the key range locked until this transaction
                            ' ends, so a concurrent sale waits here. With a current maximum of 41,
                            ' n becomes 42; on an empty table isnull gives 0 + 1 = 1.
                            n = db.ExecuteScalar(dbCmd, tx)

                            dbCmd.Dispose()

                            'SQL QUE INSERTA LA CABECERA
                            sql = "INSERT INTO cabecera_documento " & _
                                   "(codigo_empresa,idempresa,codigo_transaccion,fecha_documento,codigo_documento,numero_documento,numero_serie," & _
                                  "tipo_auxiliar,idpersona,nombre,identidad,codigo_moneda," & _
                                  "porc_impuesto,importe_subtotal,importe_igv,importe_descuento,importe_total," & _
                                   "codigo_estado,codigo_banco,cuenta_banco,fecha_creacion,usuario_creacion,maquina_creacion," & _
                                  "tipo_cambio,porc_descuento,flag_pos_manual,importe_inafecto,flag_adelanto,flag_venta_personal,flag_enviado," & _
                                  "codigo_vendedor,idtransaccion_referencia,idauditoria,flag_venta_credito,flag_notacredito,idsucursal,flag_pos," & _
                                  "codigo_punto_emision,codigo_documento_pos) " & _
                                  "VALUES ('0" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'" & _
                                  ",'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'" & _
                                  ",'" & n & "'" & _
                                  ",'" & Definiciones.MiFecha(BE.Fecha.Date) & "'" & _
                                  ",@codigo_documento" & _
                                  ",@numero_documento" & _
                                  ",@numero_serie" & _
                                  ",'01'" & _
                                  ",'" & BE.Idpersona & "'" & _
                                  ",@nombre" & _
                                  ",@identidad" & _
                                  ",@codigo_moneda" & _
                                  ",'" & BE.Porc_impuesto & "'" & _
                                  ",'" & BE.Importe_SubTotal & "'" & _
                                  ",'" & BE.Importe_Impuesto & "'" & _
                                  ",'" & BE.Importe_Descuento & "'" & _
                                  ",'" & BE.Importe_Total & "'" & _
                                  ",'01'" & _
                                  ",@codigo_banco" & _
                                  ",@cuenta_banco" & _
                                  ",'" & Definiciones.MiFecha(Now) & "'" & _
                                  ",'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'" & _
                                  ",'" & Definiciones.Maquina() & "'" & _
                                  ",'" & BE.Tipo_Cambio & "'" & _
                                  ",'" & BE.Porcentaje_Descuento & "'" & _
                                  ",'" & BE.Flag_pos_manual & "'" & _
                                  ",'" & BE.Total_InAfecto & "'" & _
                                  ",'N'" & _
                                  ",'" & BE.Flag_Venta_Personal & "'" & _
                                  ",'N'" & _
                                  "," & IIf(BE.Idvendedor = 0, "NULL", "'" & BE.Idvendedor & "'") & "" & _
                                  "," & IIf(BE.Idtransaccion_referencia = 0, "NULL", "'" & BE.Idtransaccion_referencia & "'") & "" & _
                                  ",'" & BE.IdAuditoria & "'" & _
                                  "," & IIf(BE.Flag_Venta_Credito = Nothing, "'N'", "'" & BE.Flag_Venta_Credito & "'") & "" & _
                                  ",'" & BE.Flag_notacredito & "'" & _
                                  ",'" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'" & _
                                  ",'" & BE.Flag_pos & "'" & _
                                  ",@codigo_punto_emision" & _
                                  ",@codigo_documento_pos" & _
                                  ")"

                            sql_det = ""
                            sql_mov = ""
                            sql_MovCaja_Cuotas = ""
                            sql_movRef = ""

                            'ejecuto el insert de cabecera
                            dbCmd = db.GetSqlStringCommand(sql)
                            dbCmd.CommandTimeout = 100000000
                            ' Free-text fields go in as parameters. If(x, "") and "" & x both turn
                            ' Nothing into an empty string, so no parameter value is ever null.
                            db.AddInParameter(dbCmd, "@nombre", DbType.String, If(BE.Nombre, ""))
                            db.AddInParameter(dbCmd, "@identidad", DbType.String, If(BE.Identidad, ""))
                            db.AddInParameter(dbCmd, "@codigo_documento", DbType.String, "" & BE.Codigo_Documento)
                            db.AddInParameter(dbCmd, "@numero_documento", DbType.String, "" & BE.Numero_Documento)
                            db.AddInParameter(dbCmd, "@numero_serie", DbType.String, "" & BE.Numero_Serie)
                            db.AddInParameter(dbCmd, "@codigo_moneda", DbType.String, "" & BE.Codigo_Moneda)
                            db.AddInParameter(dbCmd, "@codigo_banco", DbType.String, "" & BE.Codigo_Banco)
                            db.AddInParameter(dbCmd, "@cuenta_banco", DbType.String, "" & BE.Cuenta_Banco)
                            db.AddInParameter(dbCmd, "@codigo_punto_emision", DbType.String, "" & BE.Codigo_punto_emision)
                            db.AddInParameter(dbCmd, "@codigo_documento_pos", DbType.String, "" & BE.Codigo_documento_pos)
                            ' ok needs the insert to report at least one affected row; anything
                            ' less skips every later step and reaches the rollback.
                            ok = db.ExecuteNonQuery(dbCmd, tx) >= 1

                            If ok Then
                                Dim idsec As Integer = 0

                                dbCmd.Dispose()

                                sql = ""
                                sql = "SELECT @@IDENTITY"
                                ' @@IDENTITY gives the last identity value produced on this
                                ' connection. It is read right after the header insert and before
                                ' any other insert, so it holds the header's id.
                                dbCmd = db.GetSqlStringCommand(sql)
                                dbCmd.CommandTimeout = 100000000
                                idsec = CInt(db.ExecuteScalar(dbCmd, tx))
                                idcabecera = idsec

                                sql_det = ""
                                Dim glosas As New List(Of String)
                                Dim productos As New List(Of String)
                                Dim params_mov As New List(Of KeyValuePair(Of String, String))
                                Dim params_ref As New List(Of KeyValuePair(Of String, String))
                                ' ult_ref is keyed by the referenced transaction id and passed to
                                ' Util.SiguienteEnLote on every reference row, so repeated
                                ' references in one sale share that state.
                                Dim ult_ref As New Dictionary(Of String, Integer)

                                ' Queues one INSERT per detail line into a single batch, all
                                ' carrying n and idsec. With three lines, secuencia runs 1 to 3
                                ' and the batch uses @producto1..@producto3 and @glosa1..@glosa3.
                                ' Those values are collected in the glosas and productos lists,
                                ' which share the loop's order.
                                For Each detalle As DocumentoVenta_BE.DetalleBE In BE.Detalles
                                    cont_Det += 1
                                    glosas.Add(If(detalle.Glosa_Descuento, ""))
                                    productos.Add("" & detalle.Codigo_Producto)
                                    sql_det = sql_det & "INSERT INTO detalle_documento (" & _
                                                      "codigo_empresa,codigo_transaccion," & _
                                "idtransaccion,secuencia," & _
                                "codigo_producto,cantidad," & _
                                "precio_unitario,porc_descuento," & _
                                "importe_subtotal,importe_impuesto," & _
                                "importe_total,cantidad_regalo," & _
                                "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                "precio_unitario_real,porc_descuento_real," & _
                                "glosa_descuento," & _
                                "codigo_vendedor) " & _
                                "VALUES ('0" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                "','" & n & "'," & _
                                "'" & idsec & "','" & (cont_Det) & "'," & _
                                "@producto" & cont_Det & ",'" & detalle.Cantidad & "'," & _
                                "'" & detalle.Precio_Unitario & "','" & detalle.Porcentaje_Descuento & "'," & _
                                "'" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "'," & _
                                "'" & detalle.Importe_Total & "','" & detalle.Cantidad_Regalo & "'," & _
                                    "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'," & _
                                    "'" & detalle.Precio_Unitario_Real & "','" & detalle.Porc_Descuento_Real & "'," & _
                                    "@glosa" & cont_Det & "," & _
                                     "" & IIf(detalle.Codigo_Vendedor = 0, "NULL", "'" & detalle.Codigo_Vendedor & "'") & _
                                    "); "

                                Next

                                'movimiento de amortizacion
                                If Not IsNothing(BE.Movimientos) Then

                                    ' Each movement gets movimiento = cont_Mov (1, 2, ...). Zero
                                    ' ids, empty strings and a default Date (CDate(Nothing)) are
                                    ' written as NULL instead of a value.
                                    For Each mov As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                        cont_Mov += 1

                                        sql_mov = sql_mov & "INSERT INTO movimiento_documento (" & _
                                                             "codigo_empresa,idtransaccion,codigo_transaccion,movimiento," & _
                                                             "fecha,tipo_cambio," & _
                                                             "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                                             "codigo_movimiento_caja_ref," & _
                                                             "codigo_transaccion_ref," & _
                                                             "flag_nc_otro_pos," & _
                                                             "gift_card," & _
                                                              "gift_saldo," & _
                                                              "gift_fecha," & _
                                                              "nc_saldo," & _
                                                              "nc_documento," & _
                                                              "nc_fecha," & _
                                                              "nc_origen," & _
                                                              "tarjeta_cuotas," & _
                                                              "codigo_forma_pagoventa,codigo_moneda,importe,importe_mn,importe_me,cuenta_banco,codigo_banco) " & _
                                                                "VALUES ('0" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                                                        "','" & idsec & "','" & n & "','" & (cont_Mov) & "'," & _
                                                                        "'" & Definiciones.MiFecha(mov.Fecha.Date) & "','" & mov.Tipo_Cambio & "'," & _
                                                                        "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'," & _
                                                                        "" & IIf(mov.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & mov.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                                                         "" & IIf(mov.Codigo_Transaccion_Ref = 0, "NULL", "'" & mov.Codigo_Transaccion_Ref & "'") & "," & _
                                                                        "'" & mov.Flag_NC_Otro_Pos & "'," & _
                                                                        "" & IIf(mov.Gift_Card = "", "NULL", "@gift_card" & cont_Mov) & "," & _
                                                                        "" & IIf(mov.Gift_Saldo = 0, "NULL", "'" & mov.Gift_Saldo & "'") & "," & _
                                                                        "" & IIf(mov.Gift_Fecha = CDate(Nothing), "NULL", "'" & Definiciones.MiFecha(mov.Gift_Fecha) & "'") & "," & _
                                                                         "" & IIf(mov.NC_Saldo = 0, "NULL", "'" & mov.NC_Saldo & "'") & "," & _
                                                                        "" & IIf(mov.NC_Documento = "", "NULL", "@nc_documento" & cont_Mov) & "," & _
                                                                        "" & IIf(mov.NC_Fecha = CDate(Nothing), "NULL", "'" & Definiciones.MiFecha(mov.NC_Fecha) & "'") & "," & _
                                                                        "" & IIf(mov.NC_Origen = "", "NULL", "@nc_origen" & cont_Mov) & "," & _
                                                                        "" & IIf(mov.Tarjeta_Cuotas = 0, "NULL", "'" & mov.Tarjeta_Cuotas & "'") & "," & _
                                                                        "@forma_pago" & cont_Mov & ",@moneda" & cont_Mov & ",'" & mov.Importe_Total & "','" & mov.Importe_Total & "','" & mov.Importe_Total & "', " & _
                                                                         "@cuenta_banco" & cont_Mov & ",@codigo_banco" & cont_Mov & " ); "

                                        ' All seven parameters are queued for every movement, even
                                        ' when a NULL took its placeholder's place. This keeps the
                                        ' names matched to cont_Mov for the later AddInParameter
                                        ' loop.
                                        params_mov.Add(New KeyValuePair(Of String, String)("@gift_card" & cont_Mov, "" & mov.Gift_Card))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@nc_documento" & cont_Mov, "" & mov.NC_Documento))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@nc_origen" & cont_Mov, "" & mov.NC_Origen))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@forma_pago" & cont_Mov, "" & mov.Codigo_Forma_PagoVenta))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@moneda" & cont_Mov, "" & mov.Codigo_Moneda))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@cuenta_banco" & cont_Mov, "" & mov.Cuenta_banco))
                                        params_mov.Add(New KeyValuePair(Of String, String)("@codigo_banco" & cont_Mov, "" & mov.Codigo_banco))
                                    Next

                                    ' A second pass over the same movements handles only those
                                    ' with Codigo_Movimiento_Caja_Ref > 0. It writes a counter row
                                    ' under that referenced transaction.
                                    For Each mov As DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                        Dim sql_ultimo_mov As String = ""

                                        If mov.Codigo_Movimiento_Caja_Ref > 0 Then
                                            cont_Ref += 1

                                            ' The referenced transaction's highest movimiento is
                                            ' read inside tx, so it sees rows written earlier in
                                            ' this transaction. For example, a top value of 5
                                            ' makes ultimo_mov 6, and no rows makes it 1. TOP 1
                                            ' means the loop runs at most once.
                                            sql_ultimo_mov = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & mov.Codigo_Movimiento_Caja_Ref & "'  ORDER BY movimiento DESC"
                                            Dim dbcmd_ultimo_mov As DbCommand = db.GetSqlStringCommand(sql_ultimo_mov)
                                            dbcmd_ultimo_mov.CommandTimeout = 100000000

                                            Using dbDR As DbDataReader = db.ExecuteReader(dbcmd_ultimo_mov, tx)
                                                If dbDR.HasRows Then
                                                    Do While dbDR.Read()
                                                        ultimo_mov = dbDR("movimiento") + 1
                                                    Loop
                                                Else
                                                    ultimo_mov = 1
                                                End If
                                                dbDR.Close()
                                            End Using

                                            dbcmd_ultimo_mov.Dispose()

                                            ' The number from the database is passed to
                                            ' Util.SiguienteEnLote together with ult_ref and the
                                            ' reference key; its result becomes the movimiento
                                            ' used below.
                                            ultimo_mov = Util.SiguienteEnLote(ult_ref, "" & mov.Codigo_Movimiento_Caja_Ref, ultimo_mov)

                                            ' This row belongs to the referenced transaction (its
                                            ' id is used as both codigo_transaccion and
                                            ' idtransaccion). It points back to this sale through
                                            ' n in codigo_movimiento_caja_ref, and its only
                                            ' parameter is @ref_moneda numbered by cont_Ref.
                                            sql_movRef = sql_movRef & "INSERT INTO movimiento_documento (" & _
                                                                 "codigo_empresa,codigo_transaccion," & _
                                                                 "idtransaccion,movimiento," & _
                                                                 "fecha,tipo_cambio," & _
                                                                 "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                                                 "codigo_movimiento_caja_ref," & _
                                                                 "flag_nc_otro_pos,codigo_forma_pagoventa," & _
                                                                 "codigo_moneda,importe,importe_mn,importe_me) " & _
                                                                 "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                                                            "','" & mov.Codigo_Movimiento_Caja_Ref & "'," & _
                                                                            "'" & mov.Codigo_Movimiento_Caja_Ref & "','" & ultimo_mov & "'," & _
                                                                            "'" & Definiciones.MiFecha(mov.Fecha.Date) & "','" & mov.Tipo_Cambio & "'," & _
                                                                            "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'," & _
                                                                           "" & IIf(n = 0, "NULL", "'" & n & "'") & "," & _
                                                                            "'" & mov.Flag_NC_Otro_Pos & "','006'," & _
                                                                            "@ref_moneda" & cont_Ref & ",'" & mov.Importe_Total & "','" & mov.Importe_Total & "','" & mov.Importe_Total & "'); "

                                            params_ref.Add(New KeyValuePair(Of String, String)("@ref_moneda" & cont_Ref, "" & mov.Codigo_Moneda))
                                        End If

                                    Next

                                End If

                                ' Parameter names are rebuilt from list positions plus one, so
                                ' they match the @glosaN/@productoN placeholders queued in the
                                ' detail loop.
                                dbCmd = db.GetSqlStringCommand(sql_det)
                                dbCmd.CommandTimeout = 100000000
                                For g As Integer = 0 To glosas.Count - 1
                                    db.AddInParameter(dbCmd, "@glosa" & (g + 1), DbType.String, glosas(g))
                                Next
                                For p As Integer = 0 To productos.Count - 1
                                    db.AddInParameter(dbCmd, "@producto" & (p + 1), DbType.String, productos(p))
                                Next
                                ' The batch's affected-row total must reach cont_Det, one row per
                                ' queued detail insert.
                                ok = db.ExecuteNonQuery(dbCmd, tx) >= cont_Det

                                If ok Then

                                    ' Runs only after the details are saved and before any
                                    ' movement is written. A false result leaves ok false, and
                                    ' control falls to the rollback.
                                    ok = Documento_Separacion_DAO.ActualizaEstado(BE.Codigo_Movimiento_Sep, BE.Codigo_Documento, idcabecera, Amortizacion_Sep, tx)

                                    If ok Then
                                        Dim i As Integer = 0

                                        Dim dbCmdi As DbCommand
                                        Dim dbCmdj As DbCommand
                                        Dim dbCmdf As DbCommand

                                        If sql_mov <> "" Then
                                            dbCmdi = db.GetSqlStringCommand(sql_mov)
                                            dbCmdi.CommandTimeout = 100000000
                                            For Each prm As KeyValuePair(Of String, String) In params_mov
                                                db.AddInParameter(dbCmdi, prm.Key, DbType.String, prm.Value)
                                            Next
                                            ' i stays 0 when there are no movements, and cont_Mov
                                            ' is then 0 too, so the check below still passes.
                                            i = db.ExecuteNonQuery(dbCmdi, tx)
                                        End If

                                        If sql_MovCaja_Cuotas <> "" Then
                                            dbCmdf = db.GetSqlStringCommand(sql_MovCaja_Cuotas)
                                            dbCmdf.CommandTimeout = 100000000
                                            Dim A As Integer = db.ExecuteNonQuery(dbCmdf, tx)

                                        End If


                                        ' With two queued movements, i must be at least 2 before
                                        ' the reference rows are written.
                                        If i >= cont_Mov Then

                                            Dim j As Integer = 0

                                            If sql_movRef <> "" Then
                                                dbCmdj = db.GetSqlStringCommand(sql_movRef)
                                                dbCmdj.CommandTimeout = 100000000
                                                For Each prm As KeyValuePair(Of String, String) In params_ref
                                                    db.AddInParameter(dbCmdj, prm.Key, DbType.String, prm.Value)
                                                Next
                                                ' Same rule as the movement batch: j stays 0 with no
                                                ' references, which meets cont_Ref = 0.
                                                j = db.ExecuteNonQuery(dbCmdj, tx)
                                            End If

                                            If j >= cont_Ref Then

                                                ' Commit is reached only after the audit, header,
                                                ' detail, separation, movement and reference steps
                                                ' have all succeeded in order.
                                                tx.Commit()

                                                ' idsec is an Integer, so the String return carries
                                                ' its text form, e.g. 1057 becomes "1057".
                                                Return idsec
                                            End If
                                        End If
                                    End If
                                End If 'ok detalle
                            End If 'cabecera
                        End If 'motivos auditoria
                    End If 'auditoria

                    'como no esta saliendo de este metodo retronar falso
                    tx.Rollback()
                    ' Reached whenever a step reported failure without throwing. Callers tell this
                    ' case apart from success by the empty string.
                    Return ""

                Catch ex As Exception
                    ' The audit id is cleared because its insert is undone by the rollback below.
                    ' The new exception carries only the original message.
                    BE.IdAuditoria = 0
                    tx.Rollback()
                    'manda al papa o si no cae en este catch
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Catches failures from opening the connection or starting the transaction, and
            ' anything rethrown above, and wraps the message again.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
