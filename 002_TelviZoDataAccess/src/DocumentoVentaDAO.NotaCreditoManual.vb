' Records a document and its detail lines in the cash tables, then writes its kardex entry, all
' under one database transaction. The next CODIGO_MOVIMIENTO_CAJA is read with update and hold
' locks on that transaction, so concurrent calls wait for each other instead of taking the same
' number. The header insert, the batched detail inserts and the kardex header insert share the
' transaction and are committed together; the kardex detail is written only after the commit. The
' function returns BE.Documento on full success and "0" otherwise, and rethrows any error as a
' plain Exception with only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Partial Public Class DocumentoVentaDAO


    Public Shared Function NuevoNCManual(BE As Documento_Caja_BE, BE_Kardex As Kardex_POS_BE) As String
        Dim _Resultado As String
        ' The updlock/holdlock hints only keep their lock for as long as the statement's
        ' transaction, so this query must run on the transaction opened below.
        Dim _sql As String = "select top 1 codigo_movimiento_caja from cabecera_documento_caja with (updlock, holdlock) where codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' order by codigo_movimiento_caja desc"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbComando_max_cod As DbCommand = db.GetSqlStringCommand(_sql)
        Dim _codigo_max As Integer = 0
        Dim confirmado As Boolean = False
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                'Se abre la transacción
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' Runs on the transaction, so the lock lasts until commit or rollback. If the
                    ' highest stored code is 41, the new code is 42; with no rows for the company
                    ' it is 1.
                    Dim dbDataReader_max_cod As DbDataReader = db.ExecuteReader(dbComando_max_cod, transaction)
                    If (dbDataReader_max_cod.HasRows()) Then
                        ' TOP 1 returns at most one row, so the loop runs at most once.
                        Do While (dbDataReader_max_cod.Read())
                            _codigo_max = dbDataReader_max_cod.Item("codigo_movimiento_caja") + 1
                        Loop
                    Else
                        _codigo_max = 1
                    End If
                    ' The reader must be closed before the connection can run the next command.
                    dbDataReader_max_cod.Close()
                    dbComando_max_cod.Dispose()
                    'Para insertar cabecera
                    _sql = ""
                    ' Reference codes equal to 0 are written as SQL NULL; any other value is
                    ' quoted, so 15 becomes '15'.
                    _sql = "INSERT INTO CABECERA_DOCUMENTO_CAJA (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_MOVIMIENTO_CAJA_REF,CODIGO_TRANSACCION_REF,FECHA,CODIGO_DOCUMENTO,DOCUMENTO,TIPO_AUXILIAR,CODIGO_AUXILIAR, DESCRIPCION_AUXILIAR, identidad_auxiliar,CODIGO_MONEDA, PORCENTAJE_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_DESCUENTO, IMPORTE_TOTAL,CODIGO_ESTADO,CODIGO_BANCO, CUENTA_BANCO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,TIPO_CAMBIO,PORCENTAJE_DESCUENTO,FLAG_OTROLOCAL,FLAG_DOCMANUAL,TOTAL_AFECTO,TOTAL_INAFECTO,IMPORTE_INAFECTO,IMPORTE_AFECTO,FLAG_ADELANTO,FLAG_VENTA_PERSONAL,FLAG_ENVIADO,CODIGO_DOCUMENTO_REF,DOCUMENTO_REF)" & _
                                 " VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & _codigo_max & "'," & IIf(BE.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja_Ref & "'") & "," & IIf(BE.Codigo_Transaccion_Ref = 0, "NULL", "'" & BE.Codigo_Transaccion_Ref & "'") & ","
                    _sql = _sql & "'" & TelviZo.BusinessEntities.Definiciones.MiFecha(BE.Fecha.Date) & "',@codigo_documento,@documento,'01'," 'Cabecera del documento
                    _sql = _sql & "@codigo_auxiliar,@descripcion_auxiliar,@identidad_auxiliar,@codigo_moneda," 'Auxiliar y Moneda
                    _sql = _sql & "'" & BE.Porcentaje_Impuesto & "','" & BE.Importe_SubTotal & "','" & BE.Importe_Impuesto & "'," 'Porcentaje de Impuesto y Desglose del importe
                    _sql = _sql & "'" & BE.Importe_Descuento & "','" & BE.Importe_Total & "','01',@codigo_banco,@cuenta_banco," 'Pie de documento y Datos del Banco
                    _sql = _sql & "'" & TelviZo.BusinessEntities.Definiciones.MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina & "'," 'Datos del usuario y fecha
                    _sql = _sql & "'" & BE.Tipo_Cambio & "','" & BE.Porcentaje_Descuento & "',@flag_otrolocal," 'Datos de la empresa
                    _sql = _sql & "@flag_docmanual,'" & BE.Total_Afecto & "','" & BE.Total_InAfecto & "'," 'Datos de Impuesto
                    _sql = _sql & "'" & BE.Importe_InAfecto & "','" & BE.Importe_Afecto & "','N'," 'Importe de documento
                    _sql = _sql & "@flag_venta_personal,'N'," 'Estado de Flags

                    _sql = _sql & IIf(BE.Codigo_Documento_Ref = "", "NULL", "@codigo_documento_ref") & "," & IIf(BE.Documento_Ref = "", "NULL", "@documento_ref") & ")" 'Documento de referencia

                    Dim dbComando_Cab As DbCommand = db.GetSqlStringCommand(_sql)
                    ' Appending "" turns a Nothing property into an empty string, so no parameter
                    ' is sent with a null value.
                    db.AddInParameter(dbComando_Cab, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
                    db.AddInParameter(dbComando_Cab, "@documento", DbType.String, BE.Documento & "")
                    db.AddInParameter(dbComando_Cab, "@codigo_auxiliar", DbType.String, BE.Codigo_Auxiliar & "")
                    db.AddInParameter(dbComando_Cab, "@descripcion_auxiliar", DbType.String, BE.Descripcion_Auxiliar & "")
                    db.AddInParameter(dbComando_Cab, "@identidad_auxiliar", DbType.String, BE.Identidad_Auxiliar & "")
                    db.AddInParameter(dbComando_Cab, "@codigo_moneda", DbType.String, BE.Codigo_Moneda & "")
                    db.AddInParameter(dbComando_Cab, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                    db.AddInParameter(dbComando_Cab, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                    db.AddInParameter(dbComando_Cab, "@flag_otrolocal", DbType.String, BE.Flag_OtroLocal & "")
                    db.AddInParameter(dbComando_Cab, "@flag_docmanual", DbType.String, BE.Flag_DocManual & "")
                    db.AddInParameter(dbComando_Cab, "@flag_venta_personal", DbType.String, BE.Flag_Venta_Personal & "")
                    If BE.Codigo_Documento_Ref <> "" Then
                        db.AddInParameter(dbComando_Cab, "@codigo_documento_ref", DbType.String, BE.Codigo_Documento_Ref)
                    End If
                    If BE.Documento_Ref <> "" Then
                        db.AddInParameter(dbComando_Cab, "@documento_ref", DbType.String, BE.Documento_Ref)
                    End If
                    _Resultado = ""

                    ' Detail lines are written only if exactly one header row was inserted; any
                    ' other count falls through to the rollback at the end.
                    If db.ExecuteNonQuery(dbComando_Cab, transaction) = 1 Then
                        Dim cont_registros As Integer = 0
                        Dim productos As New List(Of String)
                        For Each obj In BE.Detalles
                            cont_registros = cont_registros + 1
                            productos.Add(obj.Codigo_Producto & "")
                            _Resultado = _Resultado & "INSERT INTO DETALLE_DOCUMENTO_CAJA (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_DETALLE,CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORCENTAJE_DESCUENTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL,FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION,CANTIDAD_REGALO,PRECIO_UNITARIO_REAL,PORC_DESCUENTO_REAL,GLOSA_DESCUENTO,FLAG_ENVIADO) VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & _codigo_max & "','" & obj.Codigo_Detalle & "',@codigo_producto" & cont_registros & ",'" & obj.Cantidad & "','" & obj.Precio_Unitario & "','" & obj.Porcentaje_Descuento & "','" & obj.Importe_SubTotal & "','" & obj.Importe_Impuesto & "','" & obj.Importe_Total & "','" & _
                                       TelviZo.BusinessEntities.Definiciones.MiFecha(Now) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina & "','" & obj.Cantidad_Regalo & "','" & obj.Precio_Unitario_Real & "','" & obj.Porc_Descuento_Real & "','','N'); "
                        Next

                        ' All detail inserts are sent as one batch of semicolon-separated
                        ' statements in a single command.
                        Dim dbComando_Det As DbCommand = db.GetSqlStringCommand(_Resultado)
                        For indice As Integer = 0 To productos.Count - 1
                            db.AddInParameter(dbComando_Det, "@codigo_producto" & (indice + 1), DbType.String, productos(indice))
                        Next
                        ' The affected count is summed over the whole batch, so three detail lines
                        ' must report 3. A smaller count means some line was not inserted, and the
                        ' transaction is rolled back.
                        If db.ExecuteNonQuery(dbComando_Det, transaction) = cont_registros Then
                            ' The kardex header uses the same transaction, the new movement code
                            ' and the document number. A positive result is passed on as the
                            ' identifier for the kardex detail.
                            Dim _resultado_kardex As Integer = Kardex_POS_DAO.NuevoVenta_Cabecera(BE_Kardex, _codigo_max, BE.Documento, transaction)
                            If _resultado_kardex > 0 Then
                                ' confirmado is set right after the commit so the catch block does
                                ' not try to roll back a transaction that is already committed.
                                transaction.Commit()
                                confirmado = True

                                If _resultado_kardex > 0 Then
                                    ' The kardex detail runs after the commit and without the
                                    ' transaction. If it returns False, the cash rows and the
                                    ' kardex header stay saved, yet the caller receives "0".
                                    If Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, _resultado_kardex, False) Then
                                        Return BE.Documento
                                    End If
                                End If
                                ' In a String function the integer 0 is converted to the string
                                ' "0".
                                Return 0
                            End If
                        End If
                    End If
                    ' Reached when any of the row-count checks fails; nothing written on this
                    ' transaction is kept.
                    transaction.Rollback()
                    Return 0
                Catch ex As Exception
                    ' Only the message text is kept in the new exception; the original type and
                    ' stack trace are lost.
                    If Not confirmado Then transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures from opening the connection, which happen before any
            ' transaction exists.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
