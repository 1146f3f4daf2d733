Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Configuration
Imports Utilitarios

Partial Public Class Documento_Caja_DAO

    ''' <summary>
    ''' Rewrites a cash document inside one transaction. It updates the header, replaces the payment
    ''' movements and rebuilds the mirror rows it keeps on referenced documents. It then saves the
    ''' history snapshot from BE_Back and passes the instalment and sale records to their own DAOs.
    ''' It returns True only when every step reaches its expected count and the commit runs. Any
    ''' shortfall rolls back and returns False. A thrown error rolls back and is rethrown as a new
    ''' Exception that carries only the original message, so callers lose the original exception
    ''' type and stack.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Documento_Caja_BE, ByVal BE_Back As Documento_Caja_Historial_BE, ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE)) As Boolean
        ' Each call opens its own connection from General.Conexion(), and every command and DAO
        ' call below runs on the one transaction begun on it.
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        ' registro counts the movement inserts queued and registro_back the mirror inserts queued.
        ' registro_ventas holds the rows the mirror batch actually affected; it is compared
        ' against registro_back at 178.
        Dim registro As Integer = 0
        Dim registro_back As Integer = 0
        Dim registro_ventas As Integer = 0

        Dim secuencia_back As Integer = 0
        ' Lives for the whole call, keyed by the referenced document code as text, and is handed
        ' to Util.SiguienteEnLote for every mirror row built in the second loop.
        Dim secuencias_usadas As New Dictionary(Of String, Integer)
        Dim sql As String
        Dim sql_ventas As String
        Dim sql_back As String
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' Every path that does not reach the commit at 184 rolls this transaction back
                ' before leaving.
                Dim trans As DbTransaction = cn.BeginTransaction()

                Try
                    ' Only the four text fields are bound as parameters; the other values are
                    ' concatenated. A Codigo_Vendedor_Caja of 0 is stored as NULL. The audit
                    ' columns take the current time, the configured usuario_id and the machine
                    ' name. The row is matched by the configured company and the movement code.
                    sql = "UPDATE cabecera_documento_caja SET codigo_auxiliar=@codigo_auxiliar," _
                        & "descripcion_auxiliar=@descripcion_auxiliar," _
                        & "identidad_auxiliar=@identidad_auxiliar," _
                        & "igv_adelantado='" & BE.IGV_Adelantado & "'," _
                        & "importe_subtotal='" & BE.Importe_SubTotal & "'," _
                        & "importe_impuesto='" & BE.Importe_Impuesto & "'," _
                        & "importe_total='" & BE.Importe_Total & "'," _
                        & "documento=@documento," _
                        & "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," _
                        & "codigo_vendedor_caja=" & IIf(BE.Codigo_Vendedor_Caja = 0, "NULL", "'" & BE.Codigo_Vendedor_Caja & "'") & "," _
                        & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                        & "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," _
                        & "maquina_actualizacion='" & Definiciones.Maquina() & "' " _
                        & "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND " _
                        & "codigo_movimiento_caja='" & BE.Codigo_Movimiento_Caja & "'"


                    sqlCommand = db.GetSqlStringCommand(sql)
                    ' A Nothing string is bound as empty text, so these columns receive '' rather
                    ' than database NULL.
                    db.AddInParameter(sqlCommand, "@codigo_auxiliar", DbType.String, If(BE.Codigo_Auxiliar, ""))
                    db.AddInParameter(sqlCommand, "@descripcion_auxiliar", DbType.String, If(BE.Descripcion_Auxiliar, ""))
                    db.AddInParameter(sqlCommand, "@identidad_auxiliar", DbType.String, If(BE.Identidad_Auxiliar, ""))
                    db.AddInParameter(sqlCommand, "@documento", DbType.String, If(BE.Documento, ""))
                    sqlCommand.CommandTimeout = 100000000
                    ' Continues only when exactly one header row matched. Zero rows (unknown code
                    ' or company) falls through to the rollback at 192.
                    If db.ExecuteNonQuery(sqlCommand, trans) = 1 Then
                        ' Removes every current movement of this document; the affected count is
                        ' not checked, so a document with no movements still continues.
                        sql = "DELETE FROM movimiento_documento_caja WHERE codigo_movimiento_caja='" & BE.Codigo_Movimiento_Caja & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"
                        sqlCommand = db.GetSqlStringCommand(sql)
                        db.ExecuteNonQuery(sqlCommand, trans)
                        sqlCommand.Dispose()
                        sql = ""

                        ' For each movement in the history snapshot that pointed at another
                        ' document, queues a delete of the '006' row on that document whose ref
                        ' points back here. The statements are joined by semicolons into one
                        ' batch. This runs before the sequence lookups at 122, so new mirror
                        ' sequences are computed over the rows that remain.
                        For Each r As Documento_Caja_Historial_BE.MovimientoHistorialBE In BE_Back.Movimientos_Historial
                            If r.Codigo_Movimiento_Caja_Ref > 0 Then
                                sql = sql & "DELETE FROM movimiento_documento_caja WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' AND codigo_movimiento_caja='" & r.Codigo_Movimiento_Caja_Ref & "' AND codigo_movimiento_caja_ref='" & BE_Back.Codigo_Movimiento_Caja & "' AND codigo_forma_pagoventa='006'; "
                            End If
                        Next

                        ' When no history movement had a positive reference, no command is sent.
                        If sql <> "" Then
                            sqlCommand = db.GetSqlStringCommand(sql)
                            sqlCommand.CommandTimeout = 100000000
                            db.ExecuteNonQuery(sqlCommand, trans)
                            sqlCommand.Dispose()
                            sql = ""
                        End If
                        ' sql and sql_back are reset here to act as accumulators for the two
                        ' insert batches run after the history snapshot.
                        sql = ""
                        sql_back = ""

                        'Creo los movimientos de ingreso
                        For Each o As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                            ' One per movement, giving the minimum the insert batch must affect at
                            ' 168.
                            registro += 1

                            sql += "INSERT INTO movimiento_documento_caja ("
                            sql += "codigo_empresa,"
                            sql += "codigo_movimiento_caja,secuencia_movimiento,"
                            sql += "fecha,tipo_cambio,"
                            sql += "fecha_creacion,usuario_creacion,maquina_creacion,"
                            sql += "codigo_movimiento_caja_ref,"
                            sql += "codigo_transaccion_ref,"
                            sql += "flag_nc_otro_pos,flag_enviado,"
                            sql += "gift_card,"
                            sql += "gift_saldo,"
                            sql += "gift_fecha,"
                            sql += "nc_saldo,"
                            sql += "nc_documento,"
                            sql += "nc_fecha,"
                            sql += "nc_origen,"
                            sql += "tarjeta_cuotas,"
                            sql += "codigo_forma_pagoventa,codigo_moneda,importe_total) "

                            sql += "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "',"
                            ' Each row keeps the Secuencia_Movimiento carried by the entity;
                            ' nothing here renumbers it.
                            sql += "'" & BE.Codigo_Movimiento_Caja & "','" & o.Secuencia_Movimiento & "',"
                            sql += "'" & Definiciones.MiFecha(o.Fecha.Date) & "','" & o.Tipo_Cambio & "',"
                            sql += "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "',"
                            ' A numeric field equal to 0 or an empty string becomes SQL NULL. Text
                            ' values go through Replace, which doubles single quotes. flag_enviado
                            ' is always written as 'N'.
                            sql += "" & IIf(o.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & o.Codigo_Movimiento_Caja_Ref & "'") & ","
                            sql += "" & IIf(o.Codigo_Transaccion_Ref = 0, "NULL", "'" & o.Codigo_Transaccion_Ref & "'") & ","
                            sql += "'" & Replace(o.Flag_NC_Otro_Pos, "'", "''") & "','N',"
                            sql += "" & IIf(o.Gift_Card = "", "NULL", "'" & Replace(o.Gift_Card, "'", "''") & "'") & ","
                            sql += "" & IIf(o.Gift_Saldo = 0, "NULL", "'" & o.Gift_Saldo & "'") & ","
                            sql += "" & IIf(o.Gift_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(o.Gift_Fecha) & "'") & ","
                            sql += "" & IIf(o.NC_Saldo = 0, "NULL", "'" & o.NC_Saldo & "'") & ","
                            sql += "" & IIf(o.NC_Documento = "", "NULL", "'" & Replace(o.NC_Documento, "'", "''") & "'") & ","
                            sql += "" & IIf(o.NC_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(o.NC_Fecha) & "'") & ","
                            sql += "" & IIf(o.NC_Origen = "", "NULL", "'" & Replace(o.NC_Origen, "'", "''") & "'") & ","
                            sql += "" & IIf(o.Tarjeta_Cuotas = 0, "NULL", "'" & o.Tarjeta_Cuotas & "'") & ",'" & Replace(o.Codigo_Forma_PagoVenta, "'", "''") & "','" & Replace(o.Codigo_Moneda, "'", "''") & "','" & o.Importe_Total & "'); "
                        Next

                        ' A second pass over the same movements that handles only those
                        ' referencing another document, giving each one a mirror row on that
                        ' document.
                        For Each o As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                            sql_ventas = ""
                            If o.Codigo_Movimiento_Caja_Ref > 0 Then
                                registro_back += 1

                                ' Reads the referenced document's highest sequence inside the
                                ' transaction. For example, if sequences 1 to 4 exist,
                                ' secuencia_back becomes 5; if there are no rows, it becomes 1.
                                sql_ventas = "SELECT TOP 1 secuencia_movimiento FROM movimiento_documento_caja WHERE codigo_movimiento_caja='" & o.Codigo_Movimiento_Caja_Ref & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY secuencia_movimiento DESC"
                                sqlCommand = db.GetSqlStringCommand(sql_ventas)
                                sqlCommand.CommandTimeout = 100000000
                                Using dr As DbDataReader = db.ExecuteReader(sqlCommand, trans)
                                    If dr.HasRows Then
                                        While dr.Read()
                                            secuencia_back = dr("secuencia_movimiento") + 1
                                        End While
                                    Else
                                        secuencia_back = 1
                                    End If
                                    dr.Close()
                                End Using
                                sqlCommand.Dispose()

                                ' Mirror inserts sit in sql_back until 174, so this SELECT cannot
                                ' see them, and two movements pointing at one document read the
                                ' same maximum. The dictionary is passed with that value, and the
                                ' return of Util.SiguienteEnLote is the sequence written.
                                Dim clave_ref As String = o.Codigo_Movimiento_Caja_Ref.ToString()
                                secuencia_back = Util.SiguienteEnLote(secuencias_usadas, clave_ref, secuencia_back)

                                sql_back += "INSERT INTO movimiento_documento_caja ("
                                sql_back += "codigo_empresa,"
                                sql_back += "codigo_movimiento_caja,secuencia_movimiento,"
                                sql_back += "fecha,tipo_cambio,"
                                sql_back += "fecha_creacion,usuario_creacion,maquina_creacion,"
                                sql_back += "codigo_movimiento_caja_ref,"
                                sql_back += "flag_nc_otro_pos,flag_enviado,codigo_forma_pagoventa,"
                                sql_back += "codigo_moneda,importe_total) "

                                sql_back += "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "',"
                                ' The mirror row belongs to the referenced document. Its ref
                                ' points back to this document (NULL if the code is 0), its
                                ' payment form is fixed to '006', and it copies the source
                                ' movement's currency and amount. The gift and NC columns are left
                                ' out.
                                sql_back += "'" & o.Codigo_Movimiento_Caja_Ref & "','" & secuencia_back & "',"
                                sql_back += "'" & Definiciones.MiFecha(o.Fecha.Date) & "','" & o.Tipo_Cambio & "',"
                                sql_back += "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "',"
                                sql_back += "" & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & ","
                                sql_back += "'" & Replace(o.Flag_NC_Otro_Pos, "'", "''") & "','N','006',"
                                sql_back += "'" & Replace(o.Codigo_Moneda, "'", "''") & "','" & o.Importe_Total & "'); "
                            End If
                        Next

                        ' The history snapshot is written through
                        ' Documento_Caja_Historial_DAO.Nuevo on the same transaction before any
                        ' insert runs. If it returns False, all inserts are skipped and the work
                        ' rolls back.
                        If Documento_Caja_Historial_DAO.Nuevo(BE_Back, trans) = True Then
                            Dim registro_insertado As Integer = 0
                            'crear documento
                            If sql <> "" Then
                                sqlCommand = db.GetSqlStringCommand(sql)
                                sqlCommand.CommandTimeout = 100000000
                                ' For a batch, ExecuteNonQuery returns the rows affected summed
                                ' over its statements.
                                registro_insertado = db.ExecuteNonQuery(sqlCommand, trans)
                            End If

                            ' For example, three movements give registro 3, and the batch must
                            ' affect at least 3 rows. With no movements, both values are 0 and the
                            ' check passes.
                            If registro_insertado >= registro Then
                                registro_ventas = 0

                                If sql_back <> "" Then
                                    sqlCommand = db.GetSqlStringCommand(sql_back)
                                    sqlCommand.CommandTimeout = 100000000
                                    registro_ventas = db.ExecuteNonQuery(sqlCommand, trans)
                                End If


                                ' The same test applies to the mirror rows. When none were queued,
                                ' 0 >= 0 lets the call continue.
                                If registro_ventas >= registro_back Then

                                    ' Instalments are written first and the sale record second.
                                    ' Each receives the document code, bank, account and the
                                    ' transaction, and either one returning False rolls everything
                                    ' back.
                                    If Movimiento_Caja_Venta_Cuotas_DAO.Actualiza(BE_Mov_CajaVenta_Cuotas, BE.Codigo_Movimiento_Caja, BE.Codigo_Banco, BE.Cuenta_Banco, trans) = True Then
                                        If Movimiento_Caja_Venta_DAO.Actualiza(BE_Mov_CajaVenta, BE.Codigo_Movimiento_Caja, BE.Codigo_Banco, BE.Cuenta_Banco, trans) = True Then


                                            trans.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached by every failed check above, each of which skips the commit.
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    ' The transaction is rolled back before the rethrow. Only ex.Message survives
                    ' into the new exception.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures opening the connection. An exception rethrown from the inner
            ' block is wrapped again with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
