Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Documento_Transaccion_DAO

#Region "Metodos Insert"

    ''' <summary>
    ''' Saves a document header and all its detail lines in one transaction that it opens on its own
    ''' connection, and returns the new header's identity value. It returns 0 when the audit record,
    ''' its movement, the header insert, the detail lines or the series update do not succeed, and
    ''' everything written up to then is rolled back. BE.IdAuditoria is filled in as a side effect
    ''' when it starts at 0.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Transaccion_BE) As Integer

        Dim DbCommand As DbCommand
        Dim DbCommand1 As DbCommand
        Dim Count As Integer
        ' The connection string comes from General.Conexion. The database object only creates the
        ' connection here, so all commands below share the one connection and transaction.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Count = 0

        ' Set after each detail line once there are more than 1000 of them: True when that line
        ' completed a batch of 1000 and the batch was sent, False otherwise.
        Dim loteEnviado As Boolean
        ' Running detail number. The first line gets 1, the second 2, and so on, and it is written
        ' to detalle_documento.secuencia.
        Dim SecuenciaCab As Integer = 0
        ' Lines queued in SecuenciaLinea but not yet sent. It goes back to 0 each time a batch of
        ' 1000 is executed.
        Dim lineasEnLote As Integer = 0
        Dim i As Integer = 0
        Dim SecuenciaLinea As String
        Dim strsql As String
        Dim cn As DbConnection

        Try
            cn = db.CreateConnection
            Dim cm As DbTransaction
            Try
                cn.Open()
                ' Every command below passes cm, so the audit rows, header, details and series
                ' update commit or roll back together.
                cm = cn.BeginTransaction()
                Try

                    ' An audit id supplied by the caller is reused. Otherwise a new
                    ' CABECERA_DOCUMENTO audit record is created inside this transaction.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", cm)
                    End If

                    ' A non-positive audit id, or a failed audit movement, skips every insert and
                    ' ends in the rollback that returns 0.
                    If BE.IdAuditoria > 0 Then
                        ' Records movement type 1 for the audit id, with the document's Glosa as
                        ' its text.
                        Dim flag_cab_aud As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, cm)
                        If flag_cab_aud = True Then
                            ' Fin de inserta auditoria

                            strsql = "select isnull(max(codigo_transaccion),0)+1 from cabecera_documento with (updlock, holdlock) "
                            ' The next codigo_transaccion is the stored maximum plus one, or 1 on
                            ' an empty table. For example, a maximum of 41 gives 42. In SQL
                            ' Server, UPDLOCK with HOLDLOCK keeps the range locked until this
                            ' transaction ends. A concurrent call therefore waits here instead of
                            ' reading the same maximum.
                            DbCommand = db.GetSqlStringCommand(strsql)
                            DbCommand.CommandTimeout = 100000000
                            Dim nCodigoTransaccion As Integer = db.ExecuteScalar(DbCommand, cm)
                            DbCommand.Dispose()

                            ' codigo_empresa is the company id with a literal 0 in front, so
                            ' company 5 is stored as '05'. When BE.idempresa is 0, the idempresa
                            ' app setting is used for both company columns. Numero_Serie and
                            ' Numero_Establecimiento write 0 when zero, but Numero_Punto_Emision
                            ' writes NULL. Tipo_Cambio, Porc_Impuesto, Importe_Inafecto and
                            ' Importe_Descuento are converted with the invariant culture, so their
                            ' decimal separator is a dot. Importe_SubTotal and Importe_IGV use the
                            ' default conversion.
                            strsql = "INSERT INTO cabecera_documento " & _
                                      "(codigo_empresa,codigo_transaccion,tipo_auxiliar,idempresa,codigo_documento,numero_serie," & _
                                        "numero_establecimiento,numero_punto_emision," & _
                                       "numero_documento,tipo_persona,idpersona," & _
                                       "fecha_documento,codigo_moneda,glosa,tipo_cambio," & _
                                       "porc_impuesto,importe_subtotal,importe_inafecto,importe_descuento," & _
                                       "importe_igv,importe_total,codigo_estado," & _
                                       "idauditoria,direccion_entrega,fecha_vencimiento," & _
                                       "fecha_entrega,codigo_forpag,documento_referencia," & _
                                       "nombre,direccion,telefono,correo_electronico," & _
                                       "identidad,importe_retencion,importe_acuenta," & _
                                        "flag_contabilizado,flag_generico,flag_descuento," & _
                                        "flag_precio_imponible,flag_imprime_detallado," & _
                                        "flag_precio_editable,flag_descuento_editable,flag_enviado," & _
                                        "flag_entregado,flag_migrado,flag_impreso,codigo_documento_pos," & _
                                        "flag_venta_personal,flag_pos,flag_pos_manual,porc_descuento," & _
                                        "idtransaccion_origen,idvendedor,idproyecto,flag_afecta_inventario,flag_igv_diferido," & _
                                        "idalmacen,importe_transporte,codigo_punto_emision,iddistribucion,flag_consignacion," & _
                                        "flag_venta_inafecta,flag_transferencia_gratuita,idsucursal," & _
                                        "idliqconripley,codigo_motivo,idmovimiento,modo_impresion," & _
                                        "porc_percepcion,importe_percepcion,flag_percepcion" & _
                                        ") VALUES " & _
                                        "('0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'" & _
                                        ",'" & nCodigoTransaccion & "'" & _
                                        ",'01'" & _
                                        ",'" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'," & _
                                        "'" & Replace(BE.Codigo_Documento, "'", "''") & "'," & _
                                        "" & IIf(BE.Numero_Serie = 0, 0, "'" & BE.Numero_Serie & "'") & "," & _
                                        "" & IIf(BE.Numero_Establecimiento = 0, 0, "'" & BE.Numero_Establecimiento & "'") & "," & _
                                        "" & IIf(BE.Numero_Punto_Emision = 0, "NULL", "'" & BE.Numero_Punto_Emision & "'") & "," & _
                                       "'" & Replace(BE.Numero_Documento, "'", "''") & "','" & _
                                       "" & Replace(BE.Tipo_Persona, "'", "''") & "'," & _
                                       "'" & BE.IdPersona & "','" & _
                                       "" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "'," & _
                                       "'" & Replace(BE.Codigo_Moneda, "'", "''") & "','" & _
                                       "" & Replace(BE.Glosa, "'", "''") & "'," & _
                                       "'" & Convert.ToString(BE.Tipo_Cambio, System.Globalization.CultureInfo.InvariantCulture) & "','" & _
                                        "" & Convert.ToString(BE.Porc_Impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                        "'" & BE.Importe_SubTotal & "','" & _
                                        "" & Convert.ToString(BE.Importe_Inafecto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                        "'" & Convert.ToString(BE.Importe_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "','" & _
                                        "" & BE.Importe_IGV & "',"

                            ' The header is always saved with codigo_estado '09' and with '0.0'
                            ' retention and on-account amounts. It also sets flag_contabilizado,
                            ' flag_generico, flag_descuento and most other status flags to 'N'.
                            ' Zero ids and empty codes become NULL. idsucursal comes from
                            ' configuration and not from BE. Importe_transporte,
                            ' Codigo_punto_emision and IdDistribucion are written unquoted, and an
                            ' empty Flag_consignacion becomes 'N'.
                            strsql = strsql & "'" & BE.Importe_Total & "','" & _
                                        "09'," & _
                                        "'" & BE.IdAuditoria & "','" & _
                                        "" & Replace(BE.Direccion_Entrega, "'", "''") & "'," & _
                                        "'" & Definiciones.MiFecha(BE.Fecha_Vencimiento.Date) & "','" & _
                                        "" & Definiciones.MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                        "" & IIf(BE.Codigo_ForPag = "", "NULL", "'" & Replace(BE.Codigo_ForPag, "'", "''") & "'") & "," & _
                                        "'" & Replace(BE.Documento_Referencia, "'", "''") & "','" & _
                                        "" & Replace(BE.Nombre, "'", "''") & "'," & _
                                        "'" & Replace(BE.Direccion, "'", "''") & "','" & _
                                        "" & Replace(BE.Telefono, "'", "''") & "'," & _
                                        "'" & Replace(BE.Correo_Electronico, "'", "''") & "','" & _
                                        "" & Replace(BE.Identidad, "'", "''") & "'," & _
                                        "'0.0','0.0','N'," & _
                                        "'N','N'," & _
                                        "'" & Replace(BE.Flag_Precio_Imponible, "'", "''") & "','N'," & _
                                        "'N','N'," & _
                                        "'N','N'," & _
                                        "'N','N'," & _
                                         "" & IIf(BE.Codigo_Documento_Pos = "", "NULL", "'" & Replace(BE.Codigo_Documento_Pos, "'", "''") & "'") & "," & _
                                        "'" & Replace(BE.Flag_Venta_Personal, "'", "''") & "','" & _
                                        "" & Replace(BE.Flag_Pos, "'", "''") & "'," & _
                                        "'" & Replace(BE.Flag_Pos_Manual, "'", "''") & "','" & _
                                        "" & BE.Porc_Descuento & "'," & _
                                        "" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," & _
                                        "" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," & _
                                        "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                                        "'" & Replace(BE.Flag_Afecta_Inventario, "'", "''") & "','" & _
                                        "" & Replace(BE.Flag_IGV_Diferido, "'", "''") & "'," & _
                                        "" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & "," & _
                                        "" & BE.Importe_transporte & "," & _
                                        "" & IIf(BE.Codigo_punto_emision = 0, "NULL", BE.Codigo_punto_emision) & "," & _
                                        "" & IIf(BE.IdDistribucion = 0, "NULL", BE.IdDistribucion) & "," & _
                                        "" & IIf(BE.Flag_consignacion = "", "'N'", "'" & Replace(BE.Flag_consignacion, "'", "''") & "'") & "," & _
                                        "'" & Replace(BE.FlagVentaInafecta, "'", "''") & "'," & _
                                        "'" & Replace(BE.FlagTransferenciaGratuita, "'", "''") & "'," & _
                                        "'" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'," & _
                                        "" & IIf(BE.Idliqconripley = 0, "NULL", "'" & BE.Idliqconripley & "'") & "," & _
                                        "" & IIf(BE.Codigo_motivo = Nothing, "NULL", "'" & Replace(BE.Codigo_motivo, "'", "''") & "'") & "," & _
                                        "" & IIf(BE.Idmovimiento = 0, "NULL", "'" & BE.Idmovimiento & "'") & "," & _
                                        "" & IIf(BE.modo_impresion = 0, "NULL", "'" & BE.modo_impresion & "'") & "," & _
                                        "" & IIf(BE.porc_percepcion = 0, "NULL", "'" & BE.porc_percepcion & "'") & "," & _
                                        "" & IIf(BE.importe_percepcion = 0, "NULL", "'" & BE.importe_percepcion & "'") & ",'" & _
                                        Replace(BE.flag_percepcion, "'", "''") & "'" & _
                                        ")"

                            DbCommand = db.GetSqlStringCommand(strsql)
                            DbCommand.CommandTimeout = 100000000
                            ' A header insert that reports no affected rows leads to the rollback
                            ' that returns 0.
                            If db.ExecuteNonQuery(DbCommand, cm) >= 1 Then
                                Dim nIdTransaccion As Integer
                                DbCommand.Dispose()

                                strsql = ""
                                ' @@IDENTITY gives the last identity value generated on this
                                ' connection. This identity becomes the idtransaccion that every
                                ' detail line points to and the value the method returns.
                                strsql = "SELECT @@IDENTITY"
                                DbCommand = db.GetSqlStringCommand(strsql)
                                DbCommand.CommandTimeout = 100000000
                                nIdTransaccion = db.ExecuteScalar(DbCommand, cm)

                                strsql = ""
                                DbCommand.Dispose()

                                SecuenciaLinea = ""
                                ' Each detail is appended to SecuenciaLinea as its own INSERT
                                ' ending in a semicolon, so many lines run as one command. Every
                                ' line repeats the header's codigo_empresa and codigo_transaccion
                                ' and gets codigo_estado '01'. An empty Detalles list builds
                                ' nothing and still counts as success below.
                                For Each BE_D As Documento_Transaccion_BE.DetalleBE In BE.Detalles

                                    ' Both counters grow together, but only lineasEnLote is reset
                                    ' when a batch is sent.
                                    SecuenciaCab = SecuenciaCab + 1
                                    lineasEnLote = lineasEnLote + 1
                                    ' A unit code made only of blanks is stored as NULL because it
                                    ' is trimmed before the test. idkardex, Porc_Percepcion,
                                    ' Importe_Percepcion and idtransaccion_percepcion are written
                                    ' as bare literals without quotes. A zero idkardex becomes
                                    ' NULL.
                                    SecuenciaLinea = SecuenciaLinea & "INSERT INTO detalle_documento (" & "codigo_empresa" & _
                                                                                ",codigo_transaccion" & _
                                                                                ",idtransaccion,secuencia," & _
                                                "codigo_producto,cantidad," & _
                                                "precio_unitario,porc_descuento," & _
                                                "importe_total,codigo_estado," & _
                                                "codigo_unimed," & _
                                                "descuento,porc_impuesto," & _
                                                "importe_subtotal,importe_impuesto," & _
                                                "anio_afiliado," & _
                                                "mes_afiliado," & _
                                                "placa_afiliado," & _
                                                "idalmacen," & _
                                                "flag_titulo,flag_muestra," & _
                                                "precio_titulo,flag_inafecto," & _
                                                "precio_publico,precio_bruto," & _
                                                "cantidad_regalo,cantidad_reporte," & _
                                                "cuenta," & _
                                                "partida," & _
                                                "codigo_concepto," & _
                                                "glosa" & _
                                                ",idkardex" & _
                                                ",idpedido" & _
                                                ",porc_percepcion" & _
                                                ",importe_percepcion" & _
                                                ",idtransaccion_percepcion" & _
                                                ") " & _
                                                "VALUES (" & _
                                                "'0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'" & _
                                                ",'" & nCodigoTransaccion & "'" & _
                                                ",'" & nIdTransaccion & "','" & SecuenciaCab & "'," & _
                                                "" & IIf(BE_D.Codigo_Producto = "", "NULL", "'" & Replace(BE_D.Codigo_Producto, "'", "''") & "'") & "" & _
                                                ",'" & BE_D.Cantidad & "'," & _
                                                "'" & BE_D.Precio_Unitario & "','" & _
                                                "" & BE_D.Porc_Descuento & "'," & _
                                                "'" & BE_D.Importe_Total & "','01'," & _
                                                "" & IIf(Trim(BE_D.Codigo_UniMed) = "", "NULL", "'" & Replace(BE_D.Codigo_UniMed, "'", "''") & "'") & "," & _
                                                "'" & BE_D.Descuento & "','" & _
                                                "" & BE_D.Porc_Impuesto & "'," & _
                                                "'" & BE_D.Importe_SubTotal & "','" & _
                                                 "" & BE_D.Importe_Impuesto & "'," & _
                                                 "" & IIf(BE_D.Anio_Afiliado = 0, "NULL", "'" & BE_D.Anio_Afiliado & "'") & "," & _
                                                 "" & IIf(BE_D.Mes_Afiliado = 0, "NULL", "'" & BE_D.Mes_Afiliado & "'") & "," & _
                                                 "" & IIf(BE_D.Placa_Afiliado = "", "NULL", "'" & Replace(BE_D.Placa_Afiliado, "'", "''") & "'") & "," & _
                                                 "" & IIf(BE_D.IdAlmacen = 0, "NULL", "'" & BE_D.IdAlmacen & "'") & "," & _
                                                 "'N','N'," & _
                                                 "'0.0','" & _
                                                "" & Replace(BE_D.Flag_Inafecto, "'", "''") & "'," & _
                                                "'" & BE_D.Precio_Publico & "','" & _
                                                "" & BE_D.Precio_Bruto & "'," & _
                                                "'" & BE_D.Cantidad_Regalo & "','" & _
                                                "" & BE_D.Cantidad_Reporte & "'," & _
                                                "" & IIf(BE_D.Cuenta = "", "NULL", "'" & Replace(BE_D.Cuenta, "'", "''") & "'") & "," & _
                                                "" & IIf(BE_D.Partida = "", "NULL", "'" & Replace(BE_D.Partida, "'", "''") & "'") & "," & _
                                                "" & IIf(BE_D.Codigo_Concepto = 0, "NULL", "'" & BE_D.Codigo_Concepto & "'") & "," & _
                                                "'" & Replace(BE_D.Glosa, "'", "''") & "'," & _
                                                "" & IIf(BE_D.idkardex = 0, "NULL", "" & BE_D.idkardex & "") & "" & _
                                                "," & IIf(BE_D.idpedido = 0, "NULL", "'" & BE_D.idpedido & "'") & _
                                                "" & "," & BE_D.Porc_Percepcion & _
                                                "" & "," & BE_D.Importe_Percepcion & _
                                                "" & "," & BE_D.idtransaccion_percepcion & _
                                                "" & "); "

                                    If BE.Detalles.Count > 1000 Then
                                        If lineasEnLote = 1000 Then
                                            DbCommand1 = db.GetSqlStringCommand(SecuenciaLinea)
                                            DbCommand1.CommandTimeout = 100000000
                                            db.ExecuteNonQuery(DbCommand1, cm)

                                            ' Setting the text to Nothing starts the next batch
                                            ' empty. VB concatenation treats Nothing as an empty
                                            ' string, and IsNullOrEmpty below sees it as nothing
                                            ' pending.
                                            SecuenciaLinea = Nothing
                                            lineasEnLote = 0
                                            DbCommand1.Dispose()
                                            loteEnviado = True
                                        Else
                                            loteEnviado = False
                                        End If

                                    End If

                                Next

                                ' No pending text means every line was already sent in full
                                ' batches, or there were no details, and both count as success.
                                Dim lineasOk As Boolean = String.IsNullOrEmpty(SecuenciaLinea)
                                If Not lineasOk Then
                                    DbCommand1 = db.GetSqlStringCommand(SecuenciaLinea)
                                    DbCommand1.CommandTimeout = 100000000
                                    ' The remaining lines count as written when the reported rows
                                    ' equal the lines still pending. In the 2500-line case that
                                    ' means 500. The Or is not short-circuiting, so the command
                                    ' always executes.
                                    lineasOk = (db.ExecuteNonQuery(DbCommand1, cm) = lineasEnLote Or loteEnviado = True)
                                End If
                                If lineasOk Then
                                    ' Moves the series' current number to this document's number
                                    ' within the same transaction. If that update reports failure,
                                    ' the code falls through to the rollback and returns 0, so
                                    ' nothing is committed.
                                    If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, BE.Numero_Documento, cm, BE.idempresa, "", 0) Then
                                        ' Commit happens only after the header, all detail batches
                                        ' and the series update succeed. It is the one place that
                                        ' makes the document permanent.
                                        cm.Commit()
                                        Return nIdTransaccion
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when any checked step failed without an exception. All work in cm,
                    ' including a newly created audit record, is undone.
                    cm.Rollback()
                    Return 0

                Catch ex As Exception
                    cm.Rollback()
                    ' The audit id may belong to rows that were just rolled back. Clearing it
                    ' makes a retry with the same entity create a new audit record.
                    BE.IdAuditoria = 0
                    ' Callers receive a plain Exception that carries only the original message.
                    Throw New Exception(ex.Message)
                End Try
            Finally
                ' Runs on success, on failure and on exceptions, so the connection opened above is
                ' always disposed after the transaction has ended.
                If Not cn Is Nothing Then
                    cn.Dispose()
                End If
            End Try
        Catch ex As Exception
            ' Errors from opening the connection or starting the transaction arrive here directly.
            ' Errors from inside the transaction arrive already rewrapped, and only their message
            ' is kept again.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
