' Writes kardex movements to SQL Server, each call inside its own transaction. NuevaConsignacion
' makes sure there is an audit id and works out the next document number from either the document
' series or the warehouse counter. It then inserts the cabecera_kardex header, reads its identity,
' inserts every detalle_kardex row in one batch, and advances the counter it read from before
' committing. movimientoKardex inserts one detalle_kardex_movimiento row per detail, tied to that
' detail's own Idkardex. In both, text values travel as numbered parameters, while numbers, dates
' and ids are written straight into the SQL text.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Administracion
Imports TelviZo.BusinessEntities.Facturacion
Imports TelviZo.BusinessEntities.Facturacion.POS
Imports TelviZo.BusinessEntities.Ventas
Imports TelviZo.BusinessEntities

Partial Public Class Kardex_DAO

 
    ''' <summary>
    ''' Returns the new header's identity on success and 0 when any step fails and is rolled back;
    ''' exceptions are rethrown after the rollback. BE.IdAuditoria may be filled in during the call,
    ''' but every failure path puts back the value it had on entry.
    ''' </summary>
    Public Shared Function NuevaConsignacion(ByVal BE As Kardex_BE) As Integer

        Dim db As New SqlDatabase(General.Conexion)
        ' Counts the details so that each one gets its own parameter suffix, and so that the batch
        ' row count can be compared against the number of details.
        Dim cont_item As Integer = 0
        Dim idkardex As Integer = 0
        Dim numero_documento As Integer = 0
        ' Kept so that failure paths can restore BE. Any audit row created inside the transaction
        ' vanishes on rollback, so BE must not keep pointing at it.
        Dim idAuditoriaOriginal As Integer = BE.IdAuditoria
        Try

            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trx As DbTransaction

                ' Every write below passes this transaction, so the audit rows, header, details
                ' and counter update are committed or discarded together.
                trx = cn.BeginTransaction()
                Try
                    ' A zero id means the caller brought none, so one is created inside the
                    ' transaction. A result that is not positive sends execution to the rollback
                    ' at the end.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", trx)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, trx) Then
                            Dim sql As String = ""
                            sql = ""
                            Dim bContinuar As Boolean = False

                            ' Codes "005" and "040" take their number from the document series.
                            ' All other codes use the warehouse counter. The same choice is made
                            ' again before commit so that the matching counter is advanced.
                            If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "040" Then
                                ' La facutura usa un numero de documento independiente del almacen
                                Dim dt_numero_documento As New DataTable
                                ' The lookup runs before any insert, and the value it returns is
                                ' written back only after the details succeed.
                                dt_numero_documento = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie(BE.Codigo_Documento, BE.Numero_Serie, 0)
                                If dt_numero_documento.Rows.Count > 0 Then
                                    ' The next number is the stored current one plus 1, so a
                                    ' numero_actual of 41 yields 42. The Else branch starts at 1
                                    ' when the series has no row.
                                    numero_documento = dt_numero_documento.Rows(0)("numero_actual") + 1
                                Else
                                    numero_documento = 1
                                End If
                            Else
                                ' Generando numeros de documento
                                numero_documento = Almacen_DAO.Obtener_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, 0)
                            End If

                            ' Text fields go through parameters. Amounts use InvariantCulture, so
                            ' 3.75 is written with a dot whatever the thread culture is. Zero ids
                            ' become NULL. The status is fixed at '10' and the four flags at 'N'.
                            ' Fecha is cut to its date, while Fecha_traslado is passed as it
                            ' stands. idempresa is read from appSettings, not from BE.
                            sql += "INSERT INTO cabecera_kardex (codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona," _
                             & "idpersona,nombre,glosa,codigo_estado,codigo_moneda,flag_pos,flag_diferido,flag_rapido," _
                             & "flag_recepcionado,idmovimiento,idauditoria,codigo_documento_factura,numero_documento_factura,idempresa," _
                             & "idalmacen,idtransportista,idmaquinaria,iddistribucion,direccion_entrega,idkardex_origen,idalmacen_destino,idkardex_destino,idobra,flag_consignacion,codigo_forpag,idvendedor,idkardex_consignacion,fecha_traslado,flag_precio_imponible) " _
                             & "VALUES (@codigo_documento,@numero_serie,'" & numero_documento & "'," & "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','" & Convert.ToString(BE.Tipo_Cambio_Almacen, System.Globalization.CultureInfo.InvariantCulture) & "'," & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & ",@nombre" _
                             & ",@glosa" _
                             & ",'10',@codigo_moneda," _
                             & "'N','N','N','N'," _
                            & "'" & BE.IdMovimiento & "','" & BE.IdAuditoria & "'," _
                             & "" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "@codigo_documento_factura") & "," _
                             & "" & IIf(BE.Numero_Documento_Factura = "", "NULL", "@numero_documento_factura") _
                         & "," & "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," _
                            & "'" & BE.IdAlmacen & "'," _
                            & "" & IIf(BE.Idtransaccion = 0, "NULL", "'" & BE.Idtransaccion & "'") & "," _
                            & "" & IIf(BE.Idmaquinaria = 0, "NULL", "'" & BE.Idmaquinaria & "'") & "," _
                            & "" & IIf(BE.Iddistribucion = 0, "NULL", "@iddistribucion") & " " _
                            & ", @direccion_entrega," _
                            & "" & IIf(BE.Idkardex_origen = 0, "NULL", "'" & BE.Idkardex_origen & "'") & " " _
                            & "," & IIf(BE.Idalmacen_destino = 0, "NULL", "'" & BE.Idalmacen_destino & "'") & " " _
                            & "," & IIf(BE.Idkardex_destino = 0, "NULL", "'" & BE.Idkardex_destino & "'") & "," _
                            & "" & IIf(BE.Idobra = 0, "NULL", "'" & BE.Idobra & "'") & ",@flag_consignacion " _
                            & ",@codigo_forpag " _
                            & "," & IIf(BE.Idvendedor = 0, "NULL", "'" & BE.Idvendedor & "'") & " " _
                            & "," & IIf(BE.Idkardex_consignacion = 0, "NULL", "'" & BE.Idkardex_consignacion & "'") & " " _
                            & ",'" & Definiciones.MiFecha(BE.Fecha_traslado) & "'" _
                            & ",@flag_precio_imponible" _
                            & ")"
                            Dim cmdInsertaCabecera As DbCommand = db.GetSqlStringCommand(sql)
                            cmdInsertaCabecera.CommandTimeout = 100000000
                            ' Each value has "" appended, so a Nothing string reaches the database
                            ' as an empty string.
                            db.AddInParameter(cmdInsertaCabecera, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
                            db.AddInParameter(cmdInsertaCabecera, "@numero_serie", DbType.String, BE.Numero_Serie & "")
                            db.AddInParameter(cmdInsertaCabecera, "@nombre", DbType.String, BE.Nombre & "")
                            db.AddInParameter(cmdInsertaCabecera, "@glosa", DbType.String, BE.Glosa & "")
                            db.AddInParameter(cmdInsertaCabecera, "@codigo_moneda", DbType.String, BE.Codigo_Moneda & "")
                            ' This parameter, like @numero_documento_factura and @iddistribucion,
                            ' is added in every case, but the SQL text refers to it only when the
                            ' value is not empty or zero.
                            db.AddInParameter(cmdInsertaCabecera, "@codigo_documento_factura", DbType.String, BE.Codigo_Documento_Factura & "")
                            db.AddInParameter(cmdInsertaCabecera, "@numero_documento_factura", DbType.String, BE.Numero_Documento_Factura & "")
                            db.AddInParameter(cmdInsertaCabecera, "@iddistribucion", DbType.String, BE.Iddistribucion & "")
                            db.AddInParameter(cmdInsertaCabecera, "@direccion_entrega", DbType.String, BE.Direccion_entrega & "")
                            db.AddInParameter(cmdInsertaCabecera, "@flag_consignacion", DbType.String, BE.Flag_consignacion & "")
                            db.AddInParameter(cmdInsertaCabecera, "@codigo_forpag", DbType.String, BE.Codigo_forpag & "")
                            db.AddInParameter(cmdInsertaCabecera, "@flag_precio_imponible", DbType.String, BE.flag_precio_imponible & "")
                            ' A single header row is expected, so any count of one or more lets
                            ' the details go ahead.
                            bContinuar = (db.ExecuteNonQuery(cmdInsertaCabecera, trx) >= 1)
                            If bContinuar Then
                                cmdInsertaCabecera.Dispose()
                                'insertando detalle

                                sql = ""
                                ' Runs on the same transaction and connection as the insert. The
                                ' scalar result is converted to Integer when it is assigned to
                                ' idkardex.
                                sql = "SELECT @@IDENTITY"
                                Dim cmdRecibeIdKardex As DbCommand = db.GetSqlStringCommand(sql)
                                cmdRecibeIdKardex.CommandTimeout = 100000000
                                ' @@IDENTITY returns the identity value this session last generated,
                                ' the header's. Every detail row is linked to
                                ' the header through this value.
                                idkardex = db.ExecuteScalar(cmdRecibeIdKardex, trx)

                                ' All detail inserts are joined into one statement string, each
                                ' ending in "; ", so the whole batch is sent in one round trip.
                                Dim Qry_Detalle As String = ""
                                For Each det As Kardex_BE.DetalleBE In BE.Detalles
                                    cont_item = cont_item + 1
                                    ' Each detail gets codigo_estado '01' and valor_manual 'N',
                                    ' plus the header's date, exchange rate, tipo_persona,
                                    ' idpersona and the new idkardex. Idsolicitud and Idmaquinaria
                                    ' are written unquoted. A Partida that is blank after Trim
                                    ' becomes NULL.
                                    Qry_Detalle += "INSERT INTO detalle_kardex (" _
                                     & "secuencia,idmovimiento," _
                                      & "fecha,codigo_estado," _
                                        & "cantidad,precio_unitario," _
                                        & "codigo_producto,valor_manual," _
                                        & "codigo_unimed," _
                                        & "tipo_cambio,costo_movimiento," _
                                        & "tipo_persona," _
                                        & "idpersona," _
                                        & "idorden," _
                                        & "cantidad_atendida_orden_compra," _
                                    & "idrequerimiento," _
                                    & "cantidad_atendida_requerimiento," _
                                    & "partida," _
                                    & "idkardex,idsolicitud,precio_venta,idmaquinaria " _
                                    & ",porc_descuento " _
                                    & ",importe_subtotal " _
                                    & ",importe_impuesto " _
                                    & ",importe_total) " _
                                        & "VALUES ('" & det.Secuencia & "','" & _
                                        BE.IdMovimiento & "'," _
                                        & "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," _
                                       & "'" & Convert.ToString(det.Cantidad, System.Globalization.CultureInfo.InvariantCulture) & "','" & Convert.ToString(det.Precio_Unitario, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                                       & "@codigo_producto" & cont_item & ",'N'," _
                                       & "" & IIf(det.Codigo_UniMed = "", "NULL", "@codigo_unimed" & cont_item) & "," _
                                       & "'" & Convert.ToString(BE.Tipo_Cambio_Almacen, System.Globalization.CultureInfo.InvariantCulture) & "','" & Convert.ToString(det.Costo_Movimiento, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                                       & "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," _
                                       & "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," _
                               & "" & IIf(det.IdOrden = 0, "NULL", "'" & det.IdOrden & "'") & "," _
                               & "'" & Convert.ToString(det.Cantidad_Atendida_Orden_Compra, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                               & "" & IIf(det.IdRequerimiento = 0, "NULL", "'" & det.IdRequerimiento & "'") & "," _
                               & "'" & Convert.ToString(det.Cantidad_Atendida_Requerimiento, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                               & "" & IIf(Trim(det.Partida) = "", "NULL", "@partida" & cont_item) & "," _
                                & "'" & idkardex & "'," _
                        & "" & IIf(det.Idsolicitud = 0, "NULL", det.Idsolicitud) & "," _
                        & "'" & Convert.ToString(det.Precio_venta, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                        & "" & IIf(det.Idmaquinaria = 0, "NULL", det.Idmaquinaria) & ", " _
                        & "'" & Convert.ToString(det.Porc_descuento, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                                & "'" & Convert.ToString(det.Importe_subtotal, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                                & "'" & Convert.ToString(det.Importe_impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," _
                                & "'" & Convert.ToString(det.Importe_total, System.Globalization.CultureInfo.InvariantCulture) & "'); "

                                Next

                                Dim cmdDetalle As DbCommand = db.GetSqlStringCommand(Qry_Detalle)
                                cmdDetalle.CommandTimeout = 100000000

                                Dim nro_item As Integer = 0
                                ' Walks the same collection in the same order as the text-building
                                ' loop, so the second detail's @codigo_producto2, @codigo_unimed2
                                ' and @partida2 match the names used in its INSERT.
                                For Each det As Kardex_BE.DetalleBE In BE.Detalles
                                    nro_item = nro_item + 1
                                    db.AddInParameter(cmdDetalle, "@codigo_producto" & nro_item, DbType.String, det.Codigo_Producto & "")
                                    db.AddInParameter(cmdDetalle, "@codigo_unimed" & nro_item, DbType.String, det.Codigo_UniMed & "")
                                    db.AddInParameter(cmdDetalle, "@partida" & nro_item, DbType.String, det.Partida & "")
                                Next

                                'Inserta los detalles
                                bContinuar = (db.ExecuteNonQuery(cmdDetalle, trx) >= cont_item)

                                ' Reached only when the batch reports at least one row per detail,
                                ' for example 3 or more for three details.
                                If bContinuar Then
                                    ' Actualizando numero de documento
                                    If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "040" Then
                                        ' A zero result from the series update counts as failure
                                        ' and undoes the header and details as well.
                                        If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, numero_documento, trx, BE.idempresa, "", 0) = 0 Then
                                            BE.IdAuditoria = idAuditoriaOriginal
                                            trx.Rollback()
                                            Return 0
                                        End If
                                    Else
                                        ' Uses the same "S"/"I" choice as the number lookup, so
                                        ' the counter that gets advanced is the one the number was
                                        ' read from.
                                        If Not Almacen_DAO.Actualiza_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, Almacen_DAO.Obtener_IdAuditoria(BE.IdAlmacen), trx, 0) Then
                                            BE.IdAuditoria = idAuditoriaOriginal
                                            trx.Rollback()
                                            Return 0
                                        End If

                                    End If

                                    ' The commit happens only after the counter update succeeds,
                                    ' so a saved header always has its number reserved.
                                    trx.Commit()
                                    Return idkardex
                                End If

                            End If
                        End If

                    End If

                    ' Reached when the audit id, the audit movement, the header insert or the
                    ' detail count fails. The caller receives 0 and BE keeps its own audit id.
                    BE.IdAuditoria = idAuditoriaOriginal
                    trx.Rollback()
                    Return 0

                Catch ex As Exception
                    BE.IdAuditoria = idAuditoriaOriginal
                    trx.Rollback()
                    ' Rolls back first, then throws a new Exception that carries only the original
                    ' message.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures in opening the connection or starting the transaction, and
            ' wraps them the same way.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserta un nuevo movimiento en el kardex
    ''' </summary>

    Public Shared Function movimientoKardex(ByVal BE As Kardex_BE, ByVal idkardex_referencia As Integer, ByVal idtransaccion_referencia As Integer) As Boolean

        ' Returns True after commit. On any other normal path it rolls back and falls through to
        ' the Boolean default of False. Exceptions are rethrown after the rollback.
        Dim db As New SqlDatabase(General.Conexion)
        Dim cont_item As Integer = 0
        Try

            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trx As DbTransaction = cn.BeginTransaction()
                Try

                    'insertando detalle
                    Dim Qry_Detalle As String = ""
                    ' Each row takes its Idkardex from its own detail, not from a header. The two
                    ' reference ids apply to every row and are stored as NULL when zero. Cantidad
                    ' is joined into the text without an explicit culture.
                    For Each det As Kardex_BE.DetalleBE In BE.Detalles
                        cont_item = cont_item + 1
                        Qry_Detalle += "INSERT INTO detalle_kardex_movimiento (" _
                         & "idkardex," _
                            & "codigo_producto," _
                        & "cantidad," _
                      & "idkardex_referencia," _
                      & "idtransaccion_referencia) " _
                            & "VALUES ('" & det.Idkardex & "'," _
                     & "@codigo_producto" & cont_item & "," _
                   & "'" & det.Cantidad & "'," _
                   & "" & IIf(idkardex_referencia = 0, "NULL", "'" & idkardex_referencia & "'") & "," _
                   & "" & IIf(idtransaccion_referencia = 0, "NULL", "'" & idtransaccion_referencia & "'") & "); "

                    Next

                    ' With no details the batch text is empty and cont_item stays 0.
                    Dim cmd As DbCommand = db.GetSqlStringCommand(Qry_Detalle)
                    cmd.CommandTimeout = 100000000

                    Dim nro_item As Integer = 0
                    ' Numbers the product code parameters in the same order as the text-building
                    ' loop, so that suffix n binds to the nth INSERT.
                    For Each det As Kardex_BE.DetalleBE In BE.Detalles
                        nro_item = nro_item + 1
                        db.AddInParameter(cmd, "@codigo_producto" & nro_item, DbType.String, det.Codigo_Producto & "")
                    Next

                    'Inserta los detalles
                    If db.ExecuteNonQuery(cmd, trx) >= cont_item Then
                        ' Commits only when the reported row count reaches the number of details,
                        ' for example 4 or more for four details.
                        trx.Commit()
                        Return True
                    End If
                    ' Fewer rows than details: nothing is kept and the function yields False.
                    trx.Rollback()

                Catch ex As Exception
                    ' The rollback runs before the rethrow, so a failure leaves none of the rows
                    ' from this call behind.
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
