' Records a numbered history snapshot of a cash document. Nuevo first reads the highest history
' number stored for the movement and company. It then inserts a header row with the next number
' and inserts the document's payment movements in one batched command, all on the caller's
' transaction. The private helpers Agregar and Parametro feed every value into these commands as a
' string or as DBNull. Nuevo returns True only when the header reports one inserted row and the
' batch reports one row per movement.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Documento_Caja_Historial_DAO
    ''' <summary>
    ''' Expects an open transaction from the caller. Both the number lookup and the inserts run on
    ''' it, so a rollback discards the header and the movements together. Repeated calls inside one
    ''' transaction also see the earlier uncommitted rows when picking the next number. Returns
    ''' False when the header insert does not affect exactly one row, or when the batch count
    ''' differs from the number of movements.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Caja_Historial_BE, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As System.Data.Common.DbCommand
        Dim sql As String
        Dim historial As Integer
        ' Counts the movements added to the batch and also supplies the 1-based suffix that keeps
        ' each movement's parameter names distinct.
        Dim Nro_Registros As Integer = 0
        ' Per-movement parameters wait here because the batch command can only be created after
        ' its full SQL text is built.
        Dim parametros As New List(Of KeyValuePair(Of String, Object))

        Try

            ' TOP 1 with ORDER BY historial DESC returns only the current highest history number
            ' for this movement and company.
            sql = "SELECT TOP 1 historial FROM cabecera_documento_caja_historial" _
            & " WHERE codigo_movimiento_caja=@codigo_movimiento_caja" _
            & " AND codigo_empresa=@codigo_empresa" _
            & " ORDER BY historial DESC"

            command = db.GetSqlStringCommand(sql)
            command.CommandTimeout = 100000000
            Parametro(db, command, "@codigo_movimiento_caja", BE.Codigo_Movimiento_Caja)
            ' The company code comes from application settings rather than from BE, so numbering
            ' is kept per configured company and movement.
            Parametro(db, command, "@codigo_empresa", Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(command, transaction)
                ' When a row exists, the loop runs once and sets the next number; for example, a
                ' stored highest value of 3 gives 4. With no earlier history, numbering starts at
                ' 1.
                If dr.HasRows Then
                    While dr.Read
                        historial = dr.Item("historial") + 1
                    End While
                Else
                    historial = 1
                End If
                dr.Close()
            End Using
            command.Dispose()

            sql = ""
            ' tipo_auxiliar is written as the literal '01' and not taken from BE. Columns and
            ' VALUES are matched by position, so a new column must be added at the same place in
            ' both lists.
            sql = _
"INSERT INTO cabecera_documento_caja_historial (codigo_empresa,codigo_movimiento_caja,historial,codigo_movimiento_caja_ref,codigo_transaccion_ref,fecha,codigo_documento,documento,tipo_auxiliar,igv_adelantado,codigo_auxiliar,descripcion_auxiliar,identidad_auxiliar,codigo_moneda,porcentaje_impuesto, importe_subtotal,importe_impuesto,importe_descuento,importe_total,codigo_estado,codigo_transaccion,codigo_banco,cuenta_banco,fecha_creacion,usuario_creacion,maquina_creacion,tipo_cambio,porcentaje_descuento,flag_otrolocal,flag_docmanual,total_afecto,total_inAfecto,importe_acuenta,importe_inafecto,importe_afecto,flag_adelanto,flag_venta_personal,flag_enviado,codigo_vendedor_caja,flag_delivery,motivo_anulacion,codigo_gift,flag_modificado,flag_reimpreso,flag_anulado,flag_eliminado) " _
& "VALUES (@codigo_empresa,@codigo_movimiento_caja," _
& "@historial," _
& "@codigo_movimiento_caja_ref," _
& "@codigo_transaccion_ref," _
& "@fecha,@codigo_documento,@documento,'01'," _
& "@igv_adelantado,@codigo_auxiliar,@descripcion_auxiliar," _
& "@identidad_auxiliar,@codigo_moneda,@porcentaje_impuesto," _
& "@importe_subtotal,@importe_impuesto,@importe_descuento," _
& "@importe_total,@codigo_estado," _
& "@codigo_transaccion," _
& "@codigo_banco,@cuenta_banco," _
& "@fecha_creacion,@usuario_creacion,@maquina_creacion," _
& "@tipo_cambio,@porcentaje_descuento,@flag_otrolocal," _
& "@flag_docmanual,@total_afecto,@total_inafecto," _
& "@importe_acuenta,@importe_inafecto,@importe_afecto," _
& "@flag_adelanto,@flag_venta_personal,@flag_enviado," _
& "@codigo_vendedor_caja," _
& "@flag_delivery,@motivo_anulacion," _
& "@codigo_gift," _
& "@flag_modificado,@flag_reimpreso," _
& "@flag_anulado,@flag_eliminado)"

            command = db.GetSqlStringCommand(sql)
            command.CommandTimeout = 100000000
            Parametro(db, command, "@codigo_empresa", Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            Parametro(db, command, "@codigo_movimiento_caja", BE.Codigo_Movimiento_Caja)
            Parametro(db, command, "@historial", historial)
            ' Reference codes of 0 are stored as NULL rather than zero. IIf evaluates both
            ' branches, which causes no side effects here because both are plain values.
            Parametro(db, command, "@codigo_movimiento_caja_ref", IIf(BE.Codigo_Movimiento_Caja_Ref = 0, DBNull.Value, BE.Codigo_Movimiento_Caja_Ref))
            Parametro(db, command, "@codigo_transaccion_ref", IIf(BE.Codigo_Transaccion_Ref = 0, DBNull.Value, BE.Codigo_Transaccion_Ref))
            ' Only the date part of BE.Fecha is kept, while fecha_creacion below records the
            ' current date and time from Now.
            Parametro(db, command, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
            Parametro(db, command, "@codigo_documento", BE.Codigo_Documento)
            Parametro(db, command, "@documento", BE.Documento)
            Parametro(db, command, "@igv_adelantado", BE.IGV_Adelantado)
            Parametro(db, command, "@codigo_auxiliar", BE.Codigo_Auxiliar)
            Parametro(db, command, "@descripcion_auxiliar", BE.Descripcion_Auxiliar)
            Parametro(db, command, "@identidad_auxiliar", BE.Identidad_Auxiliar)
            Parametro(db, command, "@codigo_moneda", BE.Codigo_Moneda)
            Parametro(db, command, "@porcentaje_impuesto", BE.Porcentaje_Impuesto)
            Parametro(db, command, "@importe_subtotal", BE.Importe_SubTotal)
            Parametro(db, command, "@importe_impuesto", BE.Importe_Impuesto)
            Parametro(db, command, "@importe_descuento", BE.Importe_Descuento)
            Parametro(db, command, "@importe_total", BE.Importe_Total)
            Parametro(db, command, "@codigo_estado", BE.Codigo_Estado)
            Parametro(db, command, "@codigo_transaccion", IIf(BE.Codigo_Transaccion = 0, DBNull.Value, BE.Codigo_Transaccion))
            Parametro(db, command, "@codigo_banco", BE.Codigo_Banco)
            Parametro(db, command, "@cuenta_banco", BE.Cuenta_Banco)
            Parametro(db, command, "@fecha_creacion", Definiciones.MiFecha(Now))
            Parametro(db, command, "@usuario_creacion", Configuration.ConfigurationManager.AppSettings("usuario_id"))
            Parametro(db, command, "@maquina_creacion", BusinessEntities.Definiciones.Maquina)
            Parametro(db, command, "@tipo_cambio", BE.Tipo_Cambio)
            Parametro(db, command, "@porcentaje_descuento", BE.Porcentaje_Descuento)
            Parametro(db, command, "@flag_otrolocal", BE.Flag_OtroLocal)
            Parametro(db, command, "@flag_docmanual", BE.Flag_DocManual)
            Parametro(db, command, "@total_afecto", BE.Total_Afecto)
            Parametro(db, command, "@total_inafecto", BE.Total_InAfecto)
            Parametro(db, command, "@importe_acuenta", BE.Importe_ACuenta)
            Parametro(db, command, "@importe_inafecto", BE.Importe_InAfecto)
            Parametro(db, command, "@importe_afecto", BE.Importe_Afecto)
            Parametro(db, command, "@flag_adelanto", BE.Flag_Adelanto)
            Parametro(db, command, "@flag_venta_personal", BE.Flag_Venta_Personal)
            Parametro(db, command, "@flag_enviado", BE.Flag_Enviado)
            Parametro(db, command, "@codigo_vendedor_caja", IIf(BE.Codigo_Vendedor_Caja = 0, DBNull.Value, BE.Codigo_Vendedor_Caja))
            Parametro(db, command, "@flag_delivery", BE.Flag_Delivery)
            Parametro(db, command, "@motivo_anulacion", BE.Motivo_Anulacion)
            Parametro(db, command, "@codigo_gift", IIf(BE.Codigo_Gift = 0, DBNull.Value, BE.Codigo_Gift))
            Parametro(db, command, "@flag_modificado", BE.Flag_Modificado)
            Parametro(db, command, "@flag_reimpreso", BE.Flag_ReImpreso)
            Parametro(db, command, "@flag_anulado", BE.Flag_Anulado)
            Parametro(db, command, "@flag_eliminado", BE.Flag_Eliminado)
            ' Movements are inserted only after the header insert reports exactly one row;
            ' otherwise control falls through to Return False.
            If db.ExecuteNonQuery(command, transaction) = 1 Then

                sql = ""
                ' Each movement appends its own INSERT to one batch. Its parameters carry the
                ' running count as a suffix, so two movements produce @fecha1 and @fecha2.
                ' @codigo_empresa, @codigo_movimiento_caja, @historial, @usuario_creacion and
                ' @maquina_creacion stay unsuffixed and are bound once for every statement.
                For Each _movimiento As Documento_Caja_Historial_BE.MovimientoHistorialBE In BE.Movimientos_Historial
                    Nro_Registros += 1
                    Dim n As String = CStr(Nro_Registros)
                    sql = sql + _
                "INSERT INTO movimiento_documento_caja_historial (" _
                      & "codigo_empresa," _
                      & "codigo_movimiento_caja,historial,secuencia_movimiento," _
                      & "fecha,tipo_cambio," _
                      & "fecha_creacion,usuario_creacion,maquina_creacion," _
                      & "codigo_movimiento_caja_ref," _
                      & "codigo_transaccion_ref," _
                      & "flag_nc_otro_pos,flag_enviado," _
                      & "gift_card," _
                      & "gift_saldo," _
                      & "gift_fecha," _
                      & "nc_saldo," _
                      & "nc_documento," _
                      & "nc_fecha," _
                      & "nc_origen," _
                      & "tarjeta_cuotas," _
                      & "codigo_forma_pagoventa,codigo_moneda,importe_total,flag_actualizado) " _
                & "VALUES (@codigo_empresa," _
                      & "@codigo_movimiento_caja,@historial,@secuencia_movimiento" & n & "," _
                      & "@fecha" & n & ",@tipo_cambio" & n & "," _
                      & "@fecha_creacion" & n & ",@usuario_creacion,@maquina_creacion," _
                      & "@codigo_movimiento_caja_ref" & n & "," _
                      & "@codigo_transaccion_ref" & n & "," _
                      & "@flag_nc_otro_pos" & n & ",@flag_enviado" & n & "," _
                      & "@gift_card" & n & "," _
                      & "@gift_saldo" & n & "," _
                      & "@gift_fecha" & n & "," _
                      & "@nc_saldo" & n & "," _
                      & "@nc_documento" & n & "," _
                      & "@nc_fecha" & n & "," _
                      & "@nc_origen" & n & "," _
                      & "@tarjeta_cuotas" & n & "," _
                      & "@codigo_forma_pagoventa" & n & ",@codigo_moneda" & n & ",@importe_total" & n & "," _
                      & "@flag_actualizado" & n & "); "
                    Agregar(parametros, "@secuencia_movimiento" & n, _movimiento.Secuencia_Movimiento)
                    Agregar(parametros, "@fecha" & n, Definiciones.MiFecha(_movimiento.Fecha.Date))
                    Agregar(parametros, "@tipo_cambio" & n, _movimiento.Tipo_Cambio)
                    ' Now is read again for each movement, so header and movement creation times
                    ' can differ slightly.
                    Agregar(parametros, "@fecha_creacion" & n, Definiciones.MiFecha(Now))
                    Agregar(parametros, "@codigo_movimiento_caja_ref" & n, IIf(_movimiento.Codigo_Movimiento_Caja_Ref = 0, DBNull.Value, _movimiento.Codigo_Movimiento_Caja_Ref))
                    Agregar(parametros, "@codigo_transaccion_ref" & n, IIf(_movimiento.Codigo_Transaccion_Ref = 0, DBNull.Value, _movimiento.Codigo_Transaccion_Ref))
                    Agregar(parametros, "@flag_nc_otro_pos" & n, _movimiento.Flag_NC_Otro_Pos)
                    Agregar(parametros, "@flag_enviado" & n, _movimiento.Flag_Enviado)
                    ' In VB, comparing a string with "" is also true when the string is Nothing,
                    ' so both empty and missing card numbers become NULL.
                    Agregar(parametros, "@gift_card" & n, IIf(_movimiento.Gift_Card = "", DBNull.Value, _movimiento.Gift_Card))
                    Agregar(parametros, "@gift_saldo" & n, IIf(_movimiento.Gift_Saldo = 0, DBNull.Value, _movimiento.Gift_Saldo))
                    ' A Date equals Nothing when it holds the default Date value, so an unset gift
                    ' date is stored as NULL instead of being formatted.
                    Agregar(parametros, "@gift_fecha" & n, IIf(_movimiento.Gift_Fecha = Nothing, DBNull.Value, Definiciones.MiFecha(_movimiento.Gift_Fecha)))
                    Agregar(parametros, "@nc_saldo" & n, IIf(_movimiento.NC_Saldo = 0, DBNull.Value, _movimiento.NC_Saldo))
                    Agregar(parametros, "@nc_documento" & n, IIf(_movimiento.NC_Documento = "", DBNull.Value, _movimiento.NC_Documento))
                    Agregar(parametros, "@nc_fecha" & n, IIf(_movimiento.NC_Fecha = Nothing, DBNull.Value, Definiciones.MiFecha(_movimiento.NC_Fecha)))
                    Agregar(parametros, "@nc_origen" & n, IIf(_movimiento.NC_Origen = "", DBNull.Value, _movimiento.NC_Origen))
                    Agregar(parametros, "@tarjeta_cuotas" & n, IIf(_movimiento.Tarjeta_Cuotas = 0, DBNull.Value, _movimiento.Tarjeta_Cuotas))
                    Agregar(parametros, "@codigo_forma_pagoventa" & n, _movimiento.Codigo_Forma_PagoVenta)
                    Agregar(parametros, "@codigo_moneda" & n, _movimiento.Codigo_Moneda)
                    Agregar(parametros, "@importe_total" & n, _movimiento.Importe_Total)
                    Agregar(parametros, "@flag_actualizado" & n, _movimiento.Flag_Actualizado)
                Next

                ' With no movements, the header insert alone counts as success and no batch is
                ' sent.
                If sql = "" Then Return True

                command = db.GetSqlStringCommand(sql)
                command.CommandTimeout = 100000000
                ' These shared values are bound once and serve every INSERT in the batch, because
                ' none of their names carry the suffix.
                Parametro(db, command, "@codigo_empresa", Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                Parametro(db, command, "@codigo_movimiento_caja", BE.Codigo_Movimiento_Caja)
                Parametro(db, command, "@historial", historial)
                Parametro(db, command, "@usuario_creacion", Configuration.ConfigurationManager.AppSettings("usuario_id"))
                Parametro(db, command, "@maquina_creacion", BusinessEntities.Definiciones.Maquina)
                ' Parameters are added in the order they were queued, after the shared ones.
                For Each _parametro As KeyValuePair(Of String, Object) In parametros
                    Parametro(db, command, _parametro.Key, _parametro.Value)
                Next

                ' ExecuteNonQuery returns the rows affected across the whole batch, so three
                ' movements must report three rows for the call to succeed.
                If db.ExecuteNonQuery(command, transaction) = Nro_Registros Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return False

        Catch ex As Exception
            ' Callers receive a new plain Exception that carries only the original message. The
            ' original exception type and stack trace are not kept, and the transaction is left
            ' for the caller to roll back.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Queues a name and value so they can be bound once the batch command exists. Order in the
    ''' list is the order in which Parametro later adds them.
    ''' </summary>
    Private Shared Sub Agregar(ByVal parametros As List(Of KeyValuePair(Of String, Object)), ByVal nombre As String, ByVal valor As Object)
        parametros.Add(New KeyValuePair(Of String, Object)(nombre, valor))
    End Sub

    ''' <summary>
    ''' Every parameter is declared as DbType.String, so numbers, flags and dates reach SQL Server
    ''' as text and depend on the server converting them to the column types. DBNull passes through
    ''' as NULL. Any other value is turned into text by concatenating it with "", which maps Nothing
    ''' to an empty string rather than to NULL.
    ''' </summary>
    Private Shared Sub Parametro(ByVal db As SqlDatabase, ByVal command As System.Data.Common.DbCommand, ByVal nombre As String, ByVal valor As Object)
        If TypeOf valor Is DBNull Then
            db.AddInParameter(command, nombre, DbType.String, DBNull.Value)
        Else
            db.AddInParameter(command, nombre, DbType.String, "" & valor)
        End If
    End Sub

End Class
