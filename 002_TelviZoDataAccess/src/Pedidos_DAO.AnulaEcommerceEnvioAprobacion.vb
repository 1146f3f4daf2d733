' Cancels orders and submits them for approval by changing status codes on PEDIDO_CABECERA, using
' Enterprise Library SqlDatabase commands on General.Conexion. Anula2 writes an audit entry, an
' audit movement and the '05' status in one transaction. Only after the commit does it load the
' header and detail lines into a Pedidos_BE and publish it through
' General.ListaDetMQ_Pedido_Anular. The two approval methods set status '29' and the approving
' user, keyed either by idpedido or by the IDECOMMERCE and IDORDER pair. Each method rethrows a
' failure as a new Exception that carries only the original message.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe
Imports System.Data.Common
Imports Utilitarios
Imports SPM
Imports Newtonsoft.Json
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Partial Public Class Pedidos_DAO


    ''' <summary>
    ''' Returns True when the audit steps succeed and the update touches at least one row; any other
    ''' outcome rolls back and returns False. The update matches on IDORDER and IDECOMMERCE, but the
    ''' entity is reloaded by idpedido, so all three must refer to the same order.
    ''' </summary>
    Public Function Anula2(ByVal IDORDER As Integer, ByVal IDECOMMERCE As Integer, ByVal idpedido As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlUpdate As String = ""
        Try


            Dim conn As DbConnection = db.CreateConnection
            Using conn
                conn.Open()
                Dim tran As DbTransaction = conn.BeginTransaction
                ' Tracks whether Commit has run, so the catch block never rolls back a committed
                ' transaction, for example when Obtener_Cabecera throws during the reload.
                Dim confirmado As Boolean = False
                Try

                    ' A zero IdAuditoria creates a new audit header inside the same transaction,
                    ' and its id is used from here on; a non-positive result goes straight to the
                    ' rollback.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("PEDIDO_CABECERA", tran)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACIÓN DE PEDIDO", tran) Then



                            ' The tab after the IDECOMMERCE value is the only whitespace before
                            ' 'and'; with IDECOMMERCE 7 and IDORDER 42 the clause reads
                            ' IDECOMMERCE=7<tab>and IDORDER=42.
                            sqlUpdate = "UPDATE PEDIDO_CABECERA SET  idauditoria='" & IdAuditoria & "', codigo_estado='05'  where IDECOMMERCE=" & IDECOMMERCE & vbTab + "and IDORDER=" & IDORDER



                            Dim command As DbCommand = db.GetSqlStringCommand(sqlUpdate)
                            command.CommandTimeout = 100000000
                            ' Several matching rows still count as success, while zero rows falls
                            ' through to the rollback.
                            If db.ExecuteNonQuery(command, tran) >= 1 Then


                                tran.Commit()
                                confirmado = True


                                ' The cancellation is already saved at this point, so an exception
                                ' from here on leaves the database updated.
                                Dim pedidocabe As Pedidos_BE
                                Dim pedidodetalle As Pedidos_BE.DetalleBE
                                Dim listadetalle As New List(Of Pedidos_BE.DetalleBE)
                                pedidocabe = Obtener_Cabecera(idpedido)
                                Dim dt As DataTable = Listar_Todos_Detalles(idpedido)
                                pedidocabe.CODIGO_ESTADO = "05"
                                ' Null columns become 0 for numbers, an empty string for text and
                                ' 'N' for flag_titulo; the status is set to '05' to match the
                                ' update instead of being read from the row.
                                For Each dr As Object In dt.Rows
                                    pedidodetalle = New Pedidos_BE.DetalleBE
                                    pedidodetalle.CANTIDAD = IIf(IsDBNull(dr("CANTIDAD")), 0, dr("CANTIDAD"))
                                    pedidodetalle.CANTIDAD_ATENDIDA = IIf(IsDBNull(dr("CANTIDAD_ATENDIDA")), 0, dr("CANTIDAD_ATENDIDA"))
                                    pedidodetalle.CODIGO_ESTADO = "05"
                                    pedidodetalle.CODIGO_PRODUCTO = IIf(IsDBNull(dr("CODIGO_PRODUCTO")), "", dr("CODIGO_PRODUCTO"))
                                    pedidodetalle.CODIGO_PADRE = IIf(IsDBNull(dr("CODIGO_PADRE")), "", dr("CODIGO_PADRE"))
                                    pedidodetalle.DESCUENTO = IIf(IsDBNull(dr("DESCUENTO")), 0, dr("DESCUENTO"))
                                    pedidodetalle.FLAG_INAFECTO = IIf(IsDBNull(dr("FLAG_INAFECTO")), "", dr("FLAG_INAFECTO"))
                                    pedidodetalle.flag_titulo = IIf(IsDBNull(dr("flag_titulo")), "N", dr("flag_titulo"))
                                    pedidodetalle.IDEMPRESA = IIf(IsDBNull(dr("IDEMPRESA")), 0, dr("IDEMPRESA"))
                                    pedidodetalle.idoferta = IIf(IsDBNull(dr("idoferta")), 0, dr("idoferta"))
                                    pedidodetalle.IMPORTE = IIf(IsDBNull(dr("IMPORTE")), 0, dr("IMPORTE"))
                                    pedidodetalle.IMPORTE_IMPUESTO = IIf(IsDBNull(dr("IMPORTE_IMPUESTO")), 0, dr("IMPORTE_IMPUESTO"))
                                    pedidodetalle.IMPORTE_NETO = IIf(IsDBNull(dr("IMPORTE_NETO")), 0, dr("IMPORTE_NETO"))
                                    pedidodetalle.IMPORTE_TOTAL = IIf(IsDBNull(dr("IMPORTE_TOTAL")), 0, dr("IMPORTE_TOTAL"))
                                    pedidodetalle.obs = IIf(IsDBNull(dr("obs")), "", dr("obs"))

                                    pedidodetalle.PORCENTAJE_DESCUENTO = IIf(IsDBNull(dr("PORCENTAJE_DESCUENTO")), 0, dr("PORCENTAJE_DESCUENTO"))
                                    pedidodetalle.PORCENTAJE_IMPUESTO = IIf(IsDBNull(dr("PORCENTAJE_IMPUESTO")), 0, dr("PORCENTAJE_IMPUESTO"))
                                    pedidodetalle.PRECIO_BRUTO = IIf(IsDBNull(dr("PRECIO_BRUTO")), 0, dr("PRECIO_BRUTO"))
                                    pedidodetalle.PRECIO_PUBLICO = IIf(IsDBNull(dr("PRECIO_PUBLICO")), 0, dr("PRECIO_PUBLICO"))
                                    pedidodetalle.precio_titulo = IIf(IsDBNull(dr("precio_titulo")), 0, dr("precio_titulo"))
                                    pedidodetalle.PRECIO_UNITARIO = IIf(IsDBNull(dr("PRECIO_UNITARIO")), 0, dr("PRECIO_UNITARIO"))
                                    pedidodetalle.PRECIO_UNITARIO_NC = IIf(IsDBNull(dr("PRECIO_UNITARIO_NC")), 0, dr("PRECIO_UNITARIO_NC"))
                                    pedidodetalle.SECUENCIA = IIf(IsDBNull(dr("SECUENCIA")), 0, dr("SECUENCIA"))
                                    pedidodetalle.SKU_CLIENTE = IIf(IsDBNull(dr("SKU_CLIENTE")), "", dr("SKU_CLIENTE"))
                                    listadetalle.Add(pedidodetalle)
                                Next
                                pedidocabe.Detalles = listadetalle


                                ' Shared static property, so each successful call overwrites the
                                ' previous cancelled order.
                                TelviZo.BusinessEntities.General.ListaDetMQ_Pedido_Anular = pedidocabe

                                Return True
                            End If
                        End If
                    End If

                    tran.Rollback()
                    Return False


                Catch ex As Exception
                    ' Rolls back only uncommitted work, then rethrows with the message alone, so
                    ' the original stack trace is not kept.
                    If Not confirmado Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets status '29' and the approving user for one idpedido. Returns True only when exactly one
    ''' row changes; otherwise it ends without a Return and yields the Boolean default, False.
    ''' </summary>
    Public Function envioAprobacion(ByVal idpedido As Integer, ByVal codigo_usuario As String) As Boolean
        Dim sqlupdate As String = "update pedido_cabecera set codigo_estado = '29', usuario_aprobacion=@usuario_aprobacion where idpedido=" & idpedido

        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlupdate)
        db.AddInParameter(command, "@usuario_aprobacion", DbType.String, codigo_usuario)

        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) = 1 Then
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function envioAprobacion2(ByVal IDORDER As Integer, ByVal IDECOMMERCE As Integer, ByVal codigo_usuario As String) As Boolean
        ' Same update as envioAprobacion, but matched on the IDECOMMERCE and IDORDER pair, with
        ' the tab separating the two conditions; only the user name is passed as a parameter.
        Dim sqlupdate As String = "update pedido_cabecera set codigo_estado = '29', usuario_aprobacion=@usuario_aprobacion where IDECOMMERCE=" & IDECOMMERCE & vbTab + "and IDORDER=" & IDORDER

        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(sqlupdate)
        db.AddInParameter(command, "@usuario_aprobacion", DbType.String, codigo_usuario)

        Try
            command.CommandTimeout = 100000000
            ' When zero or several rows match, the method returns False, even though several rows
            ' may already have been updated.
            If db.ExecuteNonQuery(command) = 1 Then
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
