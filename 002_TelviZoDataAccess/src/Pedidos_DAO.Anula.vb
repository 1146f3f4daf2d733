' Cancels an order in two phases. Inside one database transaction it makes sure an audit record
' exists, writes a cancellation movement and sets the order header's status code to '05'. Only
' after that commit does it load the header and every detail row, rebuild them as business
' entities marked '05', and assign the result to General.ListaDetMQ_Pedido_Anular. Any failure
' rolls back what is still uncommitted and is rethrown as a new exception carrying only the
' original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class Pedidos_DAO


    ''' <summary>
    ''' Returns True only when exactly one header row is updated and committed. It returns False
    ''' after a rollback when the audit id is not positive, when the movement insert reports
    ''' failure, or when the update touches zero or several rows. Passing IdAuditoria = 0 asks for a
    ''' new audit record; because it is ByVal, the caller's variable keeps its value.
    ''' </summary>
    Public Function Anula(ByVal idpedido As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim Sentencia As String = ""

        Dim dbConnection As DbConnection
        Dim dbTransaction As DbTransaction

        Try
            dbConnection = db.CreateConnection()
            Try
                dbConnection.Open()
                ' The audit inserts and the header update share this transaction, so a rollback
                ' undoes all of them together.
                dbTransaction = dbConnection.BeginTransaction()
                'auditoria
                Try
                    If IdAuditoria = 0 Then
                        ' The new audit record is created on the same transaction, so a later
                        ' rollback also removes it.
                        IdAuditoria = Auditoria_DAO.Nuevo("PEDIDO_CABECERA", dbTransaction)
                    End If
                    ' A negative id passed in, or a non-positive id returned by Nuevo, skips all
                    ' the work and falls through to the rollback below.
                    If IdAuditoria > 0 Then
                        ' The movement is written before the update; if this call returns False,
                        ' the header is never touched.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACIÓN DE PEDIDO", dbTransaction) Then
                            Sentencia = "UPDATE PEDIDO_CABECERA SET " & _
                                "idauditoria=@idauditoria,codigo_estado='05'" & _
                                " WHERE idpedido=@idpedido"

                            dbCommand = db.GetSqlStringCommand(Sentencia)
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, IdAuditoria)
                            db.AddInParameter(dbCommand, "@idpedido", DbType.Int32, idpedido)
                            dbCommand.CommandTimeout = 100000000
                            ' Commits only for exactly one affected row; for example, a
                            ' nonexistent idpedido gives 0 rows, so the method rolls back and
                            ' returns False.
                            If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                                dbTransaction.Commit()
                                '*********# COLA DE EMSAMBLADO ******************************************************************
                                Dim objPed As Pedidos_BE
                                Dim objDetPed As Pedidos_BE.DetalleBE
                                Dim colDet As New List(Of Pedidos_BE.DetalleBE)
                                Dim dt_detalle As DataTable
                                Dim objDetalle As Object
                                ' These reads run after the commit, so any exception from here on
                                ' leaves the cancellation committed but still reaches the caller
                                ' as an exception.
                                objPed = Obtener_Cabecera(idpedido)
                                dt_detalle = Listar_Todos_Detalles(idpedido)
                                ' The status is set in memory rather than taken from the data that
                                ' was read.
                                objPed.CODIGO_ESTADO = "05"
                                ' Each row becomes one DetalleBE. A null numeric column becomes 0,
                                ' a null text column becomes "", and a null flag_titulo becomes
                                ' "N".
                                For Each objDetalle In dt_detalle.Rows
                                    'armando el detalle...
                                    objDetPed = New Pedidos_BE.DetalleBE
                                    objDetPed.CANTIDAD = IIf(IsDBNull(objDetalle("CANTIDAD")) = True, 0, objDetalle("CANTIDAD"))
                                    objDetPed.CANTIDAD_ATENDIDA = IIf(IsDBNull(objDetalle("CANTIDAD_ATENDIDA")) = True, 0, objDetalle("CANTIDAD_ATENDIDA"))
                                    objDetPed.CODIGO_ESTADO = "05"
                                    objDetPed.CODIGO_PRODUCTO = IIf(IsDBNull(objDetalle("CODIGO_PRODUCTO")) = True, "", objDetalle("CODIGO_PRODUCTO"))
                                    objDetPed.CODIGO_PADRE = IIf(IsDBNull(objDetalle("CODIGO_PADRE")) = True, "", objDetalle("CODIGO_PADRE"))
                                    objDetPed.DESCUENTO = IIf(IsDBNull(objDetalle("DESCUENTO")) = True, 0, objDetalle("DESCUENTO"))
                                    objDetPed.FLAG_INAFECTO = IIf(IsDBNull(objDetalle("FLAG_INAFECTO")) = True, "", objDetalle("FLAG_INAFECTO"))
                                    objDetPed.flag_titulo = IIf(IsDBNull(objDetalle("flag_titulo")) = True, "N", objDetalle("flag_titulo"))
                                    objDetPed.IDEMPRESA = IIf(IsDBNull(objDetalle("IDEMPRESA")) = True, 0, objDetalle("IDEMPRESA"))
                                    objDetPed.idoferta = IIf(IsDBNull(objDetalle("idoferta")) = True, 0, objDetalle("idoferta"))
                                    objDetPed.IMPORTE = IIf(IsDBNull(objDetalle("IMPORTE")) = True, 0, objDetalle("IMPORTE"))
                                    objDetPed.IMPORTE_IMPUESTO = IIf(IsDBNull(objDetalle("IMPORTE_IMPUESTO")) = True, 0, objDetalle("IMPORTE_IMPUESTO"))
                                    objDetPed.IMPORTE_NETO = IIf(IsDBNull(objDetalle("IMPORTE_NETO")) = True, 0, objDetalle("IMPORTE_NETO"))
                                    objDetPed.IMPORTE_TOTAL = IIf(IsDBNull(objDetalle("IMPORTE_TOTAL")) = True, 0, objDetalle("IMPORTE_TOTAL"))
                                    objDetPed.obs = IIf(IsDBNull(objDetalle("obs")) = True, "", objDetalle("obs"))
                                    objDetPed.PORCENTAJE_DESCUENTO = IIf(IsDBNull(objDetalle("PORCENTAJE_DESCUENTO")) = True, 0, objDetalle("PORCENTAJE_DESCUENTO"))
                                    objDetPed.PORCENTAJE_IMPUESTO = IIf(IsDBNull(objDetalle("PORCENTAJE_IMPUESTO")) = True, 0, objDetalle("PORCENTAJE_IMPUESTO"))
                                    objDetPed.PRECIO_BRUTO = IIf(IsDBNull(objDetalle("PRECIO_BRUTO")) = True, 0, objDetalle("PRECIO_BRUTO"))
                                    objDetPed.PRECIO_PUBLICO = IIf(IsDBNull(objDetalle("PRECIO_PUBLICO")) = True, 0, objDetalle("PRECIO_PUBLICO"))
                                    objDetPed.precio_titulo = IIf(IsDBNull(objDetalle("precio_titulo")) = True, 0, objDetalle("precio_titulo"))
                                    objDetPed.PRECIO_UNITARIO = IIf(IsDBNull(objDetalle("PRECIO_UNITARIO")) = True, 0, objDetalle("PRECIO_UNITARIO"))
                                    objDetPed.PRECIO_UNITARIO_NC = IIf(IsDBNull(objDetalle("PRECIO_UNITARIO_NC")) = True, 0, objDetalle("PRECIO_UNITARIO_NC"))
                                    objDetPed.SECUENCIA = IIf(IsDBNull(objDetalle("SECUENCIA")) = True, 0, objDetalle("SECUENCIA"))
                                    objDetPed.SKU_CLIENTE = IIf(IsDBNull(objDetalle("SKU_CLIENTE")) = True, "", objDetalle("SKU_CLIENTE"))

                                    colDet.Add(objDetPed)
                                Next
                                objPed.Detalles = colDet
                                ' Replaces whatever value this shared General property held
                                ' before.
                                General.ListaDetMQ_Pedido_Anular = objPed
                                Return True
                            End If
                        End If
                    End If
                    ' Reached by every path that did not return True.
                    dbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' After Commit or Rollback a SqlTransaction reports no Connection, so this
                    ' check skips a second rollback when the failure happens after the commit.
                    If dbTransaction.Connection IsNot Nothing Then dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            Finally
                ' Disposing closes the connection on success, on a False return and on an
                ' exception alike.
                If dbConnection IsNot Nothing Then dbConnection.Dispose()
            End Try
        Catch ex As Exception
            ' Wraps the error again, keeping only its message; the original exception type and
            ' stack trace are lost.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
