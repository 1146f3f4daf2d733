' Records a quick cash sale in one database transaction and returns the document number it wrote.
' It reserves an audit id, takes the next internal cash-movement code and the printed document
' number, and inserts the header. It then builds batched inserts for the detail lines, the payment
' movements and counterpart movements filed under referenced documents, and advances the
' numerator. The same transaction goes to the gift, kardex, layaway, card-instalment and
' sale-movement writers. Each step runs only if the one before it succeeded; any failure rolls
' everything back and returns an empty string, and the Finally block clears an audit id that was
' never committed.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common

Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Data

Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Documento_Caja_DAO

    ''' <summary>
    ''' Returns the new document number after commit, or an empty string when any step reports
    ''' failure. Exceptions come back to the caller as a plain Exception that carries only the
    ''' original message. BE_GiftPos, BE_Kardex, BE_Mov_CajaVenta_Cuotas and BE_Mov_CajaVenta are
    ''' only passed on to their own writers together with the new movement code. Amortizacion_Sep is
    ''' only passed on to Documento_Separacion_DAO.ActualizaEstado.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Caja_BE, BE_Kardex As Kardex_POS_BE, BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), BE_GiftPos As Gift_Pos_BE, Amortizacion_Sep As Boolean) As String
        '///-------------- SESSION DE DECLARACIONES --------------------///
        Dim Database As SqlDatabase
        Dim cmd As DbCommand

        Dim sql As String = ""
        Dim sql_Serv As String = ""
        ' Internal key of the new header. Every detail row and every own movement row carries it,
        ' and the counterpart rows written under referenced documents point back to it.
        Dim Codigo As Integer = 0
        Dim num_documento As String = ""
        ' These three counters build unique parameter suffixes for each batched row. They are also
        ' the row counts that the affected-row results of the detail, movement and counterpart
        ' batches are compared against.
        Dim contdet As Integer = 0
        Dim contmov As Integer = 0
        Dim contmov_Serv As Integer = 0

        ' Reused for each referencing movement in the second movement loop, so it holds only the
        ' sequence of the row currently being built.
        Dim secuencia_mov As Integer = 0
        ' Outcome of the numerator step. It must be 1 before the external writers are called.
        Dim ret As Integer = 0
        ' True only while this call owns an audit id it created itself and has not yet committed.
        Dim auditoria_pendiente As Boolean = False
        ' Gives every string parameter a value: when CStr yields Nothing, the If operator
        ' substitutes an empty string.
        Dim Texto As Func(Of Object, String) = Function(valor As Object) If(CStr(valor), "")
        '//--------------------------------------------------------------//

        Database = New SqlDatabase(General.Conexion)
        Try

            ' The connection lives for the whole sale. Leaving this block on any path, including
            ' the early Return inside the numerator read, closes it.
            Using cn As DbConnection = Database.CreateConnection

                cn.Open()
                ' Every command and every DAO call below receives tr. The audit, header, details,
                ' numerator, movements and the external writers therefore commit or roll back as
                ' one unit.
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try

                    ' The new audit id is written back into BE. A later call with the same object
                    ' reuses that id instead of creating another, unless this call did not commit.
                    If BE.IdAuditoria = 0 Then
                        ' The audit row is created inside the sale's transaction, so a rollback
                        ' also discards it. That is why the Finally block resets the id on BE.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO_CAJA", tr)
                        auditoria_pendiente = True
                    End If

                    ' A non-positive id, whether just returned or already on BE, skips all
                    ' inserts. Control then reaches the rollback after the nested blocks.
                    If BE.IdAuditoria > 0 Then

                        ' If registering the audit movement fails, no header is written and
                        ' execution falls through to the final rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "VENTA RAPIDA", tr) Then
                            ' The next code is the company's highest existing code plus one. The
                            ' read runs inside tr, so it also sees rows this transaction has
                            ' already written.
                            sql = "SELECT TOP 1 codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_empresa=@codigo_empresa ORDER BY codigo_movimiento_caja DESC"
                            '//------ OBTENER CODIGO CORRECTO TABLA --------------//
                            cmd = Database.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Database.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("codigo_empresa")))
                            Using reader1 As DbDataReader = Database.ExecuteReader(cmd, tr)
                                If reader1.HasRows Then
                                    While reader1.Read
                                        ' Example: if the highest stored code is 57, Codigo
                                        ' becomes 58. The loop keeps the value from the last row
                                        ' read, and TOP 1 limits it to one row.
                                        Codigo = reader1("codigo_movimiento_caja") + 1
                                    End While
                                Else
                                    ' A company with no headers yet starts at 1.
                                    Codigo = 1
                                End If
                                reader1.Close()
                            End Using
                            cmd.Dispose()
                            '//-----------------------------------------------------//

                            '//----- OBTENER CODIGO CORRECTO DOCUMENTO -------//
                            sql = ""
                            ' A manual document keeps the number it already carries. The numerator
                            ' is neither read here nor advanced later, because the later update
                            ' runs only when the flag is "N".
                            If BE.Flag_DocManual = "S" Then
                                num_documento = BE.Documento
                            Else
                                ' The setting selects the numerator source. With "S", the series
                                ' and counter come from the company's POS bank account row.
                                ' Otherwise they come from the default document row for this
                                ' document code whose state is not '05'. Both sources are filtered
                                ' by bank and account.
                                If ConfigurationManager.AppSettings("flag_numerador_caja_pos") = "S" Then
                                    sql = "SELECT serie_documento AS serie,numero_actual FROM m_cuenta_banco WHERE codigo_empresa=@codigo_empresa AND flag_pos='S' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                Else
                                    sql = "SELECT serie,numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@codigo_empresa" & _
                                    " AND codigo_estado<>'05' AND predeterminado='S' AND codigo_documento=@codigo_documento" & _
                                    " AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
                                End If

                                '//------ OBTENER CODIGO CORRECTO TABLA --------------//
                                cmd = Database.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                Database.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("codigo_empresa")))
                                ' Added for both query texts. Only the m_caja_banco_documento
                                ' query refers to @codigo_documento.
                                Database.AddInParameter(cmd, "@codigo_documento", DbType.AnsiString, Texto(BE.Codigo_Documento))
                                Database.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, Texto(BE.Codigo_Banco))
                                Database.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, Texto(BE.Cuenta_Banco))
                                Using reader1 As DbDataReader = Database.ExecuteReader(cmd, tr)
                                    If reader1.HasRows Then
                                        While reader1.Read
                                            ' The number is the series, a dash and the counter
                                            ' plus one, padded to seven digits. Example: series
                                            ' "B001" with numero_actual 41 gives "B001-0000042".
                                            ' If several rows match, the last one read wins.
                                            num_documento = reader1("serie") & "-" & Format(reader1("numero_actual") + 1, "0000000")
                                        End While
                                    Else
                                        ' With no matching numerator row, the sale stops before
                                        ' any header is inserted. The Finally block still clears
                                        ' an audit id created by this call.
                                        Return ""
                                    End If
                                    reader1.Close()
                                End Using
                                cmd.Dispose()
                                sql = ""
                                '//-----------------------------------------------------//
                            End If
                            '//---------------------------------------//

                            sql = "INSERT INTO cabecera_documento_caja (codigo_empresa,codigo_movimiento_caja,fecha,codigo_documento,documento,tipo_auxiliar," &
                            "igv_adelantado,codigo_auxiliar,descripcion_auxiliar,identidad_auxiliar,codigo_moneda,porcentaje_impuesto,importe_subtotal," & _
                            "importe_impuesto,importe_descuento,importe_total,codigo_estado,codigo_banco,cuenta_banco,fecha_creacion,usuario_creacion," & _
                            "maquina_creacion,tipo_cambio,porcentaje_descuento,flag_otrolocal,flag_docmanual,total_afecto,total_inafecto,importe_inafecto," & _
                            "importe_afecto,flag_adelanto,flag_venta_personal,flag_enviado,codigo_vendedor_caja,codigo_movimiento_caja_ref," & _
                            "codigo_transaccion_ref,codigo_documento_ref,documento_ref,flag_delivery,flag_dscto_precio,idauditoria,flag_venta_credito," & _
                            "codigo_movimiento_sep) VALUES (@codigo_empresa,'" & Codigo & "'," & _
                            "'" & MiFecha(BE.Fecha.Date) & "',@codigo_documento,@documento,'01',"
                            ' Amounts, rates, codes and dates are placed in the text as quoted
                            ' literals, while descriptive text goes through parameters. Codes
                            ' equal to 0 are written as NULL. Empty reference strings and delivery
                            ' or credit flags equal to Nothing become NULL or 'N' instead of their
                            ' placeholders.
                            sql = sql & "@igv_adelantado,@codigo_auxiliar,@descripcion_auxiliar," & _
                            "@identidad_auxiliar,@codigo_moneda,'" & BE.Porcentaje_Impuesto & "'," & _
                            "'" & BE.Importe_SubTotal & "','" & BE.Importe_Impuesto & "','" & BE.Importe_Descuento & "'," & _
                            "'" & BE.Importe_Total & "','01',@codigo_banco,@cuenta_banco," & _
                            "'" & MiFecha(Now()) & "',@usuario_id,@maquina," & _
                            "'" & BE.Tipo_Cambio & "','" & BE.Porcentaje_Descuento & "','N'," & _
                            "@flag_docmanual,'" & BE.Total_Afecto & "','" & BE.Total_InAfecto & "'," & _
                            "'" & BE.Importe_InAfecto & "','" & BE.Importe_Afecto & "','N'," & _
                            "@flag_venta_personal,'N'," & _
                            "" & IIf(BE.Codigo_Vendedor_Caja = 0, "NULL", "'" & BE.Codigo_Vendedor_Caja & "'") & "," & _
                            "" & IIf(BE.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                            "" & IIf(BE.Codigo_Transaccion_Ref = 0, "NULL", "'" & BE.Codigo_Transaccion_Ref & "'") & "," & _
                            "" & IIf(BE.Codigo_Documento_Ref = "", "NULL", "@codigo_documento_ref") & "," & _
                            "" & IIf(BE.Documento_Ref = "", "NULL", "@documento_ref") & "," & _
                            "" & IIf(BE.Flag_Delivery = Nothing, "'N'", "@flag_delivery") & "," & _
                            "@flag_dscto_precio,'" & BE.IdAuditoria & "'," & _
                            "" & IIf(BE.Flag_Venta_Credito = Nothing, "'N'", "@flag_venta_credito") & "," & _
                            "" & IIf(BE.Codigo_Movimiento_Sep = 0, "NULL", "'" & BE.Codigo_Movimiento_Sep & "'") & ") "

                            ' Each batch is assembled completely in memory first and runs later as
                            ' a single command. The SQL text and the parameter collections
                            ' therefore accumulate across the loops below.
                            Dim sql_detalle As String = ""
                            Dim sql_mov As String = ""
                            Dim sql_mov_Serv As String = ""
                            Dim sql_numero As String = ""

                            ' Each dictionary maps placeholder names to values for one batch.
                            ' Shared names are set once and per-row names carry a counter suffix,
                            ' so no key repeats within a batch.
                            Dim par_detalle As New Dictionary(Of String, String)
                            Dim par_mov As New Dictionary(Of String, String)
                            Dim par_mov_Serv As New Dictionary(Of String, String)
                            ' Keyed by referenced movement code and kept across the second
                            ' movement loop. Each lookup for a referenced document is combined
                            ' with what earlier iterations already assigned to that same document.
                            Dim secuencia_ref As New Dictionary(Of String, Integer)

                            cmd = Database.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Database.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("codigo_empresa")))
                            Database.AddInParameter(cmd, "@codigo_documento", DbType.AnsiString, Texto(BE.Codigo_Documento))
                            Database.AddInParameter(cmd, "@documento", DbType.AnsiString, Texto(num_documento))
                            Database.AddInParameter(cmd, "@igv_adelantado", DbType.AnsiString, Texto(BE.IGV_Adelantado))
                            Database.AddInParameter(cmd, "@codigo_auxiliar", DbType.AnsiString, Texto(BE.Codigo_Auxiliar))
                            Database.AddInParameter(cmd, "@descripcion_auxiliar", DbType.AnsiString, Texto(BE.Descripcion_Auxiliar))
                            Database.AddInParameter(cmd, "@identidad_auxiliar", DbType.AnsiString, Texto(BE.Identidad_Auxiliar))
                            Database.AddInParameter(cmd, "@codigo_moneda", DbType.AnsiString, Texto(BE.Codigo_Moneda))
                            Database.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, Texto(BE.Codigo_Banco))
                            Database.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, Texto(BE.Cuenta_Banco))
                            Database.AddInParameter(cmd, "@usuario_id", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("usuario_id")))
                            Database.AddInParameter(cmd, "@maquina", DbType.AnsiString, Texto(Maquina()))
                            Database.AddInParameter(cmd, "@flag_docmanual", DbType.AnsiString, Texto(BE.Flag_DocManual))
                            Database.AddInParameter(cmd, "@flag_venta_personal", DbType.AnsiString, Texto(BE.Flag_Venta_Personal))
                            ' These parameters are added every time. The command text refers to
                            ' them only where the IIf choices above picked the placeholder over
                            ' NULL or 'N'.
                            Database.AddInParameter(cmd, "@codigo_documento_ref", DbType.AnsiString, Texto(BE.Codigo_Documento_Ref))
                            Database.AddInParameter(cmd, "@documento_ref", DbType.AnsiString, Texto(BE.Documento_Ref))
                            Database.AddInParameter(cmd, "@flag_delivery", DbType.AnsiString, Texto(BE.Flag_Delivery))
                            Database.AddInParameter(cmd, "@flag_dscto_precio", DbType.AnsiString, Texto(BE.Flag_Dscto_Precio))
                            Database.AddInParameter(cmd, "@flag_venta_credito", DbType.AnsiString, Texto(BE.Flag_Venta_Credito))
                            ' The header insert must affect exactly one row. Any other count skips
                            ' the rest and falls to the final rollback.
                            If Database.ExecuteNonQuery(cmd, tr) = 1 Then

                                '//------------------------------------------------------------------------------------//
                                '///-------------------- CREACION DEL DETALLE DEL DOCUMENTO -------------------///
                                '//-------------------------------------------------------------------------------//
                                par_detalle("@codigo_empresa") = Texto(ConfigurationManager.AppSettings("codigo_empresa"))
                                par_detalle("@usuario_id") = Texto(ConfigurationManager.AppSettings("usuario_id"))
                                par_detalle("@maquina") = Texto(Maquina())
                                ' Example: three detail lines produce three INSERT statements
                                ' using @codigo_producto1 to @codigo_producto3 and
                                ' @glosa_descuento1 to @glosa_descuento3. contdet ends at 3.
                                For Each li In BE.Detalles

                                    contdet += 1
                                    ' Each row is keyed by Codigo and li.Codigo_Detalle exactly as
                                    ' supplied. A zero seller code is stored as NULL.
                                    sql_detalle = sql_detalle & "INSERT INTO detalle_documento_caja (" & _
                                    "codigo_empresa," & _
                                    "codigo_movimiento_caja,codigo_detalle," & _
                                    "codigo_producto,cantidad," & _
                                    "precio_unitario,porcentaje_descuento," & _
                                    "importe_subtotal,importe_impuesto," & _
                                    "importe_total,cantidad_regalo," & _
                                    "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                    "precio_unitario_real,porc_descuento_real," & _
                                    "glosa_descuento,flag_enviado," & _
                                    "codigo_vendedor) " & _
                                    "VALUES (@codigo_empresa," & _
                                    "'" & Codigo & "','" & li.Codigo_Detalle & "'," & _
                                    "@codigo_producto" & contdet & ",'" & li.Cantidad & "'," & _
                                    "'" & li.Precio_Unitario & "','" & li.Porcentaje_Descuento & "'," & _
                                    "'" & li.Importe_SubTotal & "','" & li.Importe_Impuesto & "'," & _
                                    "'" & li.Importe_Total & "','" & li.Cantidad_Regalo & "'," & _
                                    "'" & MiFecha(Now()) & "',@usuario_id,@maquina," & _
                                    "'" & li.Precio_Unitario_Real & "','" & li.Porc_Descuento_Real & "'," & _
                                    "@glosa_descuento" & contdet & ",'N'," & _
                                    "" & IIf(li.Codigo_Vendedor = 0, "NULL", "'" & li.Codigo_Vendedor & "'") & "); "
                                    ' Product code and discount note are the only per-row text
                                    ' values sent as parameters. All other detail values are
                                    ' already literals in the statement.
                                    par_detalle("@codigo_producto" & contdet) = Texto(li.Codigo_Producto)
                                    par_detalle("@glosa_descuento" & contdet) = Texto(li.Glosa_Descuento)

                                Next


                                '//----------------------- CREACION DE LOS MOVIMIENTOS -------------------------//
                                If Not IsNothing(BE.Movimientos) Then

                                    ' When BE.Movimientos is Nothing, both movement batches stay
                                    ' empty and both counters stay 0. The later row-count checks
                                    ' then pass with zero rows.
                                    par_mov("@codigo_empresa") = Texto(ConfigurationManager.AppSettings("codigo_empresa"))
                                    par_mov("@usuario_id") = Texto(ConfigurationManager.AppSettings("usuario_id"))
                                    par_mov("@maquina") = Texto(Maquina())
                                    ' Own movements keep li.Secuencia_Movimiento as supplied.
                                    ' Nothing in this method renumbers them.
                                    For Each li In BE.Movimientos

                                        contmov += 1
                                        ' Optional values become NULL when they are zero, empty or
                                        ' equal to Nothing. Gift card, credit-note document and
                                        ' origin use their numbered placeholder only when
                                        ' non-empty.
                                        sql_mov = sql_mov & "INSERT INTO movimiento_documento_caja (" & _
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
                                        "VALUES (@codigo_empresa," & _
                                        "'" & Codigo & "','" & li.Secuencia_Movimiento & "'," & _
                                        "'" & MiFecha(li.Fecha.Date) & "','" & li.Tipo_Cambio & "'," & _
                                        "'" & MiFecha(Now()) & "',@usuario_id,@maquina," & _
                                        "" & IIf(li.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & li.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                        "" & IIf(li.Codigo_Transaccion_Ref = 0, "NULL", "'" & li.Codigo_Transaccion_Ref & "'") & "," & _
                                        "@flag_nc_otro_pos" & contmov & ",'N'," & _
                                        "" & IIf(li.Gift_Card = "", "NULL", "@gift_card" & contmov) & "," & _
                                        "" & IIf(li.Gift_Saldo = Nothing, "NULL", "'" & li.Gift_Saldo & "'") & "," & _
                                        "" & IIf(li.Gift_Fecha = Nothing, "NULL", "'" & MiFecha(li.Gift_Fecha) & "'") & "," & _
                                        "" & IIf(li.NC_Saldo = Nothing, "NULL", "'" & li.NC_Saldo & "'") & "," & _
                                        "" & IIf(li.NC_Documento = "", "NULL", "@nc_documento" & contmov) & "," & _
                                        "" & IIf(li.NC_Fecha = Nothing, "NULL", "'" & MiFecha(li.NC_Fecha) & "'") & "," & _
                                        "" & IIf(li.NC_Origen = "", "NULL", "@nc_origen" & contmov) & "," & _
                                        "" & IIf(li.Tarjeta_Cuotas = 0, "NULL", "'" & li.Tarjeta_Cuotas & "'") & "," & _
                                        "@codigo_forma_pagoventa" & contmov & ",@codigo_moneda" & contmov & ",'" & li.Importe_Total & "'); "
                                        ' All six per-row parameters are registered for every
                                        ' movement, even when the statement text chose NULL
                                        ' instead of the placeholder.
                                        par_mov("@flag_nc_otro_pos" & contmov) = Texto(li.Flag_NC_Otro_Pos)
                                        par_mov("@gift_card" & contmov) = Texto(li.Gift_Card)
                                        par_mov("@nc_documento" & contmov) = Texto(li.NC_Documento)
                                        par_mov("@nc_origen" & contmov) = Texto(li.NC_Origen)
                                        par_mov("@codigo_forma_pagoventa" & contmov) = Texto(li.Codigo_Forma_PagoVenta)
                                        par_mov("@codigo_moneda" & contmov) = Texto(li.Codigo_Moneda)

                                    Next

                                    par_mov_Serv("@codigo_empresa") = Texto(ConfigurationManager.AppSettings("codigo_empresa"))
                                    par_mov_Serv("@usuario_id") = Texto(ConfigurationManager.AppSettings("usuario_id"))
                                    par_mov_Serv("@maquina") = Texto(Maquina())
                                    ' Second pass over the same movements. Only those that
                                    ' reference another cash movement produce a counterpart row,
                                    ' so contmov_Serv counts just those rows.
                                    For Each li In BE.Movimientos

                                        sql_Serv = ""
                                        If li.Codigo_Movimiento_Caja_Ref > 0 Then
                                            contmov_Serv += 1
                                            ' Finds the highest sequence already stored under the
                                            ' referenced movement for this company.
                                            sql_Serv = "SELECT TOP 1 secuencia_movimiento FROM movimiento_documento_caja WHERE codigo_movimiento_caja='" & li.Codigo_Movimiento_Caja_Ref & _
                                                    "' AND codigo_empresa=@codigo_empresa" & _
                                                    " ORDER BY secuencia_movimiento DESC"
                                            '//------ OBTENER CODIGO CORRECTO TABLA --------------//
                                            cmd = Database.GetSqlStringCommand(sql_Serv)
                                            cmd.CommandTimeout = 100000000
                                            Database.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("codigo_empresa")))
                                            Using reader1 As DbDataReader = Database.ExecuteReader(cmd, tr)
                                                If reader1.HasRows Then
                                                    While reader1.Read
                                                        ' Example: if the referenced movement already has
                                                        ' sequences up to 4, the stored value gives 5.
                                                        secuencia_mov = reader1("secuencia_movimiento") + 1
                                                    End While
                                                Else
                                                    ' A referenced movement with no stored rows starts
                                                    ' at sequence 1.
                                                    secuencia_mov = 1
                                                End If
                                                reader1.Close()
                                            End Using
                                            cmd.Dispose()
                                            ' sql_mov_Serv runs only later, so two movements
                                            ' pointing at the same reference would read the same
                                            ' stored maximum here. secuencia_ref and the
                                            ' referenced code are passed along with that value,
                                            ' and the returned value is the sequence written.
                                            secuencia_mov = Util.SiguienteEnLote(secuencia_ref, CStr(li.Codigo_Movimiento_Caja_Ref), secuencia_mov)

                                            ' The counterpart row is filed under the referenced
                                            ' movement's code. Its own reference points back to
                                            ' the new Codigo, and its payment form is fixed at
                                            ' '006'. Amount, date and exchange rate are copied
                                            ' from the originating movement.
                                            sql_mov_Serv = sql_mov_Serv & "INSERT INTO movimiento_documento_caja (" & _
                                            "codigo_empresa," & _
                                            "codigo_movimiento_caja,secuencia_movimiento," & _
                                            "fecha,tipo_cambio," & _
                                            "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                            "codigo_movimiento_caja_ref," & _
                                            "flag_nc_otro_pos,flag_enviado,codigo_forma_pagoventa," & _
                                            "codigo_moneda,importe_total) " & _
                                            "VALUES (@codigo_empresa," & _
                                            "'" & li.Codigo_Movimiento_Caja_Ref & "','" & secuencia_mov & "'," & _
                                            "'" & MiFecha(li.Fecha.Date) & "','" & li.Tipo_Cambio & "'," & _
                                            "'" & MiFecha(Now()) & "',@usuario_id,@maquina," & _
                                            "" & IIf(Codigo = 0, "NULL", "'" & Codigo & "'") & "," & _
                                            "@flag_nc_otro_pos" & contmov_Serv & ",'N','006'," & _
                                            "@codigo_moneda" & contmov_Serv & ",'" & li.Importe_Total & "'); "
                                            ' Counterpart placeholders use contmov_Serv, so their
                                            ' suffixes run 1..n on their own, independent of
                                            ' contmov.
                                            par_mov_Serv("@flag_nc_otro_pos" & contmov_Serv) = Texto(li.Flag_NC_Otro_Pos)
                                            par_mov_Serv("@codigo_moneda" & contmov_Serv) = Texto(li.Codigo_Moneda)

                                        End If

                                    Next


                                End If

                                '//------- ACTUALIZAMOS NUMERO -------//
                                If BE.Flag_DocManual = "N" Then
                                    ' The update uses the same table and filters as the read that
                                    ' built num_documento, so it advances the counter that was
                                    ' read. Flag values other than "S" and "N" take the read path
                                    ' but not this update.
                                    If ConfigurationManager.AppSettings("flag_numerador_caja_pos") = "S" Then
                                        sql_numero = "UPDATE m_cuenta_banco SET numero_actual = numero_actual + 1 WHERE codigo_empresa=@codigo_empresa" & _
                                        " AND flag_pos='S' AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco "
                                    Else
                                        sql_numero = "UPDATE m_caja_banco_documento SET numero_actual = numero_actual + 1 WHERE codigo_empresa=@codigo_empresa" & _
                                        " AND codigo_estado<>'05' AND predeterminado='S' AND codigo_documento=@codigo_documento" & _
                                        " AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"
                                    End If
                                End If
                                '//-----------------------------//

                                cmd = Database.GetSqlStringCommand(sql_detalle)
                                cmd.CommandTimeout = 100000000
                                ' The detail batch binds every collected name, both shared and per
                                ' row, as an AnsiString parameter.
                                For Each par In par_detalle
                                    Database.AddInParameter(cmd, par.Key, DbType.AnsiString, par.Value)
                                Next

                                ' ExecuteNonQuery returns the total rows affected across the whole
                                ' batch. Example: three detail lines must report exactly 3. Any
                                ' other count rolls back.
                                If Database.ExecuteNonQuery(cmd, tr) = contdet Then

                                    ' Set to 1 before the optional update, so a manual document
                                    ' with no numerator step still passes the check below.
                                    ret = 1
                                    If sql_numero <> "" Then
                                        cmd = Database.GetSqlStringCommand(sql_numero)
                                        cmd.CommandTimeout = 100000000
                                        Database.AddInParameter(cmd, "@codigo_empresa", DbType.AnsiString, Texto(ConfigurationManager.AppSettings("codigo_empresa")))
                                        Database.AddInParameter(cmd, "@codigo_documento", DbType.AnsiString, Texto(BE.Codigo_Documento))
                                        Database.AddInParameter(cmd, "@codigo_banco", DbType.AnsiString, Texto(BE.Codigo_Banco))
                                        Database.AddInParameter(cmd, "@cuenta_banco", DbType.AnsiString, Texto(BE.Cuenta_Banco))
                                        ' The counter update must touch exactly one row. No match,
                                        ' or several matching numerator rows, rolls back the sale.
                                        ret = Database.ExecuteNonQuery(cmd, tr)
                                    End If


                                    If ret = 1 Then
                                        ' The external writers run in a fixed order inside tr,
                                        ' each receiving the new Codigo. The first one to return
                                        ' False stops the chain and leads to a rollback.
                                        If Gift_Pos_DAO.Nuevo(BE_GiftPos, Codigo, tr) Then

                                            ' Kardex also receives the document number, so on
                                            ' success its rows carry the same number that is
                                            ' returned to the caller.
                                            If Kardex_POS_DAO.Nuevo(BE_Kardex, Codigo, num_documento, tr) Then

                                                ' Receives the layaway movement code from BE as it
                                                ' stands, including 0 when the sale has no layaway,
                                                ' and passes the amortization flag through.
                                                If Documento_Separacion_DAO.ActualizaEstado(BE.Codigo_Movimiento_Sep, BE.Codigo_Documento, num_documento, Amortizacion_Sep, tr) Then

                                                    Dim ret_Serv As Integer = 0
                                                    ' With no own movements, ret_Serv stays 0 and the
                                                    ' check that follows compares it with a contmov of
                                                    ' 0. A batch passes when it reports at least contmov
                                                    ' rows.
                                                    If sql_mov <> "" Then
                                                        cmd = Database.GetSqlStringCommand(sql_mov)
                                                        cmd.CommandTimeout = 100000000
                                                        For Each par In par_mov
                                                            Database.AddInParameter(cmd, par.Key, DbType.AnsiString, par.Value)
                                                        Next
                                                        ret_Serv = Database.ExecuteNonQuery(cmd, tr)
                                                    End If


                                                    '//----------------- CONTROL DE MOVIMIENTOS INSERTADOS -----------------//
                                                    If ret_Serv >= contmov Then

                                                        Dim ret_serv_numero As Integer = 0
                                                        ' Counterpart rows go in after the own movements and
                                                        ' are checked the same way: the reported rows must
                                                        ' be at least contmov_Serv.
                                                        If sql_mov_Serv <> "" Then
                                                            cmd = Database.GetSqlStringCommand(sql_mov_Serv)
                                                            cmd.CommandTimeout = 100000000
                                                            For Each par In par_mov_Serv
                                                                Database.AddInParameter(cmd, par.Key, DbType.AnsiString, par.Value)
                                                            Next
                                                            ret_serv_numero = Database.ExecuteNonQuery(cmd, tr)
                                                        End If

                                                        '//----------------- LOS MOVIMIENTOS DE REFERENCIA DEL SERVICIO -----------------//
                                                        If ret_serv_numero >= contmov_Serv Then

                                                            '//----------------- INSERTANDO CUOTAS TARJETA -----------------//
                                                            If Movimiento_Caja_Venta_Cuotas_DAO.Nuevo(BE_Mov_CajaVenta_Cuotas, Codigo, tr) Then

                                                                ' The sale-movement writer is the last step before
                                                                ' commit. Card instalments have already been written
                                                                ' under the same Codigo.
                                                                If Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, Codigo, tr) Then

                                                                    ' Only after commit is the flag cleared, so the
                                                                    ' Finally block keeps the audit id on BE.
                                                                    tr.Commit()
                                                                    auditoria_pendiente = False
                                                                    Return num_documento

                                                                Else
                                                                    tr.Rollback()
                                                                    Return ""
                                                                End If
                                                            Else
                                                                tr.Rollback()
                                                                Return ""
                                                            End If

                                                            '//-------------------------------------------------------------------//
                                                        Else
                                                            tr.Rollback()
                                                            Return ""
                                                        End If
                                                    Else
                                                        tr.Rollback()
                                                        Return ""
                                                    End If

                                                    '//-------------------------------------------------------------------//

                                                Else
                                                    tr.Rollback()
                                                    Return ""
                                                End If

                                            Else
                                                tr.Rollback()
                                                Return ""
                                            End If

                                        Else
                                            tr.Rollback()
                                            Return ""
                                        End If

                                    Else
                                        tr.Rollback()
                                        Return ""
                                    End If
                                Else
                                    ' Reached when the detail batch reports a different row count
                                    ' than contdet, after the header was already inserted inside
                                    ' tr.
                                    tr.Rollback()
                                    Return ""
                                End If
                            End If
                        End If

                    End If

                    ' Reached when the audit id is not positive, when the audit movement cannot be
                    ' registered, or when the header insert does not affect exactly one row.
                    tr.Rollback()
                    Return ""
                Catch ex As Exception
                    ' Any exception inside the transaction rolls back and is rethrown as a new
                    ' Exception holding only the message.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                Finally
                    ' Runs on every exit, including the early Return, each rollback and
                    ' exceptions. A caller retrying with the same BE therefore gets a fresh audit
                    ' id rather than one that was discarded.
                    If auditoria_pendiente Then BE.IdAuditoria = 0
                End Try
            End Using
        Catch ex As Exception
            ' Also covers failures opening the connection or starting the transaction, again
            ' passing on only the message text.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
