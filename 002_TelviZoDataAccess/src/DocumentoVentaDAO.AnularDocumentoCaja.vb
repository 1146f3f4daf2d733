#Region "Importaciones"

Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities
Imports SPM.DataAccess
Imports TelviZo.DataAccess.General_DAO
Imports System.Configuration

Imports Newtonsoft.Json
#End Region

Partial Public Class DocumentoVentaDAO

#Region "Eliminar Documento"

    ''' <summary>
    ''' Annuls a cash sales document inside one database transaction and returns True only when
    ''' every step succeeds, committing at that point. It first copies the document header from
    ''' BE_Back into the header history table under the next history number, and copies its payment
    ''' lines into the movement history table when any are given. It then sets the header to state
    ''' '05' and passes the same transaction to the Kardex, cash-movement and, when a gift code is
    ''' set, gift DAOs. Each row of TB adds a delete of payment lines with form '006' that reference
    ''' this movement. Any row-count mismatch, False result or exception rolls everything back and
    ''' returns False.
    ''' </summary>
    Public Shared Function Anular(ByVal BE_Back As Documento_Caja_Historial_BE, ByVal Motivo_Anulacion As String, ByVal Codigo_Almacen As String, ByVal Codigo_Documento As String, ByVal Codigo_Movimiento As String, ByVal TB As DataTable) As Boolean
        Dim SQL_Queries As System.Data.Common.DbCommand
        Dim data_Reader As System.Data.Common.DbDataReader
        Dim SQL As String
        Dim SQL_M As String
        Dim SQL_Historial As String
        Dim SQL_Delete As String
        Dim data_Transaction As System.Data.Common.DbTransaction
        Dim cn As Integer = 0

        ' Built here but only run later, at the step that requires exactly one updated row. The
        ' reason comes from the Motivo_Anulacion parameter, with single quotes doubled, while the
        ' history row below takes its reason from BE_Back.Motivo_Anulacion.
        SQL = "update cabecera_documento_caja set codigo_estado='05', " &
            "Motivo_Anulacion='" & Replace(Motivo_Anulacion, "'", "''") & "'," &
            "fecha_actualizacion='" & BusinessEntities.Definiciones.MiFecha(Now) & "'," &
            "usuario_actualizacion='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," &
            "maquina_actualizacion='" & BusinessEntities.Definiciones.Maquina() & "' " &
            "where codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' " &
            "and codigo_movimiento_caja='" & BE_Back.Codigo_Movimiento_Caja & "'"

        Dim Coneccion As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        ' The database object comes from the connection string that
        ' BusinessEntities.General.Conexion() returns, and it creates the connection that carries
        ' the transaction.
        Coneccion = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        ' Counts the rows of TB, so that the delete batch's affected-row total can be checked
        ' against it.
        Dim Cantidad As Integer = 0

        Try
            Using data_Connection As System.Data.Common.DbConnection = Coneccion.CreateConnection()
                data_Connection.Open()
                ' This transaction is passed to every command and to every other DAO call below,
                ' so all of their writes commit or roll back together.
                data_Transaction = data_Connection.BeginTransaction
                Try

                    ' Reads only the highest HISTORIAL for this movement. For example, existing
                    ' snapshots 1, 2 and 3 return 3, so the new snapshot is number 4. With no
                    ' history the number starts at 1.
                    SQL_Historial = "select top 1 HISTORIAL from CABECERA_DOCUMENTO_CAJA_HISTORIAL where codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' and CODIGO_MOVIMIENTO_CAJA='" & BE_Back.Codigo_Movimiento_Caja & "' order by HISTORIAL desc"
                    Dim contador As Integer = 0

                    SQL_Queries = Coneccion.GetSqlStringCommand(SQL_Historial)
                    data_Reader = CType(Coneccion.ExecuteReader(SQL_Queries, data_Transaction), System.Data.Common.DbDataReader)

                    If data_Reader.HasRows Then
                        ' Because of "top 1" this loop runs at most once, so contador ends up as
                        ' that single value plus one.
                        Do While data_Reader.Read
                            contador = data_Reader.Item("HISTORIAL") + 1
                        Loop
                    Else
                        contador = 1
                    End If
                    ' The reader is closed before the next command runs on the same connection,
                    ' because SqlClient does not allow a second command while a reader is still
                    ' open.
                    data_Reader.Close()
                    SQL_Queries.Dispose()

                    SQL_Historial = ""

                    ' Inserts a snapshot of the header as history number contador, with
                    ' TIPO_AUXILIAR fixed to '01'. Optional references that are Nothing or 0 are
                    ' written as SQL NULL, not as '0'.
                    SQL_Historial = "INSERT INTO CABECERA_DOCUMENTO_CAJA_HISTORIAL " &
                           "(CODIGO_EMPRESA" & "," &
                           "CODIGO_MOVIMIENTO_CAJA" & "," &
                           "HISTORIAL" & "," &
                           "CODIGO_MOVIMIENTO_CAJA_REF" & "," &
                           "CODIGO_TRANSACCION_REF" & "," &
                           "FECHA" & "," &
                           "CODIGO_DOCUMENTO" & "," &
                           "DOCUMENTO" & "," &
                           "TIPO_AUXILIAR" & "," &
                           "IGV_ADELANTADO" & "," &
                           "CODIGO_AUXILIAR, " &
                           "DESCRIPCION_AUXILIAR, " &
                           "identidad_auxiliar" & "," &
                           "CODIGO_MONEDA, " &
                           "PORCENTAJE_IMPUESTO" & "," &
                           "IMPORTE_SUBTOTAL" & "," &
                           "IMPORTE_IMPUESTO" & "," &
                           "IMPORTE_DESCUENTO" & "," &
                           "IMPORTE_TOTAL" & "," &
                           "Codigo_Transaccion" & "," &
                           "CODIGO_ESTADO" & "," &
                           "CODIGO_BANCO" & ", " &
                           "CUENTA_BANCO" & "," &
                           "FECHA_CREACION" &
                           ", USUARIO_CREACION" &
                           ", MAQUINA_CREACION" & "," &
                           "TIPO_CAMBIO" & "," &
                           "PORCENTAJE_DESCUENTO" & "," &
                           "FLAG_OTROLOCAL" & "," &
                           "FLAG_DOCMANUAL" & "," &
                           "TOTAL_AFECTO" & "," &
                           "TOTAL_INAFECTO" & "," &
                           "Importe_ACuenta" & "," &
                           "IMPORTE_INAFECTO" & "," &
                           "IMPORTE_AFECTO" & "," &
                           "FLAG_ADELANTO" & "," &
                           "FLAG_VENTA_PERSONAL" & "," &
                           "FLAG_ENVIADO" & "," &
                           "codigo_vendedor_caja" & "," &
                           "Flag_Delivery" & "," &
                           "Motivo_Anulacion" & "," &
                           "Codigo_Gift" & "," &
                           "FLAG_MODIFICADO" & "," &
                           "FLAG_REIMPRESO" & "," &
                           "FLAG_ANULADO" & "," &
                           "FLAG_ELIMINADO" &
                           ") " &
                           "VALUES ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" &
                           BE_Back.Codigo_Movimiento_Caja & "'," &
                           "'" & contador & "'," &
                           IIf(BE_Back.Codigo_Movimiento_Caja_Ref = Nothing Or BE_Back.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BE_Back.Codigo_Movimiento_Caja_Ref & "'") & "," &
                           IIf(BE_Back.Codigo_Transaccion_Ref = Nothing Or BE_Back.Codigo_Transaccion_Ref = 0, "NULL", "'" & BE_Back.Codigo_Transaccion_Ref & "'") & "," &
                           "'" & BusinessEntities.Definiciones.MiFecha(BE_Back.Fecha.Date) & "','" & BE_Back.Codigo_Documento & "'," &
                           "'" & BE_Back.Documento & "','01','" & BE_Back.IGV_Adelantado & "'," &
                           "'" & BE_Back.Codigo_Auxiliar & "'," &
                           "'" & Replace(BE_Back.Descripcion_Auxiliar, "'", "''") & "'," &
                           "'" & BE_Back.Identidad_Auxiliar & "'," &
                           "'" & BE_Back.Codigo_Moneda & "'," &
                           "'" & BE_Back.Porcentaje_Impuesto & "','" & BE_Back.Importe_SubTotal & "','" & BE_Back.Importe_Impuesto & "'," &
                           "'" & BE_Back.Importe_Descuento & "','" & BE_Back.Importe_Total & "'," &
                           IIf(BE_Back.Codigo_Transaccion = Nothing Or BE_Back.Codigo_Transaccion = 0, "NULL", "'" & BE_Back.Codigo_Transaccion & "'") & "," &
                           "'" & BE_Back.Codigo_Estado & "','" & BE_Back.Codigo_Banco & "','" & BE_Back.Cuenta_Banco & "'," &
                           "'" & BusinessEntities.Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings.Item("usuario_id") & "','" & BusinessEntities.Definiciones.Maquina() & "'," &
                           "'" & BE_Back.Tipo_Cambio & "','" & BE_Back.Porcentaje_Descuento & "','" & BE_Back.Flag_OtroLocal & "'," &
                           "'" & BE_Back.Flag_DocManual & "','" & BE_Back.Total_Afecto & "','" & BE_Back.Total_InAfecto & "',"
                    ' The last four literals set FLAG_MODIFICADO='N', FLAG_REIMPRESO='N',
                    ' FLAG_ANULADO='S' and FLAG_ELIMINADO='N', which marks this snapshot as an
                    ' annulment record.
                    SQL_Historial = SQL_Historial & "'" & BE_Back.Importe_ACuenta & "','" & BE_Back.Importe_InAfecto & "','" & BE_Back.Importe_Afecto & "','" & BE_Back.Flag_Adelanto & "'," &
                           "'" & BE_Back.Flag_Venta_Personal & "','" & BE_Back.Flag_Enviado & "'," &
                           IIf(BE_Back.Codigo_Vendedor_Caja = Nothing Or BE_Back.Codigo_Vendedor_Caja = 0, "NULL", "'" & BE_Back.Codigo_Vendedor_Caja & "'") & "," &
                           "'" & BE_Back.Flag_Delivery & "','" & Replace(BE_Back.Motivo_Anulacion, "'", "''") & "'," &
                           IIf(BE_Back.Codigo_Gift = Nothing Or BE_Back.Codigo_Gift = 0, "NULL", "'" & BE_Back.Codigo_Gift & "'") & ",'N','N','S','N'" &
                           ")"

                    SQL_Queries = Coneccion.GetSqlStringCommand(SQL_Historial)

                    ' Everything after this point depends on exactly one inserted history row; any
                    ' other count falls through to the rollback at the end.
                    If Coneccion.ExecuteNonQuery(SQL_Queries, data_Transaction) = 1 Then

                        SQL_M = ""

                        ' A Nothing list means the annulment keeps only the header snapshot, and
                        ' the detail batch is skipped.
                        If BE_Back.Movimientos_Historial Is Nothing Then
                            SQL_M = ""
                        Else
                            ' Each payment line becomes one INSERT appended to a single
                            ' semicolon-separated batch. Each uses the same contador as the header
                            ' snapshot, so the detail rows belong to that history number, and
                            ' flag_enviado is forced to 'N'. cn counts the statements.
                            For Each BEM As Documento_Caja_Historial_BE.MovimientoHistorialBE In BE_Back.Movimientos_Historial
                                cn += 1
                                SQL_M = SQL_M & "INSERT INTO MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL " &
                                        "(CODIGO_EMPRESA" & "," &
                                        "CODIGO_MOVIMIENTO_CAJA" & "," &
                                        "HISTORIAL" & "," &
                                        "SECUENCIA_MOVIMIENTO" & "," &
                                        "FECHA" & "," &
                                        "TIPO_CAMBIO" & "," &
                                        "FECHA_CREACION" &
                                        ",USUARIO_CREACION" &
                                        ",MAQUINA_CREACION" & "," &
                                        "codigo_movimiento_caja_ref" & "," &
                                        "codigo_transaccion_ref" & "," &
                                        "flag_nc_otro_pos" & "," &
                                        "flag_enviado" & "," &
                                        "gift_card" & "," &
                                        "gift_saldo" & "," &
                                        "gift_fecha" & "," &
                                        "nc_saldo" & "," &
                                        "nc_documento" & "," &
                                        "nc_fecha" & "," &
                                        "nc_origen" & "," &
                                         "CODIGO_FORMA_PAGOVENTA" & "," &
                                         "CODIGO_MONEDA" & "," &
                                         "IMPORTE_TOTAL" & "," &
                                         "Flag_Actualizado" &
                                         ") " &
                                         "VALUES ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" &
                                         BE_Back.Codigo_Movimiento_Caja & "'," &
                                         "'" & contador & "','" & BEM.Secuencia_Movimiento & "','" & BusinessEntities.Definiciones.MiFecha(BEM.Fecha.Date) & "','" & BEM.Tipo_Cambio & "'," &
                                         "'" & BusinessEntities.Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings.Item("usuario_id") & "','" & BusinessEntities.Definiciones.Maquina() & "'," &
                                         "" & IIf(BEM.Codigo_Movimiento_Caja_Ref = Nothing Or BEM.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BEM.Codigo_Movimiento_Caja_Ref & "'") & "," &
                                         "" & IIf(BEM.Codigo_Transaccion_Ref = Nothing Or BEM.Codigo_Transaccion_Ref = 0, "NULL", "'" & BEM.Codigo_Transaccion_Ref & "'") & ",'" & BEM.Flag_NC_Otro_Pos & "','N'," &
                                         "" & IIf(BEM.Gift_Card = Nothing Or BEM.Gift_Card = "", "NULL", "'" & Replace(BEM.Gift_Card, "'", "''") & "'") & "," &
                                         "" & IIf(BEM.Gift_Saldo = Nothing Or BEM.Gift_Saldo = 0, "NULL", "'" & BEM.Gift_Saldo & "'") & "," &
                                         "" & IIf(BEM.Gift_Fecha = Nothing, "NULL", "'" & BusinessEntities.Definiciones.MiFecha(BEM.Gift_Fecha) & "'") & "," &
                                         "" & IIf(BEM.NC_Saldo = Nothing Or BEM.NC_Saldo = 0, "NULL", "'" & BEM.NC_Saldo & "'") & "," &
                                         "" & IIf(BEM.NC_Documento = Nothing Or BEM.NC_Documento = "", "NULL", "'" & Replace(BEM.NC_Documento, "'", "''") & "'") & "," &
                                         "" & IIf(BEM.NC_Fecha = Nothing, "NULL", "'" & BusinessEntities.Definiciones.MiFecha(BEM.NC_Fecha) & "'") & "," &
                                         "" & IIf(BEM.NC_Origen = Nothing Or BEM.NC_Origen = "", "NULL", "'" & Replace(BEM.NC_Origen, "'", "''") & "'") & "," &
                                         "'" & BEM.Codigo_Forma_PagoVenta & "','" & BEM.Codigo_Moneda & "','" & BEM.Importe_Total & "','" & BEM.Flag_Actualizado & "'" &
                                         "); "
                            Next
                        End If

                        ' The whole batch runs as one command, and ExecuteNonQuery returns the
                        ' total affected rows across its statements, so it must equal cn. For
                        ' example, three payment lines must report 3, or the transaction is rolled
                        ' back.
                        If SQL_M <> "" Then
                            SQL_Queries = Coneccion.GetSqlStringCommand(SQL_M)
                            If Coneccion.ExecuteNonQuery(SQL_Queries, data_Transaction) <> cn Then
                                data_Transaction.Rollback()
                                Return False
                            End If
                        End If

                        ' The annulment UPDATE is only prepared here. It runs after the delete
                        ' batch below has been built.
                        SQL_Queries = Coneccion.GetSqlStringCommand(SQL)
                        '--------------------------------------------------------
                        SQL_Delete = ""
                        ' Each TB row contributes a delete of the form-'006' payment lines whose
                        ' movement is the row's codigo_movimiento_caja_ref and whose reference is
                        ' the movement being annulled.
                        For Each dr As DataRow In TB.Rows
                            Cantidad += 1
                            SQL_Delete = SQL_Delete & "delete from movimiento_documento_caja " &
                            "where codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & " ' and " &
                            "codigo_movimiento_caja='" & dr("codigo_movimiento_caja_ref") & "' and " &
                            "codigo_movimiento_caja_ref='" & BE_Back.Codigo_Movimiento_Caja & "' and CODIGO_FORMA_PAGOVENTA='006'; "

                        Next

                        ' The header must be annulled in exactly one row before any dependent
                        ' module is touched.
                        If Coneccion.ExecuteNonQuery(SQL_Queries, data_Transaction) = 1 Then

                            ' A negative IdOut aborts the annulment. The value 0 is accepted but
                            ' later skips Kardex_POS_DAO.Anula, and a positive value is passed on
                            ' to it.
                            Dim IdOut As Integer = Kardex_POS_DAO.Anular_Cabecera(BE_Back.Codigo_Movimiento_Caja, Codigo_Almacen, Codigo_Documento, Codigo_Movimiento, data_Transaction)
                            If IdOut >= 0 Then
                                ' The cash movement must be annulled successfully under the same
                                ' transaction, or the whole operation rolls back at the end.
                                If Movimiento_Caja_Venta_DAO.Anula(BE_Back.Codigo_Movimiento_Caja, BE_Back.Codigo_Banco, BE_Back.Cuenta_Banco, BE_Back.Documento, data_Transaction) Then
                                    ' A Codigo_Gift of 0 means there is no gift record. Otherwise
                                    ' Gift_Pos_DAO.Anular must succeed first. Both branches then
                                    ' run the same delete and Kardex steps.
                                    If BE_Back.Codigo_Gift = 0 Then
                                        If SQL_Delete <> "" Then
                                            SQL_Queries = Coneccion.GetSqlStringCommand(SQL_Delete)
                                            ' The batch must affect exactly two rows per TB row.
                                            ' For example, 3 rows in TB must report 6, and any
                                            ' other total rolls back immediately.
                                            If Coneccion.ExecuteNonQuery(SQL_Queries, data_Transaction) <> Cantidad * 2 Then
                                                data_Transaction.Rollback()
                                                Return False
                                            End If
                                        End If
                                        ' OrElse short-circuits, so an IdOut of 0 commits without
                                        ' calling Kardex_POS_DAO.Anula. If that call returns
                                        ' False, control reaches the rollback at the end.
                                        If IdOut = 0 OrElse Kardex_POS_DAO.Anula(Codigo_Almacen, IdOut, data_Transaction) Then
                                            data_Transaction.Commit()
                                            Return True
                                        End If
                                    Else
                                        If Gift_Pos_DAO.Anular(BE_Back.Codigo_Gift, data_Transaction) Then
                                            If SQL_Delete <> "" Then
                                                SQL_Queries = Coneccion.GetSqlStringCommand(SQL_Delete)
                                                ' This is the same two-rows-per-TB-row check as in
                                                ' the branch without a gift, applied after the gift
                                                ' record has been annulled.
                                                If Coneccion.ExecuteNonQuery(SQL_Queries, data_Transaction) <> Cantidad * 2 Then
                                                    data_Transaction.Rollback()
                                                    Return False
                                                End If
                                            End If
                                            ' This commit point matches the branch without a gift:
                                            ' an IdOut of 0 commits directly, otherwise
                                            ' Kardex_POS_DAO.Anula must return True.
                                            If IdOut = 0 OrElse Kardex_POS_DAO.Anula(Codigo_Almacen, IdOut, data_Transaction) Then
                                                data_Transaction.Commit()
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Every check that fails without its own return arrives here, including a
                    ' False result from any of the called DAOs.
                    data_Transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' An exception in any step rolls back the shared transaction. The exception is
                    ' not rethrown, so the caller only ever sees False.
                    data_Transaction.Rollback()
                    Return False
                End Try
            End Using
        Catch ex As Exception
            ' Covers failures before the transaction exists, such as opening the connection or
            ' starting the transaction, which also end with False.
            Return False
        End Try
    End Function

#End Region


End Class
