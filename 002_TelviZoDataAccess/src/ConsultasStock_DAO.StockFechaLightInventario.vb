' Reads stock balances and saves inventory results through Enterprise Library `SqlDatabase`
' commands built on the `General.Conexion` connection string. Two readers return stock up to a
' date: one by calling a stored procedure, and one by building an aggregate query over the kardex
' and the yearly opening balances for a comma-separated list of warehouses. The writer replaces
' all result rows of one inventory inside a single transaction. Every method opens its own
' database object, so no state is shared between calls.
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Partial Public Class ConsultasStock_DAO

    ''' <summary>
    ''' Passes all four filters to `USP_ALMACENES_STOCK_FECHA` as bound parameters and returns the
    ''' first result table. A `Nothing` code is sent as an empty string.
    ''' </summary>
    Public Shared Function stockAlafechaSP(ByVal idempresa As Integer,
                                        ByVal idalmacen As Integer,
                                        ByVal fecha As Date,
                                        ByVal codigo As String) As DataTable
        Dim cad As String = ""

        Dim cmd As System.Data.Common.DbCommand
        cad = "exec USP_ALMACENES_STOCK_FECHA @idempresa,@idalmacen,@fecha,@codigo"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(cad)
        cmd.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.Int))
        cmd.Parameters("@idempresa").Value = idempresa
        cmd.Parameters.Add(New SqlParameter("@idalmacen", SqlDbType.Int))
        cmd.Parameters("@idalmacen").Value = idalmacen
        cmd.Parameters.Add(New SqlParameter("@fecha", SqlDbType.VarChar))
        ' The date goes as varchar holding only the first eight characters of the `MiFecha` text.
        ' The same conversion is used in `StockFecha_Light`, so both readers pass the date in one
        ' form.
        cmd.Parameters("@fecha").Value = Left(MiFecha(fecha), 8)
        cmd.Parameters.Add(New SqlParameter("@codigo", SqlDbType.VarChar))
        cmd.Parameters("@codigo").Value = If(codigo, "")

        Try

            cmd.CommandTimeout = 100000000
            Dim dataset As DataSet = db.ExecuteDataSet(cmd)
            Return dataset.Tables(0)


        Catch ex As Exception
            ' The rethrown exception keeps only the message, so callers lose the original
            ' exception type and stack trace.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the results of one inventory: the delete and every insert share transaction `TR`.
    ''' The method returns False only when an exception is thrown. When nothing was inserted it
    ''' still returns True, even though it rolled back.
    ''' </summary>
    Public Shared Function InsertarInventarioResultados(ByVal idInventario As String, ByVal TablaInventario As DataTable) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim cmd As System.Data.Common.DbCommand
        Dim cad As String = ""
        Try
            Using con As System.Data.Common.DbConnection = db.CreateConnection()
                con.Open()
                Dim TR As System.Data.Common.DbTransaction = con.BeginTransaction
                Dim intNumeroRegistrosAfectados As Integer

                cad = " Delete From inventario_resultados where Idinventario=@idinventario;"
                cmd = db.GetSqlStringCommand(cad)
                cmd.Parameters.Add(New SqlParameter("@idinventario", SqlDbType.VarChar))
                cmd.Parameters("@idinventario").Value = If(idInventario, "")
                cmd.CommandTimeout = 100000000
                ' The delete runs first, so rows from an earlier save of the same inventory never
                ' mix with the new ones.
                db.ExecuteNonQuery(cmd, TR)

                cad = " Insert into inventario_resultados ( "
                cad = cad & "IDINVENTARIO"
                cad = cad & ",CODIGO"
                cad = cad & ",CANTIDAD_SISTEMA "
                cad = cad & ",CANTIDAD_INVENTARIO"

                cad = cad & ",CANTIDAD_AJUSTE_INGRESO"
                cad = cad & ",CANTIDAD_AJUSTE_SALIDA "
                cad = cad & ", DESCRIPCION) "

                cad = cad & " values ("
                cad = cad & "@idinventario"
                cad = cad & ",@codigo"
                cad = cad & ",@sistema"
                cad = cad & ",@inventario"
                cad = cad & ",@ingresos"
                cad = cad & ",@salidas"
                cad = cad & ",@descripcion"

                cad = cad & "); "

                intNumeroRegistrosAfectados = 0
                For Each fila As DataRow In TablaInventario.Rows
                    ' A fresh command is built per row, so parameters from the previous row are
                    ' not carried over.
                    cmd = db.GetSqlStringCommand(cad)
                    cmd.Parameters.Add(New SqlParameter("@idinventario", SqlDbType.VarChar))
                    cmd.Parameters("@idinventario").Value = If(idInventario, "")
                    cmd.Parameters.Add(New SqlParameter("@codigo", SqlDbType.VarChar))
                    ' Each row of `TablaInventario` must have the columns `codigo_producto`,
                    ' `sistema`, `inventario`, `ingresos`, `salidas` and `producto`; a missing
                    ' column throws and ends in False.
                    cmd.Parameters("@codigo").Value = fila("codigo_producto").ToString()
                    ' The name/value constructor infers the SQL type from each cell's runtime
                    ' value, so the quantity columns keep whatever type the `DataTable` holds.
                    cmd.Parameters.Add(New SqlParameter("@sistema", fila("sistema")))
                    cmd.Parameters.Add(New SqlParameter("@inventario", fila("inventario")))
                    cmd.Parameters.Add(New SqlParameter("@ingresos", fila("ingresos")))
                    cmd.Parameters.Add(New SqlParameter("@salidas", fila("salidas")))
                    cmd.Parameters.Add(New SqlParameter("@descripcion", SqlDbType.VarChar))
                    cmd.Parameters("@descripcion").Value = fila("producto").ToString()
                    cmd.CommandTimeout = 100000000
                    intNumeroRegistrosAfectados += db.ExecuteNonQuery(cmd, TR)
                Next

                ' The nonzero total converts to True. Example: an empty table gives 0 inserted
                ' rows, so the delete is rolled back too and the old results stay.
                If intNumeroRegistrosAfectados Then
                    TR.Commit()
                Else
                    TR.Rollback()
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one row with a single column, `stock_final`: the total stock on `Fecha` across the
    ''' warehouses listed in `idalmacen`.
    ''' </summary>
    Public Shared Function StockFecha_Light(idalmacen As String, Fecha As Date) As DataTable
        Dim cadSQL As String = ""

        ' Each warehouse id gets its own numbered parameter. Example: "3, 7" yields
        ' "@idalmacen0,@idalmacen1", bound later to "3" and "7" after trimming. An empty string
        ' still yields one parameter, holding "".
        Dim almacenes() As String = Split(idalmacen, ",")
        Dim nombresAlmacen As New List(Of String)
        For i As Integer = 0 To almacenes.Length - 1
            nombresAlmacen.Add("@idalmacen" & i)
        Next
        Dim listaAlmacenes As String = String.Join(",", nombresAlmacen)

        ' Movements count +1 when `ENTRADA_SALIDA` is 'E', otherwise -1. A movement with no
        ' matching type row also counts as an exit. Only kardex entries of the same year up to
        ' `@fecha` are added to that year's opening balance, and state '05' is excluded. Products
        ' absent from `PRODUCTOS` drop out through the inner join.
        cadSQL = "SELECT 'stock_final' = sum(STK.Stock) " & _
                            "from ( " &
                    "select codigo_producto, SUM(STOCK) As STOCK, idalmacen " & _
                    "from ( " & _
                      "Select CODIGO_PRODUCTO, SUM(cantidad*case when m.ENTRADA_SALIDA ='E' then 1 else -1 end) as STOCK, c.idalmacen " & _
                      "from detalle_kardex d with(nolock) " & _
                      "inner join CABECERA_KARDEX c with(nolock) on c.IDKARDEX=d.IDKARDEX " & _
                      "left join ALMACENES_MOVIMIENTOS m with(nolock) on m.IDMOVIMIENTO = c.IDMOVIMIENTO " & _
                      "where c.CODIGO_ESTADO <> '05' and c.IDEMPRESA = @idempresa and c.FECHA <= @fecha and year(c.FECHA)=year(@fecha) and c.idalmacen in ( " & listaAlmacenes & " ) " & _
                      "group by d.CODIGO_PRODUCTO, idalmacen " & _
                      "union all " & _
                      "select codigo_producto, SUM(stock_inicial) As STOCK, idalmacen " & _
                      "from ALMACENES_SALDO_INICIAL_ANIO s with(nolock) " & _
                      "where ANIO = Year(@fecha) and idalmacen in ( " & listaAlmacenes & " ) and CODIGO_ESTADO<>'05' " & _
                      "group by s.CODIGO_PRODUCTO,idalmacen " & _
                      ") as STK1 " & _
                    "group by STK1.CODIGO_PRODUCTO, idalmacen " & _
                    ") as STK " & _
                    "inner join PRODUCTOS P with(nolock) on p.CODIGO_PRODUCTO =stk.CODIGO_PRODUCTO where 1=1 " & _
                    "and stock <> 0 "


        Dim cmd As System.Data.Common.DbCommand
        Try
            Dim db As New SqlDatabase(General.Conexion)

            cmd = db.GetSqlStringCommand(cadSQL)
            cmd.Parameters.Add(New SqlParameter("@fecha", SqlDbType.VarChar))
            cmd.Parameters("@fecha").Value = Left(MiFecha(Fecha), 8)
            cmd.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.Int))
            ' The company id comes from the application's `idempresa` setting, not from the
            ' caller, unlike `stockAlafechaSP`.
            cmd.Parameters("@idempresa").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            ' The parameter names are taken from `nombresAlmacen`, so they match the placeholders
            ' written into the SQL text one for one.
            For i As Integer = 0 To almacenes.Length - 1
                cmd.Parameters.Add(New SqlParameter(nombresAlmacen(i), SqlDbType.VarChar))
                cmd.Parameters(nombresAlmacen(i)).Value = Trim(almacenes(i))
            Next
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
End Class
