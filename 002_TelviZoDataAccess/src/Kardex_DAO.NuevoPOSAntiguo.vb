' Records a kardex header and its detail lines for the old POS flow, running every command inside
' a transaction supplied by the caller. The method first makes sure an audit record exists and
' logs a movement against it. It then reads the next warehouse document number, inserts the header
' and reads back the header's identity. Next it inserts all detail lines in one batch that carries
' that identity. The warehouse document counter is advanced only after the inserts succeed; the
' header identity is returned on success and 0 on any unmet check.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Kardex_DAO
#Region "POS Antiguo"
    ''' <summary>
    ''' Returns 0 when BE is Nothing, auditing fails, the header insert does not affect exactly one
    ''' row, the detail batch affects too few rows, or the counter update fails. Nothing is
    ''' committed here; commit or rollback belongs to the caller.
    ''' </summary>
    Public Shared Function Nuevo_pos_antiguo(ByVal BE As Kardex_BE, ByVal IdTransaccion As Integer, ByVal transaction As DbTransaction) As Integer
        ' Every Execute call below passes the transaction, so the commands run on that
        ' transaction's connection.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand
        Dim Cmd2 As DbCommand
        Dim sqlCmd As String
        Dim sqlCmd3 As String
        Dim Contador_Detalle As Integer = 0
        ' Holds the header identity used as idkardex, not a line count.
        Dim Linea As Integer = 0
        Dim Numero_Documento As Integer = 0
        Try
            If IsNothing(BE) Then
                Return 0
            End If
            ''Inicio de Auditoria

            If BE.IdAuditoria = 0 Then
                BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", transaction)
            End If
            If BE.IdAuditoria > 0 Then
                ' If logging the movement returns False, nothing is inserted and the method falls
                ' through to return 0.
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, transaction) Then
                    ''Fin de Auditoria
                    Numero_Documento = Almacen_DAO.Obtener_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, 0)
                    ' Text fields go through parameters, while numbers, the date formatted by
                    ' Definiciones.MiFecha and the idempresa app setting are concatenated as
                    ' quoted literals. Zero ids and empty invoice fields become NULL; the status
                    ' is fixed to '10' and the four flags to 'N'.
                    sqlCmd = "INSERT INTO cabecera_kardex " &
                        "(codigo_documento," &
                        "numero_serie," &
                        "numero_documento," &
                        "fecha," &
                        "tipo_cambio_almacen," &
                        "tipo_persona," &
                        "idpersona," &
                        "nombre," &
                        "codigo_estado," &
                        "codigo_moneda," &
                        "flag_pos," &
                        "flag_diferido," &
                        "flag_rapido," &
                        "flag_recepcionado," &
                        "idmovimiento," &
                        "idauditoria," &
                        "codigo_documento_factura," &
                        "numero_documento_factura," &
                        "idempresa," &
                        "idalmacen," &
                        "idtransportista," &
                        "idtransaccion) " &
                        "VALUES (@codigo_documento,@numero_serie,'" & Numero_Documento & "'," &
                        "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','" & BE.Tipo_Cambio_Almacen & "'," &
                        "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                        "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                        "@nombre," &
                        "'10',@codigo_moneda," &
                        "'N','N','N','N'," &
                        "'" & BE.IdMovimiento & "','" & BE.IdAuditoria & "'," &
                        "" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "@codigo_documento_factura") & "," &
                        "" & IIf(BE.Numero_Documento_Factura = "", "NULL", "@numero_documento_factura") & "," &
                        "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," &
                        "'" & BE.IdAlmacen & "'," &
                        "" & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & "," &
                        "" & IIf(IdTransaccion = 0, "NULL", "'" & IdTransaccion & "'") & ")"


                    Cmd = db.GetSqlStringCommand(sqlCmd)
                    Cmd.CommandTimeout = 100000000
                    ' If(x, "") turns Nothing into an empty string, so each of these parameters
                    ' always has a value.
                    db.AddInParameter(Cmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                    db.AddInParameter(Cmd, "@nombre", DbType.String, If(BE.Nombre, ""))
                    db.AddInParameter(Cmd, "@numero_serie", DbType.String, If(BE.Numero_Serie, ""))
                    db.AddInParameter(Cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                    ' These parameters are added only when the SQL text names them. VB treats
                    ' Nothing as equal to "", so a missing invoice code also becomes NULL.
                    If BE.Codigo_Documento_Factura <> "" Then
                        db.AddInParameter(Cmd, "@codigo_documento_factura", DbType.String, BE.Codigo_Documento_Factura)
                    End If
                    If BE.Numero_Documento_Factura <> "" Then
                        db.AddInParameter(Cmd, "@numero_documento_factura", DbType.String, BE.Numero_Documento_Factura)
                    End If
                    If db.ExecuteNonQuery(Cmd, transaction) = 1 Then

                        Cmd.Dispose()
                        sqlCmd = ""
                        ' The identity value of the inserted header is used as idkardex on every
                        ' line and as the return value.
                        sqlCmd = "SELECT @@IDENTITY"
                        Cmd = db.GetSqlStringCommand(sqlCmd)
                        Cmd.CommandTimeout = 100000000
                        ' The scalar result is converted implicitly to Integer.
                        Linea = db.ExecuteScalar(Cmd, transaction)

                        ''Ahora si los detalles de la tabla detalle_kardex
                        sqlCmd3 = ""
                        Dim Parametros As New List(Of KeyValuePair(Of String, String))
                        ' Each line appends a complete INSERT ending in "; ". Three lines
                        ' therefore give one command text with three statements and parameter
                        ' suffixes 1, 2 and 3, all sharing the header's movement id, date,
                        ' exchange rate and person.
                        For Each Deta As Kardex_BE.DetalleBE In BE.Detalles
                            Contador_Detalle += 1
                            sqlCmd3 = sqlCmd3 & "INSERT INTO detalle_kardex (" &
                                "secuencia,idmovimiento," &
                                "fecha,codigo_estado," &
                                "cantidad,precio_unitario," &
                                "codigo_producto,valor_manual," &
                                "codigo_unimed," &
                                "tipo_cambio,costo_movimiento," &
                                "tipo_persona," &
                                "idpersona," &
                                "idorden," &
                                "cantidad_atendida_orden_compra," &
                                "idrequerimiento," &
                                "cantidad_atendida_requerimiento," &
                                "partida," &
                                "idkardex)" &
                                "VALUES ('" & Deta.Secuencia & "','" & BE.IdMovimiento & "'," &
                                    "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," &
                                    "'" & Deta.Cantidad & "','" & Deta.Precio_Unitario & "'," &
                                    "@codigo_producto" & Contador_Detalle & ",'N'," &
                                    "" & IIf(Deta.Codigo_UniMed = "", "NULL", "@codigo_unimed" & Contador_Detalle) & "," &
                                    "'" & BE.Tipo_Cambio_Almacen & "','" & Deta.Costo_Movimiento & "'," &
                                    "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                                    "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                                    "" & IIf(Deta.IdOrden = 0, "NULL", "'" & Deta.IdOrden & "'") & "," &
                                    "'" & Deta.Cantidad_Atendida_Orden_Compra & "'," &
                                    "" & IIf(Deta.IdRequerimiento = 0, "NULL", "'" & Deta.IdRequerimiento & "'") & "," &
                                    "'" & Deta.Cantidad_Atendida_Requerimiento & "'," &
                                    "" & IIf(Trim(Deta.Partida) = "", "NULL", "@partida" & Contador_Detalle) & "," &
                                    "'" & Linea & "'); "
                            ' The list is needed because the command object is created only after
                            ' the whole batch text is built.
                            Parametros.Add(New KeyValuePair(Of String, String)("@codigo_producto" & Contador_Detalle, If(Deta.Codigo_Producto, "")))
                            If Deta.Codigo_UniMed <> "" Then
                                Parametros.Add(New KeyValuePair(Of String, String)("@codigo_unimed" & Contador_Detalle, Deta.Codigo_UniMed))
                            End If
                            ' The blank test trims Partida, but a non-blank value is stored
                            ' untrimmed.
                            If Trim(Deta.Partida) <> "" Then
                                Parametros.Add(New KeyValuePair(Of String, String)("@partida" & Contador_Detalle, Deta.Partida))
                            End If

                        Next
                        ' With no detail lines the warehouse document counter is advanced here and
                        ' the header id is returned; 0 is returned if the update fails.
                        If sqlCmd3 = "" Then
                            Return IIf(Almacen_DAO.Actualiza_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, Almacen_DAO.Obtener_IdAuditoria(BE.IdAlmacen), transaction, 0), Linea, 0)
                        End If
                        Cmd2 = db.GetSqlStringCommand(sqlCmd3)
                        Cmd2.CommandTimeout = 100000000
                        For Each Parametro As KeyValuePair(Of String, String) In Parametros
                            db.AddInParameter(Cmd2, Parametro.Key, DbType.String, Parametro.Value)
                        Next
                        ' The total of affected rows must reach at least the line count. With
                        ' three lines, a total of 2 skips the counter update and leads to a return
                        ' of 0.
                        If db.ExecuteNonQuery(Cmd2, transaction) >= Contador_Detalle Then
                            ' When the counter update returns False, the empty branch runs and
                            ' control reaches Return 0, even though the inserts have already run
                            ' inside the transaction.
                            If Not Almacen_DAO.Actualiza_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, Almacen_DAO.Obtener_IdAuditoria(BE.IdAlmacen), transaction, 0) Then

                            Else
                                Return Linea
                            End If

                        End If

                    End If
                End If
            End If
            ' Reached whenever one of the earlier checks did not pass.
            Return 0
        Catch ex As Exception
            ' Only the message is kept; the original exception's type and stack trace are not
            ' carried along.
            Throw New Exception(ex.Message)
        End Try


    End Function
#End Region
End Class
