Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class Reposiciones_SOQ_DAO

    ''' <summary>
    ''' Returns suggested-order rows for locals flagged for replenishment, sorted by priority
    ''' ascending. Each row includes store and product brands, line, season item, per-store minimum
    ''' and maximum parameters, and category.
    ''' </summary>
    Public Shared Function Listar_Todos(filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' The inner joins drop any SOQ row whose local, branch, store brand, product, product
        ' brand or line is missing. The left joins to REPOSICIONES_TIENDA_SKU and
        ' FAMILIA_CATEGORIAS instead leave minimum, maximum and category null when absent. The
        ' season column takes one item of the product's characteristic identified as 'temporadas'.
        ' That lookup in caracteristicas must return at most one row, or the whole query fails.
        Dim sqlstr As String = "" & _
            "  SELECT a.idlocal, " & _
            " d.marca as marcatienda," & _
            "d1.marca as marcaproducto," & _
            "            b.codigo as codtienda," & _
            " b.abreviado as descripcionlocal," & _
            " g.linea," & _
            " f.marca as marcasku," & _
            "            (select top 1 y.item" & _
            "            from productos_caracteristicas x  with (nolock)" & _
            "            left join caracteristicas_items y  with (nolock) on x.iditem=y.iditem" & _
            "            where x.codigo_producto = a.codigo_producto and" & _
            "            idcaracteristica=(select idcaracteristica" & _
            "                     	from caracteristicas  with(nolock)" & _
            "                     	where identificador='temporadas'))           as temporadasku" & _
            "            ," & _
            "A.COLECCION        as coleccionsku   , " & _
            "		e.codigo_producto as sku , " & _
            "		e.producto as descripcionsku, " & _
            "		a.iop_units, a.outl_units, a.outline_maximo_un, " & _
            "		a.stock_tienda, a.transito_tienda, a.soq,  " & _
            "		a.pedido, a.disponible_cd, a.disponible_real, a.prioridad," & _
            "h.parametro_minimo, h.parametro_maximo , j.categoria," & _
            " fecha_registro=convert(char(16),a.fecha_registro ,120)" & _
            "         FROM REPOSICIONES_SOQ a  WITH(NOLOCK)" & _
            "              inner join REPOSICIONES_LOCAL b WITH(NOLOCK) on b.IDLOCAL =a.IDLOCAL" & _
            "            inner join M_SUCURSALES c WITH(NOLOCK) on c.IDSUCURSAL =b.IDSUCURSAL" & _
            "            inner join M_MARCAS d WITH(NOLOCK)  on d.CODIGO_MARCA = c.CODIGO_MARCA" & _
            "            inner join M_MARCAS d1 WITH(NOLOCK)  on d1.CODIGO_MARCA = a.CODIGO_MARCA_PRODUCTO" & _
            "            inner join PRODUCTOS e WITH(NOLOCK) on e.CODIGO_PRODUCTO = a.CODIGO_PRODUCTO" & _
            "           inner join M_MARCAS f WITH(NOLOCK) on e.CODIGO_MARCA = f.CODIGO_MARCA" & _
            "           left join REPOSICIONES_TIENDA_SKU h WITH(NOLOCK) on h.IDLOCAL= a.IDLOCAL and h.CODIGO_PRODUCTO = a.CODIGO_PRODUCTO" & _
            "    		inner join FAMILIA_LINEAS g WITH(NOLOCK)  on g.IDLINEA = a.IDLINEA" & _
            "           left join FAMILIA_CATEGORIAS j ON a.IDCATEGORIA =j.IDCATEGORIA" & _
            "         where 1 = 1  and  b.flag_reposicion='S'          "

        ' The filter is inserted before the ORDER BY clause, so it must be a bare condition
        ' written against the query's aliases and cannot carry its own ordering.
        If filtro <> "" Then
            sqlstr = sqlstr & " and  " & filtro
        End If
        sqlstr = sqlstr & " order by a.prioridad asc  "
        Dim cmd = db.GetSqlStringCommand(sqlstr)
        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a per-store maximum for one product in REPOSICIONES_TIENDA_SKU. The product code is
    ''' passed as a parameter, with null becoming an empty string. The local id is quoted, and the
    ''' maximum is concatenated as an unquoted literal, so its text form must read as a number in
    ''' SQL.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sqlstr As String = ""

        Dim flag As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim ts As DbTransaction = cn.BeginTransaction
                Try
                    Sqlstr = "INSERT INTO REPOSICIONES_TIENDA_SKU ( " _
                        & "idlocal, " _
                        & "codigo_producto, " _
                        & "parametro_maximo" _
                    & ") " _
                    & "VALUES ( " _
                        & "'" & BE.IdLocal & "', " _
                        & "@codigo_producto," _
                        & "" & BE.ParametroMaximo _
                    & " )"

                    Dim cmd = db.GetSqlStringCommand(Sqlstr)
                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
                    cmd.CommandTimeout = 100000000

                    ' Commits only when exactly one row was inserted; otherwise the insert is
                    ' rolled back and False is returned.
                    If db.ExecuteNonQuery(cmd, ts) = 1 Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the maximum for one local and product, passing the product code as a parameter and
    ''' searching a null code as an empty string. With no match, the reader loop never runs and the
    ''' returned entity keeps whatever values it starts with.
    ''' </summary>
    Public Shared Function Obtener(ByVal idLocal As Integer, ByVal Codigo_Producto As String) As ParametroMaximo_BE
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlstr As String = "SELECT idlocal, codigo_producto, parametro_maximo  FROM REPOSICIONES_TIENDA_SKU WHERE idlocal='" & idLocal & "' " _
        & " and Codigo_Producto = @codigo_producto"
        Dim cmd = db.GetSqlStringCommand(sqlstr)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Dim MRE As New ParametroMaximo_BE
        Try
            cmd.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read
                        ' DBNull maps to 0 for the numeric columns and to an empty string for the
                        ' product code. Each row read overwrites the values from the previous one.
                        MRE.IdLocal = IIf(IsDBNull(dr("idlocal")) = True, 0, dr("idlocal"))
                        MRE.Codigo_Producto = IIf(IsDBNull(dr("codigo_producto")) = True, "", dr("codigo_producto"))
                        MRE.ParametroMaximo = IIf(IsDBNull(dr("parametro_maximo")) = True, 0, dr("parametro_maximo"))

                    End While
                End If
            End Using

            Return MRE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes only the maximum: codigo_producto is set to the same value the WHERE clause matches,
    ''' so the local and product pair is left as it was.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim Sqlstr As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim ts As DbTransaction = cn.BeginTransaction
                Try

                    Sqlstr = "UPDATE REPOSICIONES_TIENDA_SKU " _
                            & "SET codigo_producto=@codigo_producto, " _
                            & "parametro_maximo='" & BE.ParametroMaximo & "' " _
                            & "WHERE idlocal='" & BE.IdLocal & "' and codigo_producto=@codigo_producto"

                    Dim cmd = db.GetSqlStringCommand(Sqlstr)
                    db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(BE.Codigo_Producto, ""))
                    cmd.CommandTimeout = 100000000

                    ' Zero matched rows means no parameter exists yet for that local and product.
                    ' In that case the transaction rolls back and returns False without inserting;
                    ' Nuevo is the method that creates the row.
                    If db.ExecuteNonQuery(cmd, ts) = 1 Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every product parameter of one local in a single transaction and returns True when
    ''' at least one row was removed. A local with no rows returns False.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idlocal As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Sqlstr As String = ""
        Dim flag As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim ts As DbTransaction = cn.BeginTransaction
                Try
                    Sqlstr = "delete REPOSICIONES_TIENDA_SKU " _
                             & "where idlocal in ('" & idlocal & "')"

                    Dim cmd = db.GetSqlStringCommand(Sqlstr)
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, ts) >= 1 Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ts.Rollback()
                    ' Throw without an argument rethrows the original SqlException, which the
                    ' outer filter needs in order to read its Number.
                    Throw
                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            ' Any other failure leaves as a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
