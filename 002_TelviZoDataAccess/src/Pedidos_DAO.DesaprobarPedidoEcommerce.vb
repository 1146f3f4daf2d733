' Disapproves an e-commerce order by setting the matching pedido_Cabecera row to state '26' with
' flag_aprobado 'N' and the given rejection note. The audit header (when needed), the audit
' movement and the update all share one transaction `t`, and the update runs only once the audit
' steps succeed. After the commit, the order header and detail lines are read back by `idpedido`,
' marked '26' in memory and published through
' `BusinessEntities.General.ListaDetMQ_Pedido_Desaprobar`. The method returns True only when
' exactly one row was updated.
Imports System.Windows.Forms
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Utilitarios


Partial Public Class Pedidos_DAO


    Public Function desaprobarPedido2(IDORDER As Integer, IDECOMMERCE As Integer, idpedido As Integer, idAuditoria As Integer, Msg As String) As Boolean
        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim sql As String
        Dim exito As Boolean = False

        ' Only the rejection note is a parameter; the two IDs are concatenated into the text,
        ' joined by a tab character, so IDECOMMERCE=5 and IDORDER=10 give "where
        ' IDECOMMERCE=5<tab>and IDORDER=10".
        sql = "update pedido_Cabecera set codigo_estado = '26',OBS_RECHAZADO=@OBS_RECHAZADO , flag_aprobado='N' " _
            + " where IDECOMMERCE=" & IDECOMMERCE & vbTab & "and IDORDER=" & IDORDER


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        ' `If(Msg, "")` sends an empty string instead of Nothing when no message is supplied.
        db.AddInParameter(cmd, "@OBS_RECHAZADO", DbType.String, If(Msg, ""))

        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim t = cn.BeginTransaction
                ' For an Integer, comparing with Nothing is the same as comparing with 0, so a
                ' caller passing 0 gets a new audit header created inside this transaction; a
                ' nonzero id is reused.
                If idAuditoria = Nothing Then
                    idAuditoria = Auditoria_DAO.Nuevo("pedido_cabecera", t)
                End If
                ' If the audit id is not positive or the movement insert fails, the update is
                ' skipped, nothing is committed and the method returns False.
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, General.TipoTransaccion.ActualizarOperacion, "DESAPROBACIÓN DE PEDIDO", t) Then
                        cmd.CommandTimeout = 100000000
                        ' The commit happens only when exactly one row matched; zero or several
                        ' matches skip the commit and the post-processing, and the result stays
                        ' False.
                        If (db.ExecuteNonQuery(cmd, t) = 1) Then
                            exito = True
                            t.Commit()

                            Dim detCanje_be As Pedidos_BE.DetalleBE
                            Dim Lista_det_canje_be As New List(Of Pedidos_BE.DetalleBE)
                            Dim ped_be As Pedidos_BE
                            ' The header and details are loaded after the commit, outside the
                            ' transaction, and keyed by `idpedido` rather than by the
                            ' IDECOMMERCE/IDORDER pair used in the update.
                            ped_be = Obtener_Cabecera(idpedido)

                            Dim Lista_Det_Canje As DataTable = Listar_Todos_Detalles(idpedido)
                            ped_be.CODIGO_ESTADO = "26"

                            ' Each detail row is copied field by field; DBNull becomes 0 for
                            ' numeric fields, "" for text fields and "N" for flag_titulo, and
                            ' every line gets state "26".
                            For Each item In Lista_Det_Canje.Rows
                                detCanje_be = New Pedidos_BE.DetalleBE
                                detCanje_be.CANTIDAD = IIf(IsDBNull(item("CANTIDAD")), 0, item("CANTIDAD"))

                                detCanje_be.CANTIDAD_ATENDIDA = IIf(IsDBNull(item("CANTIDAD_ATENDIDA")), 0, item("CANTIDAD_ATENDIDA"))
                                detCanje_be.CODIGO_ESTADO = "26"
                                detCanje_be.CODIGO_PRODUCTO = IIf(IsDBNull(item("CODIGO_PRODUCTO")), "", item("CODIGO_PRODUCTO"))
                                detCanje_be.CODIGO_PADRE = IIf(IsDBNull(item("CODIGO_PADRE")), "", item("CODIGO_PADRE"))
                                detCanje_be.DESCUENTO = IIf(IsDBNull(item("DESCUENTO")), 0, item("DESCUENTO"))
                                detCanje_be.FLAG_INAFECTO = IIf(IsDBNull(item("FLAG_INAFECTO")), "", item("FLAG_INAFECTO"))
                                detCanje_be.flag_titulo = IIf(IsDBNull(item("flag_titulo")), "N", item("flag_titulo"))
                                detCanje_be.IDEMPRESA = IIf(IsDBNull(item("IDEMPRESA")), 0, item("IDEMPRESA"))
                                detCanje_be.idoferta = IIf(IsDBNull(item("idoferta")), 0, item("idoferta"))
                                detCanje_be.IMPORTE = IIf(IsDBNull(item("IMPORTE")), 0, item("IMPORTE"))
                                detCanje_be.IMPORTE_IMPUESTO = IIf(IsDBNull(item("IMPORTE_IMPUESTO")), 0, item("IMPORTE_IMPUESTO"))
                                detCanje_be.IMPORTE_NETO = IIf(IsDBNull(item("IMPORTE_NETO")), 0, item("IMPORTE_NETO"))
                                detCanje_be.IMPORTE_TOTAL = IIf(IsDBNull(item("IMPORTE_TOTAL")), 0, item("IMPORTE_TOTAL"))
                                detCanje_be.obs = IIf(IsDBNull(item("obs")), "", item("obs"))
                                detCanje_be.PORCENTAJE_DESCUENTO = IIf(IsDBNull(item("PORCENTAJE_DESCUENTO")), 0, item("PORCENTAJE_DESCUENTO"))
                                detCanje_be.PORCENTAJE_IMPUESTO = IIf(IsDBNull(item("PORCENTAJE_IMPUESTO")), 0, item("PORCENTAJE_IMPUESTO"))
                                detCanje_be.PRECIO_BRUTO = IIf(IsDBNull(item("PRECIO_BRUTO")), 0, item("PRECIO_BRUTO"))
                                detCanje_be.PRECIO_PUBLICO = IIf(IsDBNull(item("PRECIO_PUBLICO")), 0, item("PRECIO_PUBLICO"))
                                detCanje_be.precio_titulo = IIf(IsDBNull(item("precio_titulo")), 0, item("precio_titulo"))
                                detCanje_be.PRECIO_UNITARIO = IIf(IsDBNull(item("PRECIO_UNITARIO")), 0, item("PRECIO_UNITARIO"))
                                detCanje_be.PRECIO_UNITARIO_NC = IIf(IsDBNull(item("PRECIO_UNITARIO_NC")), 0, item("PRECIO_UNITARIO_NC"))
                                detCanje_be.SECUENCIA = IIf(IsDBNull(item("SECUENCIA")), 0, item("SECUENCIA"))
                                detCanje_be.SKU_CLIENTE = IIf(IsDBNull(item("SKU_CLIENTE")), "", item("SKU_CLIENTE"))
                                Lista_det_canje_be.Add(detCanje_be)
                            Next
                            ped_be.Detalles = Lista_det_canje_be
                            ' The rebuilt order leaves through this type-level property rather
                            ' than the return value, so each successful call replaces what the
                            ' previous call stored.
                            BusinessEntities.General.ListaDetMQ_Pedido_Desaprobar = ped_be
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' The rethrow keeps only the message, so callers see a plain Exception without the
            ' original type or stack trace.
            Throw New Exception(ex.Message)
        End Try
        Return exito
    End Function


End Class
