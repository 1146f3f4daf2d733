' Records a credit note as a cash-box document inside one database transaction and returns its
' "series-number" text, or an empty string when any step does not affect the expected rows. It
' reserves the next movement id under a lock and reads the next document number from one of two
' numbering tables. It then inserts the header and all detail lines in one batched command, bumps
' the numbering counter, and writes a kardex header on the same transaction. Only after the commit
' does it write the kardex detail, which decides whether the document text or an empty string is
' returned.
Imports System.Configuration
Imports System.Data.Common

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Documento_Caja_DAO


    ''' <summary>
    ''' Returns the new document text such as "F001-0000042" when every step succeeds, and "" when
    ''' no numbering row exists or a write hits an unexpected row count. flag_numerador_caja = "S"
    ''' picks the bank-account counter instead of the per-document series counter. Any exception is
    ''' rethrown as a plain Exception carrying only the message.
    ''' </summary>
    Public Shared Function NuevoNotaCredito(ByVal BE As Documento_Caja_BE, ByVal flag_numerador_caja As String, ByVal BE_Kardex As Kardex_POS_BE) As String
        ' Next movement id for the company, computed from the locked read below and reused by the
        ' header, every detail row and the kardex header.
        Dim correlativo As Integer
        ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction ends, so a
        ' concurrent caller blocks here instead of reading the same highest id and computing the
        ' same next value.
        Dim sql As String = "select top 1 codigo_movimiento_caja from cabecera_documento_caja with (updlock, holdlock) where codigo_empresa=@codigo_empresa order by codigo_movimiento_caja desc"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' Appending "" turns a missing setting (Nothing) into an empty string, so the parameter is
        ' never null; the same idiom is used for every value below.
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa") & "")
        ' filas counts the detail lines and is later compared with the rows the batched insert
        ' reports; filas_kardex holds the kardex header result.
        Dim filas As Integer = 0
        Dim filas_kardex As Integer = 0
        ' Set right after Commit so that neither the normal exit nor the Catch block tries to roll
        ' back a committed transaction.
        Dim confirmado As Boolean = False

        Try
            Using dbConnection As DbConnection = db.CreateConnection()
                dbConnection.Open()
                ' Every command below and the kardex header call run on this transaction, so the
                ' locked read, inserts and counter update commit or roll back together.
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction()
                Try


                    'Obtenemos codigo_movimiento_caja
                    Dim reader As DbDataReader = db.ExecuteReader(dbCommand, dbTransaction)
                    If reader.HasRows Then
                        While reader.Read
                            ' TOP 1 with descending order yields at most one row; a last id of
                            ' 1523 gives 1524.
                            correlativo = reader("codigo_movimiento_caja") + 1
                        End While
                    Else
                        ' No earlier movement for this company, so numbering starts at 1.
                        correlativo = 1
                    End If
                    reader.Close()
                    dbCommand.Dispose()


                    'Obtenemos el siguiente número del documento
                    sql = ""
                    ' Both queries return columns named serie and numero_actual, so the reading
                    ' code below works for either source.
                    If flag_numerador_caja = "S" Then
                        sql = "select serie_documento as serie,numero_actual from m_cuenta_banco where flag_pos='S' and codigo_empresa=@codigo_empresa and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco ORDER BY serie_documento"
                    Else
                        sql = "select serie,numero_actual from m_caja_banco_documento where codigo_estado<>'05' and PREDETERMINADO='S' and codigo_empresa=@codigo_empresa and codigo_documento=@codigo_documento and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco order by codigo_serie"
                    End If

                    Dim documento As String = ""
                    ' The same four parameters are added for both queries; the bank-account query
                    ' simply does not reference @codigo_documento.
                    dbCommand = db.GetSqlStringCommand(sql)
                    db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa") & "")
                    db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
                    db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                    db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                    reader = db.ExecuteReader(dbCommand, dbTransaction)
                    If reader.HasRows Then
                        While reader.Read
                            ' The stored counter is the last number used, so one is added and
                            ' padded to seven digits: series F001 with numero_actual 41 gives
                            ' "F001-0000042". If several rows match, the last row read wins.
                            documento = reader("serie") & "-" & Format(reader("numero_actual") + 1, "0000000")
                        End While
                    Else
                        ' Only reads have run on the transaction at this point, so leaving without
                        ' a commit writes nothing.
                        Return ""
                    End If
                    reader.Close()
                    dbCommand.Dispose()


                    'Insertamos cabecera movimiento caja
                    sql = ""
                    sql = "INSERT INTO CABECERA_DOCUMENTO_CAJA " & _
                          "(CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_MOVIMIENTO_CAJA_REF,CODIGO_TRANSACCION_REF,FECHA,CODIGO_DOCUMENTO," & _
                          "DOCUMENTO,TIPO_AUXILIAR,CODIGO_AUXILIAR, DESCRIPCION_AUXILIAR, identidad_auxiliar," & _
                          "CODIGO_MONEDA, PORCENTAJE_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_DESCUENTO, " & _
                          "IMPORTE_TOTAL,CODIGO_ESTADO,CODIGO_BANCO, CUENTA_BANCO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION," & _
                          "TIPO_CAMBIO,PORCENTAJE_DESCUENTO,FLAG_OTROLOCAL,FLAG_DOCMANUAL,TOTAL_AFECTO,TOTAL_INAFECTO,IMPORTE_INAFECTO,IMPORTE_AFECTO," & _
                          "FLAG_ADELANTO,FLAG_VENTA_PERSONAL,FLAG_ENVIADO,CODIGO_DOCUMENTO_REF,DOCUMENTO_REF) " & _
                          "VALUES (@codigo_empresa,@codigo_movimiento_caja,@codigo_movimiento_caja_ref,@codigo_transaccion_ref,@fecha," & _
                          "@codigo_documento,@documento,'01',@codigo_auxiliar,@descripcion_auxiliar,@identidad_auxiliar," & _
                          "@codigo_moneda,@porcentaje_impuesto,@importe_subtotal,@importe_impuesto," & _
                          "@importe_descuento,@importe_total,'01',@codigo_banco,@cuenta_banco,@fecha_creacion," & _
                          "@usuario_creacion,@maquina_creacion,@tipo_cambio,@porcentaje_descuento," & _
                          "@flag_otrolocal,@flag_docmanual,@total_afecto,@total_inafecto," & _
                          "@importe_inafecto,@importe_afecto,'N',@flag_venta_personal,'N',@codigo_documento_ref,@documento_ref)"
                    dbCommand = db.GetSqlStringCommand(sql)
                    db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa") & "")
                    db.AddInParameter(dbCommand, "@codigo_movimiento_caja", DbType.String, CStr(correlativo))
                    ' A zero reference id is stored as NULL instead of "0"; the same applies to
                    ' the transaction reference on the next line.
                    db.AddInParameter(dbCommand, "@codigo_movimiento_caja_ref", DbType.String, IIf(BE.Codigo_Movimiento_Caja_Ref = 0, DBNull.Value, CStr(BE.Codigo_Movimiento_Caja_Ref)))
                    db.AddInParameter(dbCommand, "@codigo_transaccion_ref", DbType.String, IIf(BE.Codigo_Transaccion_Ref = 0, DBNull.Value, CStr(BE.Codigo_Transaccion_Ref)))
                    ' Only the date part of BE.Fecha is passed, so any time of day is dropped
                    ' before formatting.
                    db.AddInParameter(dbCommand, "@fecha", DbType.String, MiFecha(BE.Fecha.Date) & "")
                    db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
                    db.AddInParameter(dbCommand, "@documento", DbType.String, documento)
                    db.AddInParameter(dbCommand, "@codigo_auxiliar", DbType.String, BE.Codigo_Auxiliar & "")
                    db.AddInParameter(dbCommand, "@descripcion_auxiliar", DbType.String, BE.Descripcion_Auxiliar & "")
                    db.AddInParameter(dbCommand, "@identidad_auxiliar", DbType.String, BE.Identidad_Auxiliar & "")
                    db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, BE.Codigo_Moneda & "")
                    db.AddInParameter(dbCommand, "@porcentaje_impuesto", DbType.String, BE.Porcentaje_Impuesto & "")
                    db.AddInParameter(dbCommand, "@importe_subtotal", DbType.String, BE.Importe_SubTotal & "")
                    db.AddInParameter(dbCommand, "@importe_impuesto", DbType.String, BE.Importe_Impuesto & "")
                    db.AddInParameter(dbCommand, "@importe_descuento", DbType.String, BE.Importe_Descuento & "")
                    db.AddInParameter(dbCommand, "@importe_total", DbType.String, BE.Importe_Total & "")
                    db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                    db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                    db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, MiFecha(Now) & "")
                    db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, ConfigurationManager.AppSettings("usuario_id") & "")
                    db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, Maquina() & "")
                    db.AddInParameter(dbCommand, "@tipo_cambio", DbType.String, BE.Tipo_Cambio & "")
                    db.AddInParameter(dbCommand, "@porcentaje_descuento", DbType.String, BE.Porcentaje_Descuento & "")
                    db.AddInParameter(dbCommand, "@flag_otrolocal", DbType.String, BE.Flag_OtroLocal & "")
                    db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, BE.Flag_DocManual & "")
                    db.AddInParameter(dbCommand, "@total_afecto", DbType.String, BE.Total_Afecto & "")
                    db.AddInParameter(dbCommand, "@total_inafecto", DbType.String, BE.Total_InAfecto & "")
                    db.AddInParameter(dbCommand, "@importe_inafecto", DbType.String, BE.Importe_InAfecto & "")
                    db.AddInParameter(dbCommand, "@importe_afecto", DbType.String, BE.Importe_Afecto & "")
                    db.AddInParameter(dbCommand, "@flag_venta_personal", DbType.String, BE.Flag_Venta_Personal & "")
                    ' In Visual Basic, Nothing compares equal to "", so both an empty and a
                    ' missing reference are stored as NULL.
                    db.AddInParameter(dbCommand, "@codigo_documento_ref", DbType.String, IIf(BE.Codigo_Documento_Ref = "", DBNull.Value, BE.Codigo_Documento_Ref))
                    db.AddInParameter(dbCommand, "@documento_ref", DbType.String, IIf(BE.Documento_Ref = "", DBNull.Value, BE.Documento_Ref))
                    Dim sql_detalle As String = ""
                    ' Holds every detail parameter by name; Dictionary.Add throws on a duplicate
                    ' key, which the per-line numeric suffix prevents.
                    Dim valores_detalle As New Dictionary(Of String, Object)
                    ' The header must insert exactly one row before any detail is written; any
                    ' other count falls through to the rollback at the end.
                    If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                        'Insertamos detalle movimiento caja
                        valores_detalle.Add("@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa") & "")
                        ' Shared values are added once and referenced by every INSERT in the
                        ' batch.
                        valores_detalle.Add("@codigo_movimiento_caja", CStr(correlativo))
                        valores_detalle.Add("@fecha_creacion", MiFecha(Now) & "")
                        valores_detalle.Add("@usuario_creacion", ConfigurationManager.AppSettings("usuario_id") & "")
                        valores_detalle.Add("@maquina_creacion", Maquina() & "")
                        ' Each line appends its own INSERT with parameters suffixed by its
                        ' position, so three lines produce @cantidad1, @cantidad2 and @cantidad3
                        ' while company, movement id and creation data are shared.
                        For Each fila As Documento_Caja_BE.DetalleBE In BE.Detalles
                            filas = filas + 1
                            sql_detalle = sql_detalle & "INSERT INTO DETALLE_DOCUMENTO_CAJA (" & _
                                         "CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_DETALLE,CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORCENTAJE_DESCUENTO," & _
                                         "IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL,FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION,PRECIO_UNITARIO_REAL,PORC_DESCUENTO_REAL,GLOSA_DESCUENTO,FLAG_ENVIADO" & _
                                         ") VALUES (" & _
                                         "@codigo_empresa,@codigo_movimiento_caja," & _
                                         "@codigo_detalle" & filas & "," & _
                                         "@codigo_producto" & filas & "," & _
                                         "@cantidad" & filas & "," & _
                                         "@precio_unitario" & filas & "," & _
                                         "@porcentaje_descuento" & filas & "," & _
                                         "@importe_subtotal" & filas & "," & _
                                         "@importe_impuesto" & filas & "," & _
                                         "@importe_total" & filas & "," & _
                                         "@fecha_creacion," & _
                                         "@usuario_creacion," & _
                                         "@maquina_creacion," & _
                                         "@precio_unitario_real" & filas & "," & _
                                         "@porc_descuento_real" & filas & ",'','N'); "
                            valores_detalle.Add("@codigo_detalle" & filas, fila.Codigo_Detalle & "")
                            valores_detalle.Add("@codigo_producto" & filas, fila.Codigo_Producto & "")
                            valores_detalle.Add("@cantidad" & filas, fila.Cantidad & "")
                            valores_detalle.Add("@precio_unitario" & filas, fila.Precio_Unitario & "")
                            valores_detalle.Add("@porcentaje_descuento" & filas, fila.Porcentaje_Descuento & "")
                            valores_detalle.Add("@importe_subtotal" & filas, fila.Importe_SubTotal & "")
                            valores_detalle.Add("@importe_impuesto" & filas, fila.Importe_Impuesto & "")
                            valores_detalle.Add("@importe_total" & filas, fila.Importe_Total & "")
                            valores_detalle.Add("@precio_unitario_real" & filas, fila.Precio_Unitario_Real & "")
                            valores_detalle.Add("@porc_descuento_real" & filas, fila.Porc_Descuento_Real & "")
                        Next

                        'Actualizamos el documento SERIE-NUMERO
                        If flag_numerador_caja = "S" Then
                            ' The WHERE clause repeats the filter of the earlier select so the
                            ' counter advanced is the one whose next value was used in documento.
                            ' The text is only prepared here and runs after the detail batch.
                            sql = "update m_cuenta_banco set numero_actual=numero_actual+1 where flag_pos='S' and codigo_empresa=@codigo_empresa and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco"
                        Else
                            sql = "update m_caja_banco_documento set numero_actual=numero_actual+1 where codigo_estado<>'05' and PREDETERMINADO='S' and codigo_empresa=@codigo_empresa and codigo_documento=@codigo_documento and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco"
                        End If
                        ' All detail INSERT statements run as one command carrying every collected
                        ' parameter.
                        Dim DbCommand2 As DbCommand = db.GetSqlStringCommand(sql_detalle)
                        For Each valor As KeyValuePair(Of String, Object) In valores_detalle
                            db.AddInParameter(DbCommand2, valor.Key, DbType.String, valor.Value)
                        Next
                        ' ExecuteNonQuery reports the total rows across the batch, so this holds
                        ' only when every detail line was inserted once.
                        If db.ExecuteNonQuery(DbCommand2, dbTransaction) = filas Then
                            Dim dbCommand3 As DbCommand = db.GetSqlStringCommand(sql)
                            db.AddInParameter(dbCommand3, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa") & "")
                            db.AddInParameter(dbCommand3, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
                            db.AddInParameter(dbCommand3, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                            db.AddInParameter(dbCommand3, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                            ' The counter update must touch exactly one row; if the filter matches
                            ' several series, the count differs and the whole document is rolled
                            ' back.
                            If db.ExecuteNonQuery(dbCommand3, dbTransaction) = 1 Then
                                ' The kardex header is written on the same transaction using the
                                ' movement id and document text; a result above zero is required
                                ' before committing.
                                filas_kardex = Kardex_POS_DAO.NuevoVenta_Cabecera(BE_Kardex, correlativo, documento, dbTransaction)
                                If filas_kardex > 0 Then
                                    ' From here the header, details, counter and kardex header are
                                    ' permanent regardless of what follows.
                                    dbTransaction.Commit()
                                    confirmado = True
                                    If filas_kardex > 0 Then
                                        ' The kardex detail call receives no transaction and runs
                                        ' after the commit; if it returns False the method returns
                                        ' "" even though the document already exists.
                                        If Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, filas_kardex, False) Then
                                            Return documento
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when a row count check fails, or after the commit when the kardex
                    ' detail returns False; only the uncommitted case is rolled back.
                    If Not confirmado Then dbTransaction.Rollback()
                    Return ""
                Catch ex As Exception
                    ' Rolls back only when the exception came before the commit, since a committed
                    ' transaction cannot be rolled back.
                    If Not confirmado Then dbTransaction.Rollback()
                    ' The new Exception carries only the message, so the original exception type
                    ' and stack trace are not passed to the caller.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures to open the connection and the exception rethrown by the inner
            ' block, wrapping the message once more.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
