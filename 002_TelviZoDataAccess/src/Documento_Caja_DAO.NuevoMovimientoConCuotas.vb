Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

Partial Public Class Documento_Caja_DAO

    ''' <summary>
    ''' Saves a cash document's payment movements, with their installment and sale records, in one
    ''' transaction. It returns True only when every step succeeds; otherwise it rolls back and
    ''' returns False. The order is fixed: the movement batch, then the reverse rows on referenced
    ''' movements, then Movimiento_Caja_Venta_Cuotas_DAO.Nuevo, then
    ''' Movimiento_Caja_Venta_DAO.Nuevo. All of them use the same transaction tr, so nothing
    ''' persists unless Commit is reached.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As Documento_Caja_BE, ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE)) As Boolean
        Dim database As New SqlDatabase(General.Conexion)
        Dim cmd, cmdlog As DbCommand
        Dim n_Filas_Det, n_Filas_DetLog As Integer
        Dim n_Filas_DetLogPago As Integer = 0
        Dim SQL As String
        Dim SQLLog As String
        Try

            Using con As DbConnection = database.CreateConnection()
                con.Open()
                Dim tr As DbTransaction
                tr = con.BeginTransaction
                Try
                    SQL = ""
                    SQLLog = ""
                    ' Each movement becomes one INSERT appended to a single batch, and nothing
                    ' runs yet. n_Filas_Det counts the statements so the batch's affected-row
                    ' total can be checked later. Zero numbers, empty strings and default dates
                    ' are written as NULL, and the free-text fields have single quotes doubled
                    ' before quoting.
                    For Each item As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        n_Filas_Det += 1
                        SQL = SQL & "INSERT INTO movimiento_documento_caja (" &
                                    "codigo_empresa," &
                                   "codigo_movimiento_caja,secuencia_movimiento," &
                                   "fecha,tipo_cambio," &
                                   "fecha_creacion,usuario_creacion,maquina_creacion," &
                                   "codigo_movimiento_caja_ref," &
                                    "codigo_transaccion_ref," &
                                   "flag_nc_otro_pos,flag_enviado," &
                                   "gift_card," &
                                   "gift_saldo," &
                                   "gift_fecha," &
                                    "nc_saldo," &
                                    "nc_documento," &
                                    "nc_fecha," &
                                    "nc_origen," &
                                    "tarjeta_cuotas," &
                                    "codigo_forma_pagoventa,codigo_moneda,importe_total) " &
                                   "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                   "'" & BE.Codigo_Movimiento_Caja & "','" & item.Secuencia_Movimiento & "'," &
                                   "'" & Definiciones.MiFecha(item.Fecha.Date) & "','" & item.Tipo_Cambio & "'," &
                                   "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," &
                                   "" & IIf(item.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & item.Codigo_Movimiento_Caja_Ref & "'") & "," &
                                   "" & IIf(item.Codigo_Transaccion_Ref = 0, "NULL", "'" & item.Codigo_Transaccion_Ref & "'") & "," &
                                   "'" & item.Flag_NC_Otro_Pos & "','N'," &
                                   "" & IIf(item.Gift_Card = "", "NULL", "'" & Replace(item.Gift_Card, "'", "''") & "'") & "," &
                                   "" & IIf(item.Gift_Saldo = 0, "NULL", "'" & item.Gift_Saldo & "'") & "," &
                                   "" & IIf(item.Gift_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(item.Gift_Fecha) & "'") & "," &
                                   "" & IIf(item.NC_Saldo = 0, "NULL", "'" & item.NC_Saldo & "'") & "," &
                                   "" & IIf(item.NC_Documento = "", "NULL", "'" & Replace(item.NC_Documento, "'", "''") & "'") & "," &
                                   "" & IIf(item.NC_Fecha = Nothing, "NULL", "'" & Definiciones.MiFecha(item.NC_Fecha) & "'") & "," &
                                   "" & IIf(item.NC_Origen = "", "NULL", "'" & Replace(item.NC_Origen, "'", "''") & "'") & "," &
                                   "" & IIf(item.Tarjeta_Cuotas = 0, "NULL", "'" & item.Tarjeta_Cuotas & "'") & "," &
                                   "'" & item.Codigo_Forma_PagoVenta & "','" & item.Codigo_Moneda & "','" & item.Importe_Total & "'); "
                    Next

                    ' Sec_Ref is keyed by the referenced movement code and lives across the whole
                    ' loop. The sequence lookup below reads only the database, while this method's
                    ' reverse inserts are still text in SQLLog. Without it, two movements pointing
                    ' at the same reference would get the same number from the lookup.
                    Dim Sec_Ref As New Dictionary(Of String, Integer)
                    For Each rows As Documento_Caja_BE.MovimientoBE In BE.Movimientos
                        Dim SQL_Aux As String = ""
                        ' Only movements that point at another cash movement get a reverse row.
                        ' That row is written under the referenced movement's code and carries
                        ' this document's code as its reference. It uses payment form '006', the
                        ' form ListaNotaCredito_Movimientos filters on.
                        If rows.Codigo_Movimiento_Caja_Ref > 0 Then
                            n_Filas_DetLogPago += 1
                            ' The query runs inside tr, so it sees rows already written in this
                            ' transaction. Example: if reference 500 already holds sequences 1 to
                            ' 3, the TOP 1 DESC row is 3 and the next number is 4. With no rows
                            ' the number starts at 1.
                            SQL_Aux = "SELECT TOP 1 secuencia_movimiento FROM movimiento_documento_caja WHERE codigo_movimiento_caja='" & rows.Codigo_Movimiento_Caja_Ref & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY secuencia_movimiento DESC"
                            cmdlog = database.GetSqlStringCommand(SQL_Aux)
                            cmdlog.CommandTimeout = 100000000
                            Using dr As DbDataReader = database.ExecuteReader(cmdlog, tr)
                                If dr.HasRows Then
                                    While dr.Read
                                        n_Filas_DetLog = dr.Item("secuencia_movimiento") + 1
                                    End While
                                Else
                                    n_Filas_DetLog = 1
                                End If
                                dr.Close()
                            End Using
                            cmdlog.Dispose()
                            ' The number taken from the database goes through Util.SiguienteEnLote
                            ' together with Sec_Ref and the reference code as key, and the
                            ' returned value is the sequence used in the reverse INSERT.
                            n_Filas_DetLog = Util.SiguienteEnLote(Sec_Ref, CStr(rows.Codigo_Movimiento_Caja_Ref), n_Filas_DetLog)
                            SQLLog = SQLLog & "INSERT INTO movimiento_documento_caja (" &
                                       "codigo_empresa," &
                                       "codigo_movimiento_caja,secuencia_movimiento," &
                                       "fecha,tipo_cambio," &
                                       "fecha_creacion,usuario_creacion,maquina_creacion," &
                                       "codigo_movimiento_caja_ref," &
                                       "flag_nc_otro_pos,flag_enviado,codigo_forma_pagoventa," &
                                       "codigo_moneda,importe_total) " &
                                       "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                                       "'" & rows.Codigo_Movimiento_Caja_Ref & "','" & n_Filas_DetLog & "'," &
                                       "'" & Definiciones.MiFecha(rows.Fecha.Date) & "','" & rows.Tipo_Cambio & "'," &
                                       "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," &
                                       "" & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & "," &
                                       "'" & rows.Flag_NC_Otro_Pos & "','N','006'," &
                                       "'" & rows.Codigo_Moneda & "','" & rows.Importe_Total & "'); "
                        End If
                    Next

                    ' Filas_Det_Afect stays 0 when there were no movements, and 0 >= 0 lets the
                    ' flow continue to the remaining steps.
                    Dim Filas_Det_Afect As Integer = 0
                    If SQL <> "" Then
                        cmd = database.GetSqlStringCommand(SQL)
                        cmd.CommandTimeout = 100000000
                        Filas_Det_Afect = database.ExecuteNonQuery(cmd, tr)
                    End If

                    ' The check accepts a reported total equal to or above the number of
                    ' statements, so extra rows counted by the server do not fail it. A shortfall
                    ' skips straight to the rollback.
                    If Filas_Det_Afect >= n_Filas_Det Then
                        Dim Filas_DetLogPago_Afect As Integer = 0
                        If SQLLog <> "" Then
                            cmdlog = database.GetSqlStringCommand(SQLLog)
                            cmdlog.CommandTimeout = 100000000
                            Filas_DetLogPago_Afect = database.ExecuteNonQuery(cmdlog, tr)
                        End If

                        ' Both DAO calls receive the document code and tr. The installment rows
                        ' are saved before the sale row, and a False from either one falls through
                        ' to the rollback below.
                        If Filas_DetLogPago_Afect >= n_Filas_DetLogPago Then
                            If Movimiento_Caja_Venta_Cuotas_DAO.Nuevo(BE_Mov_CajaVenta_Cuotas, BE.Codigo_Movimiento_Caja, tr) Then
                                If Movimiento_Caja_Venta_DAO.Nuevo(BE_Mov_CajaVenta, BE.Codigo_Movimiento_Caja, tr) Then
                                    tr.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If

                    ' Reached whenever a count check or DAO call fails. Everything already
                    ' executed in tr is undone, and the caller gets False instead of an exception.
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    ' The rollback happens before rethrowing. The new Exception carries only the
                    ' message, so callers cannot see the original exception type.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the sale's detail lines with quantities reduced by what active credit notes have
    ''' returned. Those notes are document '003', not in state '05', and reference this movement.
    ''' The table from Listar_Todos_Detalles must have codigo_producto, cantidad and saldo columns,
    ''' since they are read and written here.
    ''' </summary>
    Public Shared Function ListaDetalleNotaCredito(ByVal Codigo_Movimiento_Caja As Integer) As DataTable
        Dim NC_SQL As String = "SELECT codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_documento='003' AND codigo_estado<>'05' AND ISNULL(codigo_movimiento_caja_ref,0)='" & Codigo_Movimiento_Caja & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'"
        Dim database As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = database.GetSqlStringCommand(NC_SQL)
        Dim dt_reporte_nc As New DataTable
        Dim dt_det_nc As New DataTable
        Dim dt_detalle_venta As New DataTable
        Try

            dt_reporte_nc = database.ExecuteDataSet(cmd).Tables(0)
            dt_detalle_venta = Listar_Todos_Detalles(Codigo_Movimiento_Caja)

            ' With no credit notes, the detail table is returned exactly as loaded.
            If dt_reporte_nc.Rows.Count > 0 Then
                For Each row_nc As DataRow In dt_reporte_nc.Rows

                    Dim SQL_DET_NOTACREDITO As String = "SELECT codigo_producto,cantidad from detalle_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_caja='" & row_nc("codigo_movimiento_caja") & "'"
                    Dim cmd_det_nota As DbCommand = database.GetSqlStringCommand(SQL_DET_NOTACREDITO)
                    dt_det_nc = database.ExecuteDataSet(cmd_det_nota).Tables(0)

                    ' For each credit note line, every sale line with the same product is reduced.
                    ' cantidad is overwritten with saldo, so several notes accumulate. Example:
                    ' sale quantity 5, a first note of 2 gives 3, and a second note of 1 then
                    ' gives 2.
                    For Each row_det_nc As DataRow In dt_det_nc.Rows
                        For Each row_det_venta As DataRow In dt_detalle_venta.Rows
                            If row_det_venta("codigo_producto") = row_det_nc("codigo_producto") Then
                                row_det_venta("saldo") = row_det_venta("cantidad") - row_det_nc("cantidad")
                                row_det_venta("cantidad") = row_det_venta("saldo")
                            End If
                        Next
                    Next
                Next

                ' AcceptChanges clears the modified state of the edited rows, so the reduced
                ' quantities appear as the table's current, unchanged values.
                dt_detalle_venta.AcceptChanges()
                Return dt_detalle_venta
            Else
                Return dt_detalle_venta
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
