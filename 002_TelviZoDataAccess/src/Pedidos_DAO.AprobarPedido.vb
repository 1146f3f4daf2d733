' Approves an order inside one database transaction: it records an audit movement, marks the order
' header and its detail lines with state 25 and the approved flag, and, depending on the order's
' type and interface fields, copies the detail rows into entity objects held in shared General
' state and registers a transfer under the next replenishment sequence. Only after the commit does
' it send a plain-text notice to the order's contact by SMTP. aprobarPedido drives the whole path
' and calls enviarMail last, so a mail failure cannot undo an approval that is already committed.
Imports TelviZo.BusinessEntities

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Data.SqlClient

Imports System.Text
Imports System.Net
Imports System.Net.Mail
Imports System.Windows.Forms

Partial Public Class Pedidos_DAO

   
    Public Function aprobarPedido(ByVal idpedido As Integer, ByVal idAuditoria As Integer) As Boolean

        ' The two concatenated statements form one batch sent as a single command, and both run
        ' under the transaction opened below.
        Dim sql As String = "update pedido_cabecera set codigo_estado = '25',flag_aprobado='S' where idpedido=" & idpedido
        sql = sql & ";update pedido_detalle set codigo_estado='25' where idpedido=" & idpedido

        Dim database As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = database.GetSqlStringCommand(sql)
        Dim trans As DbTransaction
        Dim result As Boolean = False

        Try
            Using connection As DbConnection = database.CreateConnection
                Dim ok As Boolean

                connection.Open()
                ' Every write that follows, including the audit records and AgregarTransferencia,
                ' is given this transaction so they commit together; if any check fails, Commit is
                ' never reached and the pending work is discarded when the Using block disposes
                ' the connection.
                trans = connection.BeginTransaction

                ' A caller passing 0 asks for a new audit header, while a nonzero id reuses an
                ' existing one; a zero or negative id from Nuevo stops the approval and the
                ' function returns False.
                If idAuditoria = 0 Then
                    idAuditoria = Auditoria_DAO.Nuevo("pedido_cabecera", trans)
                End If

                If idAuditoria > 0 Then

                    ' Movement type 7 is logged against the audit id; a False result skips the
                    ' update and leaves result False.
                    ok = Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 7, "APROBACIÓN DE PEDIDO", trans)

                    If ok Then

                        dbCommand.CommandTimeout = 100000000
                        ' The affected-row count covers both statements, so the order counts as
                        ' approved when at least one header or detail row changed; zero rows
                        ' returns False without committing.
                        ok = database.ExecuteNonQuery(dbCommand, trans) >= 1

                        If ok Then
                            Dim List As New List(Of Pedidos_BE.DetalleBE)
                            Dim SecuenciaReposiciones As Integer
                            Dim rpta As String
                            ' The next sequence is the current maximum plus one and starts at 1 on
                            ' an empty table; with a maximum of 41 it yields 42.
                            rpta = "select isnull(max(Secuencia),0)+1 from reposiciones_cabecera   "

                            dbCommand = database.GetSqlStringCommand(rpta)
                            dbCommand.CommandTimeout = 100000000
                            SecuenciaReposiciones = CInt(database.ExecuteScalar(dbCommand))
                            dbCommand.Dispose()

                            Dim objMaestro = Obtener_Cabecera(idpedido)
                            Dim objDetalle = Listar_Todos_Detalles(idpedido)

                            ' Sets the in-memory header state to the value just written, whatever
                            ' state the loaded header carries.
                            objMaestro.CODIGO_ESTADO = "25"

                            If objMaestro.IDPEDIDO_TIPO = "1" And objMaestro.IDINTERFACE_PEDIDO = "1" Then
                                ' Each DBNull column is replaced by a default: 0 for numbers, an
                                ' empty string for text, and N for flag_titulo, so a row with a
                                ' null CANTIDAD maps to quantity 0.
                                For Each row As Object In objDetalle.Rows
                                    Dim de As New Pedidos_BE.DetalleBE
                                    de.CANTIDAD = IIf(IsDBNull(row("CANTIDAD")), 0, row("CANTIDAD"))
                                    de.CANTIDAD_ATENDIDA = IIf(IsDBNull(row("CANTIDAD_ATENDIDA")), 0, row("CANTIDAD_ATENDIDA"))
                                    de.CODIGO_ESTADO = "25"
                                    de.CODIGO_PRODUCTO = IIf(IsDBNull(row("CODIGO_PRODUCTO")), "", row("CODIGO_PRODUCTO"))
                                    de.CODIGO_PADRE = IIf(IsDBNull(row("CODIGO_PADRE")), "", row("CODIGO_PADRE"))
                                    de.DESCUENTO = IIf(IsDBNull(row("DESCUENTO")), 0, row("DESCUENTO"))
                                    de.FLAG_INAFECTO = IIf(IsDBNull(row("FLAG_INAFECTO")), "", row("FLAG_INAFECTO"))
                                    de.flag_titulo = IIf(IsDBNull(row("flag_titulo")), "N", row("flag_titulo"))
                                    de.IDEMPRESA = IIf(IsDBNull(row("IDEMPRESA")), 0, row("IDEMPRESA"))
                                    de.idoferta = IIf(IsDBNull(row("idoferta")), 0, row("idoferta"))
                                    de.IMPORTE = IIf(IsDBNull(row("IMPORTE")), 0, row("IMPORTE"))
                                    de.IMPORTE_IMPUESTO = IIf(IsDBNull(row("IMPORTE_IMPUESTO")), 0, row("IMPORTE_IMPUESTO"))
                                    de.IMPORTE_NETO = IIf(IsDBNull(row("IMPORTE_NETO")), 0, row("IMPORTE_NETO"))
                                    de.IMPORTE_TOTAL = IIf(IsDBNull(row("IMPORTE_TOTAL")), 0, row("IMPORTE_TOTAL"))
                                    de.obs = IIf(IsDBNull(row("obs")), "", row("obs"))
                                    de.PORCENTAJE_DESCUENTO = IIf(IsDBNull(row("PORCENTAJE_DESCUENTO")), 0, row("PORCENTAJE_DESCUENTO"))
                                    de.PORCENTAJE_IMPUESTO = IIf(IsDBNull(row("PORCENTAJE_IMPUESTO")), 0, row("PORCENTAJE_IMPUESTO"))
                                    de.PRECIO_BRUTO = IIf(IsDBNull(row("PRECIO_BRUTO")), 0, row("PRECIO_BRUTO"))
                                    de.PRECIO_PUBLICO = IIf(IsDBNull(row("PRECIO_PUBLICO")), 0, row("PRECIO_PUBLICO"))
                                    de.precio_titulo = IIf(IsDBNull(row("precio_titulo")), 0, row("precio_titulo"))
                                    de.PRECIO_UNITARIO = IIf(IsDBNull(row("PRECIO_UNITARIO")), 0, row("PRECIO_UNITARIO"))
                                    de.PRECIO_UNITARIO_NC = IIf(IsDBNull(row("PRECIO_UNITARIO_NC")), 0, row("PRECIO_UNITARIO_NC"))
                                    de.SECUENCIA = IIf(IsDBNull(row("SECUENCIA")), 0, row("SECUENCIA"))
                                    de.SKU_CLIENTE = IIf(IsDBNull(row("SKU_CLIENTE")), "", row("SKU_CLIENTE"))
                                    List.Add(de)
                                Next

                                objMaestro.Detalles = List
                                ' The mapped header stays in shared General state after this call
                                ' returns, and it is refreshed only for orders that meet both
                                ' conditions above.
                                General.ListaDetMQ_Pedido_Aprobar = objMaestro

                            End If

                            ' A transfer is registered for any nonzero interface, using the
                            ' sequence computed above and the raw detail rows rather than the
                            ' mapped list.
                            If objMaestro.IDINTERFACE_PEDIDO <> 0 Then
                                AgregarTransferencia(objMaestro, objDetalle, trans, SecuenciaReposiciones)
                            End If

                            ' result is set before the commit and the e-mail, but any exception
                            ' after this point is rethrown by the catch, so True is returned only
                            ' once Commit has succeeded.
                            result = True

                            trans.Commit()

                            ' The e-mail goes out after the commit. SMTP errors are swallowed
                            ' inside enviarMail, but a malformed address throws.
                            If objMaestro.CONTACTO_EMAIL <> Nothing Then
                                ' Reached only when CONTACTO_EMAIL is neither Nothing nor empty,
                                ' because VB compares a string with Nothing as if it were the
                                ' empty string.
                                Dim mensaje As String = "ESTIMADO " & objMaestro.CONTACTO_NOMBRE & vbCrLf & vbCrLf & "SU PEDIDO " & objMaestro.IDPEDIDO & " HA SIDO APROBADO" & vbCrLf & vbCrLf & vbCrLf & "SALUDOS" & vbCrLf & "IT MERCADOLUZ"
                                Dim asunto As String = "[PEDIDO - #" & objMaestro.IDPEDIDO & "] - APROBADO"
                                enviarMail(objMaestro.CONTACTO_EMAIL, asunto, mensaje)
                            End If

                        End If

                    End If

                End If
            End Using

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message; the original
            ' exception type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Sends one plain-text UTF-8 message to a single recipient over SMTP with SSL on port 587; an
    ''' SmtpException is shown in a message box and not rethrown, while any other exception reaches
    ''' the caller.
    ''' </summary>
    Public Function enviarMail(ByVal Para As String, ByVal Asunto As String, ByVal Mensaje As String) As Boolean

        ' Both the message and the client are disposed when the block ends, after the send
        ' attempt.
        Using mail As New MailMessage(), smtp As New SmtpClient()
        smtp.Credentials = New System.Net.NetworkCredential("info@mercadoluz.example", "<SMTP_PASSWORD>")
        smtp.Host = "smtp.gmail.com"
        smtp.Port = 587
        smtp.EnableSsl = True

        mail.To.Add(Para)
        mail.From = New System.Net.Mail.MailAddress("info@mercadoluz.example", "MERCADOLUZ", System.Text.Encoding.UTF8)
        mail.Subject = Asunto
        mail.SubjectEncoding = System.Text.Encoding.UTF8
        mail.Body = Mensaje.ToString()
        mail.BodyEncoding = System.Text.Encoding.UTF8
        mail.Priority = MailPriority.Normal
        mail.IsBodyHtml = False

        Try
            smtp.Send(mail)
        Catch ex As SmtpException
            MessageBox.Show(ex.ToString(), "Error!", MessageBoxButtons.OK)
        End Try
        End Using

    End Function


End Class
