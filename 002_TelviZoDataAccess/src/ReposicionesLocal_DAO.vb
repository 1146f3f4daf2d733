Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.ReposicionesLocal_BE

''' <summary>
''' Data-access class for reposiciones_local records and the tables hanging off them (brands,
''' temporadas, categorias, lineas, routes, quotas). Every Shared method builds its own SqlDatabase
''' from General.Conexion, runs a SQL text command and returns a DataTable, a scalar, an entity or a
''' Boolean. No state is kept between calls. The writing methods open a connection, start a
''' transaction and commit when the main statement reports one affected row. Otherwise they roll
''' back and return False.
''' </summary>
Public Class ReposicionesLocal_DAO

	''' <summary>
	''' Lists locals with names taken from the joined sucursal, persona, almacen, empresa, marca,
	''' canal and price-list tables, plus two computed weekday strings. rol_despacho joins a letter
	''' and a hyphen for each route flag set to 'S', Monday first. With FLAG_LUNES and FLAG_JUEVES
	''' set it is 'L-J-'. It is not wrapped in ISNULL here, so a local with no
	''' REPOSICIONES_LOCAL_RUTAS row gets NULL: under the default setting, adding a NULL subquery
	''' result with + yields NULL.
	''' </summary>
	Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
		' The batch first finds this week's parameter row. @WK takes today's week number. The CTE
		' numbers this year's REPOSICION_PARAMETRO_ROL_PEDIDO rows by idrol_pedido, and the row
		' whose position equals the week gives @IdRolPedido, so in week 10 it is the tenth row of
		' the year. If the year has fewer rows, @IdRolPedido stays NULL, every parameter lookup
		' finds nothing, and the pedido letters collapse to hyphens. The assignment statements
		' return no result set, so Tables(0) is the final select.
		Dim str As String = " DECLARE @WK AS VARCHAR(2), @IdRolPedido AS INT; " &
" SELECT @WK  =DATEPART( wk, GETDATE() ) ; " &
" WITH tempParametroRol AS " &
" ( SELECT *, ROW_NUMBER() OVER(ORDER BY idrol_pedido asc) AS Rowfila  " &
" FROM REPOSICION_PARAMETRO_ROL_PEDIDO 	WITH (NOLOCK) where PERIODO =year(GETDATE()) )  " &
" select @IdRolPedido = IDROL_PEDIDO  from tempParametroRol  where  Rowfila=@WK  " &
" select a.idlocal, a.codigo, a.local, a.flag_corner, a.idsucursal, b.sucursal, a.idpersona, c.persona,  " &
" a.idalmacen, a.cubicaje, d.almacen, a.prioridad, a.curva_minima, a.curva_maxima, a.idempresa, e.empresa,  " &
" (SELECT [dbo].[fnOrder_Cycle] (a.idlocal)) as order_cycle ,c.direccion, c.direccion_entrega, a.abreviado, a.flag_reposicion, a.idcanal, g.canal, a.idpersona_comprador,  " &
" (select persona from m_personas WITH (NOLOCK) where idpersona = idpersona_comprador) as comprador , a.ubicacion,  " &
" case a.ubicacion 	when 'L' then 'Lima' 	when 'P' then 'Provincias' 	else '' end as ubicacions ,	a.idpersona_supervisor,  (select persona from m_personas WITH (NOLOCK) where idpersona = idpersona_supervisor) as supervisor, a.lead_time, a.metros_cuadrados, f.marca  ,  " &
" case forma_venta  	when 1 then 'Salida por Venta' 	when 2 then 'Salida por consignación' 	when 3 then 'Salida por Donación' 	else '' end as forma_venta,	a.codigo_estado, a.flag_cd ,  " &
" (  " &
" (select case FLAG_LUNES     when 'S' then 'L'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_MARTES    when 'S' then 'M'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_MIERCOLES when 'S' then 'MI' + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_JUEVES    when 'S' then 'J'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_VIERNES   when 'S' then 'V'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_SABADO    when 'S' then 'S'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) +  " &
" (select case FLAG_DOMINGO   when 'S' then 'D'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)) as rol_despacho  ,  " &
" (  " &
" (select case FLAG_LUNES when 'S' then ( " &
"		case " &
"		when (SELECT DIA_LUNES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 2 then " &
"			isnull((select CASE DIA_LUNES " &
"							when -1 then 'D' " &
"							when -2 then 'S' " &
"							when -3 then 'V' " &
"							when -4 then 'J' " &
"							when -5 then 'MI'	" &
"							when -6 then 'M' " &
"							when -7 then 'L' " &
"						END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else " &
"			isnull((select CASE DIA_LUNES when -1 then 'D' " &
"							  when -2 then 'S' " &
"									  when -3 then 'V' " &
"									  when -4 then 'J' " &
"									  when -5 then 'MI' " &
"								  when -6 then 'M' End from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido),'') " &
"		end	" &
"	) + '-' ELSE ''  End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) + " &
"   (select  case FLAG_MARTES  when 'S' then ( " &
"		case " &
"		when (SELECT DIA_MARTES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 3 then " &
"			isnull((select CASE DIA_MARTES " &
"							when -2 then 'D' " &
"							when -3 then 'S' " &
"							when -4 then 'V' " &
"							when -5 then 'J' " &
"							when -6 then 'MI'	" &
"							when -7 then 'M' " &
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else  " &
"			isnull((select CASE DIA_MARTES when -1 then 'L'  " &
"										   when -2 then 'D' " &
"										   when -3 then 'S' " &
"										   when -4 then 'V' " &
"										   when -5 then 'J' " &
"										   when -6 then 'MI'End from REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido),'') " &
"		end			) " &
"  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal) + " &
"  (select case FLAG_MIERCOLES when 'S' then ( " &
"		case " &
"		when (SELECT DIA_MIERCOLES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 4 then " &
"			isnull((select CASE DIA_MIERCOLES " &
"							when -3 then 'D' " &
"							when -4 then 'S' " &
"							when -5 then 'V' " &
"							when -6 then 'J' " &
"							when -7 then 'MI'	" &
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else  " &
"		isnull((select CASE DIA_MIERCOLES when -1 then 'M' " &
"						          when -2 then 'L' " &
"						          when -3 then 'D' " &
"						          when -4 then 'S' " &
"						          when -5 then 'V' " &
"						          when -6 then 'J'End from REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido),'') " &
"		end 	) + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)  + " &
" 	  (select case FLAG_JUEVES  when 'S' then ( " &
"		case " &
"		when (SELECT DIA_JUEVES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 5 then " &
"			isnull((select CASE DIA_JUEVES " &
"									when -4 then 'D' " &
"									when -5 then 'S' " &
"									when -6 then 'V' " &
"									when -7 then 'J' " &
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else   " &
"			isnull((select CASE DIA_JUEVES when -1 then 'MI' " &
"										   when -2 then 'M' " &
"										   when -3 then 'L' " &
"										   when -4 then 'D' " &
"										   when -5 then 'S' " &
"										   when -6 then 'V'End from REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido),'') " &
"		end 	)  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)  + " &
"    (select  case FLAG_VIERNES  when 'S' then ( " &
"		case " &
"		when (SELECT DIA_VIERNES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 6 then " &
"			isnull((select CASE DIA_VIERNES  " &
"						  when -5 then 'D' " &
"						  when -6 then 'S' " &
"						  when -7 then 'V' " &
"			END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else       " &
"			isnull((select CASE DIA_VIERNES when -1 then 'J' " &
"							  when -2 then 'MI' " &
"							  when -3 then 'M' " &
"							  when -4 then 'L' " &
"							  when -5 then 'D' " &
"							  when -6 then 'S' End from REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido),'') " &
"		end 	) + '-'  ELSE ''  End  FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)  + " &
"    (select  case FLAG_SABADO  when 'S' then ( " &
"		case " &
"		when (SELECT DIA_SABADO * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido + 1) >= 7 then " &
"			isnull((select CASE DIA_SABADO " &
"									when -6 then 'D'" &
"									when -7 then 'S'" &
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO =@IdRolPedido+1),'') " &
"		else     " &
"			isnull((select CASE DIA_SABADO  when -1 then 'V' " &
"							 when -2 then 'J' " &
"							 when -3 then 'MI'" &
"							 when -4 then 'M' " &
"							 when -5 then 'L' " &
"							 when -6 then 'D' End from REPOSICION_PARAMETRO_ROL_PEDIDO  WITH (NOLOCK) where IDROL_PEDIDO = @IdRolPedido),'') " &
"		end 	) + '-' ELSE '' End  FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)  + " &
"   (select  case FLAG_DOMINGO  when 'S' then 	isnull((select CASE DIA_DOMINGO  when -1 then 'S' " &
"							  when -2 then 'V' " &
"							  when -3 then 'J' " &
"							  when -4 then 'MI'	" &
"							  when -5 then 'M' " &
"							  when -6 then 'L'End from REPOSICION_PARAMETRO_ROL_PEDIDO	WITH (NOLOCK) where IDROL_PEDIDO = @IdRolPedido),'') + '-'  	ELSE ''  End FROM REPOSICIONES_LOCAL_RUTAS WITH (NOLOCK) WHERE IDLOCAL = a.idlocal)) as rol_pedido    ," &
"isnull(h.LISTA,'NO DEFINIDO') as listaprecio " &
" from reposiciones_local a WITH (NOLOCK) " &
" left join m_sucursales b With (nolock) On a.idsucursal = b.idsucursal " &
" left join m_personas c   With (nolock) On a.idpersona = c.idpersona " &
" left join almacenes d	With (nolock) On a.idalmacen = d.idalmacen " &
" left join empresas e	With (nolock) On a.idempresa = e.idempresa " &
" left join m_marcas f     With (nolock) On b.codigo_marca = f.codigo_marca " &
" left join reposiciones_canal g With (nolock) On a.idcanal = g.idcanal " &
" left join LISTA_PRECIOS_CABECERA h WITH (NOLOCK) on b.IDLISTA=h.IDLISTA where 1=1  "

		' Filtro is SQL text, not a parameter. It must be a complete condition written against
		' this query's aliases, for example "a.idempresa = 2". The fixed "where 1=1" lets it be
		' added with a plain " and " without checking for an existing WHERE. An empty string lists
		' every local.
		If Filtro <> "" Then
			str = str & " and  " & Filtro
		End If
		' ORDER BY is appended after the optional filter so that the filter condition always lands
		' inside the WHERE clause.
		str = str & " order by a.codigo"
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			' CommandTimeout is in seconds. This value keeps the provider from cancelling the long
			' correlated query in practice.
			dbCommand.CommandTimeout = 100000000
			' In the returned table, rol_pedido maps each flagged day's DIA_<day> offset to an
			' earlier day's letter. If next week's row (@IdRolPedido + 1) has an offset whose
			' magnitude reaches the day's threshold (2 for Monday up to 7 for Saturday), that row
			' and its table are used; otherwise this week's row is. For example, with Tuesday
			' flagged, next week's DIA_MARTES = -1 (1 < 3) and this week's -2, the result is 'D-'.
			' Sunday reads only this week's row. An offset with no mapping yields just '-'.
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			' The new Exception carries only the original message, with no inner exception.
			' Callers see the database error text but not the original exception type or stack.
			Throw New Exception(ex.Message)
		End Try
	End Function


	''' <summary>
	''' Returns idlocal and local for rows whose FLAG_CD is not 'S', unordered. isnull turns a NULL
	''' flag into '' so those rows stay in. A bare FLAG_CD &lt;&gt; 'S' evaluates to unknown for
	''' NULL and would drop them. Filtro is appended after "AND " as raw SQL over reposiciones_local
	''' columns.
	''' </summary>
	Public Shared Function Listar_Locales(ByVal Filtro As String) As DataTable
		Dim str As String = "select idlocal, local from reposiciones_local where isnull(FLAG_CD,'') <> 'S' "
		If Filtro <> "" Then
			str = str & "AND " & Filtro
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns quota rows with the local's name fetched by a correlated subquery. That name is NULL
	''' when no reposiciones_local row has the quota's idlocal. Filtro may use alias a, for example
	''' "a.idlocal = 7".
	''' </summary>
	Public Shared Function Listar_Todos_Cuotas(ByVal Filtro As String) As DataTable
		Dim str As String = "select a.idcuota, a.fecha, a.importe, a.idlocal, contribucion, (select local from reposiciones_local where idlocal = a.idlocal) as local, a.codigo_moneda from reposiciones_local_cuota a where 1=1 "
		If Filtro <> "" Then
			str = str & "AND " & Filtro
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Returns the items of the caracteristicas whose identificador is 'temporadas'. iditem is
	''' renamed iditem_temporada so the column name matches Listar_Todos_Temporadas2 and the
	''' temporada tables read further down. Filtro is appended after "AND " against
	''' caracteristicas_items.
	''' </summary>
	Public Shared Function Listar_Todos_Temporadas(ByVal Filtro As String) As DataTable
		Dim str As String = "select iditem as iditem_temporada, item from caracteristicas_items with (nolock) where idcaracteristica in ( select idcaracteristica from caracteristicas with (nolock) where identificador = 'temporadas' ) "
		If Filtro <> "" Then
			str = str & "AND " & Filtro
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Returns the distinct item and iditem_temporada pairs present in vw_parametro_surtidos,
	''' ordered by iditem_temporada. The SQL is fixed and its column names match
	''' Listar_Todos_Temporadas.
	''' </summary>
	Public Shared Function Listar_Todos_Temporadas2(ByVal Filtro As String) As DataTable
		Dim str As String = "select distinct item,iditem_temporada from vw_parametro_surtidos order by iditem_temporada"
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Looks up the cantidad of one product in VW_STOCK_MAYORISTA, with the code sent as a
	''' parameter and Nothing sent as "". ExecuteScalar reads the first column of the first row.
	''' With no row it returns Nothing, which CType turns into 0. A NULL cantidad arrives as DBNull,
	''' fails the cast and comes back as the rethrown exception.
	''' </summary>
	Public Shared Function STOCK_MAYORISTA(ByVal CODIGO_PRODUCTO As String) As Integer
		Dim str As String = "select cantidad from VW_STOCK_MAYORISTA where codigo_producto=@codigo_producto"
		Try
			Dim db As Database = New SqlDatabase(General.Conexion)
			Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
			dbCommand.CommandTimeout = 100000000
			db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, If(CODIGO_PRODUCTO, ""))
			Return CType(db.ExecuteScalar(dbCommand), Integer)
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns all categories, or those matching Filtro, which is appended after "AND " as a
	''' condition on familia_categorias.
	''' </summary>
	Public Shared Function Listar_Todos_Categorias(ByVal Filtro As String) As DataTable
		Dim str As String = "SELECT idcategoria, categoria FROM familia_categorias WHERE 1=1 "
		If Filtro <> "" Then
			str = str & "AND " & Filtro
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' filtro is a comma-separated list of idcategoria values pasted inside IN (...). "3,5" returns
	''' the lines of categories 3 and 5 that also exist in FAMILIA_CATEGORIAS, and an empty filtro
	''' returns every line. A malformed list such as "3," makes the SQL invalid, and the error is
	''' rethrown.
	''' </summary>
	Public Shared Function TraerLineasPorCategoria(ByVal filtro As String) As DataTable
		Dim str As String
		If filtro = "" Then
			str = "select idlinea, linea, idcategoria from FAMILIA_LINEAS"
		Else
			str = "select idlinea, linea, idcategoria from FAMILIA_LINEAS where idcategoria in (select idcategoria from FAMILIA_CATEGORIAS where idcategoria in (" & filtro & "))"
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Runs the same query as TraerLineasPorCategoria. It overloads TraerLineasPorLocal(Integer)
	''' further down, so the argument type picks the query: a String list of category ids comes
	''' here, while an Integer idlocal reads reposiciones_local_lineas.
	''' </summary>
	Public Shared Function TraerLineasPorLocal(ByVal filtro As String) As DataTable
		Dim str As String
		If filtro = "" Then
			str = "select idlinea, linea, idcategoria from FAMILIA_LINEAS"
		Else
			str = "select idlinea, linea, idcategoria from FAMILIA_LINEAS where idcategoria in (select idcategoria from FAMILIA_CATEGORIAS where idcategoria in (" & filtro & "))"
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Adds one reposiciones_local_temporadas row in its own transaction. It returns True after
	''' commit when exactly one row was inserted, and otherwise rolls back and returns False.
	''' NuevaCategoria and NuevaLinea follow the same pattern. When Actualiza replaces a local's
	''' brands it deletes these child rows, so they stay missing until re-inserted through these
	''' three methods.
	''' </summary>
	Public Shared Function NuevaTemporada(ByVal BE As ReposicionesLocal_BE.TemporadasBE) As Boolean
		Dim cn As Common.DbConnection
		Dim tr As Common.DbTransaction
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand
		Dim strCommand As String = ""
		Dim resultado As Integer = 0
		Try
			' The connection is created and opened here, and the Finally below disposes it whether
			' the method commits, rolls back or throws. Passing tr to ExecuteNonQuery runs the
			' command on this connection inside the transaction.
			cn = db.CreateConnection
			Try
				cn.Open()
				tr = cn.BeginTransaction
				Try
					' The values are concatenated without quotes, so each must render as a numeric
					' literal. With IdLocal 4, IdItem 12 and CodigoMarca 3 the text ends "VALUES
					' (4, 12, 3 )".
					strCommand = "INSERT INTO reposiciones_local_temporadas (idlocal, iditem, codigo_marca) VALUES (" & _
								BE.IdLocal & ", " & BE.IdItem & ", " & BE.CodigoMarca & " )"
					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					Dim flag As Boolean = False
					' ExecuteNonQuery returns the affected row count, and only a count of exactly
					' 1 is treated as success.
					flag = db.ExecuteNonQuery(dbCommand, tr) = 1
					If flag Then
						tr.Commit()
						Return True
					Else
						tr.Rollback()
						Return False
					End If
				Catch ex As Exception
					' The transaction is rolled back before rethrowing so nothing stays pending
					' when the Finally disposes the connection.
					tr.Rollback()
					Throw New Exception(ex.Message)
				End Try
			Finally
				If Not cn Is Nothing Then cn.Dispose()
			End Try
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Same transaction pattern as NuevaTemporada, inserting a reposiciones_local_categorias row.
	''' idlocal, idcategoria, iditem and codigo_marca are concatenated as unquoted numbers.
	''' </summary>
	Public Shared Function NuevaCategoria(ByVal BE As ReposicionesLocal_BE.CategoriasBE) As Boolean
		Dim cn As Common.DbConnection
		Dim tr As Common.DbTransaction
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand
		Dim strCommand As String = ""
		Dim resultado As Integer = 0
		Try
			cn = db.CreateConnection
			Try
				cn.Open()
				tr = cn.BeginTransaction
				Try
					strCommand = "INSERT INTO reposiciones_local_categorias (idlocal, idcategoria, iditem, codigo_marca) VALUES (" & _
								BE.IdLocal & ", " & BE.IdCategoria & ", " & BE.IdItem & ", " & BE.CodigoMarca & " )"
					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					Dim flag As Boolean = False
					flag = db.ExecuteNonQuery(dbCommand, tr) = 1
					If flag Then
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
			Finally
				If Not cn Is Nothing Then cn.Dispose()
			End Try
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Same transaction pattern, inserting a reposiciones_local_lineas row with seven unquoted
	''' values. These include SafetyStock and OutlineMaxLinea, which are written as they render in
	''' VB string concatenation.
	''' </summary>
	Public Shared Function NuevaLinea(ByVal BE As ReposicionesLocal_BE.LineasBE) As Boolean
		Dim cn As Common.DbConnection
		Dim tr As Common.DbTransaction
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand
		Dim strCommand As String = ""
		Dim resultado As Integer = 0
		Try
			cn = db.CreateConnection
			Try
				cn.Open()
				tr = cn.BeginTransaction
				Try
					strCommand = "INSERT INTO reposiciones_local_lineas (idlocal, idlinea, idcategoria, iditem, codigo_marca, safety_stock, outline_max_linea) VALUES (" & _
								BE.IdLocal & ", " & BE.IdLinea & ", " & BE.IdCategoria & ", " & BE.IdItem & ", " & BE.CodigoMarca & ", " & _
								BE.SafetyStock & ", " & BE.OutlineMaxLinea & " )"
					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					Dim flag As Boolean = False
					flag = db.ExecuteNonQuery(dbCommand, tr) = 1
					If flag Then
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
			Finally
				If Not cn Is Nothing Then cn.Dispose()
			End Try
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Creates a local and its brand rows in one transaction. It allocates the next idlocal,
	''' inserts the reposiciones_local row, then inserts one reposiciones_local_marca row per entry
	''' in BE.marcas. It returns True after commit. It returns False after rollback when the main
	''' insert does not affect exactly one row, and it rethrows on any database error, which undoes
	''' everything.
	''' </summary>
	Public Shared Function Nuevo(ByVal BE As ReposicionesLocal_BE, ByVal lunes As Char, ByVal martes As Char, ByVal miercoles As Char, ByVal jueves As Char, ByVal viernes As Char, ByVal sabado As Char, ByVal domingo As Char) As Boolean
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand
		Dim ID As Integer
		Dim MarcaBE As ReposicionesLocal_BE.MarcasPorLocalBE
		Dim strCommand As String = ""

		Try
			Dim cn As Common.DbConnection = db.CreateConnection
			Try
				cn.Open()
				Dim tr As Common.DbTransaction = cn.BeginTransaction
				Try
					' The id is max(idlocal) + 1, or 1 for an empty table. UPDLOCK with HOLDLOCK
					' keeps the range locked until this transaction ends. A concurrent Nuevo
					' therefore waits here instead of reading the same maximum and inserting a
					' duplicate id.
					strCommand = "select isnull(max(idlocal),0)+1 from reposiciones_local with (updlock, holdlock) "
					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					' ExecuteScalar returns an Object that is implicitly converted to Integer. The
					' command runs on tr so it holds the locks taken above.
					ID = db.ExecuteScalar(dbCommand, tr)
					dbCommand.Dispose()
					' Text fields go in as parameters and the rest is concatenated. With
					' Flag_Corner = "S", idsucursal and idalmacen are written as NULL; with
					' forma_venta = 0, forma_venta is NULL. ID, curva_minima, curva_maxima and
					' idempresa are quoted and converted by SQL Server, while idpersona, cubicaje,
					' idcanal, the two persona ids, lead_time and metros_cuadrados are unquoted
					' numbers.
					strCommand = "INSERT INTO reposiciones_local (idlocal,codigo,local,flag_corner,idsucursal,idpersona,cubicaje,idalmacen,prioridad,curva_minima,curva_maxima,idempresa,abreviado,forma_venta,ROL_PEDIDO,flag_reposicion,idcanal,idpersona_comprador,idpersona_supervisor,ubicacion,lead_time,metros_cuadrados,order_cycle,rol_despacho) VALUES ('" & _
							ID & "',@codigo,@local,@flag_corner," & IIf(BE.Flag_Corner = "S", "NULL", BE.IdSucursal) & "," & BE.IdPersona & "," & _
							BE.Cubicaje & "," & _
							IIf(BE.Flag_Corner = "S", "NULL", BE.IdAlmacen) & ",@prioridad," & "'" & BE.Curva_Minima & "','" & BE.Curva_Maxima & "'," & "'" & BE.IdEmpresa & "'" & ",@abreviado" & "," & IIf(BE.forma_venta = 0, "NULL", BE.forma_venta) & "" & ",@rol_pedido, @flag_reposicion, " & BE.idcanal & ", " & BE.idpersona_comprador & " " & ", " & BE.idpersona_supervisor & ", @ubicacion, " & BE.lead_time & ", " & BE.metros_cuadrados & ", @order_cycle,@rol_despacho) "
					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					' Nothing values are sent as "", so these columns receive empty strings rather
					' than NULL when the entity leaves them unset.
					db.AddInParameter(dbCommand, "@codigo", DbType.String, If(BE.Codigo, ""))
					db.AddInParameter(dbCommand, "@prioridad", DbType.String, If(BE.Prioridad, ""))
					db.AddInParameter(dbCommand, "@local", DbType.String, If(BE.Local, ""))
					db.AddInParameter(dbCommand, "@flag_corner", DbType.String, If(BE.Flag_Corner, ""))
					db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
					db.AddInParameter(dbCommand, "@rol_pedido", DbType.String, If(BE.RolPedido, ""))
					db.AddInParameter(dbCommand, "@flag_reposicion", DbType.String, If(BE.flag_reposicion, ""))
					db.AddInParameter(dbCommand, "@ubicacion", DbType.String, If(BE.ubicacion, ""))
					db.AddInParameter(dbCommand, "@order_cycle", DbType.String, If(BE.order_cycle, ""))
					db.AddInParameter(dbCommand, "@rol_despacho", DbType.String, If(BE.RolDespacho, ""))
					Dim resultado As Boolean = db.ExecuteNonQuery(dbCommand, tr) = 1
					If resultado Then
						Dim strCommand2 As String = ""
						' All brand inserts are built as one batch. Two brands with codes 3 and 7
						' for ID 15 give "insert … values(15,3); insert … values(15,7); ". The
						' batch's row count is not checked; only an exception stops the commit.
						For Each MarcaBE In BE.marcas
							strCommand2 += "insert into reposiciones_local_marca (idlocal,codigo_marca) values(" & ID & "," & MarcaBE.codigo_marca & "); "
						Next
						' With no brands the batch is skipped and the local is committed without
						' any reposiciones_local_marca rows.
						If Not strCommand2 = "" Then
							dbCommand.Dispose()
							dbCommand = db.GetSqlStringCommand(strCommand2)
							dbCommand.CommandTimeout = 100000000
							db.ExecuteNonQuery(dbCommand, tr)
						End If
						' The commit comes after both steps, so a failing brand insert throws,
						' reaches the Catch and rolls back the new local as well.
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
			Finally
				If Not cn Is Nothing Then cn.Dispose()
			End Try
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function


	''' <summary>
	''' Loads one local into a ReposicionesLocal_BE using the same projection as Listar_Todos, with
	''' three differences. order_cycle comes from fnOrder_Cycle2. forma_venta stays numeric instead
	''' of being turned into text. rol_despacho and rol_pedido are wrapped in ISNULL(..., ''), so a
	''' local with no route row gets '' instead of NULL.
	''' </summary>
	Public Shared Function Obtener(ByVal idlocal As Integer) As ReposicionesLocal_BE
		Dim db As Database = New SqlDatabase(General.Conexion)

		' The week-based @IdRolPedido lookup and the weekday letter mapping match Listar_Todos.
		' The idlocal argument is an Integer concatenated into the final WHERE.
		Dim strCommand As String = " DECLARE @WK AS VARCHAR(2), @IdRolPedido AS INT; " & _
" SELECT @WK  =DATEPART( wk, GETDATE() ) ; " & _
" WITH tempParametroRol AS " & _
" ( SELECT *, ROW_NUMBER() OVER(ORDER BY idrol_pedido asc) AS Rowfila  " & _
" FROM REPOSICION_PARAMETRO_ROL_PEDIDO 	where PERIODO =year(GETDATE()) )  " & _
" select @IdRolPedido = IDROL_PEDIDO  from tempParametroRol  where  Rowfila=@WK  " & _
" select a.idlocal, a.codigo, a.local, a.flag_corner, a.idsucursal, b.sucursal, a.idpersona, c.persona,  " & _
" a.idalmacen, a.cubicaje, d.almacen, a.prioridad, a.curva_minima, a.curva_maxima, a.idempresa, e.empresa,  " & _
" (SELECT [dbo].[fnOrder_Cycle2] (a.idlocal)) as order_cycle ,c.direccion, c.direccion_entrega, a.abreviado, a.flag_reposicion, a.idcanal, g.canal, a.idpersona_comprador,  " & _
" (select persona from m_personas where idpersona = idpersona_comprador) as comprador , a.ubicacion,  " & _
" case a.ubicacion 	when 'L' then 'Lima' 	when 'P' then 'Provincias' 	else '' end as ubicacions ,	a.idpersona_supervisor,  (select persona from m_personas where idpersona = idpersona_supervisor) as supervisor, a.lead_time, a.metros_cuadrados, f.marca  ,  " & _
" forma_venta,  	a.codigo_estado, a.flag_cd ,  " & _
" ISNULL( ( " & _
" (select case FLAG_LUNES     when 'S' then 'L'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_MARTES    when 'S' then 'M'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_MIERCOLES when 'S' then 'MI' + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_JUEVES    when 'S' then 'J'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_VIERNES   when 'S' then 'V'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_SABADO    when 'S' then 'S'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) +  " & _
" (select case FLAG_DOMINGO   when 'S' then 'D'  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)) ,'') as rol_despacho  ,  " & _
" ISNULL( ( " & _
" (select case FLAG_LUNES when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_LUNES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 2 then " & _
"			(select CASE DIA_LUNES " & _
"							when -1 then 'D' " & _
"							when -2 then 'S' " & _
"							when -3 then 'V' " & _
"							when -4 then 'J' " & _
"							when -5 then 'MI'	" & _
"							when -6 then 'M' " & _
"							when -7 then 'L' " & _
"						END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else " & _
"			(select CASE DIA_LUNES when -1 then 'D' " & _
"							  when -2 then 'S' " & _
"									  when -3 then 'V' " & _
"									  when -4 then 'J' " & _
"									  when -5 then 'MI' " & _
"								  when -6 then 'M' End from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido) " & _
"		end	" & _
"	) + '-' ELSE ''  End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) + " & _
"   (select  case FLAG_MARTES  when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_MARTES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 3 then " & _
"			(select CASE DIA_MARTES " & _
"							when -2 then 'D' " & _
"							when -3 then 'S' " & _
"							when -4 then 'V' " & _
"							when -5 then 'J' " & _
"							when -6 then 'MI'	" & _
"							when -7 then 'M' " & _
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else  " & _
"			(select CASE DIA_MARTES when -1 then 'L'  " & _
"										   when -2 then 'D' " & _
"										   when -3 then 'S' " & _
"										   when -4 then 'V' " & _
"										   when -5 then 'J' " & _
"										   when -6 then 'MI'End from REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido) " & _
"		end			) " & _
"  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal) + " & _
"  (select case FLAG_MIERCOLES when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_MIERCOLES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 4 then " & _
"			(select CASE DIA_MIERCOLES " & _
"							when -3 then 'D' " & _
"							when -4 then 'S' " & _
"							when -5 then 'V' " & _
"							when -6 then 'J' " & _
"							when -7 then 'MI'	" & _
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else  " & _
" (select CASE DIA_MIERCOLES when -1 then 'M' " & _
"						          when -2 then 'L' " & _
"						          when -3 then 'D' " & _
"						          when -4 then 'S' " & _
"						          when -5 then 'V' " & _
"						          when -6 then 'J'End from REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido) " & _
"		end 	) + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)  + " & _
" 	  (select case FLAG_JUEVES  when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_JUEVES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 5 then " & _
"			(select CASE DIA_JUEVES " & _
"									when -4 then 'D' " & _
"									when -5 then 'S' " & _
"									when -6 then 'V' " & _
"									when -7 then 'J' " & _
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else   " & _
"			(select CASE DIA_JUEVES when -1 then 'MI' " & _
"										   when -2 then 'M' " & _
"										   when -3 then 'L' " & _
"										   when -4 then 'D' " & _
"										   when -5 then 'S' " & _
"										   when -6 then 'V'End from REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido) " & _
"		end 	)  + '-' ELSE '' End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)  + " & _
"    (select  case FLAG_VIERNES  when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_VIERNES * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 6 then " & _
"			(select CASE DIA_VIERNES  " & _
"						  when -5 then 'D' " & _
"						  when -6 then 'S' " & _
"						  when -7 then 'V' " & _
"			END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else       " & _
"			(select CASE DIA_VIERNES when -1 then 'J' " & _
"							  when -2 then 'MI' " & _
"							  when -3 then 'M' " & _
"							  when -4 then 'L' " & _
"							  when -5 then 'D' " & _
"							  when -6 then 'S' End from REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido) " & _
"		end 	) + '-'  ELSE ''  End  FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)  + " & _
"    (select  case FLAG_SABADO  when 'S' then ( " & _
"		case " & _
"		when (SELECT DIA_SABADO * -1 FROM REPOSICION_PARAMETRO_ROL_PEDIDO where IDROL_PEDIDO =@IdRolPedido + 1) >= 7 then " & _
"			(select CASE DIA_SABADO " & _
"									when -6 then 'D'" & _
"									when -7 then 'S'" & _
"							END from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO =@IdRolPedido+1) " & _
"		else     " & _
"			(select CASE DIA_SABADO  when -1 then 'V' " & _
"							 when -2 then 'J' " & _
"							 when -3 then 'MI'" & _
"							 when -4 then 'M' " & _
"							 when -5 then 'L' " & _
"							 when -6 then 'D' End from REPOSICION_PARAMETRO_ROL_PEDIDO  where IDROL_PEDIDO = @IdRolPedido) " & _
"		end 	) + '-' ELSE '' End  FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)  + " & _
"   (select  case FLAG_DOMINGO  when 'S' then 	(select CASE DIA_DOMINGO  when -1 then 'S' " & _
"							  when -2 then 'V' " & _
"							  when -3 then 'J' " & _
"							  when -4 then 'MI'	" & _
"							  when -5 then 'M' " & _
"							  when -6 then 'L'End from REPOSICION_PARAMETRO_ROL_PEDIDO	where IDROL_PEDIDO = @IdRolPedido) + '-'  	ELSE ''  End FROM REPOSICIONES_LOCAL_RUTAS WHERE IDLOCAL = a.idlocal)) , '' ) as rol_pedido      ,isnull(h.LISTA,'NO DEFINIDO') as listaprecio " & _
" from reposiciones_local a " & _
" left join m_sucursales b With (nolock) On a.idsucursal = b.idsucursal " & _
" left join m_personas c   With (nolock) On a.idpersona = c.idpersona " & _
" left join almacenes d	With (nolock) On a.idalmacen = d.idalmacen " & _
" left join empresas e	With (nolock) On a.idempresa = e.idempresa " & _
" left join m_marcas f     With (nolock) On b.codigo_marca = f.codigo_marca " & _
" left join reposiciones_canal g With (nolock) On a.idcanal = g.idcanal  " & _
" left join LISTA_PRECIOS_CABECERA h on b.IDLISTA=h.IDLISTA  " & _
"	     where a.idlocal = '" & idlocal & "'"

		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strCommand)
		' The entity is created before the query runs. An idlocal with no row therefore returns an
		' entity whose properties keep their initial values, not Nothing.
		Dim BE As New ReposicionesLocal_BE
		Try
			dbCommand.CommandTimeout = 100000000
			' If the joins return several rows for the local, the loop overwrites the properties,
			' so the last row read wins.
			Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
				If dr.HasRows Then
					While dr.Read
						BE.IdLocal = idlocal
						' NULL columns fall back to "" for text, 0 for numbers and "N" for
						' flag_corner, so callers never receive DBNull.
						BE.Codigo = IIf(IsDBNull(dr.Item("codigo")) = True, "", dr.Item("codigo"))
						BE.Local = IIf(IsDBNull(dr.Item("local")) = True, "", dr.Item("local"))
						BE.Flag_Corner = IIf(IsDBNull(dr.Item("flag_corner")) = True, "N", dr.Item("flag_corner"))
						BE.IdSucursal = IIf(IsDBNull(dr.Item("idsucursal")) = True, 0, dr.Item("idsucursal"))
						BE.IdPersona = IIf(IsDBNull(dr.Item("idpersona")) = True, 0, dr.Item("idpersona"))
						BE.Cubicaje = IIf(IsDBNull(dr.Item("cubicaje")) = True, 0, dr.Item("cubicaje"))
						BE.IdAlmacen = IIf(IsDBNull(dr.Item("idalmacen")) = True, 0, dr.Item("idalmacen"))
						BE.Prioridad = IIf(IsDBNull(dr.Item("prioridad")) = True, "", dr.Item("prioridad"))
						BE.Curva_Minima = IIf(IsDBNull(dr.Item("curva_minima")) = True, 0, dr.Item("curva_minima"))
						BE.Curva_Maxima = IIf(IsDBNull(dr.Item("curva_maxima")) = True, 0, dr.Item("curva_maxima"))
						BE.IdEmpresa = IIf(IsDBNull(dr.Item("idempresa")) = True, 0, dr.Item("idempresa"))
						BE.Sucursal = IIf(IsDBNull(dr.Item("sucursal")) = True, "", dr.Item("sucursal"))
						BE.Persona = IIf(IsDBNull(dr.Item("persona")) = True, "", dr.Item("persona"))
						BE.Almacen = IIf(IsDBNull(dr.Item("almacen")) = True, "", dr.Item("almacen"))
						BE.Empresa = IIf(IsDBNull(dr.Item("empresa")) = True, "", dr.Item("empresa"))
						BE.Abreviado = IIf(IsDBNull(dr.Item("abreviado")) = True, "", dr.Item("abreviado"))
						BE.forma_venta = IIf(IsDBNull(dr.Item("forma_venta")) = True, 0, dr.Item("forma_venta"))

						' Removes the trailing hyphen, so 'L-J-' becomes 'L-J'. IIf evaluates both
						' branches even when the value is empty, so the inner IIf substitutes "-"
						' for an empty string. That makes Len("-") - 1 = 0, and Substring(0, 0)
						' returns "" instead of failing with a negative length. The query's ISNULL
						' keeps the column from being DBNull.
						BE.RolPedido = IIf(IsDBNull(dr.Item("rol_pedido")) Or dr.Item("rol_pedido") = String.Empty, "", dr.Item("rol_pedido").ToString.Substring(0, Len(IIf(IsDBNull(dr.Item("rol_pedido")) Or dr.Item("rol_pedido") = String.Empty, "-", dr.Item("rol_pedido"))) - 1))

						' Applies the same trailing-hyphen trim and empty-string guard to
						' rol_despacho, so 'L-M-' is stored as 'L-M'.
						BE.RolDespacho = IIf(IsDBNull(dr.Item("rol_despacho")) Or dr.Item("rol_despacho") = String.Empty, "", dr.Item("rol_despacho").ToString.Substring(0, Len(IIf(IsDBNull(dr.Item("rol_pedido")) Or dr.Item("rol_despacho") = String.Empty, "-", dr.Item("rol_despacho"))) - 1))

						BE.flag_reposicion = IIf(IsDBNull(dr.Item("flag_reposicion")) = True, "", dr.Item("flag_reposicion"))

						BE.idcanal = IIf(IsDBNull(dr.Item("idcanal")) = True, 0, dr.Item("idcanal"))
						BE.idpersona_comprador = IIf(IsDBNull(dr.Item("idpersona_comprador")) = True, 0, dr.Item("idpersona_comprador"))
						BE.ubicacion = IIf(IsDBNull(dr.Item("ubicacion")) = True, "", dr.Item("ubicacion"))

						BE.idpersona_supervisor = IIf(IsDBNull(dr.Item("idpersona_supervisor")) = True, 0, dr.Item("idpersona_supervisor"))
						BE.lead_time = IIf(IsDBNull(dr.Item("lead_time")) = True, 0, dr.Item("lead_time"))
						BE.metros_cuadrados = IIf(IsDBNull(dr.Item("metros_cuadrados")) = True, 0, dr.Item("metros_cuadrados"))
						BE.order_cycle = IIf(IsDBNull(dr.Item("order_cycle")) = True, 0, dr.Item("order_cycle"))
						BE.marca = IIf(IsDBNull(dr.Item("marca")) = True, "", dr.Item("marca"))
						BE.flag_CD = IIf(IsDBNull(dr.Item("flag_cd")) = True, "", dr.Item("flag_cd"))
						BE.listaprecio = IIf(IsDBNull(dr.Item("listaprecio")) = True, "", dr.Item("listaprecio"))
					End While
				End If
			End Using
			Return BE
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
    ''' <summary>
    ''' Returns the idalmacen of a sucursal, or 0 when no row matches or the column is NULL. If
    ''' several rows came back, the last one read would be returned.
    ''' </summary>
    Public Shared Function Obtener_Almacen(ByVal idSucursal As Integer) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim alm As Integer
        Dim strCommand As String = "select a.idalmacen from m_sucursales a where idsucursal = '" & idSucursal & "'"

        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strCommand)
        alm = 0
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        alm = IIf(IsDBNull(dr.Item("idalmacen")) = True, 0, dr.Item("idalmacen"))
                    End While
                End If
            End Using
            Return alm
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
	''' <summary>
	''' Returns the idalmacen of the local with the given codigo, sent as a parameter with Nothing
	''' sent as "". The result is 0 when nothing matches or the column is NULL.
	''' </summary>
	Public Shared Function Obtener_AlmacenXCodigo(ByVal Codigo As String) As Integer
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim alm As Integer
        Dim strCommand As String = "select a.idalmacen from reposiciones_local a where codigo = @codigo"

		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strCommand)
		alm = 0
		Try
			dbCommand.CommandTimeout = 100000000
			db.AddInParameter(dbCommand, "@codigo", DbType.String, If(Codigo, ""))
			Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
				If dr.HasRows Then
					While dr.Read
						alm = IIf(IsDBNull(dr.Item("idalmacen")) = True, 0, dr.Item("idalmacen"))
					End While
				End If
			End Using
			Return alm
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function


	''' <summary>
	''' Loads a local by codigo with a plain join and no computed weekday columns. Unlike Obtener,
	''' it fills Codigo_Marca from the sucursal and Flag_Outlet. RolPedido here is the stored
	''' ROL_PEDIDO column as written by Nuevo and Actualiza, not the computed string. If codigo is
	''' not found, the entity keeps its initial values.
	''' </summary>
	Public Shared Function Obtener_LocalxCodigo(ByVal Codigo As String) As ReposicionesLocal_BE
		Dim db As Database = New SqlDatabase(General.Conexion)

		Dim strCommand As String = "select a.idlocal, a.codigo, a.local, a.flag_corner, a.idsucursal, b.sucursal, a.idpersona, c.persona, a.cubicaje, a.idalmacen, d.almacen, a.prioridad, a.curva_minima, a.curva_maxima, a.idempresa, e.empresa, b.codigo_marca, a.flag_outlet, a.abreviado,forma_venta, a.ROL_PEDIDO from reposiciones_local a left join m_sucursales b on a.idsucursal = b.idsucursal left join m_personas c on a.idpersona = c.idpersona left join almacenes d on a.idalmacen = d.idalmacen left join empresas e on a.idempresa = e.idempresa where a.codigo = @codigo"

		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strCommand)
		Dim BE As New ReposicionesLocal_BE
		Try
			dbCommand.CommandTimeout = 100000000
			db.AddInParameter(dbCommand, "@codigo", DbType.String, If(Codigo, ""))
			Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand)
				If dr.HasRows Then
					While dr.Read
						BE.IdLocal = dr.Item("idlocal")
						' Codigo is copied from the argument, not read back from the row.
						BE.Codigo = Codigo
						BE.Local = IIf(IsDBNull(dr.Item("local")) = True, "", dr.Item("local"))
						BE.Flag_Corner = IIf(IsDBNull(dr.Item("flag_corner")) = True, "N", dr.Item("flag_corner"))
						BE.IdSucursal = IIf(IsDBNull(dr.Item("idsucursal")) = True, 0, dr.Item("idsucursal"))
						BE.IdPersona = IIf(IsDBNull(dr.Item("idpersona")) = True, 0, dr.Item("idpersona"))
						BE.Cubicaje = IIf(IsDBNull(dr.Item("Cubicaje")) = True, 0, dr.Item("Cubicaje"))
						BE.IdAlmacen = IIf(IsDBNull(dr.Item("idalmacen")) = True, 0, dr.Item("idalmacen"))
						BE.Prioridad = IIf(IsDBNull(dr.Item("prioridad")) = True, "", dr.Item("prioridad"))
						BE.Curva_Minima = IIf(IsDBNull(dr.Item("curva_minima")) = True, 0, dr.Item("curva_minima"))
						BE.Curva_Maxima = IIf(IsDBNull(dr.Item("curva_maxima")) = True, 0, dr.Item("curva_maxima"))
						BE.IdEmpresa = IIf(IsDBNull(dr.Item("idempresa")) = True, 0, dr.Item("idempresa"))
						BE.Sucursal = IIf(IsDBNull(dr.Item("sucursal")) = True, "", dr.Item("sucursal"))
						BE.Persona = IIf(IsDBNull(dr.Item("persona")) = True, "", dr.Item("persona"))
						BE.Almacen = IIf(IsDBNull(dr.Item("almacen")) = True, "", dr.Item("almacen"))
						BE.Empresa = IIf(IsDBNull(dr.Item("empresa")) = True, "", dr.Item("empresa"))
						BE.Codigo_Marca = IIf(IsDBNull(dr.Item("codigo_marca")) = True, 0, dr.Item("codigo_marca"))
						BE.Flag_Outlet = IIf(IsDBNull(dr.Item("flag_outlet")) = True, "", dr.Item("flag_outlet"))
						BE.Abreviado = IIf(IsDBNull(dr.Item("abreviado")) = True, "", dr.Item("abreviado"))
						BE.forma_venta = IIf(IsDBNull(dr.Item("forma_venta")) = True, 0, dr.Item("forma_venta"))
						BE.RolPedido = IIf(IsDBNull(dr.Item("ROL_PEDIDO")) = True, 0, dr.Item("ROL_PEDIDO"))

					End While
				End If
			End Using
			Return BE
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Updates one local, matched by both idlocal and idempresa, and commits only when exactly one
	''' row changed; otherwise it rolls back and returns False. IdEmpresa is part of the match and
	''' is not updated. An entity whose IdEmpresa differs from the stored value changes nothing and
	''' returns False.
	''' </summary>
	Public Shared Function Actualiza(ByVal BE As ReposicionesLocal_BE, ByVal lunes As Char, ByVal martes As Char, ByVal miercoles As Char, ByVal jueves As Char, ByVal viernes As Char, ByVal sabado As Char, ByVal domingo As Char) As Boolean
		Dim strCommand As String = ""
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand
		Dim MarcaBE As ReposicionesLocal_BE.MarcasPorLocalBE
		Try
			Dim cn As Common.DbConnection = db.CreateConnection
			Try
				cn.Open()
				Dim tr As Common.DbTransaction = cn.BeginTransaction
				Try
							' The same NULL rules as Nuevo apply: a corner local ('S') gets NULL
							' sucursal and almacen, and forma_venta 0 becomes NULL. Here
							' forma_venta, idcanal, the persona ids, lead_time and
							' metros_cuadrados are quoted and converted by SQL Server.
							strCommand = "UPDATE reposiciones_local SET codigo=@codigo," & _
							  "local=@local," & _
							  "flag_corner=@flag_corner," & _
							  "idsucursal=" & IIf(BE.Flag_Corner = "S", "NULL", BE.IdSucursal) & "," & _
							  "idpersona=" & BE.IdPersona & "," & _
							  "Cubicaje=" & BE.Cubicaje & "," & _
							  "idalmacen=" & IIf(BE.Flag_Corner = "S", "NULL", BE.IdAlmacen) & "," & _
							  "prioridad=@prioridad," & _
							  "curva_minima='" & BE.Curva_Minima & "'," & _
							  "curva_maxima='" & BE.Curva_Maxima & "'," & _
							  "abreviado=@abreviado" & ", ROL_PEDIDO=@rol_pedido" & _
							  ",forma_venta=" & IIf(BE.forma_venta = 0, "NULL", "'" & BE.forma_venta & "'") & " " & _
								",flag_reposicion= @flag_reposicion " & _
								",idcanal= '" & BE.idcanal & "' " & _
								",idpersona_comprador= '" & BE.idpersona_comprador & "' " & _
								",ubicacion= @ubicacion " & _
								",idpersona_supervisor= '" & BE.idpersona_supervisor & "' " & _
								",lead_time= '" & BE.lead_time & "' " & _
								",metros_cuadrados= '" & BE.metros_cuadrados & "' " & _
								",order_cycle= @order_cycle " & _
								",rol_despacho= @rol_despacho " & _
								"WHERE idlocal ='" & BE.IdLocal & "' AND " & _
							  "idempresa='" & BE.IdEmpresa & "' "

					dbCommand = db.GetSqlStringCommand(strCommand)
					dbCommand.CommandTimeout = 100000000
					db.AddInParameter(dbCommand, "@codigo", DbType.String, If(BE.Codigo, ""))
					db.AddInParameter(dbCommand, "@prioridad", DbType.String, If(BE.Prioridad, ""))
					db.AddInParameter(dbCommand, "@local", DbType.String, If(BE.Local, ""))
					db.AddInParameter(dbCommand, "@flag_corner", DbType.String, If(BE.Flag_Corner, ""))
					db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
					db.AddInParameter(dbCommand, "@rol_pedido", DbType.String, If(BE.RolPedido, ""))
					db.AddInParameter(dbCommand, "@flag_reposicion", DbType.String, If(BE.flag_reposicion, ""))
					db.AddInParameter(dbCommand, "@ubicacion", DbType.String, If(BE.ubicacion, ""))
					db.AddInParameter(dbCommand, "@order_cycle", DbType.String, If(BE.order_cycle, ""))
					db.AddInParameter(dbCommand, "@rol_despacho", DbType.String, If(BE.RolDespacho, ""))
					Dim rpta As Boolean = (db.ExecuteNonQuery(dbCommand, tr) = 1)
					If rpta Then
						Dim strCommand2 As String = ""
						Dim strCommand3 As String = ""
						Dim strCommand4 As String = ""
						For Each MarcaBE In BE.marcas
							strCommand2 += "insert into reposiciones_local_marca (idlocal,codigo_marca) values(" & BE.IdLocal & "," & MarcaBE.codigo_marca & "); "
						Next
						' The child rows are rewritten only when at least one brand is supplied.
						' With an empty BE.marcas, the local's brand, temporada, linea and
						' categoria rows are left as they were. When the batch runs, it deletes
						' temporadas, lineas, categorias and brands before inserting the new brand
						' rows. Temporada, categoria and linea assignments then exist only if they
						' are inserted again with NuevaTemporada, NuevaCategoria and NuevaLinea.
						If Not strCommand2 = "" Then
							strCommand4 += "delete from reposiciones_local_temporadas where idlocal=" & BE.IdLocal & "; " &
							"delete from reposiciones_local_lineas where idlocal=" & BE.IdLocal & "; " &
							"delete from reposiciones_local_categorias  where idlocal=" & BE.IdLocal & "; " &
							"delete from reposiciones_local_marca where idlocal=" & BE.IdLocal & ";  " & strCommand2
							dbCommand.Dispose()
							dbCommand = db.GetSqlStringCommand(strCommand4)
							dbCommand.CommandTimeout = 100000000
							' The delete-and-insert batch runs on the same transaction, so an
							' error in any of its statements also rolls back the main update.
							db.ExecuteNonQuery(dbCommand, tr)
						End If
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
			Finally
				If Not cn Is Nothing Then cn.Dispose()
			End Try
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the locals assigned to one person in m_personas_trabajador_local. The integer id is
	''' concatenated into the query.
	''' </summary>
	Public Shared Function traerLocalPorPersona(ByVal idPersona As Integer) As DataTable
		Dim str As String
		str = "select idpersona,idlocal from m_personas_trabajador_local where idpersona=" & idPersona & " "
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the brand codes currently linked to a local. These are the rows that Nuevo inserts
	''' and Actualiza replaces.
	''' </summary>
	Public Shared Function traerMarcasPorLocal(ByVal idlocal As Integer) As DataTable
		Dim str As String
		str = "select codigo_marca,idlocal from reposiciones_local_marca a where idlocal=" & idlocal
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the local's temporada rows, the ones written by NuevaTemporada and cleared by
	''' Actualiza when brands are supplied.
	''' </summary>
	Public Shared Function traerTemporadasPorLocal(ByVal idlocal As Integer) As DataTable
		Dim str As String
		str = "select idlocal, iditem, codigo_marca from reposiciones_local_temporadas a where idlocal=" & idlocal
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the local's categoria rows, written by NuevaCategoria and cleared by Actualiza when
	''' brands are supplied.
	''' </summary>
	Public Shared Function traerCategoriasPorLocal(ByVal idlocal As Integer) As DataTable
		Dim str As String
		str = "select idlocal, idcategoria, iditem, codigo_marca from reposiciones_local_categorias  a where idlocal=" & idlocal
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Integer overload: it reads the local's own reposiciones_local_lineas rows, including
	''' safety_stock and outline_max_linea, as written by NuevaLinea.
	''' </summary>
	Public Shared Function TraerLineasPorLocal(ByVal idlocal As Integer) As DataTable
		Dim str As String
		str = "select idlocal, idlinea, idcategoria, iditem, codigo_marca, safety_stock, outline_max_linea from reposiciones_local_lineas  a where idlocal=" & idlocal
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns brand-local pairs. Here filtro follows " where " directly with no fixed condition
	''' before it, so it must be a whole condition, for example "a.idlocal = 3".
	''' </summary>
	Public Shared Function traerMarcas(ByVal filtro As String) As DataTable
		Dim str As String
		str = "select codigo_marca,idlocal from reposiciones_local_marca a "
		If filtro <> "" Then
			str += " where " & filtro
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function



	''' <summary>
	''' Returns the local and its person's direccion_entrega only while codigo_estado is '01'; any
	''' other state gives an empty table. A local marked by Anular therefore no longer appears here.
	''' direccion_entrega is NULL when the local has no matching person.
	''' </summary>
	Public Shared Function traerDireccionEntrega(ByVal IdLocal As Integer) As DataTable
		Dim str As String
		str = "Select idlocal,codigo,local,idalmacen,idempresa,idpersona,direccion_entrega=(select direccion_entrega from m_personas with(nolock) where idpersona=a.idpersona) from reposiciones_local a  with(nolock)  where codigo_estado='01' and  idlocal=" & IdLocal & " "
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the seven day flags of the route for the local with this codigo, passed as a VarChar
	''' parameter. The inner join means a local without a REPOSICIONES_LOCAL_RUTAS row gives an
	''' empty table. These are the same flags that build rol_despacho in Listar_Todos and Obtener.
	''' </summary>
	Public Shared Function CargarRutas(ByVal codigo As String) As DataTable
		Dim strCommand As String = "SELECT RR.FLAG_LUNES,RR.FLAG_MARTES,RR.FLAG_MIERCOLES, RR.FLAG_JUEVES, RR.FLAG_VIERNES, RR.FLAG_SABADO, RR.FLAG_DOMINGO FROM REPOSICIONES_LOCAL RL INNER JOIN REPOSICIONES_LOCAL_RUTAS RR ON RL.IDLOCAL = RR.IDLOCAL WHERE RL.CODIGO = @Codigo"
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strCommand)
		Try
			dbCommand.CommandTimeout = 100000000
			dbCommand.Parameters.Add(New Data.SqlClient.SqlParameter("@Codigo", SqlDbType.VarChar))
			dbCommand.Parameters("@Codigo").Value = codigo
			Dim dtCargarRutas As DataTable = db.ExecuteDataSet(dbCommand).Tables(0)
			Return dtCargarRutas
		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function


	''' <summary>
	''' Returns one row per local and brand for locals with FLAG_CORNER = 'N' and FLAG_REPOSICION =
	''' 'S', ordered by name. Because of the inner join, a local with two brands appears twice and a
	''' local with none is absent. filtro is appended with " and " and may use aliases a and b.
	''' </summary>
	Public Shared Function traerTiendasPorMarca(ByVal filtro As String) As DataTable
		Dim str As String
		str = " select a.IDLOCAL, a.LOCAL, b.CODIGO_MARCA " & _
			  " from reposiciones_local a  " & _
				 " inner join REPOSICIONES_LOCAL_MARCA b on a.IDLOCAL=b.IDLOCAL " & _
			  " where  (a.FLAG_CORNER = 'N' and FLAG_REPOSICION='S' ) "
		If filtro <> "" Then
			str += " and " & filtro
		End If
		str += " order by a.LOCAL "

		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' Returns the distinct locals and brands found in vw_parametro_surtidos, skipping rows with a
	''' NULL idlocal, ordered by local name. The SQL is fixed.
	''' </summary>
	Public Shared Function traerTiendasPorMarca2(ByVal filtro As String) As DataTable
		Dim str As String
		str = "select distinct IDLOCAL,LOCAL,CODIGO_MARCA from vw_parametro_surtidos where idlocal is  not null  order by local"
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function

	''' <summary>
	''' The parentheses group the OR, so an appended filter F gives (FLAG_CORNER = 'N' or FLAG_CD is
	''' null) and F. Without them, F would bind only to the FLAG_CD test.
	''' </summary>
	Public Shared Function traerTiendas(ByVal filtro As String) As DataTable
		Dim str As String
		str = " select IDLOCAL, LOCAL " &
			  " from reposiciones_local with (nolock) " &
			  " where  (FLAG_CORNER = 'N' or FLAG_CD is null) "
		If filtro <> "" Then
			str += " and " & filtro
		End If

		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Returns the reposiciones_repo_temporadas rows matching both integers, so an empty table
	''' means that secuencia and temporada pair is not stored.
	''' </summary>
	Public Shared Function traerTiendasPorTemporada(ByVal secuencia As Integer, ByVal iditem_temporada As Integer) As DataTable
		Dim str As String
		str = " select secuencia, iditem_temporada  from reposiciones_repo_temporadas " & _
			  " where secuencia = " & secuencia & " and iditem_temporada =" & iditem_temporada
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Like TraerLineasPorCategoria, filtro is a comma-separated id list placed inside IN (...).
	''' "2,4" returns the product brands of temporadas 2 and 4, and an empty filtro returns the
	''' whole table.
	''' </summary>
	Public Shared Function TraerMarcasPorTemporada(ByVal filtro As String) As DataTable
		Dim str As String
		If filtro = "" Then
			str = "select iditem_temporada, codigo_marca_producto from REPOSICIONES_REPO_MARCA_PRODUCTO "
		Else
			str = "select iditem_temporada, codigo_marca_producto from REPOSICIONES_REPO_MARCA_PRODUCTO  where iditem_temporada in (" & filtro & ")"
		End If
		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
	''' <summary>
	''' Excludes corner locals and CD locals, with isnull treating a NULL flag as not 'S'. A row
	''' with flag_corner NULL and FLAG_CD 'N' is listed, while one with flag_corner 'S' is not.
	''' Filtro is appended with " and " before ordering by codigo.
	''' </summary>
	Public Shared Function Listar_Locales_Difer_Corner_CD(ByVal Filtro As String) As DataTable
		Dim str As String = "select a.idlocal, a.codigo, a.local from reposiciones_local a where isnull(a.flag_corner,'') != 'S' and isnull(FLAG_CD,'') != 'S' "
		If Filtro <> "" Then
			str = str & " and  " & Filtro
		End If
		str = str & " order by a.codigo"

		Dim db As Database = New SqlDatabase(General.Conexion)
		Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(str)
		Try
			dbCommand.CommandTimeout = 100000000
			Return db.ExecuteDataSet(dbCommand).Tables(0)

		Catch ex As Exception
			Throw New Exception(ex.Message)
		End Try
	End Function
    ''' <summary>
    ''' Does not delete the local. It sets codigo_estado to '05' on the row matching both ids, which
    ''' are sent as string parameters that SQL Server converts to the column types. It returns True
    ''' after commit when exactly one row changed. After this change the local no longer passes
    ''' traerDireccionEntrega's codigo_estado = '01' condition.
    ''' </summary>
    Public Shared Function Anular(ByVal idLocal As String, ByVal idEmpresa As String) As Boolean
        Dim strCommand As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand

        Try
            Dim cn As Common.DbConnection = db.CreateConnection
            Try
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    strCommand = "UPDATE reposiciones_local SET codigo_estado='05' " &
                        "WHERE idlocal =@idlocal AND " &
                         "idempresa=@idempresa "
                    dbCommand = db.GetSqlStringCommand(strCommand)
                    dbCommand.CommandTimeout = 100000000
                    db.AddInParameter(dbCommand, "@idlocal", DbType.String, If(idLocal, ""))
                    db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(idEmpresa, ""))
                    Dim rpta As Boolean = (db.ExecuteNonQuery(dbCommand, tr) = 1)


                    If rpta Then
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
            Finally
                If Not cn Is Nothing Then cn.Dispose()
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
