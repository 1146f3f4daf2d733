Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Shared data-access methods for reposiciones_plantilla_curvas rows; each call builds its own
''' SqlDatabase from General.Conexion and opens its own connection.
''' </summary>
Public Class ReposicionesPlantillaCurvas_DAO
	''' <summary>
	''' Filtro is appended verbatim after WHERE, so it must be a SQL predicate over the aliases a to
	''' d; an empty string (or Nothing, which VB compares equal to "") returns every row.
	''' </summary>
	Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
		' Left joins keep curve rows whose brand, line or size has no match, leaving marca, linea
		' or talla null for them.
		Dim query As String = "select a.idcurva, a.idmarca, b.marca, a.idlinea, c.linea, a.idtalla, d.item as talla, a.cantidad from reposiciones_plantilla_curvas a left join m_marcas b on a.idmarca = b.codigo_marca left join familia_lineas c on a.idlinea = c.idlinea left join caracteristicas_items d on a.idtalla = d.iditem"
		If Filtro <> "" Then
			query += " WHERE " + Filtro
		End If

		Dim db As New SqlDatabase(General.Conexion)
		Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(query)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			' Any failure surfaces as a plain Exception carrying only the original message.
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Assigns the next idcurva itself, ignoring BE.IdCurva, and inserts within one transaction;
	''' True means exactly one row was written and committed.
	''' </summary>
	Public Shared Function Nuevo(ByVal BE As ReposicionesPlantillaCurvas_BE) As Boolean
		Dim db As New SqlDatabase(General.Conexion)
		Dim dbCommand As System.Data.Common.DbCommand
		Dim query As String = ""

		Dim id As Integer
		Try
			Using cn As System.Data.Common.DbConnection = db.CreateConnection()
				cn.Open()
				Dim tr = cn.BeginTransaction
				Try

					' The updlock and holdlock hints keep the range locked until commit, so
					' concurrent calls cannot read the same maximum; an empty table yields 0+1 =
					' 1, and a maximum of 7 yields 8.
					query = "select isnull(max(idcurva),0)+1 from reposiciones_plantilla_curvas with (updlock, holdlock)"
					dbCommand = db.GetSqlStringCommand(query)
					dbCommand.CommandTimeout = 100000000
					' The scalar comes back as an Object and is converted implicitly to Integer.
					id = db.ExecuteScalar(dbCommand, tr)
					dbCommand.Dispose()

					query = "INSERT INTO reposiciones_plantilla_curvas (idcurva,idmarca,idlinea,idtalla,cantidad) VALUES (@idcurva,@idmarca,@idlinea,@idtalla,@cantidad)"
					dbCommand = db.GetSqlStringCommand(query)
					db.AddInParameter(dbCommand, "@idcurva", DbType.Int32, id)
					db.AddInParameter(dbCommand, "@idmarca", DbType.Int32, BE.IdMarca)
					db.AddInParameter(dbCommand, "@idlinea", DbType.Int32, BE.IdLinea)
					db.AddInParameter(dbCommand, "@idtalla", DbType.Int32, BE.IdTalla)
					db.AddInParameter(dbCommand, "@cantidad", DbType.Int32, BE.Cantidad)
					dbCommand.CommandTimeout = 100000000
					' Any affected-row count other than 1 rolls the insert back and returns False
					' instead of throwing.
					If (db.ExecuteNonQuery(dbCommand, tr) = 1) Then
						tr.Commit()
						Return True
					Else
						tr.Rollback()
						Return False
					End If
				Catch ex As Exception
					' Any error during the id lookup or the insert undoes both steps before
					' rethrowing.
					tr.Rollback()
					Throw New Exception(ex.Message)
				End Try
			End Using
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Looks up one curve by id and maps only the key columns; the joined marca, linea and item
	''' names are read but not copied to the entity.
	''' </summary>
	Public Shared Function Obtener(ByVal idcurva As Integer) As ReposicionesPlantillaCurvas_BE
		Dim db As New SqlDatabase(General.Conexion)
		Dim query As String = "select a.idcurva, a.idmarca, b.marca, a.idlinea, c.linea, a.idtalla, d.item, a.cantidad from reposiciones_plantilla_curvas a left join m_marcas b on a.idmarca = b.codigo_marca left join familia_lineas c on a.idlinea = c.idlinea left join caracteristicas_items d on a.idtalla = d.iditem where a.idcurva = @idcurva"
		Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(query)
		db.AddInParameter(dbCommand, "@idcurva", DbType.Int32, idcurva)
		Dim _Entidad As New ReposicionesPlantillaCurvas_BE
		Try
			dbCommand.CommandTimeout = 100000000
			Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
				If dr.HasRows Then
					' If several rows matched, the last one read would overwrite the earlier
					' values.
					While dr.Read
						_Entidad.IdCurva = idcurva
						' Null columns map to 0; IIf evaluates both branches, which is harmless
						' here because reading a DBNull item does not throw.
						_Entidad.IdMarca = IIf(IsDBNull(dr.Item("idmarca")), 0, dr.Item("idmarca"))
						_Entidad.IdLinea = IIf(IsDBNull(dr.Item("idlinea")), 0, dr.Item("idlinea"))
						_Entidad.IdTalla = IIf(IsDBNull(dr.Item("idtalla")), 0, dr.Item("idtalla"))
						_Entidad.Cantidad = IIf(IsDBNull(dr.Item("cantidad")), 0, dr.Item("cantidad"))
					End While
				End If
				' A missing id still returns a new entity with default values rather than Nothing.
				Return _Entidad
			End Using
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Overwrites all four data columns of the row identified by BE.IdCurva inside a transaction.
	''' </summary>
	Public Shared Function Actualiza(ByVal BE As ReposicionesPlantillaCurvas_BE) As Boolean
		Dim dbCommand As System.Data.Common.DbCommand
		Dim query As String = ""
		Dim db As New SqlDatabase(General.Conexion)
		Try
			Using cn As System.Data.Common.DbConnection = db.CreateConnection()
				cn.Open()
				Dim tr = cn.BeginTransaction
				Try
					query = "UPDATE reposiciones_plantilla_curvas SET idmarca=@idmarca,idlinea=@idlinea,idtalla=@idtalla,cantidad=@cantidad WHERE idcurva=@idcurva"
					dbCommand = db.GetSqlStringCommand(query)
					db.AddInParameter(dbCommand, "@idmarca", DbType.Int32, BE.IdMarca)
					db.AddInParameter(dbCommand, "@idlinea", DbType.Int32, BE.IdLinea)
					db.AddInParameter(dbCommand, "@idtalla", DbType.Int32, BE.IdTalla)
					db.AddInParameter(dbCommand, "@cantidad", DbType.Int32, BE.Cantidad)
					db.AddInParameter(dbCommand, "@idcurva", DbType.Int32, BE.IdCurva)
					dbCommand.CommandTimeout = 100000000
					' For example, an idcurva with no row updates 0 rows, so the transaction is
					' rolled back and False is returned.
					If (db.ExecuteNonQuery(dbCommand, tr) = 1) Then
						tr.Commit()
						Return True
					Else
						tr.Rollback()
						Return False
					End If
				Catch ex As Exception
					tr.Rollback()
					Throw New Exception(ex.Message)
				End Try
			End Using
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
End Class
