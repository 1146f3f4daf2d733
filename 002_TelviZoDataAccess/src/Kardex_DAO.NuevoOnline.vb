' Saves one new stock-movement document, a cabecera_kardex header plus its detalle_kardex lines,
' inside a transaction that the caller supplies. Nuevo_Online first picks the document number,
' then inserts the header, reads back the header's identity, and inserts every line in one
' multi-row statement tagged with that id. It returns the new id on success. On a short write, or
' on an error, it rolls back the caller's transaction. SqlTexto doubles single quotes in each
' value spliced into the SQL text.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Returns the new header id, or 0 after rolling back `transaction` when a write affects fewer
    ''' rows than expected. Every command is passed `transaction`, so the caller must give one that
    ''' is still open.
    ''' </summary>
    Public Shared Function Nuevo_Online(ByVal BE As Kardex_BE, ByVal IdTransaccion As Integer, transaction As System.Data.Common.DbTransaction, Optional objCola As Object = Nothing) As Integer
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand
        ' NumeroAsientos counts the detail rows appended to the insert, so the affected-row count
        ' can be checked against it.
        Dim NumeroAsientos As Integer = 0, IdKardex As Integer = 0, NumeroDocumento As Integer = 0
        Dim sql As String = "", sql_maestra As String
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Try
                    ' Forces the audit id to 0, so every header written here stores '0' in
                    ' idauditoria.
                    BE.IdAuditoria = 0
                    sql = ""
                    ' Codes 005 and 035 take their number from the series counter for this series
                    ' and company, unless the caller already set a positive number.
                    If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                        Dim dt_corr As New DataTable
                        dt_corr = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie(BE.Codigo_Documento, BE.Numero_Serie, BE.idempresa)
                        If (BE.Numero_Documento > 0) Then
                            NumeroDocumento = BE.Numero_Documento
                        Else
                            ' Next number after the series' current one: with numero_actual 41
                            ' this gives 42. A missing series row makes Rows(0) throw, which the
                            ' catch below turns into a rollback.
                            NumeroDocumento = dt_corr.Rows(0)("numero_actual") + 1
                        End If
                    ElseIf BE.Codigo_Documento = "008" Or BE.Codigo_Documento = "007" Then
                        ' Codes 007 and 008 number per warehouse, code and company as MAX+1, or 1
                        ' when none exist yet: with 17 as the highest this gives 18. The
                        ' updlock/holdlock hints hold the lock until the transaction ends, so two
                        ' concurrent saves in the same range wait on each other. When BE.idempresa
                        ' is 0 the company comes from the idempresa app setting.
                        sql = "Select IsNull(MAX(NUMERO_DOCUMENTO),0) + 1 As numero_documento From cabecera_kardex with (updlock, holdlock) WHERE idalmacen='" & SqlTexto(BE.IdAlmacen) & "' " & _
                        "AND CODIGO_DOCUMENTO = '" & SqlTexto(BE.Codigo_Documento) & "' " & _
                        "AND idempresa='" & IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'"

                        dbCommand = db.GetSqlStringCommand(sql)
                        dbCommand.CommandTimeout = 100000000
                        ' Runs the numbering query inside the caller's transaction, so its locks
                        ' last until that transaction commits or rolls back.
                        NumeroDocumento = db.ExecuteScalar(dbCommand, transaction)
                    Else
                        ' Every other code gets its number from the warehouse numbering in
                        ' Almacen_DAO.
                        NumeroDocumento = Almacen_DAO.Obtener_Numero_Documento((IIf(BE.Codigo_Documento = "008", "S", "I")), BE.IdAlmacen, BE.idempresa)
                    End If
                    ' Builds the header insert as literal text. Zero ids become NULL and empty
                    ' invoice fields become NULL. The state is fixed at '10' and all four flags at
                    ' 'N'. The creator and machine come from configuration and Definiciones.
                    sql = "INSERT INTO cabecera_kardex (codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona," & _
                    "nombre,glosa,codigo_estado,codigo_moneda,flag_pos,flag_diferido,flag_rapido,flag_recepcionado,idmovimiento,idauditoria," & _
                    "codigo_documento_factura,numero_documento_factura,idempresa,idalmacen,idtransportista,idmaquinaria,iddistribucion,idtransaccion," & _
                    "fecha_traslado,direccion_entrega," & _
                    "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                    "VALUES ('" & SqlTexto(BE.Codigo_Documento) & "'" & _
                    ",'" & SqlTexto(BE.Numero_Serie) & "'" & _
                    ",'" & NumeroDocumento & "'" & _
                    ",'" & Definiciones.MiFecha(BE.Fecha.Date) & "'" & _
                    ",'" & SqlTexto(BE.Tipo_Cambio_Almacen) & "'" & _
                    "," & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & _
                    "," & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & _
                    ",'" & Replace(BE.Nombre, "'", "''") & "'" & _
                    ",'" & Replace(BE.Glosa, "'", "''") & "'" & _
                    ",'10'" & _
                    ",'" & SqlTexto(BE.Codigo_Moneda) & "'" & _
                    ",'N','N','N','N'," & _
                    "'" & BE.IdMovimiento & "','" & BE.IdAuditoria & "'," & _
                    "" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "'" & SqlTexto(BE.Codigo_Documento_Factura) & "'") & "," & _
                    "" & IIf(BE.Numero_Documento_Factura = "", "NULL", "'" & Replace(BE.Numero_Documento_Factura, "'", "''") & "'") & ",'" & IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "','" & SqlTexto(BE.IdAlmacen) & "'" & _
                    "," & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & _
                    "," & IIf(BE.Idmaquinaria = 0, "NULL", "'" & BE.Idmaquinaria & "'") & _
                    "," & IIf(BE.Iddistribucion = 0, "NULL", BE.Iddistribucion) & _
                    "," & IIf(IdTransaccion = 0, "NULL", "'" & IdTransaccion & "'") & _
                    "," & IIf(BE.Fecha_traslado = Nothing, "NULL", "'" & Left(Definiciones.MiFecha(BE.Fecha_traslado), 8) & "'") & _
                    "," & IIf(BE.Direccion_entrega = Nothing, "NULL", "'" & Replace(BE.Direccion_entrega, "'", "''") & "'") & _
                    ",getdate()" & _
                    ",'" & ConfigurationManager.AppSettings("usuario_id") & "'" & _
                    ",'" & Definiciones.Maquina & "'" & _
                    ")"

                    ' The header insert runs first because the detail rows need its generated id.
                    dbCommand = db.GetSqlStringCommand(sql)
                    dbCommand.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbCommand, transaction) >= 1 Then
                        dbCommand.Dispose()
                        sql = ""
                        ' @@IDENTITY reads the last identity value produced on this session, which
                        ' is the header just inserted, since the same transaction issued it.
                        sql = "SELECT @@IDENTITY"
                        dbCommand = db.GetSqlStringCommand(sql)
                        dbCommand.CommandTimeout = 100000000
                        IdKardex = db.ExecuteScalar(dbCommand, transaction)
                        sql_maestra = ""
                        ' One INSERT with several VALUES groups, each closed by a comma, so every
                        ' line is written by a single command.
                        sql_maestra = " INSERT INTO detalle_kardex " & _
                            "(secuencia,idmovimiento,fecha,codigo_estado,cantidad,precio_unitario,codigo_producto,valor_manual," & _
                            "codigo_unimed,tipo_cambio,costo_movimiento,costo_movimientod,tipo_persona,idpersona,idkardex,flag_consignacion) " & _
                            "VALUES "
                        ' Movements 67, 68 and 3 write each line's own costs unquoted. Movements
                        ' 65 and 23, and all others, write 0 for both cost columns. Every line
                        ' gets state '01' plus the header's date, person and new id; lines of 67
                        ' and 68 that carry their own person (a consignor) keep it.
                        If BE.IdMovimiento = 65 Or BE.IdMovimiento = 23 Then

                            ' Each line takes its date from the header date rather than from the
                            ' line itself.
                            For Each DetalleBE In BE.Detalles
                                NumeroAsientos += 1
                                sql_maestra += " ('" & SqlTexto(DetalleBE.Secuencia) & "','" & BE.IdMovimiento & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & _
                                "'" & SqlTexto(DetalleBE.Cantidad) & "','" & SqlTexto(DetalleBE.Precio_Unitario) & "','" & SqlTexto(DetalleBE.Codigo_Producto) & "','" & SqlTexto(DetalleBE.Valor_manual) & "'," & _
                                "" & IIf(DetalleBE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DetalleBE.Codigo_UniMed) & "'") & "," & _
                                "'" & SqlTexto(BE.Tipo_Cambio_Almacen) & "',0, 0," & _
                                "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                "'" & IdKardex & "'," & _
                                "'" & SqlTexto(DetalleBE.flag_consignacion) & "'" & "),"
                            Next
                        ElseIf BE.IdMovimiento = 67 Or BE.IdMovimiento = 68 Then

                            ' For the person column, a line's own IdPersona wins. Otherwise the
                            ' header's is used, and NULL when both are 0. A line with 0 under a
                            ' header with 12 gets '12'.
                            For Each DetalleBE In BE.Detalles
                                NumeroAsientos += 1
                                sql_maestra += " ('" & SqlTexto(DetalleBE.Secuencia) & "','" & BE.IdMovimiento & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & _
                                "'" & SqlTexto(DetalleBE.Cantidad) & "','" & SqlTexto(DetalleBE.Precio_Unitario) & "','" & SqlTexto(DetalleBE.Codigo_Producto) & "','" & SqlTexto(DetalleBE.Valor_manual) & "'," & _
                                "" & IIf(DetalleBE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DetalleBE.Codigo_UniMed) & "'") & "," & _
                                "'" & SqlTexto(BE.Tipo_Cambio_Almacen) & "'," & _
                                "" & DetalleBE.Costo_Movimiento & "," & _
                                "" & DetalleBE.Costo_MovimientoD & "," & _
                                "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                "" & IIf(DetalleBE.IdPersona = 0, IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'"), "'" & DetalleBE.IdPersona & "'") & "," & _
                                "'" & IdKardex & "'," & _
                                "'" & SqlTexto(DetalleBE.flag_consignacion) & "'" & "),"
                            Next
                        ElseIf BE.IdMovimiento = 3 Then
                            ' The same row layout as 67/68, except the person always comes from
                            ' the header.
                            For Each DetalleBE In BE.Detalles
                                NumeroAsientos += 1
                                sql_maestra += " ('" & SqlTexto(DetalleBE.Secuencia) & "','" & BE.IdMovimiento & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & _
                                "'" & SqlTexto(DetalleBE.Cantidad) & "','" & SqlTexto(DetalleBE.Precio_Unitario) & "','" & SqlTexto(DetalleBE.Codigo_Producto) & "','" & SqlTexto(DetalleBE.Valor_manual) & "'," & _
                                "" & IIf(DetalleBE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DetalleBE.Codigo_UniMed) & "'") & "," & _
                                "'" & SqlTexto(BE.Tipo_Cambio_Almacen) & "'," & _
                                "" & DetalleBE.Costo_Movimiento & "," & _
                                "" & DetalleBE.Costo_MovimientoD & "," & _
                                "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                "'" & IdKardex & "'," & _
                                "'" & SqlTexto(DetalleBE.flag_consignacion) & "'" & "),"
                            Next

                        Else
                            ' The fallback for every movement not named above.
                            For Each DetalleBE In BE.Detalles
                                NumeroAsientos += 1
                                sql_maestra += " ('" & SqlTexto(DetalleBE.Secuencia) & "','" & BE.IdMovimiento & "','" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," & _
                                "'" & SqlTexto(DetalleBE.Cantidad) & "','" & SqlTexto(DetalleBE.Precio_Unitario) & "','" & SqlTexto(DetalleBE.Codigo_Producto) & "','" & SqlTexto(DetalleBE.Valor_manual) & "'," & _
                                "" & IIf(DetalleBE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DetalleBE.Codigo_UniMed) & "'") & "," & _
                                "'" & SqlTexto(BE.Tipo_Cambio_Almacen) & "',0,0," & _
                                "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                "'" & IdKardex & "'," & _
                                "'" & SqlTexto(DetalleBE.flag_consignacion) & "'" & "),"
                            Next

                        End If
                        ' Drops the comma that closes the last VALUES group, so "…('2',…),"
                        ' becomes "…('2',…)".
                        sql_maestra = sql_maestra.Substring(0, sql_maestra.Length - 1)
                        dbCommand = db.GetSqlStringCommand(sql_maestra)
                        dbCommand.CommandTimeout = 100000000

                        ' Success means the affected-row count reached the number of lines
                        ' appended. With three lines, at least 3 rows must be reported.
                        If db.ExecuteNonQuery(dbCommand, transaction) >= NumeroAsientos Then

                            ' Both branches return the same header id.
                            If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "035" Then
                                Return IdKardex
                            Else
                                Return IdKardex
                            End If
                        End If
                    End If

                    ' Reached when the header insert reports no rows or the detail insert reports
                    ' too few. The caller's transaction is already rolled back when it sees 0.
                    transaction.Rollback()
                    Return 0

                Catch ex As Exception
                    ' Any failure after the connection opened rolls back the caller's transaction,
                    ' then rethrows a new exception carrying only the original message.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures before the rollback point, such as opening the connection, and
            ' rethrows again with only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Converts any value with CStr and doubles its single quotes, so a'b becomes a''b and stays
    ''' one literal inside the quotes the caller adds. Numbers and dates are converted by CStr using
    ''' the current culture.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal valor As Object) As String
        Return Replace(CStr(valor), "'", "''")
    End Function

End Class
