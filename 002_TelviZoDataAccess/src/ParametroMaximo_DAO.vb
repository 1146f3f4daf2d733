Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Stores and reads per-store maximum and minimum stock parameters for products in
''' REPOSICIONES_TIENDA_SKU, keyed by local id and product code. Each shared method builds its own
''' SqlDatabase from General.Conexion(), so calls share no state and need no particular order.
''' Listar_Todos and Obtener only read, returning a joined DataTable or a single ParametroMaximo_BE.
''' Nuevo, Actualiza and Eliminar each open a connection, run one command inside a transaction, and
''' commit or roll back depending on the affected-row count, which they return as a Boolean.
''' Failures reach callers as a plain Exception carrying the original message.
''' </summary>
Public Class ParametroMaximo_DAO
    Public Shared Function Listar_Todos(filtro As String) As DataTable
        Dim dbop As SqlDatabase = New SqlDatabase(General.Conexion())
        ' Inner joins drop SKU rows whose local, branch or store brand has no match, while left
        ' joins keep rows lacking a parent product, SKU brand, category or line, which then come
        ' back as NULL. The parent description comes from a second read of PRODUCTOS matched on
        ' CODIGO_PADRE. temporadasku takes TOP 1 of the items for the characteristic whose
        ' identificador is 'temporadas'; with no ORDER BY, which item wins among several is not
        ' fixed. The parameters are converted to varchar, and style 103 formats fecha_creacion as
        ' dd/mm/yyyy.
        Dim sql As String = " SELECT a.idlocal, a.codigo_producto, Convert(Varchar,a.parametro_maximo) As parametro_maximo,Convert(Varchar,a.parametro_minimo) As parametro_minimo, d.marca as marcatienda, " & _
                            " b.codigo as codtienda, b.abreviado as descripcionlocal, f.marca as marcasku, e.producto as descripcionsku, " & _
                            " (select top 1 y.item " & _
                            " from productos_caracteristicas x " & _
                            " with (nolock) " & _
                            " left join caracteristicas_items y " & _
                            " with (nolock) on x.iditem=y.iditem " & _
                            " where x.codigo_producto = a.codigo_producto and " & _
                            " idcaracteristica=(select idcaracteristica " & _
                            " " & vbTab & vbTab & vbTab & vbTab & "from caracteristicas  with(nolock) " & _
                            " " & vbTab & vbTab & vbTab & vbTab & "where identificador='temporadas')) as temporadasku  , e.CODIGO_PADRE as Codigo_Padre , x.PRODUCTO as Descripcion_Padre , e.coleccion as coleccionsku " & _
                            " , categoria, linea, a.usuario_creacion, Convert(Varchar,a.fecha_creacion,103) As fecha_creacion " & _
                            " FROM REPOSICIONES_TIENDA_SKU a With(NoLock) " & _
                            " Inner join REPOSICIONES_LOCAL b With(NoLock) on b.IDLOCAL =a.IDLOCAL " & _
                            " Inner join M_SUCURSALES c With(NoLock) on c.IDSUCURSAL =b.IDSUCURSAL " & _
                            " Inner join M_MARCAS d With(NoLock) on d.CODIGO_MARCA = c.CODIGO_MARCA " & _
                            " Inner join PRODUCTOS e With(NoLock) on e.CODIGO_PRODUCTO = a.CODIGO_PRODUCTO " & _
                            " left join (select CODIGO_PRODUCTO, PRODUCTO " & _
                            " from PRODUCTOS With(NoLock)) x on x.CODIGO_PRODUCTO=e.CODIGO_PADRE " & _
                            " left join M_MARCAS f With(NoLock) on f.CODIGO_MARCA = e.CODIGO_MARCA " & _
                            " left join FAMILIA_CATEGORIAS g With(NoLock) on g.idcategoria = e.idcategoria " & _
                            " left join FAMILIA_LINEAS h With(NoLock) on h.idlinea = e.idlinea " & _
                            "where 1=1 "
        ' The "where 1=1" tail lets a filter always be joined with " and ". An empty string, or
        ' Nothing (which VB compares equal to ""), adds no condition. The filter is inserted as
        ' raw SQL text, so it must be a valid predicate that uses the aliases a–h and x defined
        ' above.
        If filtro <> "" Then
            sql += " and  " + filtro
        End If
        Dim dbCommand As DbCommand = CType(dbop, Database).GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds. This value keeps long listings from timing out on the
            ' client side.
            dbCommand.CommandTimeout = 100000000
            ' The batch holds a single SELECT, so Tables(0) is the only result set.
            Return CType(dbop, Database).ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers get a new Exception with the same message. The original exception type, such
            ' as SqlException, is not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim dbop As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim strSql As String = ""
        Dim nRowAffected As Integer = 0
        Try

            ' The connection is opened and the transaction started here so the whole batch runs in
            ' tx. Using closes the connection on every exit path, including the returns and
            ' rethrows below.
            Using ts As DbConnection = CType(dbop, Database).CreateConnection()
                ts.Open()
                Dim tx As DbTransaction = ts.BeginTransaction()
                Try
                    ' The audit date, the user from the usuario_id app setting, and the machine
                    ' are evaluated in VB once while this string is built. They are then spliced
                    ' in as quoted literals, so creation and update columns get identical values
                    ' on insert.
                    strSql = "DECLARE @CODIGO_PRODUCTO AS VARCHAR (30) " & _
                                "DECLARE @CANTIDADREGISTROS AS INT  " & _
                                " SET @CANTIDADREGISTROS = IIF((select COUNT(*) AS CANTIDAD from REPOSICIONES_TIENDA_SKU  a " & _
                                " with(nolock) inner join productos b  with(nolock) on a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO " & _
                                " and b.CODIGO_PRODUCTO in (select CODIGO_PRODUCTO from productos with(nolock) " & _
                                " where CODIGO_PADRE=@pCodigoProducto) WHERE a.IDLOCAL=@pIdLocal)=0," & _
                                "(select COUNT(*) AS CANTIDAD from REPOSICIONES_TIENDA_SKU  a " & _
                                " with(nolock) inner join productos b  with(nolock) on a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO" & _
                                " and b.CODIGO_PRODUCTO in (@pCodigoProducto) WHERE a.IDLOCAL=@pIdLocal)," & _
                                "(select COUNT(*) AS CANTIDAD from REPOSICIONES_TIENDA_SKU  a " & _
                                " with(nolock) inner join productos b  with(nolock) on a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO " & _
                                " and b.CODIGO_PRODUCTO in (select CODIGO_PRODUCTO from productos  with(nolock)" & _
                                " where CODIGO_PADRE=@pCodigoProducto) WHERE a.IDLOCAL=@pIdLocal)) " & _
                                " BEGIN " & _
                                " DECLARE PRODUCTOS_HIJOS CURSOR FOR " & _
                                "SELECT CODIGO_PRODUCTO FROM productos  with(nolock) WHERE CODIGO_PADRE=@pCodigoProducto AND FLAG_PADRE='N'" & _
                                " OPEN PRODUCTOS_HIJOS    " & _
                                " FETCH NEXT FROM PRODUCTOS_HIJOS INTO @CODIGO_PRODUCTO     " & _
                                " WHILE @@fetch_status = 0     " & _
                                " BEGIN " & _
                                vbTab & "   IF EXISTS(SELECT 1 FROM REPOSICIONES_TIENDA_SKU WHERE IDLOCAL=@pIdLocal AND CODIGO_PRODUCTO=@CODIGO_PRODUCTO)       " & _
                                " BEGIN " & _
                                vbTab & vbTab & vbTab & _
                                " UPDATE REPOSICIONES_TIENDA_SKU " & _
                                " SET PARAMETRO_MAXIMO= @pParametroMaximo, PARAMETRO_MINIMO=@pParametroMinimo" & _
                                vbTab & vbTab & vbTab & " ,fecha_actualiza='" & Definiciones.MiFecha(Now) & "', usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "', maquina_actualiza ='" & Definiciones.Maquina() & "' " & _
                                " " & vbTab & vbTab & vbTab & " WHERE IDLOCAL=@pIdLocal AND CODIGO_PRODUCTO=@CODIGO_PRODUCTO        End" & _
                                " " & vbTab & "   ELSE        " & _
                                " BEGIN " & _
                                vbTab & vbTab & vbTab & "INSERT INTO REPOSICIONES_TIENDA_SKU (" & _
                                "            idlocal, codigo_producto, parametro_maximo,parametro_minimo, fecha_creacion,usuario_creacion,maquina_creacion, fecha_actualiza,usuario_actualiza,maquina_actualiza)" & _
                                "             VALUES ( @pIdLocal, @CODIGO_PRODUCTO, @pParametroMaximo,@pParametroMinimo ,'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "','" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "')        " & _
                                " End    " & _
                                " FETCH NEXT FROM PRODUCTOS_HIJOS INTO @CODIGO_PRODUCTO    " & _
                                " End   " & _
                                " CLOSE PRODUCTOS_HIJOS   " & _
                                " DEALLOCATE PRODUCTOS_HIJOS" & _
                                " End" & _
                                " BEGIN" & _
                                " DECLARE PRODUCTOS CURSOR FOR" & _
                                " SELECT CODIGO_PRODUCTO FROM productos with(nolock)  WHERE CODIGO_PRODUCTO=@pCodigoProducto AND FLAG_PADRE='N'" & _
                                " OPEN PRODUCTOS    " & _
                                " FETCH NEXT FROM PRODUCTOS INTO @CODIGO_PRODUCTO     " & _
                                " WHILE @@fetch_status = 0     " & _
                                " BEGIN " & _
                                vbTab & "   IF @CANTIDADREGISTROS>0       " & _
                                " BEGIN " & _
                                vbTab & vbTab & vbTab & _
                                " UPDATE REPOSICIONES_TIENDA_SKU " & _
                                " SET PARAMETRO_MAXIMO= @pParametroMaximo, PARAMETRO_MINIMO=@pParametroMinimo" & _
                                vbTab & vbTab & vbTab & " ,fecha_actualiza='" & Definiciones.MiFecha(Now) & "', usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "', maquina_actualiza ='" & Definiciones.Maquina() & "' " & _
                                " " & vbTab & vbTab & vbTab & " WHERE IDLOCAL=@pIdLocal AND CODIGO_PRODUCTO=@CODIGO_PRODUCTO        End" & _
                                " " & vbTab & "   IF @CANTIDADREGISTROS=0        BEGIN " & _
                                vbTab & vbTab & vbTab & "INSERT INTO REPOSICIONES_TIENDA_SKU (" & _
                                "            idlocal, codigo_producto, parametro_maximo,parametro_minimo, fecha_creacion,usuario_creacion,maquina_creacion, fecha_actualiza,usuario_actualiza,maquina_actualiza)" & _
                                "             VALUES ( @pIdLocal, @CODIGO_PRODUCTO, @pParametroMaximo,@pParametroMinimo ,'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "','" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "')       " & _
                                " End    " & _
                                " FETCH NEXT FROM PRODUCTOS INTO @CODIGO_PRODUCTO    " & _
                                " End   " & _
                                " CLOSE PRODUCTOS   " & _
                                " DEALLOCATE PRODUCTOS" & _
                                " End "

                    dbCommand = CType(dbop, Database).GetSqlStringCommand(strSql)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pCodigoProducto", DbType.String, BE.Codigo_Producto)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pIdLocal", DbType.Int32, BE.IdLocal)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pParametroMaximo", DbType.Int32, BE.ParametroMaximo)
                    ' The minimum is sent as a String and the maximum as Int32. Actualiza uses the
                    ' same pairing, and SQL Server converts the string to the column type.
                    CType(dbop, Database).AddInParameter(dbCommand, "@pParametroMinimo", DbType.String, BE.ParametroMinimo)
                    dbCommand.CommandTimeout = 100000000
                    ' The result is the number of rows changed by the batch's INSERT and UPDATE
                    ' statements. Zero happens, for example, when neither cursor finds a product
                    ' with FLAG_PADRE='N'. In that case nothing is kept and the method returns
                    ' False.
                    If CType(dbop, Database).ExecuteNonQuery(dbCommand, tx) > 0 Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback runs before rethrowing so the open transaction is not left
                    ' pending. The outer Catch then wraps the message once more.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the row for the given local and product, but only idlocal, codigo_producto and
    ''' parametro_maximo are read. The minimum is not loaded into the result.
    ''' </summary>
    Public Shared Function Obtener(ByVal idLocal As Integer, Codigo_Producto As String) As ParametroMaximo_BE
        Dim dbop As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim sql As String = "SELECT idlocal, codigo_producto, parametro_maximo  FROM REPOSICIONES_TIENDA_SKU WHERE idlocal=@pIdLocal " & _
                            " and Codigo_Producto = @pCodigoProducto"
        Dim dbCommand As DbCommand = CType(dbop, Database).GetSqlStringCommand(sql)
        CType(dbop, Database).AddInParameter(dbCommand, "@pIdLocal", DbType.Int32, idLocal)
        CType(dbop, Database).AddInParameter(dbCommand, "@pCodigoProducto", DbType.String, Codigo_Producto)
        ' The entity is created before the query, so callers always get an object. When no row
        ' matches, its fields keep the default values of ParametroMaximo_BE.
        Dim BE As ParametroMaximo_BE = New ParametroMaximo_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = CType(dbop, Database).ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read()
                        ' DBNull columns become 0 or "". If several rows matched, each Read
                        ' overwrites the fields, leaving the values of the last row.
                        BE.IdLocal = IIf(IsDBNull(dr("idlocal")) = True, 0, dr("idlocal"))
                        BE.Codigo_Producto = IIf(IsDBNull(dr("codigo_producto")) = True, "", dr("codigo_producto"))
                        BE.ParametroMaximo = IIf(IsDBNull(dr("parametro_maximo")) = True, 0, dr("parametro_maximo"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes both parameters of an existing row. Unlike Nuevo, it never creates a row, and
    ''' fecha_actualiza comes from the server's getdate() rather than a date string built in VB.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim dbCommand As DbCommand
        Dim strSql As String = ""
        Dim dbop As SqlDatabase = New SqlDatabase(General.Conexion())
        Try

            Using ts As DbConnection = CType(dbop, Database).CreateConnection()
                ts.Open()
                Dim tx As DbTransaction = ts.BeginTransaction()
                Try
                    strSql = "UPDATE REPOSICIONES_TIENDA_SKU" & _
                             " SET parametro_minimo=@pParametroMinimo, parametro_maximo=@pParametroMaximo, fecha_actualiza= getdate(), usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "', maquina_actualiza='" & Definiciones.Maquina & "'" & _
                             " WHERE idlocal=@pIdLocal and codigo_producto=@pCodigoProducto"
                    dbCommand = CType(dbop, Database).GetSqlStringCommand(strSql)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pParametroMinimo", DbType.String, BE.ParametroMinimo)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pParametroMaximo", DbType.Int32, BE.ParametroMaximo)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pIdLocal", DbType.Int32, BE.IdLocal)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pCodigoProducto", DbType.String, BE.Codigo_Producto)
                    dbCommand.CommandTimeout = 100000000
                    ' The change is committed only when exactly one row changed. A missing row (0)
                    ' or a duplicate key match (more than 1) rolls back and returns False, leaving
                    ' the table unchanged.
                    If CType(dbop, Database).ExecuteNonQuery(dbCommand, tx) = 1 Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row for the local and product. It reports True only when exactly one row
    ''' went away, otherwise the delete is rolled back.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idlocal As Integer, Codigo_Producto As String) As Boolean
        Dim dbop As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Dim strSql As String = ""
        Dim nRowAffected As Integer = 0
        Try

            Using ts As DbConnection = CType(dbop, Database).CreateConnection()
                ts.Open()
                Dim tx As DbTransaction = ts.BeginTransaction()
                Try
                    strSql = "delete REPOSICIONES_TIENDA_SKU " & _
                        " where idlocal = @pIdLocal and codigo_producto=@pCodigoProducto"
                    dbCommand = CType(dbop, Database).GetSqlStringCommand(strSql)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pIdLocal", DbType.Int32, idlocal)
                    CType(dbop, Database).AddInParameter(dbCommand, "@pCodigoProducto", DbType.String, Codigo_Producto)
                    dbCommand.CommandTimeout = 100000000
                    If CType(dbop, Database).ExecuteNonQuery(dbCommand, tx) = 1 Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    ' A bare Throw keeps the original SqlException, so the outer filter can still
                    ' read its Number.
                    Throw
                End Try
            End Using
        Catch ex As SqlClient.SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            ' Any other failure, including non-547 SQL errors, is rewrapped with its message only.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
