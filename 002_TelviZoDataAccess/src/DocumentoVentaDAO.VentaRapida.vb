' Records a quick sale as one SQL Server transaction and returns the new document number, or an
' empty string when any step fails. It creates or reuses an audit entry, then takes the next
' cash-movement id under a lock. It takes the document number either from the entity or from a
' numerator row, which it increments later. It inserts the header, then the detail, payment and
' referenced-document rows in batched commands. The same movement id (id_Max) and document number
' (Str_Up_Num) are passed in a fixed order to the gift card, kardex, separation document,
' installment and cash-sale DAOs. The method commits only if every row count matches and every DAO
' returns True; otherwise it rolls back.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports Newtonsoft.Json

Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' BE carries the header plus its Detalles and Movimientos collections. The other entity
    ''' arguments are handed unchanged to their DAOs, with the new movement id and this transaction.
    ''' Amortizacion_Sep is used only by the separation-document update. The return value has the
    ''' form serie-number for numerated documents and is BE.Documento for manual ones. It is an
    ''' empty string on any failed check, and failures that raise are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As DocumentoVenta_BE, ByVal BE_Kardex As Kardex_POS_BE, ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal BE_GiftPos As Gift_Pos_BE, ByVal Amortizacion_Sep As Boolean) As String
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim comm As DbCommand

        Dim queryString As String = ""
        ' The codigo_movimiento_caja of the new sale. It keys the header, every detail and payment
        ' row, and the back-reference in referenced movements. It is also the id passed to every
        ' DAO called after the inserts.
        Dim id_Max As Integer = 0
        ' registros and registros_mov count the INSERT statements appended to the detail and
        ' payment batches. They are compared with the rows affected when each batch runs.
        Dim registros As Integer = 0
        Dim registros_mov As Integer = 0
        ' Despite its name, registros_mov_cuotas holds the secuencia_movimiento chosen for the row
        ' added to a referenced movement. It is reassigned for each referencing payment.
        Dim registros_mov_cuotas As Integer = 0
        ' The document number that is written to the header, passed to the kardex and separation
        ' DAOs, and returned on success.
        Dim Str_Up_Num As String = ""
        ' True only while an audit id created by this call is still uncommitted. The Finally block
        ' uses it to reset BE.IdAuditoria.
        Dim auditoria_pendiente As Boolean = False

        ' Counts payments that reference another movement. It is the minimum row count expected
        ' from the referenced-movement batch.
        Dim registros_mov_temp As Integer = 0

        Try
            Using conn As DbConnection = db.CreateConnection()
                conn.Open()
                ' Every command below runs with this transaction, so the id lock, the inserts, the
                ' numerator update and the DAO writes are committed or discarded together.
                Dim transaction As DbTransaction = conn.BeginTransaction()
                Try

                    ' An audit id already on the entity is reused. A new one is created only when
                    ' it is zero, inside the same transaction so it is discarded on rollback, and
                    ' then cleared from the entity again.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", transaction)
                        auditoria_pendiente = True
                    End If

                    ' If the audit id is still not positive, every nested step is skipped. Control
                    ' then reaches the rollback at the end and the method returns an empty string.
                    If BE.IdAuditoria > 0 Then

                        ' A False result from recording the audit movement also leads straight to
                        ' the rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "VENTA RAPIDA", transaction) Then

                            ' The next movement is the highest codigo_movimiento_caja of the
                            ' table written below for this company plus one, as NuevoNotaCredito
                            ' numbers. For example, 1520 becomes 1521, and an empty table gives 1.
                            queryString = "SELECT TOP 1 codigo_movimiento_caja AS idtransaccion FROM cabecera_documento_caja with (updlock, holdlock) WHERE codigo_empresa=@codigo_empresa ORDER BY codigo_movimiento_caja DESC"

                            comm = db.GetSqlStringCommand(queryString)
                            ' The company code from the application settings scopes this query and
                            ' every insert, select and update below.
                            db.AddInParameter(comm, "@codigo_empresa", DbType.String, Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                            ' DbCommand.CommandTimeout is in seconds, so this value allows
                            ' practically unlimited waits. The same value is set on every command
                            ' in the method.
                            comm.CommandTimeout = 100000000

                            ' The updlock and holdlock hints keep the read range locked until the
                            ' transaction ends. Another transaction running the same query for the
                            ' company therefore waits until this one commits or rolls back, and
                            ' cannot read the same maximum. TOP 1 means the loop reads at most one
                            ' row.
                            Using rd_max As DbDataReader = db.ExecuteReader(comm, transaction)
                                If rd_max.HasRows Then
                                    While rd_max.Read()
                                        id_Max = rd_max("idtransaccion") + 1
                                    End While
                                Else
                                    id_Max = 1
                                End If
                                rd_max.Close()
                            End Using
                            comm.Dispose()

                            queryString = ""
                            ' With Flag_DocManual "S" the number is taken verbatim from
                            ' BE.Documento, and no numerator is read or updated. The increment
                            ' further down runs only for "N", so any other value reads a numerator
                            ' here but leaves it unchanged.
                            If BE.Flag_DocManual = "S" Then
                                Str_Up_Num = BE.Documento
                            Else
                                ' The flag_numerador_caja_pos setting chooses the numerator
                                ' source. With "S" it is the POS row of m_cuenta_banco for the
                                ' bank and account, and serie_documento is aliased to serie so the
                                ' reader below is shared. Otherwise it is the predeterminado row
                                ' of m_caja_banco_documento for the document type, bank and
                                ' account, excluding codigo_estado '05'.
                                If System.Configuration.ConfigurationManager.AppSettings("flag_numerador_caja_pos") = "S" Then
                                    queryString = "SELECT serie_documento AS serie,numero_actual FROM m_cuenta_banco WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' AND codigo_banco='" & Escapar_Sql(BE.Codigo_Banco) & "' AND cuenta_banco='" & Escapar_Sql(BE.Cuenta_Banco) & "' "
                                Else
                                    queryString = "SELECT serie,numero_actual FROM m_caja_banco_documento WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_estado<>'05' AND predeterminado='S' AND codigo_documento='" & Escapar_Sql(BE.Codigo_Documento) & "' AND codigo_banco='" & Escapar_Sql(BE.Codigo_Banco) & "' AND cuenta_banco='" & Escapar_Sql(BE.Cuenta_Banco) & "'"
                                End If

                                comm = db.GetSqlStringCommand(queryString)
                                comm.CommandTimeout = 100000000

                                Using rd As DbDataReader = db.ExecuteReader(comm, transaction)
                                    If rd.HasRows Then
                                        While rd.Read()
                                            ' The next number is the stored current number plus
                                            ' one, padded to at least seven digits. For example,
                                            ' serie F001 with numero_actual 122 gives
                                            ' "F001-0000123", and 12345678 gives "F001-12345679"
                                            ' with no truncation. If several rows match, the last
                                            ' one read wins.
                                            Str_Up_Num = rd("serie") & "-" & Format(rd("numero_actual") + 1, "0000000")
                                        End While
                                    Else
                                        ' With no matching numerator row, the sale cannot be
                                        ' numbered, and the caller gets the same empty string used
                                        ' for every other failure.
                                        Return ""
                                    End If
                                    rd.Close()
                                End Using
                                comm.Dispose()
                                queryString = ""
                            End If

                            ' All values, including amounts and ids, are sent as quoted literals
                            ' for SQL Server to convert. tipo_auxiliar and codigo_estado are
                            ' always '01', and flag_otrolocal, flag_adelanto and flag_enviado are
                            ' always 'N'. Text fields go through Escapar_Sql so an embedded quote
                            ' cannot end the literal.
                            queryString = "INSERT INTO cabecera_documento_caja (" & _
                                                                   "codigo_empresa," & _
                                                                   "codigo_movimiento_caja," & _
                                                                   "fecha," & _
                                                                   "codigo_documento," & _
                                                                   "documento," & _
                                                                   "tipo_auxiliar," & _
                                                                   "igv_adelantado," & _
                                                                   "codigo_auxiliar," & _
                                                                   "descripcion_auxiliar," & _
                                                                   "identidad_auxiliar," & _
                                                                   "codigo_moneda," & _
                                                                   "porcentaje_impuesto," & _
                                                                   "importe_subtotal," & _
                                                                   "importe_impuesto," & _
                                                                   "importe_descuento," & _
                                                                   "importe_total," & _
                                                                   "codigo_estado," & _
                                                                   "codigo_banco," & _
                                                                   "cuenta_banco," & _
                                                                   "fecha_creacion," & _
                                                                   "usuario_creacion," & _
                                                                   "maquina_creacion," & _
                                                                   "tipo_cambio," & _
                                                                   "porcentaje_descuento," & _
                                                                   "flag_otrolocal," & _
                                                                   "flag_docmanual," & _
                                                                   "total_afecto," & _
                                                                   "total_inafecto," & _
                                                                   "importe_inafecto," & _
                                                                   "importe_afecto," & _
                                                                   "flag_adelanto," & _
                                                                   "flag_venta_personal," & _
                                                                   "flag_enviado," & _
                                                                   "codigo_vendedor_caja," & _
                                                                   "codigo_movimiento_caja_ref," & _
                                                                   "codigo_transaccion_ref," & _
                                                                   "codigo_documento_ref," & _
                                                                   "documento_ref," & _
                                                                   "flag_delivery," & _
                                                                   "flag_dscto_precio," & _
                                                                   "idauditoria," & _
                                                                   "flag_venta_credito," & _
                                                                   "codigo_movimiento_sep" & _
                                                                    ") VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & id_Max & "'," & _
                                                                   "'" & BusinessEntities.Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Codigo_Documento) & "'," & _
                                                                   "'" & Escapar_Sql(Str_Up_Num) & "'," & _
                                                                   "'01'," & _
                                                                   "'" & Escapar_Sql(BE.IGV_Adelantado) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Codigo_Auxiliar) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Descripcion_Auxiliar) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Identidad_Auxiliar) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Codigo_Moneda) & "'," & _
                                                                   "'" & BE.Porcentaje_Impuesto & "'," & _
                                                                   "'" & BE.Importe_SubTotal & "'," & _
                                                                   "'" & BE.Importe_Impuesto & "'," & _
                                                                   "'" & BE.Importe_Descuento & "'," & _
                                                                   "'" & BE.Importe_Total & "'," & _
                                                                   "'01'," & _
                                                                   "'" & Escapar_Sql(BE.Codigo_Banco) & "'," & _
                                                                   "'" & Escapar_Sql(BE.Cuenta_Banco) & "'," & _
                                                                   "'" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
                                                                   "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                                   "'" & BusinessEntities.Definiciones.Maquina & "'," & _
                                                                   "'" & BE.Tipo_Cambio & "'," & _
                                                                   "'" & BE.Porcentaje_Descuento & "'," & _
                                                                   "'" & "N" & "'," & _
                                                                   "'" & Escapar_Sql(BE.Flag_DocManual) & "'," & _
                                                                   "'" & BE.Total_Afecto & "'," & _
                                                                   "'" & BE.Total_InAfecto & "'," & _
                                                                   "'" & BE.Importe_InAfecto & "'," & _
                                                                   "'" & BE.Importe_Afecto & "'," & _
                                                                   "'" & "N" & "'," & _
                                                                   "'" & Escapar_Sql(BE.Flag_Venta_Personal) & "'," & _
                                                                   "'" & "N" & "',"
                            ' The optional columns follow one rule: a zero id or empty text is
                            ' written as SQL NULL instead of a quoted value. IIf evaluates both
                            ' branches before choosing, so the quoted string is always built. Keep
                            ' calls with side effects out of these expressions.
                            queryString = queryString & IIf(BE.Codigo_Vendedor_Caja = 0, "NULL", "'" & BE.Codigo_Vendedor_Caja & "'")
                            queryString = queryString & "," & ""
                            queryString = queryString & IIf(BE.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja_Ref & "'")
                            queryString = queryString & "," & ""
                            queryString = queryString & IIf(BE.Codigo_Transaccion_Ref = 0, "NULL", "'" & BE.Codigo_Transaccion_Ref & "'")
                            queryString = queryString & "," & ""
                            ' In Visual Basic a String compared with "" is also equal when it is
                            ' Nothing, so a missing reference document gives NULL as well.
                            queryString = queryString & IIf(BE.Codigo_Documento_Ref = "", "NULL", "'" & Escapar_Sql(BE.Codigo_Documento_Ref) & "'")
                            queryString = queryString & "," & ""
                            queryString = queryString & IIf(BE.Documento_Ref = "", "NULL", "'" & Escapar_Sql(BE.Documento_Ref) & "'")
                            queryString = queryString & "," & ""
                            ' For a String property, = Nothing is true for both Nothing and an
                            ' empty string, so either case stores the default 'N'.
                            ' Flag_Venta_Credito follows the same rule.
                            queryString = queryString & IIf(BE.Flag_Delivery = Nothing, "'N'", "'" & Escapar_Sql(BE.Flag_Delivery) & "'")
                            ' The audit id is written into the header so the document row points
                            ' at the audit entry created or reused above.
                            queryString = queryString & "," & "'" & Escapar_Sql(BE.Flag_Dscto_Precio) & "'" & _
                                                               ",'" & BE.IdAuditoria & "'," & ""
                            queryString = queryString & IIf(BE.Flag_Venta_Credito = Nothing, "'N'", "'" & Escapar_Sql(BE.Flag_Venta_Credito) & "'")
                            queryString = queryString & "," & ""
                            ' A zero separation movement is stored as NULL. The same
                            ' Codigo_Movimiento_Sep is later passed to
                            ' Documento_Separacion_DAO.ActualizaEstado.
                            queryString = queryString & IIf(BE.Codigo_Movimiento_Sep = 0, "NULL", "'" & BE.Codigo_Movimiento_Sep & "'")
                            queryString = queryString & ") "


                            ' Each batch string holds several statements separated by "; " and
                            ' runs as a single command after the header insert succeeds. An empty
                            ' batch string is simply not executed.
                            Dim queryString_det As String = ""
                            Dim queryString_mov As String = ""
                            Dim queryString_up_num As String = ""
                            Dim queryString_up_cuotas As String = ""

                            'INSERCIÓN DEL DOCUMENTO DE VENTA
                            comm = db.GetSqlStringCommand(queryString)
                            comm.CommandTimeout = 100000000

                            ' The header insert must affect exactly one row. Any other count skips
                            ' all child inserts and ends in the rollback.
                            If db.ExecuteNonQuery(comm, transaction) = 1 Then

                                'INSERCIÓN DEL DETALLE DEL DOCUMENTO DE VENTA
                                For Each det As BusinessEntities.DocumentoVenta_BE.DetalleBE In BE.Detalles
                                    registros = registros + 1

                                    queryString_det = queryString_det & _
                                                        "INSERT INTO detalle_documento_caja (" & _
                                                                   "codigo_empresa," & _
                                                                   "codigo_movimiento_caja," & _
                                                                   "codigo_detalle," & _
                                                                   "codigo_producto," & _
                                                                   "cantidad," & _
                                                                   "precio_unitario," & _
                                                                   "porcentaje_descuento," & _
                                                                   "importe_subtotal," & _
                                                                   "importe_impuesto," & _
                                                                   "importe_total," & _
                                                                   "cantidad_regalo," & _
                                                                   "fecha_creacion," & _
                                                                   "usuario_creacion," & _
                                                                   "maquina_creacion," & _
                                                                   "precio_unitario_real," & _
                                                                   "porc_descuento_real," & _
                                                                   "glosa_descuento," & _
                                                                   "flag_enviado," & _
                                                                   "codigo_vendedor" & _
                                                                   ") " & _
                                                                   "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                                                                   "'" & id_Max & "','" & det.Codigo_Detalle & "'," & _
                                                                   "'" & Escapar_Sql(det.Codigo_Producto) & "','" & det.Cantidad & "'," & _
                                                                   "'" & det.Precio_Unitario & "','" & det.Porcentaje_Descuento & "'," & _
                                                                   "'" & det.Importe_SubTotal & "','" & det.Importe_Impuesto & "'," & _
                                                                   "'" & det.Importe_Total & "','" & det.Cantidad_Regalo & "'," & _
                                                                   "'" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
                                                                   "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                                   "'" & BusinessEntities.Definiciones.Maquina & "'," & _
                                                                   "'" & det.Precio_Unitario_Real & "','" & det.Porc_Descuento_Real & "'," & _
                                                                   "'" & Escapar_Sql(det.Glosa_Descuento) & "'," & _
                                                                   "'N'," & _
                                                                   ""
                                    ' A zero seller code on a line is stored as NULL, matching the
                                    ' header rule.
                                    queryString_det = queryString_det & IIf(det.Codigo_Vendedor = 0, "NULL", "'" & det.Codigo_Vendedor & "'")
                                    queryString_det = queryString_det & "); "

                                Next

                                ' When Movimientos is Nothing, no payment or referenced rows are
                                ' built. The counters stay at zero, so the later row-count checks
                                ' (0 >= 0) still pass.
                                If Not IsNothing(BE.Movimientos) Then

                                    ' Payment rows use the Secuencia_Movimiento supplied on each
                                    ' entity. Only the referenced-movement rows further down
                                    ' compute their sequence from the database.
                                    For Each Mov As BusinessEntities.DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                        registros_mov = registros_mov + 1
                                        queryString_mov = queryString_mov & _
                                            "INSERT INTO movimiento_documento_caja (" & _
                                                                       "codigo_empresa," & _
                                                                       "codigo_movimiento_caja," & _
                                                                       "secuencia_movimiento," & _
                                                                       "fecha," & _
                                                                       "tipo_cambio," & _
                                                                       "fecha_creacion," & _
                                                                       "usuario_creacion," & _
                                                                       "maquina_creacion," & _
                                                                       "codigo_movimiento_caja_ref," & _
                                                                       "codigo_transaccion_ref," & _
                                                                       "flag_nc_otro_pos," & _
                                                                       "flag_enviado," & _
                                                                       "gift_card," & _
                                                                       "gift_saldo," & _
                                                                       "gift_fecha," & _
                                                                       "nc_saldo," & _
                                                                       "nc_documento," & _
                                                                       "nc_fecha," & _
                                                                       "nc_origen," & _
                                                                       "tarjeta_cuotas," & _
                                                                       "codigo_forma_pagoventa,codigo_moneda,importe_total" & _
                                                                       ") " & _
                                                                       "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & id_Max & "','" & Mov.Secuencia_Movimiento & "'," & _
                                                                       "'" & BusinessEntities.Definiciones.MiFecha(Mov.Fecha.Date) & "','" & Mov.Tipo_Cambio & "'," & _
                                                                       "'" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
                                                                       "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                                       "'" & BusinessEntities.Definiciones.Maquina & "'," & _
                                                                       ""
                                        queryString_mov = queryString_mov & IIf(Mov.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & Mov.Codigo_Movimiento_Caja_Ref & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.Codigo_Transaccion_Ref = 0, "NULL", "'" & Mov.Codigo_Transaccion_Ref & "'")
                                        queryString_mov = queryString_mov & "," & "" & _
                                                                       "'" & Escapar_Sql(Mov.Flag_NC_Otro_Pos) & "'," & _
                                                                       "'" & "N" & "'," & _
                                                                       ""
                                        queryString_mov = queryString_mov & IIf(Mov.Gift_Card = "", "NULL", "'" & Escapar_Sql(Mov.Gift_Card) & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        ' A zero gift balance is stored as NULL, the same as
                                        ' having no gift card. NC_Saldo and Tarjeta_Cuotas follow
                                        ' the same zero rule.
                                        queryString_mov = queryString_mov & IIf(Mov.Gift_Saldo = 0, "NULL", "'" & Mov.Gift_Saldo & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        ' For a Date, comparing with Nothing tests for the default
                                        ' value (DateTime.MinValue), so an unset gift or
                                        ' credit-note date becomes NULL.
                                        queryString_mov = queryString_mov & IIf(Mov.Gift_Fecha = Nothing, "NULL", "'" & BusinessEntities.Definiciones.MiFecha(Mov.Gift_Fecha) & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.NC_Saldo = 0, "NULL", "'" & Mov.NC_Saldo & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.NC_Documento = "", "NULL", "'" & Escapar_Sql(Mov.NC_Documento) & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.NC_Fecha = Nothing, "NULL", "'" & BusinessEntities.Definiciones.MiFecha(Mov.NC_Fecha) & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.NC_Origen = "", "NULL", "'" & Escapar_Sql(Mov.NC_Origen) & "'")
                                        queryString_mov = queryString_mov & "," & ""
                                        queryString_mov = queryString_mov & IIf(Mov.Tarjeta_Cuotas = 0, "NULL", "'" & Mov.Tarjeta_Cuotas & "'")
                                        queryString_mov = queryString_mov & "," & "'" & Escapar_Sql(Mov.Codigo_Forma_PagoVenta) & "','" & Escapar_Sql(Mov.Codigo_Moneda) & "','" & Mov.Importe_Total & "'"
                                        queryString_mov = queryString_mov & "); "

                                    Next

                                    ' The referenced-movement INSERTs are only collected in
                                    ' queryString_up_cuotas and run after this loop. The SELECT
                                    ' below therefore cannot see rows queued by earlier
                                    ' iterations. The dictionary carries state across iterations,
                                    ' keyed by the referenced movement id as text, and goes to
                                    ' Util.SiguienteEnLote together with the database-derived
                                    ' value.
                                    Dim secuencia_ref As New Dictionary(Of String, Integer)
                                    For Each Mov As BusinessEntities.DocumentoVenta_BE.MovimientoBE In BE.Movimientos
                                        Dim queryString_temp As String = ""
                                        ' Only payments that point to an existing movement get an
                                        ' extra row, and each one is counted in
                                        ' registros_mov_temp.
                                        If Mov.Codigo_Movimiento_Caja_Ref > 0 Then
                                            registros_mov_temp = registros_mov_temp + 1
                                            ' The database part of the next sequence is the
                                            ' referenced movement's highest secuencia_movimiento
                                            ' plus one. For example, a last sequence of 3 gives 4,
                                            ' and a movement with no rows gives 1.
                                            queryString_temp = "SELECT TOP 1 secuencia_movimiento FROM movimiento_documento_caja WHERE codigo_movimiento_caja='" & Mov.Codigo_Movimiento_Caja_Ref & "' AND codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY secuencia_movimiento DESC"

                                            comm = db.GetSqlStringCommand(queryString_temp)
                                            comm.CommandTimeout = 100000000

                                            Using rd_vend As DbDataReader = db.ExecuteReader(comm, transaction)
                                                If rd_vend.HasRows Then
                                                    While rd_vend.Read()
                                                        registros_mov_cuotas = rd_vend("secuencia_movimiento") + 1
                                                    End While
                                                Else
                                                    registros_mov_cuotas = 1
                                                End If
                                                rd_vend.Close()
                                            End Using
                                            comm.Dispose()
                                            ' The value returned here, not the raw database value,
                                            ' becomes the secuencia_movimiento of the queued row.
                                            registros_mov_cuotas = Util.SiguienteEnLote(secuencia_ref, CStr(Mov.Codigo_Movimiento_Caja_Ref), registros_mov_cuotas)


                                            ' This row belongs to the referenced movement, so
                                            ' codigo_movimiento_caja is
                                            ' Mov.Codigo_Movimiento_Caja_Ref. It points back to
                                            ' the new sale through codigo_movimiento_caja_ref =
                                            ' id_Max. Its payment form is the fixed code '006',
                                            ' and it reuses the payment's date, rate, currency and
                                            ' amount.
                                            queryString_up_cuotas = queryString_up_cuotas & _
                                                "INSERT INTO movimiento_documento_caja (" & _
                                                                           "codigo_empresa," & _
                                                                           "codigo_movimiento_caja," & _
                                                                           "secuencia_movimiento," & _
                                                                           "fecha," & _
                                                                           "tipo_cambio," & _
                                                                           "fecha_creacion," & _
                                                                           "usuario_creacion," & _
                                                                           "maquina_creacion," & _
                                                                           "codigo_movimiento_caja_ref," & _
                                                                           "flag_nc_otro_pos," & _
                                                                           "flag_enviado," & _
                                                                           "codigo_forma_pagoventa," & _
                                                                           "codigo_moneda,importe_total" & _
                                                                           ") " & _
                                                                           "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & Mov.Codigo_Movimiento_Caja_Ref & "','" & registros_mov_cuotas & "'," & _
                                                                           "'" & BusinessEntities.Definiciones.MiFecha(Mov.Fecha.Date) & "','" & Mov.Tipo_Cambio & "'," & _
                                                                           "'" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
                                                                           "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                                           "'" & BusinessEntities.Definiciones.Maquina & "'," & _
                                                                           ""
                                            queryString_up_cuotas = queryString_up_cuotas & IIf(id_Max = 0, "NULL", "'" & id_Max & "'")
                                            queryString_up_cuotas = queryString_up_cuotas & "," & "" & _
                                                                           "'" & Escapar_Sql(Mov.Flag_NC_Otro_Pos) & "','N','" & "006" & "'," & _
                                                                           "'" & Escapar_Sql(Mov.Codigo_Moneda) & "','" & Mov.Importe_Total & "'"
                                            queryString_up_cuotas = queryString_up_cuotas & "); "
                                        End If

                                    Next
                                End If


                                'ACTUALIZACIÓN DEL NUMERADOR DEL DOCUMENTO DE VENTA
                                If BE.Flag_DocManual = "N" Then
                                    ' The increment uses the same setting and the same filters as
                                    ' the numerator read above. It therefore advances the exact
                                    ' row the document number came from, and the number is
                                    ' consumed only if the transaction commits.
                                    If System.Configuration.ConfigurationManager.AppSettings("flag_numerador_caja_pos") = "S" Then
                                        queryString_up_num = "UPDATE m_cuenta_banco SET numero_actual = numero_actual + 1 WHERE " & _
                                                        "codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND flag_pos='S' AND codigo_banco='" & Escapar_Sql(BE.Codigo_Banco) & "' AND cuenta_banco='" & Escapar_Sql(BE.Cuenta_Banco) & "' "
                                    Else
                                        queryString_up_num = "UPDATE m_caja_banco_documento SET numero_actual = numero_actual + 1 WHERE " & _
                                                        "codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_estado<>'05' AND predeterminado='S' AND codigo_documento='" & Escapar_Sql(BE.Codigo_Documento) & "' AND codigo_banco='" & Escapar_Sql(BE.Codigo_Banco) & "' AND cuenta_banco='" & Escapar_Sql(BE.Cuenta_Banco) & "'"
                                    End If


                                End If

                                ' The detail batch runs first. The total rows affected must equal
                                ' the number of INSERTs built; any other count leads to the
                                ' rollback.
                                comm = db.GetSqlStringCommand(queryString_det)
                                comm.CommandTimeout = 100000000

                                If db.ExecuteNonQuery(comm, transaction) = registros Then
                                    'CORRECTO, INSERCIÓN DETALLE DOCUMENTO VENTA
                                    Dim reg As Integer = 1

                                    ' reg starts at 1 so manual documents, which have no numerator
                                    ' update, pass the next check. A numerated update must touch
                                    ' exactly one row; zero or several matching rows cancel the
                                    ' sale.
                                    If queryString_up_num <> "" Then
                                        comm = db.GetSqlStringCommand(queryString_up_num)
                                        comm.CommandTimeout = 100000000

                                        reg = db.ExecuteNonQuery(comm, transaction)
                                    End If

                                    ' The remaining steps run strictly in this order: gift card,
                                    ' kardex, separation update, payment batch, referenced batch,
                                    ' installments, cash-sale movement. Each receives id_Max and
                                    ' this transaction. The first False stops the chain and leads
                                    ' to the rollback.
                                    If reg = 1 Then
                                        'ACTUALIZACIÓN DEL NUMERADOR DEL DOCUMENTO DE VENTA CORRECTO

                                        If Gift_Pos_DAO.Nuevo(BE_GiftPos, id_Max, transaction) Then
                                            'COMPLETADO EL INGRESO DE GIFT CARD

                                            If Kardex_POS_DAO.Nuevo(BE_Kardex, id_Max, Str_Up_Num, transaction) Then
                                                'COMPLETADO EL INGRESO DE KARDEX

                                                If Documento_Separacion_DAO.ActualizaEstado(BE.Codigo_Movimiento_Sep, BE.Codigo_Documento, Str_Up_Num, Amortizacion_Sep, transaction) Then
                                                    'COMPLETADO EL ACTUALIZADO DE DOCUMENTO DE SEPARACION

                                                    Dim reg_Movimiento As Integer = 0
                                                    ' reg_Movimiento stays 0 when there are no payments.
                                                    ' The >= comparison accepts more affected rows than
                                                    ' statements but never fewer.
                                                    If queryString_mov <> "" Then
                                                        comm = db.GetSqlStringCommand(queryString_mov)
                                                        comm.CommandTimeout = 100000000

                                                        reg_Movimiento = db.ExecuteNonQuery(comm, transaction)
                                                    End If

                                                    If reg_Movimiento >= registros_mov Then
                                                        'CORRECTO, INSERCIÓN DE MOVIMIENTOS DE VENTA

                                                        Dim reg_MovimientoCuotas As Integer = 0
                                                        ' The referenced-movement batch is checked the same
                                                        ' way against registros_mov_temp.
                                                        If queryString_up_cuotas <> "" Then
                                                            comm = db.GetSqlStringCommand(queryString_up_cuotas)
                                                            comm.CommandTimeout = 100000000

                                                            reg_MovimientoCuotas = db.ExecuteNonQuery(comm, transaction)
                                                        End If

                                                        If reg_MovimientoCuotas >= registros_mov_temp Then
                                                            'CORRECTO, INSERCIÓN DE MOVIMIENTOS DE DOCUMENTOS REFERENCIADOS

                                                            If Movimiento_Caja_Venta_Cuotas_DAO.Nuevo(BE_Mov_CajaVenta_Cuotas, id_Max, transaction) Then
                                                                'COMPLETADO EL INGRESO DE LA VENTA A CREDITO

                                                                If Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, id_Max, transaction) Then
                                                                    ' Clearing the flag after the commit tells the
                                                                    ' Finally block to keep the new audit id on the
                                                                    ' entity.
                                                                    transaction.Commit()
                                                                    auditoria_pendiente = False
                                                                    Return Str_Up_Num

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

                        End If

                    End If

                    ' Reached whenever any check above fails. Everything written in this
                    ' transaction is discarded, and the caller sees an empty string rather than an
                    ' exception.
                    transaction.Rollback()
                    Return ""

                Catch ex As Exception
                    ' The rollback runs before rethrowing. The new exception keeps only the
                    ' message, so the original exception type and stack trace are lost.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                Finally
                    ' Finally also runs after both Return statements. An audit id created here but
                    ' rolled back no longer exists, so it is reset to 0 and a retry with the same
                    ' entity creates a new one.
                    If auditoria_pendiente Then BE.IdAuditoria = 0
                End Try
            End Using
        Catch ex As Exception
            ' Errors from creating or opening the connection, and those rethrown from the inner
            ' block, are wrapped again with only their message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' it's becomes it''s. Nothing returns Nothing, which concatenates as an empty string. Other
    ''' objects are converted with CStr first.
    ''' </summary>
    Private Shared Function Escapar_Sql(ByVal valor As Object) As String
        If valor Is Nothing Then Return Nothing
        Return CStr(valor).Replace("'", "''")
    End Function

End Class
