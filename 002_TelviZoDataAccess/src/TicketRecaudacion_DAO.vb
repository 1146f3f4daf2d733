Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration


''' <summary>
''' Data access for the TICKET_RECAUDACION tables through an Enterprise Library SqlDatabase built
''' from BusinessEntities.General.Conexion. The two insert methods write a header and its detail
''' lines inside one transaction. The other methods run single statements without a transaction, and
''' each wraps any error in a new Exception that carries only the message.
''' </summary>
Public Class TicketRecaudacion_DAO

	''' <summary>
	''' Returns the new IDTICKET when the header and all details are committed, or 0 when any step
	''' fails and the transaction is rolled back. Exceptions are rethrown as new Exception objects,
	''' so the caller sees the message but not the original type or stack trace.
	''' </summary>
	Public Function nuevo(ByVal BE As BusinessEntities.TicketRecaudacion_BE) As Integer
		Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
		Dim sql As String = ""
		Dim dbCommand As DbCommand
		Dim ultimo As Integer

		ultimo = 0

		Try
			Using conexion As DbConnection = db.CreateConnection()
				conexion.Open()
				' Every command below passes objtrans, so all of them run on this connection and
				' commit or roll back together.
				Dim objtrans As DbTransaction = conexion.BeginTransaction()
				Try

					' UPDLOCK with HOLDLOCK keeps the read locks until the transaction ends, so a
					' concurrent caller running the same SELECT waits here. An empty table yields
					' 1, and a current max of 41 yields 42.
					sql = "SELECT isnull(max(idticket),0)+1 as ticket from TICKET_RECAUDACION_CABECERA WITH (UPDLOCK, HOLDLOCK)"
					dbCommand = db.GetSqlStringCommand(sql)
					dbCommand.CommandTimeout = 100000000
					ultimo = db.ExecuteScalar(dbCommand, objtrans)
					dbCommand.Dispose()

					' The entity gets the number before anything is inserted and keeps it even
					' after a rollback, so callers must check the return value rather than
					' BE.IDTICKET.
					BE.IDTICKET = ultimo

					'CABECERA
					sql = ""
					' Only EAN, CODIGO_ESTADO and TIPO are sent as parameters; the numeric fields
					' are concatenated as text, and FECHA comes from the server clock through
					' getdate().
					sql = "insert into ticket_recaudacion_cabecera (IDTICKET,IDSUCURSAL,IDVENDEDOR,IDPERSONA,FECHA,IMPORTE,EAN,CODIGO_ESTADO,TIPO)	" & _
						"  values(" & ultimo & "," & BE.IDSUCURSAL & "," & BE.IDVENDEDOR & "," & BE.IDPERSONA & ",getdate()," & BE.IMPORTE & ",@EAN,@CODIGO_ESTADO,@TIPO)"

					dbCommand = db.GetSqlStringCommand(sql)
					' A Nothing property is sent as an empty string, so these columns receive ''
					' rather than NULL.
					db.AddInParameter(dbCommand, "@EAN", DbType.String, If(BE.EAN, ""))
					db.AddInParameter(dbCommand, "@CODIGO_ESTADO", DbType.String, If(BE.CODIGO_ESTADO, ""))
					db.AddInParameter(dbCommand, "@TIPO", DbType.String, If(BE.TIPO, ""))
					dbCommand.CommandTimeout = 100000000

					Dim respuesta As Boolean

					' Exactly one affected row counts as success; any other count skips the
					' details and rolls back.
					respuesta = db.ExecuteNonQuery(dbCommand, objtrans) = 1

					'DETALLE
					If respuesta Then

						sql = ""

						Dim indice As Integer = 0
						' Numbering each parameter name keeps the names unique within the batch;
						' for example, the second line uses @CODIGO_PRODUCTO2 and
						' @GLOSA_DESCUENTO2.
						Dim parametros As New List(Of KeyValuePair(Of String, String))

						For Each deta As BusinessEntities.TicketRecaudacion_BE.DetalleBE In BE.detalles
							indice += 1
							' All detail INSERTs are appended into a single batch and sent with
							' one ExecuteNonQuery, instead of one round trip per line.
							sql = sql & "insert into ticket_recaudacion_detalle (IDTICKET,CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORC_DSCTO1,PORC_DSCTO2,IMPORTE_TOTAL,GLOSA_DESCUENTO,CANTIDAD_REGALO)" & _
							" values(" & ultimo & ",@CODIGO_PRODUCTO" & indice & "," & deta.CANTIDAD & "," & deta.PRECIO_UNITARIO & "	 ," & deta.PORC_DSCTO1 & "	 ," & deta.PORC_DSCTO2 & "	 ," & deta.IMPORTE_TOTAL & "	 ,@GLOSA_DESCUENTO" & indice & "," & deta.CANTIDAD_REGALO & "	 )"
							parametros.Add(New KeyValuePair(Of String, String)("@CODIGO_PRODUCTO" & indice, deta.CODIGO_PRODUCTO))
							parametros.Add(New KeyValuePair(Of String, String)("@GLOSA_DESCUENTO" & indice, deta.GLOSA_DESCUENTO))

						Next

						' In VB a Nothing string compares equal to "", so an empty detalles list
						' lands in the Else branch and the header is rolled back. A ticket is
						' never committed without detail lines.
						If sql <> Nothing Then
							dbCommand = db.GetSqlStringCommand(sql)
							For Each parametro As KeyValuePair(Of String, String) In parametros
								db.AddInParameter(dbCommand, parametro.Key, DbType.String, If(parametro.Value, ""))
							Next
							dbCommand.CommandTimeout = 100000000

							' The count is the total for the whole batch, and the check only
							' requires at least one row. With three details the expected count is
							' 3, but any count from 1 upward commits.
							respuesta = db.ExecuteNonQuery(dbCommand, objtrans) >= 1

							If respuesta Then
								objtrans.Commit()
							Else
								ultimo = 0
								objtrans.Rollback()
							End If

						Else
							ultimo = 0
							objtrans.Rollback()
						End If

					Else
						ultimo = 0
						objtrans.Rollback()
					End If

				Catch ex As Exception
					' The rollback runs before rethrowing; leaving the Using block then disposes
					' the connection.
					ultimo = 0
					objtrans.Rollback()
					Throw New Exception(ex.Message)
				End Try
			End Using
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return ultimo
	End Function

	Public Function TraerTodosCabeceraBasico(ByVal todos As Boolean, Optional ByVal filtro As String = "") As DataTable
		Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

		Dim strSQL As String = "SELECT A.IDTICKET, A.IDSUCURSAL, B.PERSONA, A.IMPORTE, A.IDPERSONA, A.IDVENDEDOR, A.FECHA " & _
								"FROM TICKET_RECAUDACION_CABECERA A WITH (NOLOCK) INNER JOIN M_PERSONAS B WITH (NOLOCK) ON A.IDPERSONA = B.IDPERSONA " & _
								"WHERE A.IDSUCURSAL = " & ConfigurationManager.AppSettings("idsucursal")

		If Not todos Then strSQL &= " AND A.CODIGO_ESTADO = '03' "

		' filtro is appended verbatim between the WHERE clause and ORDER BY, so it must begin with
		' its own connector, such as " AND ...".
		If filtro <> "" Then strSQL &= filtro

		strSQL &= " ORDER BY A.IDTICKET "

		Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)

		Try
			dbCommand.CommandTimeout = 100000000
			' Only the first table of the returned DataSet is used; an empty result gives a table
			' with columns but no rows.
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

	End Function

	''' <summary>
	''' Returns at most the rows for one person. The INNER JOIN on M_TIPO_IDENTIDAD returns nothing
	''' when the identity type has no match. Contact data comes only from SECUENCIA 1, and missing
	''' text columns become ''.
	''' </summary>
	Public Function TraerPersonaFacturacion(ByVal idpersona As Integer) As DataTable
		Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
		Dim strSQL As String = "SELECT A.PERSONA, A.NUMERO_IDENTIDAD, A.TIPO_IDENTIDAD, ISNULL(A.TELEFONO,'') AS 'TELEFONO', ISNULL(A.DIRECCION,'') AS 'DIRECCION', ISNULL(C.EMAIL1,'') AS 'EMAIL1', ISNULL(B.CODIGO_SUNAT,'') AS 'CODIGO_SUNAT' FROM M_PERSONAS A WITH(NOLOCK) INNER JOIN M_TIPO_IDENTIDAD B WITH (NOLOCK) ON A.TIPO_IDENTIDAD = B.TIPO_IDENTIDAD LEFT JOIN M_PERSONAS_CONTACTO C WITH (NOLOCK) ON A.IDPERSONA = C.IDPERSONA AND C.SECUENCIA = 1 WHERE A.IDPERSONA = " & idpersona
		Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns one row per detail line, combining stored values with many constant columns (zeros,
	''' '' and 'N'). An importe_total of 118 gives importe_subtotal 100 and importe_impuesto 18.
	''' Stock comes from the warehouse tied to the ticket's branch in M_SUCURSALES. Because all
	''' joins are LEFT, a missing product or stock row yields the ISNULL defaults instead of
	''' dropping the line. codigo_producto appears twice in the select list.
	''' </summary>
	Public Function TraerTodosDetalleVenta(ByVal idticket As Integer) As DataTable

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim strSQL As String = "SELECT 0 AS codigo_detalle,a.codigo_producto,ISNULL(b.producto,'') AS producto,ISNULL(b.flag_inafecto,'N') AS flag_inafecto,ISNULL(b.flag_donacion,'N') AS flag_donacion,IsNull(b.flag_dscto,'S') As flag_dscto,IsNull(b.flag_icbper,'N') As flag_icbper,a.cantidad, a.precio_unitario,porc_descuento=0.0,porc_descuento_back=0.0, a.importe_total/1.18 as importe_subtotal, (a.importe_total/1.18)*0.18 as importe_impuesto,a.importe_total,ISNULL(b.flag_no_kardex,'N') AS flag_no_kardex, codigo_unimed = isnull(( SELECT CODIGO_UNIMED FROM PRODUCTOS WITH (NOLOCK) WHERE CODIGO_PRODUCTO = A.CODIGO_PRODUCTO),''),0.0 AS total_afecto,0.0 AS total_inafecto, codigo_unimed_sunat = isnull(( SELECT CODIGO_SUNAT FROM M_UNIDADMEDIDA WITH (NOLOCK) WHERE CODIGO_UNIMED IN ( SELECT CODIGO_UNIMED FROM PRODUCTOS WITH (NOLOCK) WHERE CODIGO_PRODUCTO = A.CODIGO_PRODUCTO)),''), ISNULL(A.cantidad_regalo,0) AS cantidad_regalo, precio_unitario_real = a.precio_unitario,porc_descuento_real=0, ISNULL(d.stock_fecha,0.0) AS stock_fecha,ISNULL(d.stock_fecha,0.0) AS stock,0 AS codigo_ubicacion, ISNULL(a.codigo_producto,'') AS codigo_producto, a.glosa_descuento AS glosa_descuento, 'N' as flag_dscto_preferencial, TRC.idpersona, TRC.idvendedor ,idliquidacion=0,porc_descuento1=porc_dscto1, descuento1=porc_dscto1, porc_descuento2=porc_dscto2, descuento2=porc_dscto2,glosa_descuento1='' ,idcategoria=0, TemporadaIdItem =0,TipoCompraIdItem =0 ,idlinea =0 ,codigo_padre = '',codigo_marca =0, costo_unitario=0, costo_unitariod=0, costo_movimiento=0, costo_movimientod=0, idmotor=0, idmotor2 = 0 ,Precio=a.precio_unitario, [En Oferta]='', Oferta=0.00, Dscto=0.00, PrecioEditado='0', ImporteDscto=0.00, flag_consignacion='N', isnull(fs.idclase_sunat,'') as codigoGS1 FROM ticket_recaudacion_detalle a with (nolock) " & _
                                "LEFT JOIN productos b with (nolock)  ON a.codigo_producto=b.codigo_producto" & _
                                " LEFT JOIN TICKET_RECAUDACION_CABECERA TRC WITH (NOLOCK) ON A.IDTICKET = TRC.IDTICKET" & _
                                " LEFT JOIN M_SUCURSALES C WITH (NOLOCK) ON TRC.IDSUCURSAL = C.IDSUCURSAL" & _
                                " LEFT JOIN almacenes_saldos d with (nolock)  ON C.idalmacen=d.idalmacen AND a.codigo_producto=d.codigo_producto" & _
                                " left join FAMILIA_SUBLINEAS fs With(NoLock) on fs.IDCATEGORIA = b.IDCATEGORIA and fs.IDLINEA = b.IDLINEA and fs.IDSUBLINEA = b.IDSUBLINEA" & _
                                " WHERE a.idticket=" & idticket

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try

	End Function

	''' <summary>
	''' Stores the four values and sets CODIGO_ESTADO to '12' without a transaction. The numbers are
	''' written as quoted literals, and SQL Server converts them to the column types. The method
	''' returns 1 only when exactly one row changed and 0 when no ticket matched.
	''' </summary>
	Public Function actualizar(ByVal idticket As Integer, ByVal nro_trx As Integer, ByVal nro_caja As Integer, ByVal idtransaccion As Integer) As Integer

		Dim sql As String = "UPDATE TICKET_RECAUDACION_CABECERA SET NRO_TRX='" & nro_trx & "',NRO_CAJA='" & nro_caja & "',IDTRANSACCION='" & idtransaccion & "',CODIGO_ESTADO = '12' " & _
		" WHERE IDTICKET='" & idticket & "'"

		Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
		Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)

		Dim MySqlExec As Boolean = False

		Try
			dbCommand.CommandTimeout = 100000000
			If db.ExecuteNonQuery(dbCommand) = 1 Then
				MySqlExec = True
			End If
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		Return If(MySqlExec, 1, 0)

	End Function


	''' <summary>
	''' Follows the same transaction, locking and return rules as nuevo. The differences are that
	''' the header also stores IDTRANSACCION as a quoted literal, and the detail rows omit
	''' GLOSA_DESCUENTO and CANTIDAD_REGALO.
	''' </summary>
	Public Function nuevoReversa(ByVal BE As BusinessEntities.TicketRecaudacion_BE) As Integer
		Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
		Dim sql As String = ""
		Dim dbCommand As DbCommand
		Dim ultimo As Integer

		ultimo = 0

		Try
			Using conexion As DbConnection = db.CreateConnection()
				conexion.Open()
				Dim objtrans As DbTransaction = conexion.BeginTransaction()
				Try

					sql = "SELECT isnull(max(idticket),0)+1 as ticket from TICKET_RECAUDACION_CABECERA WITH (UPDLOCK, HOLDLOCK)"
					dbCommand = db.GetSqlStringCommand(sql)
					dbCommand.CommandTimeout = 100000000
					ultimo = db.ExecuteScalar(dbCommand, objtrans)
					dbCommand.Dispose()

					BE.IDTICKET = ultimo

					'CABECERA
					sql = ""
					sql = "insert into ticket_recaudacion_cabecera (IDTICKET,IDSUCURSAL,IDVENDEDOR,IDPERSONA,FECHA,IMPORTE,EAN,CODIGO_ESTADO,TIPO,IDTRANSACCION)	" & _
						"  values(" & ultimo & "," & BE.IDSUCURSAL & "," & BE.IDVENDEDOR & "," & BE.IDPERSONA & ",getdate()," & BE.IMPORTE & ",@EAN,@CODIGO_ESTADO,@TIPO,'" & BE.IDTRANSACCION & "')"

					dbCommand = db.GetSqlStringCommand(sql)
					db.AddInParameter(dbCommand, "@EAN", DbType.String, If(BE.EAN, ""))
					db.AddInParameter(dbCommand, "@CODIGO_ESTADO", DbType.String, If(BE.CODIGO_ESTADO, ""))
					db.AddInParameter(dbCommand, "@TIPO", DbType.String, If(BE.TIPO, ""))
					dbCommand.CommandTimeout = 100000000

					Dim respuesta As Boolean

					respuesta = db.ExecuteNonQuery(dbCommand, objtrans) = 1

					'DETALLE
					If respuesta Then

						sql = ""

						Dim indice As Integer = 0
						Dim parametros As New List(Of KeyValuePair(Of String, String))

						For Each deta As BusinessEntities.TicketRecaudacion_BE.DetalleBE In BE.detalles
							indice += 1
							' Only the product code is parameterized here, so parametros holds one
							' entry per line; for example, three details give @CODIGO_PRODUCTO1
							' through @CODIGO_PRODUCTO3.
							sql = sql & "insert into ticket_recaudacion_detalle (IDTICKET,CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORC_DSCTO1,PORC_DSCTO2,IMPORTE_TOTAL)" & _
								" values(" & ultimo & ",@CODIGO_PRODUCTO" & indice & "," & deta.CANTIDAD & "," & deta.PRECIO_UNITARIO & "	 ," & deta.PORC_DSCTO1 & "	 ," & deta.PORC_DSCTO2 & "	 ," & deta.IMPORTE_TOTAL & "	 )"
							parametros.Add(New KeyValuePair(Of String, String)("@CODIGO_PRODUCTO" & indice, deta.CODIGO_PRODUCTO))

						Next

						' As in nuevo, an empty detalles list rolls back the header and returns 0.
						If sql <> Nothing Then
							dbCommand = db.GetSqlStringCommand(sql)
							For Each parametro As KeyValuePair(Of String, String) In parametros
								db.AddInParameter(dbCommand, parametro.Key, DbType.String, If(parametro.Value, ""))
							Next
							dbCommand.CommandTimeout = 100000000

							' Any positive total row count for the batch commits the reversal.
							respuesta = db.ExecuteNonQuery(dbCommand, objtrans) >= 1

							If respuesta Then
								objtrans.Commit()
							Else
								ultimo = 0
								objtrans.Rollback()
							End If

						Else
							ultimo = 0
							objtrans.Rollback()
						End If

					Else
						ultimo = 0
						objtrans.Rollback()
					End If

				Catch ex As Exception
					ultimo = 0
					objtrans.Rollback()
					Throw New Exception(ex.Message)
				End Try
			End Using
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
		' Returns 0 after any rollback path; thrown errors leave the method before reaching this
		' line.
		Return ultimo
	End Function


End Class
