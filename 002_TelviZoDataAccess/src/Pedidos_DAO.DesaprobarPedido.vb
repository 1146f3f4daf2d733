' Marks a pedido as disapproved inside one transaction by first recording an audit header and
' movement, then updating the header's state, rejection note and approval flag. Only when exactly
' one row changes does it commit, reload the pedido with its detail lines (all stamped with state
' 26) and publish it through a shared field on General. It returns True only on that path, and any
' exception is rethrown carrying just its message.
Imports System.Data
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Pedidos_DAO

	Public Function desaprobarPedido(ByVal idpedido As Integer, ByVal idAuditoria As Integer, ByVal Msg As String) As Boolean

		' The note travels as the @Msg parameter, while the integer id is concatenated straight
		' into the statement text.
		Dim sql As String = "update pedido_Cabecera set codigo_estado = '26',OBS_RECHAZADO=@Msg , flag_aprobado='N' where idpedido=" & idpedido
		Dim db = New SqlDatabase(General.Conexion())
		Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
		' A Nothing message is stored as an empty string.
		db.AddInParameter(dbCommand, "@Msg", DbType.String, If(Msg, ""))
		' Boolean Nothing is False, so every path that skips the successful update returns False.
		Dim retorno As Boolean = Nothing

		Try

			Using cn As DbConnection = db.CreateConnection()

				cn.Open()

				Dim tx As DbTransaction = cn.BeginTransaction()

				' A caller passing 0 gets a fresh audit header for pedido_cabecera inside the same
				' transaction; a result of 0 or less skips all remaining work.
				If (idAuditoria = 0) Then
					idAuditoria = Auditoria_DAO.Nuevo("pedido_cabecera", tx)
				End If

				If idAuditoria > 0 Then

					' If the movement cannot be written, the update never runs.
					Dim retornoAuditoria As Boolean = Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "DESAPROBACIÓN DE PEDIDO", tx)
					If retornoAuditoria Then

						dbCommand.CommandTimeout = 100000000
						' Exactly one row must change; an unknown id yields 0, so nothing is
						' committed and the uncommitted transaction ends with the connection.
						If db.ExecuteNonQuery(dbCommand, tx) = 1 Then

							retorno = True
							tx.Commit()
							
							
							' aqui validar si se suma a caja o no. 10.02.2020 
							
							Dim lista_det As New List(Of Pedidos_BE.DetalleBE)
							' Header and details are read after the commit through separate
							' methods that do not take the transaction.
							Dim pedidoBE As Pedidos_BE = Obtener_Cabecera(idpedido)

							Dim dt As DataTable = Listar_Todos_Detalles(idpedido)
							Dim detalleBE As Pedidos_BE.DetalleBE
							' The in-memory state is set to match the value just written.
							pedidoBE.CODIGO_ESTADO = "26"
							For Each fila In dt.Rows()
								' Null columns become 0 or an empty string, except flag_titulo,
								' which defaults to "N".
								detalleBE = New Pedidos_BE.DetalleBE With {.CANTIDAD = IIf(IsDBNull(fila("CANTIDAD")), 0, fila("CANTIDAD")),
														 .CANTIDAD_ATENDIDA = IIf(IsDBNull(fila("CANTIDAD_ATENDIDA")), 0, fila("CANTIDAD_ATENDIDA")),
														 .CODIGO_ESTADO = "26",
														 .CODIGO_PRODUCTO = IIf(IsDBNull(fila("CODIGO_PRODUCTO")), "", fila("CODIGO_PRODUCTO")),
														 .CODIGO_PADRE = IIf(IsDBNull(fila("CODIGO_PADRE")), "", fila("CODIGO_PADRE")),
														 .DESCUENTO = IIf(IsDBNull(fila("DESCUENTO")), 0, fila("DESCUENTO")),
														 .FLAG_INAFECTO = IIf(IsDBNull(fila("FLAG_INAFECTO")), "", fila("FLAG_INAFECTO")),
														 .flag_titulo = IIf(IsDBNull(fila("flag_titulo")), "N", fila("flag_titulo")),
														 .IDEMPRESA = IIf(IsDBNull(fila("IDEMPRESA")), 0, fila("IDEMPRESA")),
														 .idoferta = IIf(IsDBNull(fila("idoferta")), 0, fila("idoferta")),
														 .IMPORTE = IIf(IsDBNull(fila("IMPORTE")), 0, fila("IMPORTE")),
														 .IMPORTE_IMPUESTO = IIf(IsDBNull(fila("IMPORTE_IMPUESTO")), 0, fila("IMPORTE_IMPUESTO")),
														 .IMPORTE_NETO = IIf(IsDBNull(fila("IMPORTE_NETO")), 0, fila("IMPORTE_NETO")),
														 .IMPORTE_TOTAL = IIf(IsDBNull(fila("IMPORTE_TOTAL")), 0, fila("IMPORTE_TOTAL")),
														 .obs = IIf(IsDBNull(fila("obs")), "", fila("obs")),
														 .PORCENTAJE_DESCUENTO = IIf(IsDBNull(fila("PORCENTAJE_DESCUENTO")), 0, fila("PORCENTAJE_DESCUENTO")),
														 .PORCENTAJE_IMPUESTO = IIf(IsDBNull(fila("PORCENTAJE_IMPUESTO")), 0, fila("PORCENTAJE_IMPUESTO")),
														 .PRECIO_BRUTO = IIf(IsDBNull(fila("PRECIO_BRUTO")), 0, fila("PRECIO_BRUTO")),
														 .PRECIO_PUBLICO = IIf(IsDBNull(fila("PRECIO_PUBLICO")), 0, fila("PRECIO_PUBLICO")),
														 .precio_titulo = IIf(IsDBNull(fila("precio_titulo")), 0, fila("precio_titulo")),
														 .PRECIO_UNITARIO = IIf(IsDBNull(fila("PRECIO_UNITARIO")), 0, fila("PRECIO_UNITARIO")),
														 .PRECIO_UNITARIO_NC = IIf(IsDBNull(fila("PRECIO_UNITARIO_NC")), 0, fila("PRECIO_UNITARIO_NC")),
														 .SECUENCIA = IIf(IsDBNull(fila("SECUENCIA")), 0, fila("SECUENCIA")),
														 .SKU_CLIENTE = IIf(IsDBNull(fila("SKU_CLIENTE")), "", fila("SKU_CLIENTE"))
														 }
								lista_det.Add(detalleBE)
							Next

							pedidoBE.Detalles = lista_det
							' Overwrites whatever pedido was previously held in this shared field.
							TelviZo.BusinessEntities.General.ListaDetMQ_Pedido_Desaprobar = pedidoBE
							' FIN DE AQUI VALIDA QUE SE HACER O NO EN EXTRONES EN CUANTO DESAPROBAR UN PEDIDO (28.01.2020)

						End If

					End If

				End If

			End Using

		Catch ex As Exception

			' Only the message survives; the original exception type and stack trace are lost.
			Throw New Exception(ex.Message)
		End Try
		Return retorno

	End Function

End Class
