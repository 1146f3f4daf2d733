Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Utilitarios
Imports System.Data.SqlServerCe


Partial Public Class Documento_Transaccion_DAO

#Region "Metodo Actualizar"


    ''' <summary>
    ''' Rewrites a document in one transaction, together with its voucher, kardex and movements. The
    ''' steps run in order: an audit movement, the voucher, the kardex, the header, the movements,
    ''' then the lines, with an extra step for contra-guia documents. Returns True only after a
    ''' commit. Any failed check rolls back and returns False. Unlike the other Actualiza overload,
    ''' the BE fields changed here (IdAuditoria, IdVoucher, IdKardex) are not restored on rollback.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Documento_Transaccion_BE, ByVal Be_Vou As BusinessEntities.Voucher_BE, ByVal BE_Kardex As BusinessEntities.Kardex_BE, ByVal BEmovimiento As List(Of Documento_Transaccion_BE.MovimientoBE)) As Boolean

        ' The database is built from the shared Conexion() connection string. Every command below
        ' runs on the same transaction opened from it.
        Dim db As New SqlDatabase(Conexion)
        Dim cmdSQL As DbCommand
        ' contar counts the detail lines queued for insertion. The batch insert must affect
        ' exactly this many rows before the transaction can commit.
        Dim contar As Integer
        contar = 0

        Try
            ' The Using block closes the connection on every exit path, including the Return
            ' statements inside the inner Try.
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()

                'Iniciamos la transaccion
                Dim SQLTransaction As DbTransaction = connection.BeginTransaction()

                ' Failures after the transaction starts are handled here, so every exception rolls
                ' back before it is rethrown.
                Try

                    'Auditoria
                    BE.IdAuditoria = 0
                    ' IdAuditoria has just been cleared to 0, and this call records movement type
                    ' 2 with the Glosa. Unlike the other overload, no new audit record is created
                    ' first. The header's idauditoria column is later written from whatever
                    ' BE.IdAuditoria holds at that point.
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, SQLTransaction) Then

                        'VOUCHER
                        If BE.IdVoucher > 0 Then
                            ' An existing voucher is updated, and the id returned by
                            ' Voucher_DAO.Actualiza replaces BE.IdVoucher. The check below then
                            ' decides whether to continue.
                            BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, SQLTransaction)
                        Else
                            ' A voucher is created and linked to this document's IdTransaccion.
                            ' The other literal arguments are passed as fixed values.
                            BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, BE.IdTransaccion, 0, 0, 0, 0, False, SQLTransaction)
                        End If

                        ' Continues when the voucher id is positive, or when it is exactly 0 and
                        ' no voucher object was supplied. For example, Be_Vou = Nothing with a
                        ' result of 0 passes, while a supplied voucher that yields 0 rolls back. A
                        ' negative id always fails.
                        If BE.IdVoucher > 0 Or (BE.IdVoucher = 0 And IsNothing(Be_Vou)) Then

                            'KARDEX
                            If BE.IdKardex > 0 Then
                                ' The kardex is touched only when a kardex object is supplied.
                                ' Otherwise BE.IdKardex keeps its incoming value for the check
                                ' below.
                                If Not IsNothing(BE_Kardex) Then
                                    BE.IdKardex = Kardex_DAO.Actualiza(BE_Kardex, SQLTransaction)
                                End If
                            Else
                                If Not IsNothing(BE_Kardex) Then
                                    ' A new kardex is created for this transaction, and its
                                    ' returned id becomes BE.IdKardex.
                                    BE.IdKardex = Kardex_DAO.Nuevo(BE_Kardex, BE.IdTransaccion, SQLTransaction)
                                End If
                            End If

                            ' Uses the same rule as the voucher check. With BE_Kardex = Nothing
                            ' and an incoming IdKardex of 0, the header gets idkardex=NULL. A
                            ' positive incoming id passes unchanged.
                            If BE.IdKardex > 0 Or (BE.IdKardex = 0 And IsNothing(BE_Kardex)) Then

                                ' Values are concatenated into the SQL rather than passed as
                                ' parameters. Free-text fields are prefixed with "" so that
                                ' Nothing becomes empty, and single quotes are doubled, so O'Neil
                                ' is stored through 'O''Neil'. Optional ids equal to 0 become
                                ' NULL. The audit columns come from the server's getdate(), the
                                ' usuario_id and version_sistema appSettings, and Maquina().
                                Dim Sql As String = "UPDATE cabecera_documento SET " &
                                    "idpersona='" & BE.IdPersona & "'," &
                                "fecha_documento='" & MiFecha(BE.Fecha_Documento.Date) & "'," &
                                    "codigo_moneda='" & BE.Codigo_Moneda & "'," &
                                    "glosa='" & ("" & BE.Glosa).Replace("'", "''") & "'," &
                                    "tipo_cambio='" & BE.Tipo_Cambio & "'," &
                                    "importe_subtotal='" & BE.Importe_SubTotal & "'," &
                                    "importe_inafecto='" & BE.Importe_Inafecto & "'," &
                                    "importe_descuento='" & BE.Importe_Descuento & "'," &
                                    "importe_igv='" & BE.Importe_IGV & "'," &
                                    "importe_total='" & BE.Importe_Total & "'," &
                                    "direccion_entrega='" & ("" & BE.Direccion_Entrega).Replace("'", "''") & "'," &
                                    "idauditoria='" & BE.IdAuditoria & "'," &
                                    "fecha_vencimiento='" & MiFecha(BE.Fecha_Vencimiento.Date) & "'," &
                                    "fecha_entrega='" & MiFecha(BE.Fecha_Entrega.Date) & "'," &
                                    "codigo_forpag=" & IIf(BE.Codigo_ForPag = "", "NULL", "'" & BE.Codigo_ForPag & "'") & "," &
                                    "documento_referencia='" & ("" & BE.Documento_Referencia).Replace("'", "''") & "'," &
                                    "nombre='" & ("" & BE.Nombre).Replace("'", "''") & "'," &
                                    "direccion='" & ("" & BE.Direccion).Replace("'", "''") & "'," &
                                    "telefono='" & ("" & BE.Telefono).Replace("'", "''") & "'," &
                                    "correo_electronico='" & ("" & BE.Correo_Electronico).Replace("'", "''") & "'," &
                                    "identidad='" & ("" & BE.Identidad).Replace("'", "''") & "'," &
                                    "porc_descuento='" & BE.Porc_Descuento & "'," &
                                    "idtransaccion_origen=" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," &
                                    "idvoucher=" & IIf(BE.IdVoucher = 0, "NULL", "'" & BE.IdVoucher & "'") & "," &
                                    "idkardex=" & IIf(BE.IdKardex = 0, "NULL", "'" & BE.IdKardex & "'") & "," &
                                    "idvendedor=" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," &
                                    "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," &
                                    "flag_precio_imponible='" & BE.Flag_Precio_Imponible & "'," &
                                    "codigo_documento='" & BE.Codigo_Documento & "'," &
                                    "numero_serie=" & BE.Numero_Serie & "," &
                                    "numero_establecimiento=" & BE.Numero_Establecimiento & "," &
                                    "numero_punto_emision=" & BE.Numero_Punto_Emision & "," &
                                    "autorizacion='" & ("" & BE.Autorizacion).Replace("'", "''") & "'," &
                                    "numero_documento='" & ("" & BE.Numero_Documento).Replace("'", "''") & "'," &
                                    "flag_afecta_inventario='" & BE.Flag_Afecta_Inventario & "'," &
                                    "flag_igv_diferido='" & BE.Flag_IGV_Diferido & "'," &
                                    "idalmacen=" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & ", " &
                                    "importe_transporte=" & BE.Importe_transporte & ", " &
                                    "codigo_punto_emision=" & IIf(BE.Codigo_punto_emision = 0, "NULL", BE.Codigo_punto_emision) & " " &
                                    ",iddistribucion=" & IIf(BE.IdDistribucion = 0, "NULL", BE.IdDistribucion) & " " &
                                     ",idmovimiento=" & IIf(BE.Idmovimiento = 0, "NULL", BE.Idmovimiento) & " " &
                                    ",porc_percepcion=" & IIf(BE.porc_percepcion = 0, "NULL", "'" & BE.porc_percepcion & "'") & ",importe_percepcion=" & IIf(BE.importe_percepcion = 0, "NULL", "'" & BE.importe_percepcion & "'") & " " &
                                    ",idpromocion=" & IIf(BE.idpromocion = 0, "NULL", "'" & BE.idpromocion & "'") & " " &
                                    ",fecha_actualiza= getdate() " & _
                                    ",usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'" & _
                                    ",maquina_actualiza = '" & Maquina() & "' " & _
                                    ",referencia=" & IIf(BE.Referencia = "", "NULL", "'" & ("" & BE.Referencia).Replace("'", "''") & "'") & _
                                        ",version_sistema='" & ConfigurationManager.AppSettings("version_sistema") & "'" & _
                                    " WHERE idtransaccion='" & BE.IdTransaccion & "'"

                                cmdSQL = db.GetSqlStringCommand(Sql)
                                cmdSQL.CommandTimeout = 100000000
                                ' Everything after the header runs only if the UPDATE matched at
                                ' least one row. A missing idtransaccion falls through to the
                                ' rollback.
                                If db.ExecuteNonQuery(cmdSQL, SQLTransaction) >= 1 Then

                                    'ACTUALIZAMOS EL DOCUMENTO EN MOVIMIENTO_DOCUMENTO
                                    If Not IsNothing(BEmovimiento) AndAlso BEmovimiento.Count > 0 Then
                                        ' Runs only for a non-empty movement list. Its return
                                        ' value is not checked. Under StandardPos, the
                                        ' movimiento_documento delete below runs after this call
                                        ' in the same transaction.
                                        actualiza_Movimiento(BE.IdTransaccion, BEmovimiento, 0, 0, 0, 0, False, SQLTransaction)
                                    End If


                                    ' Every existing line of the document is deleted, and the rows
                                    ' affected are not checked. Because this happens inside the
                                    ' transaction, a later rollback restores the old lines.
                                    Dim SQLDel As String = "DELETE FROM detalle_documento WHERE idtransaccion='" & BE.IdTransaccion & "'"
                                    Dim cmdSQLDel As DbCommand = db.GetSqlStringCommand(SQLDel)
                                    cmdSQLDel.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmdSQLDel, SQLTransaction)

                                    ' The movements are removed and rebuilt only when the system
                                    ' runs under the StandardPos credential.
                                    If General.CredencialSistema = eCredencial.StandardPos Then
                                        SQLDel = "DELETE FROM movimiento_documento WHERE idtransaccion='" & BE.IdTransaccion & "'"
                                        cmdSQLDel = db.GetSqlStringCommand(SQLDel)
                                        cmdSQLDel.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(cmdSQLDel, SQLTransaction)

                                        'ACTUALIZAMOS EL DOCUMENTO EN MOVIMIENTO_DOCUMENTO
                                        If Not IsNothing(BEmovimiento) AndAlso BEmovimiento.Count > 0 Then
                                            ' Only the first movement's flag_predeterminado is
                                            ' checked. When it is "S", that element is stamped
                                            ' with this document's transaction and audit ids, and
                                            ' the whole list is passed to Nuevo_Movimiento. The
                                            ' result of Nuevo_Movimiento is ignored.
                                            If BEmovimiento(0).flag_predeterminado = "S" Then
                                                BEmovimiento(0).idtransaccion = BE.IdTransaccion
                                                BEmovimiento(0).idauditoria = BE.IdAuditoria
                                                Nuevo_Movimiento(BEmovimiento, 0, 0, 0, 0, False, SQLTransaction)
                                            End If
                                        End If

                                    End If


                                    ' SQLDel is reused here as the buffer for the batch of INSERT
                                    ' statements.
                                    SQLDel = ""

                                    ' This disposes the last delete command that was created: the
                                    ' movimiento_documento one under StandardPos, otherwise the
                                    ' detalle_documento one.
                                    cmdSQLDel.Dispose()

                                    ' Unlike the other overload, secuencia is taken from each
                                    ' line's own Secuencia rather than from contar. The order
                                    ' numbers stored are therefore whatever the caller set.
                                    For Each oDetalle As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                                        contar = contar + 1
                                        ' Text fields such as the product code and glosa have
                                        ' their quotes doubled. flag_muestra is always 'N', and
                                        ' flag_titulo defaults to 'N' when Flag_Titulo is Nothing.
                                        ' Optional ids and codes of 0 or "" become NULL.
                                        SQLDel = SQLDel & "INSERT INTO detalle_documento (" &
                                                         "idtransaccion" &
                                                         ",secuencia" &
                                                         ",codigo_producto" &
                                                         ",cantidad" &
                                                         ",precio_unitario" &
                                                         ",porc_descuento" &
                                                         ",importe_total" &
                                                         ",codigo_estado" &
                                                         ",codigo_unimed" &
                                                         ",descuento" &
                                                         ",porc_impuesto" &
                                                         ",importe_subtotal" &
                                                         ",importe_impuesto" &
                                                         ",anio_afiliado" &
                                                         ",mes_afiliado" &
                                                         ",placa_afiliado" &
                                                         ",idalmacen" &
                                                         ",flag_muestra" &
                                                         ",flag_titulo" &
                                                         ",precio_titulo" &
                                                         ",flag_inafecto" &
                                                         ",precio_publico" &
                                                         ",precio_bruto" &
                                                         ",cantidad_regalo" &
                                                         ",cantidad_reporte" &
                                                         ",cuenta" &
                                                         ",partida" &
                                                         ",codigo_concepto" &
                                                         ",glosa" &
                                                         ",idkardex" &
                                                         ",idpedido" &
                                                         ",flag_promocion" &
                                                         ") " &
                                                   "VALUES ('" & BE.IdTransaccion & "'" &
                                                         ",'" & oDetalle.Secuencia & "'" &
                                                         ",'" & ("" & oDetalle.Codigo_Producto).Replace("'", "''") & "'" &
                                                         ",'" & oDetalle.Cantidad & "'" &
                                                         ",'" & oDetalle.Precio_Unitario & "'" &
                                                         ",'" & oDetalle.Porc_Descuento & "'" &
                                                          ",'" & oDetalle.Importe_Total & "'" &
                                                         ",'01'" & "," & IIf(Trim(oDetalle.Codigo_UniMed) = "", "NULL", "'" & oDetalle.Codigo_UniMed & "'") & "" &
                                                         ",'" & oDetalle.Descuento & "'" &
                                                         ",'" & oDetalle.Porc_Impuesto & "'" &
                                                         ",'" & oDetalle.Importe_SubTotal & "','" & oDetalle.Importe_Impuesto & "'" &
                                                         "," & IIf(oDetalle.Anio_Afiliado = 0, "NULL", "'" & oDetalle.Anio_Afiliado & "'") & "" &
                                                         "," & IIf(oDetalle.Mes_Afiliado = 0, "NULL", "'" & oDetalle.Mes_Afiliado & "'") & "" &
                                                         "," & IIf(oDetalle.Placa_Afiliado = "", "NULL", "'" & oDetalle.Placa_Afiliado & "'") & "" &
                                                         "," & IIf(oDetalle.IdAlmacen = 0, "NULL", "'" & oDetalle.IdAlmacen & "'") & "" &
                                                         ",'N'" &
                                                         ",'" & IIf(oDetalle.Flag_Titulo = Nothing, "N", oDetalle.Flag_Titulo) & "'" &
                                                         ",'" & oDetalle.Precio_Titulo & "'" &
                                                         ",'" & oDetalle.Flag_Inafecto & "'" &
                                                         ",'" & oDetalle.Precio_Publico & "'" &
                                                         ",'" & oDetalle.Precio_Bruto & "'" &
                                                         ",'" & oDetalle.Cantidad_Regalo & "'" &
                                                         ",'" & oDetalle.Cantidad_Reporte & "'" &
                                                         "," & IIf(oDetalle.Cuenta = "", "NULL", "'" & oDetalle.Cuenta & "'") & "" &
                                                         "," & IIf(oDetalle.Partida = "", "NULL", "'" & oDetalle.Partida & "'") & "" &
                                                         "," & IIf(oDetalle.Codigo_Concepto = 0, "NULL", "'" & oDetalle.Codigo_Concepto & "'") & "" &
                                                         ",'" & ("" & oDetalle.Glosa).Replace("'", "''") & "'" &
                                                         "," & IIf(oDetalle.idkardex = 0, "NULL", "" + oDetalle.idkardex + "") &
                                                         "," & IIf(oDetalle.idpedido = 0, "NULL", "'" & oDetalle.idpedido & "'") & "" &
                                                        ",'" & oDetalle.flag_promocion & "'" &
                                                         "); "
                                    Next

                                    ' The insert command is built only when there are lines. The
                                    ' OrElse below ensures that cmdSQLDel, which was disposed
                                    ' above, is never executed when contar is 0.
                                    If contar > 0 Then
                                        cmdSQLDel = db.GetSqlStringCommand(SQLDel)
                                        cmdSQLDel.CommandTimeout = 100000000
                                    End If

                                    ' A batch reports the total rows inserted across all its
                                    ' statements. For example, three lines must report 3. A
                                    ' document with no lines skips the insert and goes on to
                                    ' commit with its lines deleted.
                                    If contar = 0 OrElse db.ExecuteNonQuery(cmdSQLDel, SQLTransaction) = contar Then

                                        ' For a document flagged contra-guia ("S"), its
                                        ' detalle_kardex_facturacion rows are replaced. The header
                                        ' command is disposed before its variable is reused.
                                        If BE.flag_contra_guia = "S" Then
                                            cmdSQL.Dispose()
                                            Sql = "delete from detalle_kardex_facturacion where idtransaccion=@1"
                                            cmdSQL = db.GetSqlStringCommand(Sql)
                                            cmdSQL.CommandTimeout = 100000000
                                            ' The SqlClient.SqlParameter can be added here because
                                            ' SqlDatabase creates SQL Server commands. It is typed
                                            ' Int for the transaction id.
                                            cmdSQL.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                                            cmdSQL.Parameters("@1").Value = BE.IdTransaccion
                                            db.ExecuteNonQuery(cmdSQL, SQLTransaction)
                                            cmdSQL.Dispose()

                                            'creamos los detalles para el contra-guia
                                            Sql = ""
                                            ' One INSERT is queued per line. idtransaccion and
                                            ' idkardex go in unquoted, and an idkardex of 0 is
                                            ' written as 0, not NULL.
                                            For Each oDetalle As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                                                Sql += "INSERT INTO detalle_kardex_facturacion (idtransaccion,idkardex,codigo_producto,cantidad) values(" & BE.IdTransaccion & "," & oDetalle.idkardex & ",'" & ("" & oDetalle.Codigo_Producto).Replace("'", "''") & "','" & oDetalle.Cantidad & "');"
                                            Next

                                            ' Sql stays empty when BE.Detalles is empty, and in
                                            ' that case no insert runs. The rows affected by this
                                            ' batch are not checked against the line count.
                                            If Sql <> "" Then
                                                cmdSQL = db.GetSqlStringCommand(Sql)
                                                cmdSQL.CommandTimeout = 100000000
                                                db.ExecuteNonQuery(cmdSQL, SQLTransaction)
                                            End If
                                        End If

                                        'Grabamos todo
                                        SQLTransaction.Commit()

                                        ' This is the only success exit, and it is reached only
                                        ' after the commit above.
                                        Return True

                                    End If

                                End If

                            End If

                        End If

                    End If

                    ' Reached whenever the audit, voucher, kardex, header or line-count check
                    ' fails. All database work from this call is undone.
                    SQLTransaction.Rollback()
                    Return False

                Catch ex As Exception
                    ' The transaction is rolled back before rethrowing. Only the message carries
                    ' into the new exception, so the original type and stack trace are dropped.
                    SQLTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Errors from creating or opening the connection, or from beginning the transaction,
            ' arrive here. They are rethrown with the message only.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
