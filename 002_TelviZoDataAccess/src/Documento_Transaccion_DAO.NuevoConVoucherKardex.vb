Imports System.Configuration
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Saves a document header, its optional voucher and kardex, and its detail lines in one
    ''' database transaction, returning the new transaction id or 0. Each step runs only after the
    ''' previous one reports success: audit record and movement, header insert, identity read,
    ''' voucher creation and header link, kardex creation and header link, one insert per detail,
    ''' then the series counter update. All steps share one DbTransaction, which is committed only
    ''' after the series update succeeds. A failed check rolls back and returns 0, and an exception
    ''' rolls back and is rethrown with the same message. On failure, BE.IdAuditoria is reset to 0
    ''' if this call assigned it.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Transaccion_BE, ByVal Be_Vou As Voucher_BE, ByVal BE_Kardex As Kardex_BE) As Integer
        ' General.Conexion supplies the connection string. The same SqlDatabase creates the
        ' connection and builds and runs every command below.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sSQL As String
        ' Stays 0 until the header insert succeeds. It is the value returned on commit, the
        ' idtransaccion written into every detail row, and the id passed to the voucher and kardex
        ' calls.
        Dim nIdTransaccion As Integer = 0
        ' Incremented once per detail line looped over, then compared with filasDetalle before
        ' committing.
        Dim idDetalleOK As Integer = 0
        Dim idKardex As Integer = 0
        Dim idVoucher As Integer = 0
        Try
            ' The Using block closes the connection on every exit path, including the early Return
            ' statements and rethrown exceptions.
            Using dbCnx As DbConnection = db.CreateConnection()
                dbCnx.Open()
                ' This one transaction is handed to every DAO call and command below, so the whole
                ' document either commits together or rolls back together.
                Dim dbTx As DbTransaction = dbCnx.BeginTransaction()
                ' Recorded before IdAuditoria is assigned, so the failure paths know whether the
                ' id on BE came from this call and must be cleared.
                Dim auditoriaNueva As Boolean = (BE.IdAuditoria = 0)
                ' The inner Try covers everything that runs under the transaction, so both failure
                ' paths can roll it back.
                Try
                    ' A caller-supplied audit id is reused. Only a zero id causes a new audit
                    ' record to be requested for CABECERA_DOCUMENTO.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", dbTx)
                    End If

                    ' If Auditoria_DAO.Nuevo returned 0 or less, nothing is inserted and control
                    ' falls through to the rollback that returns 0.
                    If BE.IdAuditoria > 0 Then
                        ' Logs an audit movement with code 1 and the document glosa under the same
                        ' transaction. A False result skips the insert and ends in rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, dbTx) = True Then
                            ' The header insert mixes two styles: text fields go through named
                            ' parameters, while numbers, dates and flags are concatenated into the
                            ' SQL as quoted literals. Optional keys use IIf to emit an unquoted
                            ' NULL when zero or empty; for example, Numero_Serie 3 gives '3' and 0
                            ' gives NULL. Only Tipo_Cambio, Porc_Impuesto, Importe_Inafecto and
                            ' Importe_Descuento are formatted with InvariantCulture; the other
                            ' numeric literals use the current culture's default conversion.
                            ' codigo_estado, importe_acuenta, most flags and flag_venta_finanzas
                            ' are fixed literals, and fecha_creacion comes from Now.
                            sSQL = "INSERT INTO cabecera_documento (" & _
                                "idempresa," & _
                                "codigo_documento," & _
                                "numero_serie," & _
                                "numero_establecimiento," & _
                                "numero_punto_emision," & _
                                "autorizacion," & _
                                "numero_documento," & _
                                "tipo_persona," & _
                                "idpersona," & _
                                "fecha_documento," & _
                                "codigo_moneda," & _
                                "glosa," & _
                                "tipo_cambio," & _
                                "porc_impuesto," & _
                                "importe_subtotal," & _
                                "importe_inafecto," & _
                                "importe_descuento," & _
                                "importe_igv," & _
                                "importe_total," & _
                                "codigo_estado," & _
                                "idauditoria," & _
                                "direccion_entrega," & _
                                "fecha_vencimiento," & _
                                "fecha_entrega," & _
                                "codigo_forpag," & _
                                "documento_referencia," & _
                                "nombre," & _
                                "direccion," & _
                                "telefono," & _
                                "correo_electronico," & _
                                "identidad," & _
                                "importe_acuenta," & _
                                "flag_contabilizado," & _
                                "flag_generico," & _
                                "flag_descuento," & _
                                "flag_precio_imponible," & _
                                "flag_imprime_detallado," & _
                                "flag_precio_editable," & _
                                "flag_descuento_editable," & _
                                "flag_enviado," & _
                                "flag_entregado," & _
                                "flag_migrado," & _
                                "flag_impreso," & _
                                "codigo_documento_pos," & _
                                "flag_venta_personal," & _
                                "flag_pos," & _
                                "flag_pos_manual," & _
                                "porc_descuento," & _
                                "idtransaccion_origen," & _
                                "idvendedor," & _
                                "idproyecto," & _
                                "flag_afecta_inventario," & _
                                "flag_igv_diferido," & _
                                "idalmacen," & _
                                "fecha_creacion," & _
                                "usuario_creacion," & _
                                "maquina_creacion," & _
                                "idsucursal," & _
                                "codigo_cars," & _
                                "flag_detraccion," & _
                                "porcentaje_detraccion," & _
                                "importe_detraccion," & _
                                "flag_autodetraccion," & _
                                "detraccion_ref," & _
                                "codigo_detraccion," & _
                                "comprobante_detraccion," & _
                                "flag_fondo_garantia," & _
                                "porcentaje_fondo_garantia," & _
                                "importe_fondo_garantia," & _
                                "flag_calculo_manual," & _
                                "importe_neto_cobrar," & _
                                "flag_venta_finanzas" & _
                                ") VALUES (" & _
                                "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                "@codigo_documento," & _
                                "" & IIf(BE.Numero_Serie = 0, "NULL", "'" & BE.Numero_Serie & "'") & "," & _
                                "" & IIf(BE.Numero_Establecimiento = 0, "NULL", "'" & BE.Numero_Establecimiento & "'") & "," & _
                                "" & IIf(BE.Numero_Punto_Emision = 0, "NULL", "'" & BE.Numero_Punto_Emision & "'") & "," & _
                                "" & IIf(BE.Autorizacion = "", "NULL", "@autorizacion") & "," & _
                                "@numero_documento," & _
                                "'" & BE.Tipo_Persona & "'," & _
                                "'" & BE.IdPersona & "'," & _
                                "'" & MiFecha(BE.Fecha_Documento.Date) & "'," & _
                                "@codigo_moneda," & _
                                "'" & TextoLimpio(BE.Glosa) & "'," & _
                                "'" & Convert.ToString(BE.Tipo_Cambio, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                "'" & Convert.ToString(BE.Porc_Impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                "'" & BE.Importe_SubTotal & "'," & _
                                "'" & Convert.ToString(BE.Importe_Inafecto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                "'" & Convert.ToString(BE.Importe_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                "'" & BE.Importe_IGV & "'," & _
                                "'" & BE.Importe_Total & "'," & _
                                "'" & "09" & "'," & _
                                "'" & BE.IdAuditoria & "'," & _
                                "@direccion_entrega," & _
                                "'" & MiFecha(BE.Fecha_Vencimiento.Date) & "'," & _
                                "'" & MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                "" & IIf(BE.Codigo_ForPag = "", "NULL", "@codigo_forpag") & "," & _
                                "@documento_referencia," & _
                                "@nombre," & _
                                "@direccion," & _
                                "@telefono," & _
                                "@correo_electronico," & _
                                "@identidad," & _
                                "'0.0'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "'" & BE.Flag_Precio_Imponible & "'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "'N'," & _
                                "" & IIf(BE.Codigo_Documento_Pos = "", "NULL", "@codigo_documento_pos") & "," & _
                                "'" & BE.Flag_Venta_Personal & "'," & _
                                "'" & BE.Flag_Pos & "'," & _
                                "'" & BE.Flag_Pos_Manual & "'," & _
                                "'" & BE.Porc_Descuento & "'," & _
                                "" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," & _
                                "" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," & _
                                "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                                "'" & BE.Flag_Afecta_Inventario & "'," & _
                                "'" & BE.Flag_IGV_Diferido & "'," & _
                                "" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & "," & _
                                "'" & MiFecha(Now) & "'," & _
                              "@usuario_creacion," & _
                              "@maquina_creacion," & _
                              "" & IIf(BE.IdSucursal = 0, "NULL", "'" & BE.IdSucursal & "'") & "," & _
                              "" & IIf(BE.Codigo_Cars = "", "NULL", "@codigo_cars") & "," & _
                              "'" & BE.Flag_Detraccion & "'," & _
                              "'" & BE.Porcentaje_Detraccion & "'," & _
                              "'" & BE.Importe_Detraccion & "'," & _
                              "'" & BE.Flag_AutoDetraccion & "'," & _
                              "'" & TextoLimpio(BE.Detraccion_Ref) & "'," & _
                              "" & IIf(BE.Codigo_Detraccion = "", "NULL", "@codigo_detraccion") & "," & _
                              "'','" & BE.Flag_Fondo_Garantia & "'," & _
                              "'" & BE.Porcentaje_Fondo_Garantia & "','" & BE.Importe_Fondo_Garantia & "'," & _
                              "'" & BE.Flag_Calculo_Manual & "','" & BE.Importe_Neto_Cobrar & "'," & _
                              "'" & "S" & "')"

                            cmd = db.GetSqlStringCommand(sSQL)
                            ' CommandTimeout is in seconds. The same value is set on every command
                            ' in this method.
                            cmd.CommandTimeout = 100000000
                            ' Every header parameter is prefixed with an empty string, so a
                            ' Nothing property becomes an empty string instead of a null value.
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, "" & BE.Codigo_Documento)
                            ' Added unconditionally. When the SQL emitted NULL for autorizacion,
                            ' codigo_forpag, codigo_documento_pos, codigo_cars or
                            ' codigo_detraccion, the matching parameter has no placeholder in the
                            ' text.
                            db.AddInParameter(cmd, "@autorizacion", DbType.String, "" & BE.Autorizacion)
                            db.AddInParameter(cmd, "@numero_documento", DbType.String, "" & BE.Numero_Documento)
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, "" & BE.Codigo_Moneda)
                            db.AddInParameter(cmd, "@direccion_entrega", DbType.String, "" & BE.Direccion_Entrega)
                            db.AddInParameter(cmd, "@codigo_forpag", DbType.String, "" & BE.Codigo_ForPag)
                            db.AddInParameter(cmd, "@documento_referencia", DbType.String, "" & BE.Documento_Referencia)
                            db.AddInParameter(cmd, "@nombre", DbType.String, "" & BE.Nombre)
                            db.AddInParameter(cmd, "@direccion", DbType.String, "" & BE.Direccion)
                            db.AddInParameter(cmd, "@telefono", DbType.String, "" & BE.Telefono)
                            db.AddInParameter(cmd, "@correo_electronico", DbType.String, "" & BE.Correo_Electronico)
                            db.AddInParameter(cmd, "@identidad", DbType.String, "" & BE.Identidad)
                            db.AddInParameter(cmd, "@codigo_documento_pos", DbType.String, "" & BE.Codigo_Documento_Pos)
                            ' VB IIf evaluates both branches, so the usuario_id app setting is
                            ' read even when BE.Usuario_Creacion is filled. It is used only when
                            ' the user is empty.
                            db.AddInParameter(cmd, "@usuario_creacion", DbType.String, "" & IIf(BE.Usuario_Creacion = "", ConfigurationManager.AppSettings("usuario_id"), BE.Usuario_Creacion))
                            ' Likewise, IIf always calls Maquina(), and its result is used only
                            ' when BE.Maquina_Creacion is empty.
                            db.AddInParameter(cmd, "@maquina_creacion", DbType.String, "" & IIf(BE.Maquina_Creacion = "", Maquina(), BE.Maquina_Creacion))
                            db.AddInParameter(cmd, "@codigo_cars", DbType.String, "" & BE.Codigo_Cars)
                            db.AddInParameter(cmd, "@codigo_detraccion", DbType.String, "" & BE.Codigo_Detraccion)
                            ' A zero affected-row count skips everything after this point and ends
                            ' in rollback.
                            If db.ExecuteNonQuery(cmd, dbTx) >= 1 Then
                                cmd.Dispose()

                                sSQL = ""
                                ' Read on the same connection and transaction right after the
                                ' insert. The value read is used as idtransaccion in every later
                                ' step.
                                sSQL = "SELECT @@IDENTITY"
                                cmd = db.GetSqlStringCommand(sSQL)
                                cmd.CommandTimeout = 100000000
                                ' CInt throws on a DBNull result, which the Catch below turns into
                                ' a rollback and rethrow.
                                nIdTransaccion = CInt(db.ExecuteScalar(cmd, dbTx))
                                ' Voucher_DAO.Nuevo receives the voucher entity, the new
                                ' transaction id, and both the transaction and the connection. The
                                ' remaining literal arguments are fixed for this path.
                                idVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, nIdTransaccion, 0, 0, 0, 0, False, 0, dbTx, dbCnx, 0, 0, 0, 0, 0)

                                ' Success means a positive voucher id, or a 0 result when Be_Vou
                                ' is Nothing. A 0 result with a non-null Be_Vou, or any negative
                                ' result, leads to rollback.
                                If idVoucher > 0 Or (idVoucher = 0 And IsNothing(Be_Vou) = True) Then
                                    cmd.Dispose()
                                    sSQL = ""
                                    ' Writes the voucher link, or NULL when no voucher was
                                    ' created, to the header identified by the id just read. A
                                    ' zero row count here also ends in rollback.
                                    sSQL = "UPDATE cabecera_documento SET " & _
                                       "idvoucher=" & IIf(idVoucher = 0, "NULL", "'" & idVoucher & "'") & " " & _
                                       "WHERE idtransaccion='" & nIdTransaccion & "'"
                                    cmd = db.GetSqlStringCommand(sSQL)
                                    cmd.CommandTimeout = 100000000
                                    If db.ExecuteNonQuery(cmd, dbTx) >= 1 Then
                                        ' Kardex is created only after the voucher link is stored.
                                        ' It receives the header id and the shared transaction.
                                        idKardex = Kardex_DAO.Nuevo(BE_Kardex, nIdTransaccion, dbTx)
                                        ' Same acceptance rule as the voucher: a positive id, or 0
                                        ' together with a Nothing BE_Kardex.
                                        If idKardex > 0 Or (idKardex = 0 And IsNothing(BE_Kardex) = True) Then
                                            cmd.Dispose()
                                            sSQL = ""
                                            ' Stores the kardex link, or NULL when there is none;
                                            ' for example, idKardex 57 writes idkardex='57' for
                                            ' this idtransaccion.
                                            sSQL = "UPDATE cabecera_documento SET " & _
                                            "idkardex=" & IIf(idKardex = 0, "NULL", "'" & idKardex & "'") & " " & _
                                            "WHERE idtransaccion='" & nIdTransaccion & "'"
                                            cmd = db.GetSqlStringCommand(sSQL)
                                            cmd.CommandTimeout = 100000000
                                            If db.ExecuteNonQuery(cmd, dbTx) >= 1 Then
                                                Dim detSQLFinal As String = ""
                                                Dim filasDetalle As Integer = 0
                                                ' Each detail line is inserted with its own command.
                                                ' An empty Detalles collection inserts nothing and
                                                ' still reaches the series update, because both
                                                ' counters stay 0. A Nothing Detalles throws and
                                                ' goes to the Catch.
                                                For Each Det As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                                                    idDetalleOK += 1
                                                    ' Detail SQL follows the header style: text values
                                                    ' by parameter, numbers as quoted literals from the
                                                    ' default string conversion, and optional fields as
                                                    ' NULL when zero or empty. Trim is applied only to
                                                    ' Codigo_UniMed. codigo_estado, flag_titulo,
                                                    ' flag_muestra and precio_titulo are fixed literals.
                                                    detSQLFinal = "" & _
                                                    "INSERT INTO detalle_documento (" & _
                                                    "idtransaccion,secuencia," & _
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
                                                    "glosa,redondeo," & _
                                                    "idanexo," & _
                                                    "centro_costo," & _
                                                    "area_trabajo," & _
                                                    "area_trabajo_gasto_aprobacion," & _
                                                    "codigo_usuario_gasto_aprobacion," & _
                                                    "dh,referencia_detalle) " & _
                                                    "VALUES ('" & nIdTransaccion & "','" & Det.Secuencia & "'," & _
                                                    "@codigo_producto,'" & Det.Cantidad & "'," & _
                                                    "'" & Det.Precio_Unitario & "','" & Det.Porc_Descuento & "'," & _
                                                    "'" & Det.Importe_Total & "','" & "01" & "'," & _
                                                    "" & IIf(Trim(Det.Codigo_UniMed) = "", "NULL", "@codigo_unimed") & "," & _
                                                    "'" & Det.Descuento & "','" & Det.Porc_Impuesto & "'," & _
                                                    "'" & Det.Importe_SubTotal & "','" & Det.Importe_Impuesto & "'," & _
                                                    "" & IIf(Det.Anio_Afiliado = 0, "NULL", "'" & Det.Anio_Afiliado & "'") & "," & _
                                                    "" & IIf(Det.Mes_Afiliado = 0, "NULL", "'" & Det.Mes_Afiliado & "'") & "," & _
                                                    "" & IIf(Det.Placa_Afiliado = "", "NULL", "@placa_afiliado") & "," & _
                                                    "" & IIf(Det.IdAlmacen = 0, "NULL", "'" & Det.IdAlmacen & "'") & "," & _
                                                    "'N','N'," & _
                                                    "'0.0','" & Det.Flag_Inafecto & "'," & _
                                                    "'" & Det.Precio_Publico & "','" & Det.Precio_Bruto & "'," & _
                                                    "'" & Det.Cantidad_Regalo & "','" & Det.Cantidad_Reporte & "'," & _
                                                    "" & IIf(Det.Cuenta = "", "NULL", "@cuenta") & "," & _
                                                    "" & IIf(Det.Partida = "", "NULL", "@partida") & "," & _
                                                    "" & IIf(Det.Codigo_Concepto = 0, "NULL", "'" & Det.Codigo_Concepto & "'") & "," & _
                                                    "'" & TextoLimpio(Det.Glosa) & "','" & Det.Redondeo & "'," & _
                                                    "" & IIf(Det.IdAnexo = 0, "NULL", "'" & Det.IdAnexo & "'") & "," & _
                                                    "" & IIf(Det.Centro_Costo = "", "NULL", "@centro_costo") & "," & _
                                                    "" & IIf(Det.Area_Trabajo = 0, "NULL", "'" & Det.Area_Trabajo & "'") & "," & _
                                                    "" & IIf(Det.Area_Trabajo_Gasto_Aprobacion = 0, "NULL", "'" & Det.Area_Trabajo_Gasto_Aprobacion & "'") & "," & _
                                                    "" & IIf(Det.Codigo_Usuario_Gasto_Aprobacion = "", "NULL", "@codigo_usuario_gasto_aprobacion") & "," & _
                                                    "@dh,@referencia_detalle); "

                                                    cmd = db.GetSqlStringCommand(detSQLFinal)
                                                    cmd.CommandTimeout = 100000000
                                                    ' All nine parameters are added on each pass, even
                                                    ' when the SQL used NULL in place of their
                                                    ' placeholders. A Nothing value becomes an empty
                                                    ' string.
                                                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, "" & Det.Codigo_Producto)
                                                    db.AddInParameter(cmd, "@codigo_unimed", DbType.String, "" & Det.Codigo_UniMed)
                                                    db.AddInParameter(cmd, "@placa_afiliado", DbType.String, "" & Det.Placa_Afiliado)
                                                    db.AddInParameter(cmd, "@cuenta", DbType.String, "" & Det.Cuenta)
                                                    db.AddInParameter(cmd, "@partida", DbType.String, "" & Det.Partida)
                                                    db.AddInParameter(cmd, "@centro_costo", DbType.String, "" & Det.Centro_Costo)
                                                    db.AddInParameter(cmd, "@codigo_usuario_gasto_aprobacion", DbType.String, "" & Det.Codigo_Usuario_Gasto_Aprobacion)
                                                    db.AddInParameter(cmd, "@dh", DbType.String, "" & Det.DH)
                                                    db.AddInParameter(cmd, "@referencia_detalle", DbType.String, "" & Det.Referencia_Detalle)
                                                    ' Affected rows are summed rather than checked per
                                                    ' line, so a line reporting zero rows does not stop
                                                    ' the loop; only the total is checked afterwards.
                                                    filasDetalle += db.ExecuteNonQuery(cmd, dbTx)
                                                    cmd.Dispose()
                                                Next

                                                ' With one row per insert the totals match; for
                                                ' example, 3 details give idDetalleOK 3 and
                                                ' filasDetalle 3. Any other sum skips the commit.
                                                If filasDetalle = idDetalleOK Then
                                                    ' Advances the series counter to BE.Numero_Documento
                                                    ' inside the same transaction. It uses the
                                                    ' idauditoria value that Obtener_Variable returns
                                                    ' for this series and document code;
                                                    ' Obtener_Variable is called without the transaction
                                                    ' argument. A False result leaves the work
                                                    ' uncommitted.
                                                    If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, Documento_Serie_DAO.Obtener_Variable(BE.Numero_Serie, BE.Codigo_Documento, "idauditoria"), BE.Numero_Documento, dbTx) Then
                                                        ' Commit is the only success exit, and the returned
                                                        ' value is the header id read from @@IDENTITY.
                                                        dbTx.Commit()
                                                        Return nIdTransaccion
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever any check above fails. All work done under dbTx is undone,
                    ' and 0 tells the caller nothing was saved.
                    dbTx.Rollback()
                    ' The audit id was obtained inside the rolled-back transaction, so it is
                    ' cleared when this call created it; this makes a retry request a new one. A
                    ' caller-supplied id is left untouched.
                    If auditoriaNueva Then BE.IdAuditoria = 0
                    Return 0
                Catch ex As Exception
                    ' Any exception from the steps above, including CInt on a null identity or a
                    ' Nothing Detalles, also rolls back before rethrowing.
                    dbTx.Rollback()
                    If auditoriaNueva Then BE.IdAuditoria = 0
                    ' Only the message survives: callers see a plain Exception without the
                    ' original exception type or an inner exception.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures to open the connection or begin the transaction, and wraps the
            ' inner rethrow's message once more.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
