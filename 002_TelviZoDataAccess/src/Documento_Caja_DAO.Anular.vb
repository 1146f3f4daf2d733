Imports TelviZo.BusinessEntities.Documento_Caja_Historial_BE
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common

Partial Public Class Documento_Caja_DAO

    ''' <summary>
    ''' Anula un documento por su estado = "05".
    ''' </summary>
    ''' <param name="BE_Back">clase que soporta los datos originales</param>
    ''' <param name="Motivo_Anulacion">Motivo de la anulación del documento</param>
    ''' <param name="Codigo_Almacen">Código de Almacen del Kardex_Pos</param>
    ''' <param name="Codigo_Documento">Código del Documento del Kardex_Pos</param>
    ''' <param name="Codigo_Movimiento">Código del Movimiento del Kardex_Pos</param>
    ''' <returns>Bolean si se guardo los cambios</returns>
    Public Shared Function Anular(ByVal BE_Back As BusinessEntities.Documento_Caja_Historial_BE, _
                                  ByVal Motivo_Anulacion As String, _
                                  ByVal Codigo_Almacen As String, _
                                  ByVal Codigo_Documento As String, _
                                  ByVal Codigo_Movimiento As String, _
                                  ByVal TB As DataTable) As Boolean

        ' Annuls a document in one transaction. It snapshots BE_Back into both history tables and
        ' sets codigo_estado '05' on the header. It annuls the warehouse, sale and gift records,
        ' then deletes the mirror '006' rows on referenced documents. It commits only when every
        ' step meets its check. Any failed check or exception rolls back and returns False, so
        ' callers never receive an exception from this method. This header update is composed
        ' before the transaction opens, so its audit time is taken at that moment; the reason is
        ' bound later as @Motivo_Anulacion.
        Dim ConsultaSQL As String = "update cabecera_documento_caja set codigo_estado='05', " & _
                                                "Motivo_Anulacion=@Motivo_Anulacion," & _
                                                "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," & _
                                                "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                "maquina_actualizacion='" & Definiciones.Maquina & "'" & _
                                                " where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
                                                      "codigo_movimiento_caja='" & BE_Back.Codigo_Movimiento_Caja & "'"

        ' All commands below run on one connection from BusinessEntities.General.Conexion, opened
        ' at 247.
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim drl As DbDataReader
        Dim TR As DbTransaction
        ' Counts the movement snapshot inserts queued. The batch at 429 must affect exactly this
        ' many rows.
        Dim Contador_NuevoHistorial As Integer = 0
        ' Counts the rows of TB. The delete batch at 463 must affect exactly twice this number.
        Dim Contador_Eliminar As Integer = 0
        Dim Consulta As String
        Try
            Using ConexionTR As DbConnection = db.CreateConnection()
                ConexionTR.Open()
                ' TR is shared by every command here and by every DAO call below; both failure
                ' exits and the inner catch roll it back.
                TR = ConexionTR.BeginTransaction
                Try
                    'Crear el nuevo HISTORIAL ---------------
                    Consulta = "select top 1 HISTORIAL from CABECERA_DOCUMENTO_CAJA_HISTORIAL where " & _
                               "codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and " & _
                               "CODIGO_MOVIMIENTO_CAJA='" & BE_Back.Codigo_Movimiento_Caja & "' order by HISTORIAL desc"
                    ' The next history number for this document is read inside the transaction as
                    ' the top HISTORIAL in descending order plus one, or 1 when none exists. For
                    ' example, existing entries 1 and 2 give 3. The same number is used for the
                    ' header snapshot and for every movement snapshot.
                    Dim secuencia_movimiento As Integer = 0

                    Dim cmd As DbCommand = db.GetSqlStringCommand(Consulta)
                    drl = db.ExecuteReader(cmd, TR)
                    If drl.HasRows Then
                        While drl.Read()
                            ' TOP 1 means the loop reads at most one row.
                            secuencia_movimiento = drl.Item("HISTORIAL") + 1
                        End While
                    Else
                        secuencia_movimiento = 1
                    End If
                    ' The reader is closed before the insert below runs a new command on the same
                    ' connection and transaction.
                    drl.Close()
                    cmd.Dispose()


                    Consulta = ""
                    ' The header snapshot copies BE_Back as it stands, with TIPO_AUXILIAR fixed to
                    ' '01'. Reference, transaction, vendor and gift codes equal to Nothing become
                    ' NULL. By column order, the four trailing literals set FLAG_MODIFICADO 'N',
                    ' FLAG_REIMPRESO 'N', FLAG_ANULADO 'S' and FLAG_ELIMINADO 'N'. The reason
                    ' stored is BE_Back's own Motivo_Anulacion, not the argument passed in.
                    Consulta = "INSERT INTO CABECERA_DOCUMENTO_CAJA_HISTORIAL (" & _
                                         "CODIGO_EMPRESA," & _
                                         "CODIGO_MOVIMIENTO_CAJA," & _
                                         "HISTORIAL," & _
                                         "CODIGO_MOVIMIENTO_CAJA_REF," & _
                                         "CODIGO_TRANSACCION_REF," & _
                                         "FECHA," & _
                                         "CODIGO_DOCUMENTO," & _
                                         "DOCUMENTO," & _
                                         "TIPO_AUXILIAR," & _
                                         "IGV_ADELANTADO," & _
                                         "CODIGO_AUXILIAR," & _
                                         " DESCRIPCION_AUXILIAR," & _
                                         " identidad_auxiliar," & _
                                         "CODIGO_MONEDA," & _
                                         " PORCENTAJE_IMPUESTO," & _
                                         "IMPORTE_SUBTOTAL," & _
                                         "IMPORTE_IMPUESTO," & _
                                         "IMPORTE_DESCUENTO," & _
                                         "IMPORTE_TOTAL," & _
                                         "Codigo_Transaccion," & _
                                         "CODIGO_ESTADO," & _
                                         "CODIGO_BANCO," & _
                                         " CUENTA_BANCO," & _
                                         "FECHA_CREACION," & _
                                         " USUARIO_CREACION," & _
                                         " MAQUINA_CREACION," & _
                                         "TIPO_CAMBIO," & _
                                         "PORCENTAJE_DESCUENTO," & _
                                         "FLAG_OTROLOCAL," & _
                                         "FLAG_DOCMANUAL," & _
                                         "TOTAL_AFECTO," & _
                                         "TOTAL_INAFECTO," & _
                                         "Importe_ACuenta," & _
                                         "IMPORTE_INAFECTO," & _
                                         "IMPORTE_AFECTO," & _
                                         "FLAG_ADELANTO," & _
                                         "FLAG_VENTA_PERSONAL," & _
                                         "FLAG_ENVIADO," & _
                                         "codigo_vendedor_caja," & _
                                         "Flag_Delivery," & _
                                         "Motivo_Anulacion," & _
                                         "Codigo_Gift," & _
                                         "FLAG_MODIFICADO," & _
                                         "FLAG_REIMPRESO," & _
                                         "FLAG_ANULADO," & _
                                         "FLAG_ELIMINADO) VALUES (" & _
                                        "'" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & _
                                                BE_Back.Codigo_Movimiento_Caja & "'," & _
                                             "'" & secuencia_movimiento & "'," & _
                                        IIf(BE_Back.Codigo_Movimiento_Caja_Ref = Nothing, "NULL", "'" & BE_Back.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                        IIf(BE_Back.Codigo_Transaccion_Ref = Nothing, "NULL", "'" & BE_Back.Codigo_Transaccion_Ref & "'") & "," & _
                                             "'" & Definiciones.MiFecha(BE_Back.Fecha.Date) & "','" & _
                                                BE_Back.Codigo_Documento & "','" & _
                                                BE_Back.Documento & "','01','" & _
                                                BE_Back.IGV_Adelantado & "'," & _
                                             "'" & BE_Back.Codigo_Auxiliar & "'," & _
                                                "@Descripcion_Auxiliar," & _
                                                "@Identidad_Auxiliar,'" & _
                                                BE_Back.Codigo_Moneda & "'," & _
                                             "'" & BE_Back.Porcentaje_Impuesto & "','" & _
                                                BE_Back.Importe_SubTotal & "','" & _
                                                BE_Back.Importe_Impuesto & "'," & _
                                             "'" & BE_Back.Importe_Descuento & "','" & _
                                                BE_Back.Importe_Total & "'," & _
                                        IIf(BE_Back.Codigo_Transaccion = Nothing, "NULL", "'" & BE_Back.Codigo_Transaccion & "'") & "," & _
                                             "'" & BE_Back.Codigo_Estado & "','" & _
                                                BE_Back.Codigo_Banco & "','" & _
                                                BE_Back.Cuenta_Banco & "'," & _
                                             "'" & Definiciones.MiFecha(Now) & "','" & _
                                                 ConfigurationManager.AppSettings("usuario_id") & "','" & _
                                                 Definiciones.Maquina & "'," & _
                                             "'" & BE_Back.Tipo_Cambio & "','" & _
                                                BE_Back.Porcentaje_Descuento & "','" & _
                                                BE_Back.Flag_OtroLocal & "'," & _
                                             "'" & BE_Back.Flag_DocManual & "','" & _
                                                BE_Back.Total_Afecto & "','" & _
                                                BE_Back.Total_InAfecto & "'," & _
                                             "'" & BE_Back.Importe_ACuenta & "','" & _
                                                BE_Back.Importe_InAfecto & "','" & _
                                                BE_Back.Importe_Afecto & "','" & _
                                                BE_Back.Flag_Adelanto & "'," & _
                                             "'" & BE_Back.Flag_Venta_Personal & "','" & _
                                                BE_Back.Flag_Enviado & "'," & _
                                             IIf(BE_Back.Codigo_Vendedor_Caja = Nothing, "NULL", "'" & BE_Back.Codigo_Vendedor_Caja & "'") & "," & _
                                             "'" & BE_Back.Flag_Delivery & "'," & _
                                                "@Motivo_Anulacion_Back," & _
                                        IIf(BE_Back.Codigo_Gift = Nothing, "NULL", "'" & BE_Back.Codigo_Gift & "'") & ",'N','N','S','N')"

                    cmd = db.GetSqlStringCommand(Consulta)
                    ' A Nothing value is bound as an empty string, not as database NULL.
                    db.AddInParameter(cmd, "@Descripcion_Auxiliar", DbType.String, If(BE_Back.Descripcion_Auxiliar, ""))
                    db.AddInParameter(cmd, "@Identidad_Auxiliar", DbType.String, If(BE_Back.Identidad_Auxiliar, ""))
                    db.AddInParameter(cmd, "@Motivo_Anulacion_Back", DbType.String, If(BE_Back.Motivo_Anulacion, ""))

                    ' Nothing else runs unless exactly one snapshot row was inserted; otherwise
                    ' control drops to the rollback at 477.
                    If (db.ExecuteNonQuery(cmd, TR) = 1) Then
                        'Recorrer por la creacion de nuevos movimientos como deudores
                        Dim cuentas_cobrar As String = ""
                        ' A missing movement list leaves the batch empty. The insert at 426 is
                        ' then skipped and no count check is made.
                        If BE_Back.Movimientos_Historial Is Nothing Then
                            cuentas_cobrar = ""
                        Else
                            ' Each historic movement becomes one
                            ' MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL row under this history number
                            ' and keeps its own sequence. flag_enviado is forced to 'N' and
                            ' Flag_Actualizado is copied. Gift and NC fields that are empty or
                            ' Nothing become NULL, and their text values have single quotes
                            ' doubled.
                            For Each Historial In BE_Back.Movimientos_Historial
                                Contador_NuevoHistorial += 1
                                cuentas_cobrar &= "INSERT INTO MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL (" & _
                                                                   "CODIGO_EMPRESA," & _
                                                                   "CODIGO_MOVIMIENTO_CAJA," & _
                                                                   "HISTORIAL," & _
                                                                   "SECUENCIA_MOVIMIENTO," & _
                                                                   "FECHA," & _
                                                                   "TIPO_CAMBIO," & _
                                                                   "FECHA_CREACION," & _
                                                                   "USUARIO_CREACION," & _
                                                                   "MAQUINA_CREACION," & _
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
                                                                   "CODIGO_FORMA_PAGOVENTA," & _
                                                                   "CODIGO_MONEDA," & _
                                                                   "IMPORTE_TOTAL," & _
                                                                   "Flag_Actualizado) " & _
                                                                "VALUES (" & _
                                                                  "'" & ConfigurationManager.AppSettings("codigo_empresa") & "'," & _
                                                                  "'" & BE_Back.Codigo_Movimiento_Caja & "'," & _
                                                                  "'" & secuencia_movimiento & "'," & _
                                                                  "'" & Historial.Secuencia_Movimiento & "'," & _
                                                                  "'" & Definiciones.MiFecha(Historial.Fecha.Date) & "'," & _
                                                                  "'" & Historial.Tipo_Cambio & "'," & _
                                                                  "'" & Definiciones.MiFecha(Now) & "'," & _
                                                                  "'" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                                                  "'" & Definiciones.Maquina & "'," & _
                                                                  "" & _
                                                                  IIf(Historial.Codigo_Movimiento_Caja_Ref = Nothing, "NULL", "'" & Historial.Codigo_Movimiento_Caja_Ref & "'") & "," & _
                                                                  IIf(Historial.Codigo_Transaccion_Ref = Nothing, "NULL", "'" & Historial.Codigo_Transaccion_Ref & "'") & ",'" & _
                                                                  Historial.Flag_NC_Otro_Pos & "','N'," & "" & _
                                                                  IIf(Historial.Gift_Card = "", "NULL", "'" & Replace(Historial.Gift_Card, "'", "''") & "'") & "," & _
                                                                  IIf(Historial.Gift_Saldo = Nothing, "NULL", "'" & Historial.Gift_Saldo & "'") & "," & _
                                                                  IIf(Historial.Gift_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(Historial.Gift_Fecha) & "'") & "," & _
                                                                  ""
                                ' Continues the same INSERT from the nc_saldo column onward. The
                                ' two appends build one semicolon-terminated statement per
                                ' movement.
                                cuentas_cobrar &= IIf(Historial.NC_Saldo = Nothing, "NULL", "'" & Historial.NC_Saldo & "'") & "," & _
                                                   IIf(Historial.NC_Documento = "", "NULL", "'" & Replace(Historial.NC_Documento, "'", "''") & "'") & "," & _
                                                   IIf(Historial.NC_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(Historial.NC_Fecha) & "'") & "," & _
                                                   IIf(Historial.NC_Origen = "", "NULL", "'" & Replace(Historial.NC_Origen, "'", "''") & "'") & "," & _
                                                       "'" & Historial.Codigo_Forma_PagoVenta & "'," & _
                                                       "'" & Historial.Codigo_Moneda & "'," & _
                                                       "'" & Historial.Importe_Total & "'," & _
                                                       "'" & Historial.Flag_Actualizado & "'); "
                            Next
                        End If

                        ' The whole batch runs as one command.
                        If cuentas_cobrar <> "" Then
                            'Grabar las nuevas cuentas's por cobrar
                            Dim CMD2 As DbCommand = db.GetSqlStringCommand(cuentas_cobrar)
                            ' The affected total must equal the count exactly; four movements need
                            ' four rows. Any other total rolls back here and returns at once.
                            If (db.ExecuteNonQuery(CMD2, TR) <> Contador_NuevoHistorial) Then
                                TR.Rollback()
                                Return False
                            End If
                        End If

                        'volver a registrar las formasde pago como cuentas por cobrar
                        Dim VD As DbCommand = db.GetSqlStringCommand(ConsultaSQL)
                        ' The Motivo_Anulacion argument goes to the live header, while the
                        ' snapshot above kept BE_Back's reason; a Nothing argument is stored as
                        ' ''.
                        db.AddInParameter(VD, "@Motivo_Anulacion", DbType.String, If(Motivo_Anulacion, ""))

                        Dim CmdSQL As String
                        CmdSQL = ""
                        Dim Fila As DataRow

                        ' Each TB row must carry a codigo_movimiento_caja_ref column naming a
                        ' document that holds a mirror row. The delete targets that document's
                        ' '006' rows whose ref is this document. An empty TB leaves the batch
                        ' empty. The batch is only composed here; it runs at 463, after the gift
                        ' step.
                        For Each Fila In TB.Rows
                            Contador_Eliminar += 1
                            CmdSQL &= "delete from movimiento_documento_caja " & _
                                      "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and " & _
                                            "codigo_movimiento_caja='" & Fila("codigo_movimiento_caja_ref") & "' and " & _
                                            "codigo_movimiento_caja_ref='" & BE_Back.Codigo_Movimiento_Caja & "' and " & _
                                            "CODIGO_FORMA_PAGOVENTA='006'; "
                        Next


                        ' The header update must match exactly one row, or the work rolls back at
                        ' 477.
                        If (db.ExecuteNonQuery(VD, TR) = 1) Then
                            ' A negative result from Kardex_POS_DAO.Anular_Cabecera stops the
                            ' annulment. Zero or a positive count continues, and the value is
                            ' reused at 468.
                            Dim registros As Integer = Kardex_POS_DAO.Anular_Cabecera(BE_Back.Codigo_Movimiento_Caja, Codigo_Almacen, Codigo_Documento, Codigo_Movimiento, TR) 'Anula el movimiento del almacen origen
                            If registros >= 0 Then

                                'Actualiza el movimiento_caja_venta--------------------------
                                Dim Act_Movimiento_Caja As Boolean = Movimiento_Caja_Venta_DAO.Anula(BE_Back.Codigo_Movimiento_Caja, _
                                                                    BE_Back.Codigo_Banco, BE_Back.Cuenta_Banco, BE_Back.Documento, TR)

                                ' Movimiento_Caja_Venta_DAO.Anula received the document code,
                                ' bank, account and document number on TR. False here rolls back.
                                If Act_Movimiento_Caja Then
                                    ' OrElse short-circuits, so Gift_Pos_DAO.Anular is called only
                                    ' when BE_Back.Codigo_Gift is set, and then it must return
                                    ' True.
                                    If BE_Back.Codigo_Gift = Nothing OrElse Gift_Pos_DAO.Anular(BE_Back.Codigo_Gift, TR) Then
                                        ' AndAlso skips an empty batch without sending it.
                                        ' Otherwise the affected total must be exactly twice
                                        ' Contador_Eliminar; three TB rows need six rows. Any
                                        ' other total rolls back and returns False.
                                        If CmdSQL <> "" AndAlso db.ExecuteNonQuery(db.GetSqlStringCommand(CmdSQL), TR) <> Contador_Eliminar * 2 Then
                                            TR.Rollback()
                                            Return False
                                        End If
                                        'Entonces actualiza el kardex de todos los almacenes
                                        If registros = 0 OrElse Kardex_POS_DAO.Anula(Codigo_Almacen, registros, TR) Then
                                            TR.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Every failed check above lands here.
                    TR.Rollback()
                    Return False
                Catch ex As Exception
                    ' The exception is discarded after the rollback, and the caller sees only
                    ' False.
                    TR.Rollback()
                    Return False
                End Try
            End Using
        Catch Ex As Exception
            ' Covers failures opening the connection or beginning the transaction, and a rollback
            ' that itself throws; each also yields False.
            Return False
        End Try
    End Function


End Class
