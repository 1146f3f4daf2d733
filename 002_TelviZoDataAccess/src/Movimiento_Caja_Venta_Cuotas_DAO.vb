' Writes a cash movement's installment payment rows into movimiento_cajaventa_cuotas, inside a
' transaction the caller supplies. Nuevo reads the highest stored sequence for the first item's
' bank and account. It then inserts one row for each detail of every item, giving each item its
' own sequence number. Actualiza deletes a movement's rows for one bank account and then calls
' Nuevo with the same transaction, so both steps commit or roll back together.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities
Public Class Movimiento_Caja_Venta_Cuotas_DAO
	''' <summary>
	''' Turns Nothing into an empty string so the parameter is still sent; numbers and dates are
	''' also passed as ANSI strings and rely on the database to convert them.
	''' </summary>
	Private Shared Sub AgregaParametro(ByVal db As Database, ByVal dbCommand As DbCommand, ByVal nombre As String, ByVal valor As String)
		db.AddInParameter(dbCommand, nombre, DbType.AnsiString, If(valor, ""))
	End Sub
	''' <summary>
	''' Returns True when there are no detail rows, including when BE is Nothing; otherwise it
	''' returns True only if the summed affected-row counts equal the number of details inserted.
	''' </summary>
	Public Shared Function Nuevo(ByVal BE As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal Codigo_Movimiento_Caja As Integer, ByVal transaction As DbTransaction) As Boolean
		Dim db As Database = New SqlDatabase(General.Conexion())
		Dim dbCommand As DbCommand
		Dim inserta As Integer = 0
		Dim cuantos As Integer = 0
		Dim filas As Integer = 0
		Dim secuencia_movimientocaja As Integer = 0
		Try
			Dim sSQLMaestro As String = "INSERT INTO movimiento_cajaventa_cuotas (codigo_empresa,codigo_banco,cuenta_banco,secuencia_movimientocaja,cuota,fecha,glosa,codigo_moneda,codigo_movimiento_caja,tipo_cambio,importe,codigo_forma_pagoventa,flag_enviado,importe_total,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@codigo_banco,@cuenta_banco,@secuencia_movimientocaja,@cuota,@fecha,@glosa,@codigo_moneda,@codigo_movimiento_caja,@tipo_cambio,@importe,@codigo_forma_pagoventa,'N',@importe_total,@fecha_creacion,@usuario_creacion,@maquina_creacion)"
			If Not IsNothing(BE) Then
				For Each ii As Movimiento_Caja_Venta_Cuotas_BE In BE
					' The lookup runs only for the first item and uses that item's bank and
					' account; later items add their position to that base. Example: if the stored
					' maximum is 7, three items get 8, 9 and 10, even when their banks differ.
					If filas = 0 Then
						Dim sql As String = "SELECT TOP 1 secuencia_movimientocaja FROM movimiento_cajaventa_cuotas WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa ORDER BY secuencia_movimientocaja DESC"
						dbCommand = db.GetSqlStringCommand(sql)
						dbCommand.CommandTimeout = 100000000
						AgregaParametro(db, dbCommand, "@codigo_banco", ii.Codigo_Banco)
						AgregaParametro(db, dbCommand, "@cuenta_banco", ii.Cuenta_Banco)
						AgregaParametro(db, dbCommand, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
						' Reading inside the transaction lets the query see rows inserted earlier
						' in the same transaction; TOP 1 means the loop body runs at most once,
						' and an empty result starts the sequence at 1.
						Using reader As DbDataReader = db.ExecuteReader(dbCommand, transaction)
							If reader.HasRows Then
								While (reader.Read())
									secuencia_movimientocaja = CInt(reader("secuencia_movimientocaja") + 1)
								End While
							Else
								secuencia_movimientocaja = 1
							End If
						End Using
						dbCommand.Dispose()
						sql = ""
					End If
					' All details of one item share its sequence number and Importe_Total and are
					' told apart by cuota; an item with no details inserts nothing but still
					' advances filas.
					For Each det As Movimiento_Caja_Venta_Cuotas_BE.DetalleBE In ii.Detalles
						cuantos += 1

						dbCommand = db.GetSqlStringCommand(sSQLMaestro)
						dbCommand.CommandTimeout = 100000000
						AgregaParametro(db, dbCommand, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
						AgregaParametro(db, dbCommand, "@codigo_banco", ii.Codigo_Banco)
						AgregaParametro(db, dbCommand, "@cuenta_banco", ii.Cuenta_Banco)
						AgregaParametro(db, dbCommand, "@secuencia_movimientocaja", CStr(secuencia_movimientocaja + filas))
						AgregaParametro(db, dbCommand, "@cuota", CStr(det.Cuota))
						AgregaParametro(db, dbCommand, "@fecha", Definiciones.MiFecha(det.Fecha.Date))
						AgregaParametro(db, dbCommand, "@glosa", det.Glosa)
						AgregaParametro(db, dbCommand, "@codigo_moneda", det.Codigo_Moneda)
						AgregaParametro(db, dbCommand, "@codigo_movimiento_caja", CStr(Codigo_Movimiento_Caja))
						AgregaParametro(db, dbCommand, "@tipo_cambio", CStr(det.Tipo_Cambio))
						AgregaParametro(db, dbCommand, "@importe", CStr(det.Importe))
						AgregaParametro(db, dbCommand, "@codigo_forma_pagoventa", det.Codigo_Forma_PagoVenta)
						AgregaParametro(db, dbCommand, "@importe_total", CStr(ii.Importe_Total))
						AgregaParametro(db, dbCommand, "@fecha_creacion", Definiciones.MiFecha(Now))
						AgregaParametro(db, dbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
						AgregaParametro(db, dbCommand, "@maquina_creacion", Definiciones.Maquina())
						inserta += db.ExecuteNonQuery(dbCommand, transaction)
						dbCommand.Dispose()
					Next
					filas = filas + 1
				Next
			End If
			If cuantos = 0 Then
				Return True
			End If
			Return inserta = cuantos
		Catch ex As Exception
			' Only the message is carried over, so callers receive a plain Exception without the
			' original type or stack trace.
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Deletion is scoped by bank, account, company and movement code from these parameters, while
	''' the re-insert takes bank and account from each item in BE.
	''' </summary>
	Public Shared Function Actualiza(ByVal BE As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal transaction As DbTransaction) As Boolean
		Dim db As Database = New SqlDatabase(General.Conexion())
		Dim dbCommand As DbCommand
		Dim sSQL As String = ""
		Try
			sSQL = "DELETE FROM movimiento_cajaventa_cuotas WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_empresa=@codigo_empresa AND codigo_movimiento_caja=@codigo_movimiento_caja "
			dbCommand = db.GetSqlStringCommand(sSQL)
			dbCommand.CommandTimeout = 100000000
			AgregaParametro(db, dbCommand, "@codigo_banco", Codigo_Banco)
			AgregaParametro(db, dbCommand, "@cuenta_banco", Cuenta_Banco)
			AgregaParametro(db, dbCommand, "@codigo_empresa", System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
			AgregaParametro(db, dbCommand, "@codigo_movimiento_caja", CStr(Codigo_Movimiento_Caja))
			' The deleted row count is not checked, so a movement with no existing rows simply
			' proceeds to the insert.
			db.ExecuteNonQuery(dbCommand, transaction)
			' Because the deletion happens first, Nuevo's maximum-sequence lookup no longer sees
			' the removed rows and may reuse their numbers.
			Return Nuevo(BE, Codigo_Movimiento_Caja, transaction)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
End Class
