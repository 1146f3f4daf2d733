Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Configuration
Partial Public Class Documento_Transaccion_DAO
    ''' <summary>
    ''' Inserts each document header of BE, and then its detail lines, through the caller's open
    ''' transaction, stamping every header with IdCredito. It returns True when BE is Nothing or
    ''' empty, or when every document was handled. It returns False as soon as one document's audit
    ''' step fails or its detail batch reports an unexpected row count. Rows already written for
    ''' earlier documents stay in the transaction, so committing or rolling back is always left to
    ''' the caller.
    ''' </summary>
    Public Shared Function Nuevo(BE As List(Of Documento_Transaccion_BE), IdCredito As Integer, transaction As DbTransaction) As Boolean
        ' The database object only builds commands; every statement below runs with the passed
        ' transaction, so it executes on that transaction's connection rather than on a new one.
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim cmdX As DbCommand
        ' Number of detail INSERTs queued for the current document; it is compared with the rows
        ' the detail batch reports.
        Dim CantDetalle As Integer = 0
        ' Identity of the header just inserted; each detail row of the same document is written
        ' with it as its idtransaccion.
        Dim IdTransaccion As Integer = 0
        Try
            ' With BE = Nothing the loop is skipped and the function falls through to True, the
            ' same result as an empty list.
            If Not IsNothing(BE) Then
                For Each obj In BE
                    ' An IdAuditoria of 0 means the document has no audit record yet. One is
                    ' created for CABECERA_DOCUMENTO inside the same transaction and written back
                    ' onto obj, so the caller's object keeps the id.
                    If obj.IdAuditoria = 0 Then
                        obj.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", transaction)
                    End If
                    ' A non-positive audit id, either returned by Auditoria_DAO.Nuevo or already
                    ' set on the object, ends the whole call with False, and the remaining
                    ' documents are not processed.
                    If obj.IdAuditoria > 0 Then
                        ' Logs an audit movement of kind 1 carrying the document's glosa; if it
                        ' reports failure the function returns False before any header is written
                        ' for this document.
                        If Auditoria_DAO.Nuevo_Movimientos(obj.IdAuditoria, 1, obj.Glosa, transaction) Then
                            ' The header row is built as literal SQL. Text values have each single
                            ' quote doubled, so O'Neil is written as 'O''Neil'. Optional ids and
                            ' codes use IIf to write NULL when they are 0 or empty, so
                            ' Numero_Serie 0 gives NULL and 5 gives '5'. Tipo_Cambio,
                            ' Porc_Impuesto, Importe_Inafecto and Importe_Descuento are written
                            ' with InvariantCulture, so 3.5 becomes '3.5'; the other amounts use
                            ' VB's default string conversion. Several columns get fixed values:
                            ' codigo_estado '09', importe_acuenta '0.0', a run of 'N' flags, an
                            ' empty comprobante_detraccion and flag_venta_finanzas 'S'.
                            Dim strSQL As String = "INSERT INTO cabecera_documento (" &
                                "idempresa," &
                                "codigo_documento," &
                                "numero_serie," &
                                "numero_establecimiento," &
                                "numero_punto_emision," &
                                "autorizacion," &
                                "numero_documento," &
                                "tipo_persona," &
                                "idpersona," &
                                "fecha_documento," &
                                "codigo_moneda," &
                                "glosa," &
                                "tipo_cambio," &
                                "porc_impuesto," &
                                "importe_subtotal," &
                                "importe_inafecto," &
                                "importe_descuento," &
                                "importe_igv," &
                                "importe_total," &
                                "codigo_estado," &
                                "idauditoria," &
                                "direccion_entrega," &
                                "fecha_vencimiento," &
                                "fecha_entrega," &
                                "codigo_forpag," &
                                "documento_referencia," &
                                "nombre," &
                                "direccion," &
                                "telefono," &
                                "correo_electronico," &
                                "identidad," &
                                "importe_acuenta," &
                                "flag_contabilizado," &
                                "flag_generico," &
                                "flag_descuento," &
                                "flag_precio_imponible," &
                                "flag_imprime_detallado," &
                                "flag_precio_editable," &
                                "flag_descuento_editable," &
                                "flag_enviado," &
                                "flag_entregado," &
                                "flag_migrado," &
                                "flag_impreso," &
                                "codigo_documento_pos," &
                                "flag_venta_personal," &
                                "flag_pos," &
                                "flag_pos_manual," &
                                "porc_descuento," &
                                "idtransaccion_origen," &
                                "idvendedor," &
                                "idproyecto," &
                                "flag_afecta_inventario," &
                                "flag_igv_diferido," &
                                "idalmacen," &
                                "fecha_creacion," &
                                "usuario_creacion," &
                                "maquina_creacion," &
                                "idsucursal," &
                                "codigo_cars," &
                                "flag_detraccion," &
                                "porcentaje_detraccion," &
                                "importe_detraccion," &
                                "flag_autodetraccion," &
                                "detraccion_ref," &
                                "codigo_detraccion," &
                                "comprobante_detraccion," &
                                "flag_fondo_garantia," &
                                "porcentaje_fondo_garantia," &
                                "importe_fondo_garantia," &
                                "flag_calculo_manual," &
                                "importe_neto_cobrar," &
                                "idcredito," &
                                "flag_venta_finanzas" &
                                ") VALUES (" &
                                "'" & ConfigurationManager.AppSettings("idempresa") & "'," &
                                "'" & Replace(obj.Codigo_Documento, "'", "''") & "'," &
                                "" & IIf(obj.Numero_Serie = 0, "NULL", "'" & obj.Numero_Serie & "'") & "," &
                                "" & IIf(obj.Numero_Establecimiento = 0, "NULL", "'" & obj.Numero_Establecimiento & "'") & "," &
                                "" & IIf(obj.Numero_Punto_Emision = 0, "NULL", "'" & obj.Numero_Punto_Emision & "'") & "," &
                                "" & IIf(obj.Autorizacion = "", "NULL", "'" & Replace(obj.Autorizacion, "'", "''") & "'") & "," &
                                "'" & Replace(obj.Numero_Documento, "'", "''") & "'," &
                                "'" & Replace(obj.Tipo_Persona, "'", "''") & "'," &
                                "'" & obj.IdPersona & "'," &
                                "'" & Definiciones.MiFecha(obj.Fecha_Documento.Date) & "'," &
                                "'" & Replace(obj.Codigo_Moneda, "'", "''") & "'," &
                                "'" & Definiciones.TextoLimpio(obj.Glosa) & "'," &
                                "'" & Convert.ToString(obj.Tipo_Cambio, System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                "'" & Convert.ToString(obj.Porc_Impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                "'" & obj.Importe_SubTotal & "'," &
                                "'" & Convert.ToString(obj.Importe_Inafecto, System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                "'" & Convert.ToString(obj.Importe_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "'," &
                                "'" & obj.Importe_IGV & "'," &
                                "'" & obj.Importe_Total & "'," &
                                "'09'," &
                                "'" & obj.IdAuditoria & "'," &
                                "'" & Replace(obj.Direccion_Entrega, "'", "''") & "'," &
                                "'" & Definiciones.MiFecha(obj.Fecha_Vencimiento.Date) & "'," &
                                "'" & Definiciones.MiFecha(obj.Fecha_Entrega.Date) & "'," &
                                "" & IIf(obj.Codigo_ForPag = "", "NULL", "'" & Replace(obj.Codigo_ForPag, "'", "''") & "'") & "," &
                                "'" & Replace(obj.Documento_Referencia, "'", "''") & "'," &
                                "'" & Replace(obj.Nombre, "'", "''") & "'," &
                                "'" & Replace(obj.Direccion, "'", "''") & "'," &
                                "'" & Replace(obj.Telefono, "'", "''") & "'," &
                                "'" & Replace(obj.Correo_Electronico, "'", "''") & "'," &
                                "'" & Replace(obj.Identidad, "'", "''") & "'," &
                                "'0.0'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "'" & obj.Flag_Precio_Imponible & "'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "'N'," &
                                "" & IIf(obj.Codigo_Documento_Pos = "", "NULL", "'" & Replace(obj.Codigo_Documento_Pos, "'", "''") & "'") & "," &
                                "'" & obj.Flag_Venta_Personal & "'," &
                                "'" & obj.Flag_Pos & "'," &
                                "'" & obj.Flag_Pos_Manual & "'," &
                                "'" & obj.Porc_Descuento & "'," &
                                "" & IIf(obj.IdTransaccion_Origen = 0, "NULL", "'" & obj.IdTransaccion_Origen & "'") & "," &
                                "" & IIf(obj.IdVendedor = 0, "NULL", "'" & obj.IdVendedor & "'") & "," &
                                "" & IIf(obj.IdProyecto = 0, "NULL", "'" & obj.IdProyecto & "'") & "," &
                                "'" & obj.Flag_Afecta_Inventario & "'," &
                                "'" & obj.Flag_IGV_Diferido & "'," &
                                "" & IIf(obj.IdAlmacen = 0, "NULL", "'" & obj.IdAlmacen & "'") & "," &
                                "'" & Definiciones.MiFecha(Now()) & "'," &
                                "" & IIf(obj.Usuario_Creacion = "", "'" & ConfigurationManager.AppSettings("usuario_id") & "'", "'" & Replace(obj.Usuario_Creacion, "'", "''") & "'") & "," &
                                "" & IIf(obj.Maquina_Creacion = "", "'" & Definiciones.Maquina & "'", "'" & Replace(obj.Maquina_Creacion, "'", "''") & "'") & "," &
                                "" & IIf(obj.IdSucursal = 0, "NULL", "'" & obj.IdSucursal & "'") & "," &
                                "" & IIf(obj.Codigo_Cars = "", "NULL", "'" & Replace(obj.Codigo_Cars, "'", "''") & "'") & "," &
                                "'" & obj.Flag_Detraccion & "'," &
                                "'" & obj.Porcentaje_Detraccion & "'," &
                                "'" & obj.Importe_Detraccion & "'," &
                                "'" & obj.Flag_AutoDetraccion & "'," &
                                "'" & Definiciones.TextoLimpio(obj.Detraccion_Ref) & "'," &
                                "" & IIf(obj.Codigo_Detraccion = "", "NULL", "'" & Replace(obj.Codigo_Detraccion, "'", "''") & "'") & "," &
                                "'','" & obj.Flag_Fondo_Garantia & "'," &
                                "'" & obj.Porcentaje_Fondo_Garantia & "','" & obj.Importe_Fondo_Garantia & "'," &
                                "'" & obj.Flag_Calculo_Manual & "','" & obj.Importe_Neto_Cobrar & "'," &
                                "" & IIf(IdCredito = 0, "NULL", "'" & IdCredito & "'") & ",'S')"

                            ' The header INSERT is a plain text command with no parameters;
                            ' everything it needs is already embedded in strSQL.
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            ' Only when the header INSERT reports at least one affected row are
                            ' the identity and the details handled. Otherwise the loop simply
                            ' moves on to the next document.
                            If db.ExecuteNonQuery(cmd, transaction) >= 1 Then

                                cmd.Dispose()
                                strSQL = ""
                                ' @@IDENTITY returns the last identity value generated on this
                                ' connection. It is read on the same transaction right after the
                                ' header INSERT, before any detail is written, so it yields the
                                ' new header's idtransaccion.
                                strSQL = "SELECT @@IDENTITY"
                                cmd = db.GetSqlStringCommand(strSQL)
                                cmd.CommandTimeout = 100000000
                                ' ExecuteScalar returns an Object, which VB converts implicitly to
                                ' the Integer IdTransaccion.
                                IdTransaccion = db.ExecuteScalar(cmd, transaction)
                                Dim SQL As String = ""
                                ' The counter and the SQL text both start fresh for each document,
                                ' so one detail batch never carries rows from another header.
                                CantDetalle = 0
                                ' For Each over a Detalles value of Nothing raises a
                                ' NullReferenceException, which reaches the outer Catch and is
                                ' rethrown as a plain Exception.
                                For Each det In obj.Detalles
                                    CantDetalle += 1
                                    ' Each detail appends one INSERT ending in "; ", so all lines
                                    ' of the document go to the server as a single batch. Fixed
                                    ' values are codigo_estado '01', flag_titulo and flag_muestra
                                    ' 'N', and precio_titulo '0.0'. Codigo_UniMed is trimmed
                                    ' before its empty test, so a value of only spaces is written
                                    ' as NULL. The other optional columns become NULL when their
                                    ' value is 0 or "".
                                    SQL += "INSERT INTO detalle_documento (" &
                                        "idtransaccion," &
                                        "secuencia," &
                                        "codigo_producto," &
                                        "cantidad," &
                                        "precio_unitario," &
                                        "porc_descuento," &
                                        "importe_total," &
                                        "codigo_estado," &
                                        "codigo_unimed," &
                                        "descuento," &
                                        "porc_impuesto," &
                                        "importe_subtotal," &
                                        "importe_impuesto," &
                                        "anio_afiliado," &
                                        "mes_afiliado," &
                                        "placa_afiliado," &
                                        "idalmacen," &
                                        "flag_titulo," &
                                        "flag_muestra," &
                                        "precio_titulo," &
                                        "flag_inafecto," &
                                        "precio_publico," &
                                        "precio_bruto," &
                                        "cantidad_regalo," &
                                        "cantidad_reporte," &
                                        "cuenta," &
                                        "partida," &
                                        "codigo_concepto," &
                                        "glosa," &
                                        "redondeo," &
                                        "idanexo," &
                                        "centro_costo," &
                                        "area_trabajo," &
                                        "area_trabajo_gasto_aprobacion," &
                                        "codigo_usuario_gasto_aprobacion," &
                                        "dh," &
                                        "referencia_detalle) " &
                                        "VALUES ('" & IdTransaccion & "'," &
                                        "'" & det.Secuencia & "'," &
                                        "'" & Replace(det.Codigo_Producto, "'", "''") & "'," &
                                        "'" & det.Cantidad & "'," &
                                        "'" & det.Precio_Unitario & "'," &
                                        "'" & det.Porc_Descuento & "'," &
                                        "'" & det.Importe_Total & "'," &
                                        "'01'," &
                                        "" & IIf(Trim(det.Codigo_UniMed) = "", "NULL", "'" & Replace(det.Codigo_UniMed, "'", "''") & "'") & "," &
                                        "'" & det.Descuento & "'," &
                                        "'" & det.Porc_Impuesto & "'," &
                                        "'" & det.Importe_SubTotal & "'," &
                                        "'" & det.Importe_Impuesto & "'," &
                                        "" & IIf(det.Anio_Afiliado = 0, "NULL", "'" & det.Anio_Afiliado & "'") & "," &
                                        "" & IIf(det.Mes_Afiliado = 0, "NULL", "'" & det.Mes_Afiliado & "'") & "," &
                                        "" & IIf(det.Placa_Afiliado = "", "NULL", "'" & Replace(det.Placa_Afiliado, "'", "''") & "'") & "," &
                                        "" & IIf(det.IdAlmacen = 0, "NULL", "'" & det.IdAlmacen & "'") & "," &
                                        "'N','N'," &
                                        "'0.0','" & det.Flag_Inafecto & "'," &
                                        "'" & det.Precio_Publico & "','" & det.Precio_Bruto & "'," &
                                        "'" & det.Cantidad_Regalo & "','" & det.Cantidad_Reporte & "'," &
                                        "" & IIf(det.Cuenta = "", "NULL", "'" & Replace(det.Cuenta, "'", "''") & "'") & "," &
                                        "" & IIf(det.Partida = "", "NULL", "'" & Replace(det.Partida, "'", "''") & "'") & "," &
                                        "" & IIf(det.Codigo_Concepto = 0, "NULL", "'" & det.Codigo_Concepto & "'") & "," &
                                        "'" & Definiciones.TextoLimpio(det.Glosa) & "','" & det.Redondeo & "'," &
                                        "" & IIf(det.IdAnexo = 0, "NULL", "'" & det.IdAnexo & "'") & "," &
                                        "" & IIf(det.Centro_Costo = "", "NULL", "'" & Replace(det.Centro_Costo, "'", "''") & "'") & "," &
                                        "" & IIf(det.Area_Trabajo = 0, "NULL", "'" & det.Area_Trabajo & "'") & "," &
                                        "" & IIf(det.Area_Trabajo_Gasto_Aprobacion = 0, "NULL", "'" & det.Area_Trabajo_Gasto_Aprobacion & "'") & "," &
                                        "" & IIf(det.Codigo_Usuario_Gasto_Aprobacion = "", "NULL", "'" & Replace(det.Codigo_Usuario_Gasto_Aprobacion, "'", "''") & "'") & "," &
                                        "'" & Replace(det.DH, "'", "''") & "','" & Replace(det.Referencia_Detalle, "'", "''") & "'); "
                                Next
                                ' A document without details sends no batch and still counts as
                                ' successfully inserted.
                                If CantDetalle > 0 Then
                                    cmdX = db.GetSqlStringCommand(SQL)
                                    cmdX.CommandTimeout = 100000000
                                    ' For a batch, ExecuteNonQuery returns the total rows affected
                                    ' by all statements, so three details must report exactly 3.
                                    ' Any other total returns False immediately, with the header
                                    ' and earlier documents left inside the caller's transaction.
                                    If db.ExecuteNonQuery(cmdX, transaction) <> CantDetalle Then
                                        Return False
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when the audit movement for this document could not be
                            ' recorded.
                            Return False
                        End If
                    Else
                        ' Reached when no positive audit id is available for this document.
                        Return False
                    End If
                Next
            End If
            ' Reached only after every document has passed its audit checks, or when there was
            ' nothing to insert.
            Return True
        Catch ex As Exception
            ' Only the message of the original exception is kept; its type and stack trace are
            ' replaced by a new Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
