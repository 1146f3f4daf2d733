Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Linq
Imports TelviZo.BusinessEntities

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Looks up one product by code, joins it to its brand and to the queue permission rows for the
    ''' given warehouse, company and movement, and appends one DetalleColaBE per result row to the
    ''' shared General.ListaDetMQ list. Nothing is returned, so the caller reads General.ListaDetMQ
    ''' and General.ListaDetMQ_Valor afterwards. The list is not cleared here, so entries from
    ''' earlier calls stay. The filtro text is placed into both subqueries' WHERE clauses as SQL, so
    ''' it must be a valid condition over the alias a.
    ''' </summary>
    Public Shared Sub EnviarColasRabbit(ByVal IdAlmacen As String, idempresa As String, ByVal IdMovimiento As String, ByVal Codigo_Producto As String, ByVal Cantidad As Integer, filtro As String)
        Dim sCommand As System.Data.Common.DbCommand
        Dim dbBase As SqlDatabase
        Dim sSQL As String = ""

        dbBase = New SqlDatabase(General.Conexion)
        ' Reset before the query and set to True only when a row is added, so the caller can tell
        ' whether this call produced anything.
        General.ListaDetMQ_Valor = False
        Dim Detalle As New TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaBE
        ' W is an inner join on brand code, so a product whose brand has no matching permission
        ' row gives no rows at all. Y is a left join on the parent code, so a product with no
        ' price-list entry still gives rows, with PRECIO and PORC_DESCUENTO as 0.0 through isnull.
        ' DISTINCT collapses the duplicates the joins produce.
        sSQL = "select" & _
                         " distinct w.idempresa,w.idalmacen,w.idmovimiento,w.idlista,z.codigo_marca,z.MARCA,w.flag_mayorista,w.MOVIMIENTO_ALMACEN,w.ENTRADA_SALIDA, " & _
                         " x.CODIGO_PADRE,x.CODIGO_PRODUCTO, isnull(y.PRECIO,0.0) as PRECIO, isnull(y.PORC_DESCUENTO,0.0) as PORC_DESCUENTO , x.IDLINEA, isnull(U.PESO ,0.0) AS PESO " & _
                         " from productos x  with (nolock) " & _
                         " inner join FAMILIA_LINEAS U with (nolock) on x.IDLINEA=U.IDLINEA " & _
                         " Left Join " & _
                         " (select a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA, f.CODIGO_PRODUCTO as CODIGO_PADRE, f.PRECIO, f.PORC_DESCUENTO   from almacenes_permisos_queue a with (nolock) " & _
                               "  inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa " & _
                               "  inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
                               " inner join LISTA_PRECIOS_DETALLE_ITEM f with (nolock) on  a.idlista=f.IDLISTA   where " & filtro & " and a.idalmacen=@idalmacen and a.idempresa=@idempresa and a.idmovimiento=@idmovimiento  )Y on x.CODIGO_PADRE=y.CODIGO_PADRE " & _
                         " inner join M_MARCAS z with (nolock) on x.codigo_marca=z.CODIGO_MARCA " & _
                         "  inner join (select a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA   from almacenes_permisos_queue a with (nolock) " & _
                               "  inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa " & _
                               "  inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
                               " where " & filtro & " and a.idalmacen=@idalmacen and a.idempresa=@idempresa and a.idmovimiento=@idmovimiento " & _
                         ")" & _
                         " W on z.CODIGO_MARCA=w.codigo_marca " & _
                         " where x.CODIGO_PRODUCTO=@codigo_producto "

        sCommand = dbBase.GetSqlStringCommand(sSQL)
        dbBase.AddInParameter(sCommand, "@idalmacen", DbType.String, IdAlmacen)
        dbBase.AddInParameter(sCommand, "@idempresa", DbType.String, idempresa)
        dbBase.AddInParameter(sCommand, "@idmovimiento", DbType.String, IdMovimiento)
        ' A Nothing product code is sent as an empty string, so only a product whose code is empty
        ' can match.
        dbBase.AddInParameter(sCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        sCommand.CommandTimeout = 100000000
        Using DR As Common.DbDataReader = dbBase.ExecuteReader(sCommand)
            If DR.HasRows Then
                While DR.Read
                    ' A fresh object per row is needed because the list stores references; reusing
                    ' one instance would make every entry show the last row's values.
                    Detalle = New TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaBE
                    ' Null ids fall back to "0" and null text columns fall back to "".
                    Detalle.idempresa = IIf(IsDBNull(DR("idempresa")), "0", DR("idempresa"))
                    Detalle.idalmacen = IIf(IsDBNull(DR("idalmacen")), "0", DR("idalmacen"))
                    Detalle.idmovimiento = IIf(IsDBNull(DR("idmovimiento")), "0", DR("idmovimiento"))
                    Detalle.entrada_salida = IIf(IsDBNull(DR("ENTRADA_SALIDA")), "", DR("ENTRADA_SALIDA"))
                    Detalle.codigo_producto = IIf(IsDBNull(DR("CODIGO_PRODUCTO")), "", DR("CODIGO_PRODUCTO"))
                    Detalle.codigo_padre = IIf(IsDBNull(DR("CODIGO_PADRE")), "", DR("CODIGO_PADRE"))
                    Detalle.marca = IIf(IsDBNull(DR("MARCA")), "", DR("MARCA"))
                    ' Numbers are kept as text with two decimals and group separators, so a price
                    ' of 1234.5 becomes "1,234.50" under the current culture's separators.
                    Detalle.precio = Format(IIf(IsDBNull(DR("PRECIO")), "0.0", DR("PRECIO")), "##,##0.00")
                    ' The quantity comes from the argument, not from the database, so every row
                    ' added by one call gets the same quantity.
                    Detalle.cantidad = Cantidad
                    Detalle.porc_descuento = Format(IIf(IsDBNull(DR("PORC_DESCUENTO")), "0.0", DR("PORC_DESCUENTO")), "##,##0.00")
                    Detalle.peso = Format(IIf(IsDBNull(DR("PESO")), "0.0", DR("PESO")), "##,##0.00")

                    General.ListaDetMQ.Add(Detalle)
                    General.ListaDetMQ_Valor = True
                End While
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Builds one DetalleColaAutoBE for each product in BE.Detalles that is found in productos, and
    ''' takes price and discount from the price list named by the first row of TBParamColas. Results
    ''' go into a new list that is returned, not into General.ListaDetMQ. BE.Detalles must be
    ''' non-empty and TBParamColas must have at least one row.
    ''' </summary>
    Public Shared Function ColaCruceSaldo(BE As BusinessEntities.Kardex_BE, ByVal TBParamColas As DataTable) As List(Of BusinessEntities.RabbitMQ_BE.DetalleColaAutoBE)
        Dim sCommand As System.Data.Common.DbCommand
        Dim dbBase As SqlDatabase
        Dim sSQL As String = ""
        dbBase = New SqlDatabase(General.Conexion)
        Dim LISTADATA As New List(Of BusinessEntities.RabbitMQ_BE.DetalleColaAutoBE)
        ' Only the first parameter row is read; its idlista value is written into the SQL text
        ' twice. Rows(0) throws when the table is empty.
        Dim Row As DataRow = TBParamColas.Rows(0)
        ' This function clears the shared flag but never sets it again or adds to
        ' General.ListaDetMQ.
        General.ListaDetMQ_Valor = False
        Dim DetalleQueueAuto As New BusinessEntities.RabbitMQ_BE.DetalleColaAutoBE
        Dim productos As String = ""

        ' Builds a quoted, comma-separated IN list and doubles any single quote in a code. For
        ' example, codes P1 and A'1 give 'P1','A''1',
        For Each item In BE.Detalles
            productos = productos & "'" & Replace(item.Codigo_Producto, "'", "''") & "',"
        Next
        ' Drops the trailing comma. With no detalles the string is empty, so Substring(0, -1)
        ' throws ArgumentOutOfRangeException.
        productos = productos.Substring(0, productos.Length - 1)
        Dim movimiento_colas As String = ""
        ' The document code sets the direction: "007" gives "E", and "008" or "005" gives "S". Any
        ' other code leaves an empty string, which is sent as ''.
        Select Case BE.Codigo_Documento
            Case "007"
                movimiento_colas = "E"
            Case "008", "005"
                movimiento_colas = "S"
        End Select


        ' Company, warehouse and movement come back as constant columns so each row carries them.
        ' Price and discount are scalar subqueries keyed by parent code and list id, and each
        ' falls back to 0.00 when there is no entry.
        sSQL = "select distinct" & _
                   " @idempresa as idempresa ," & _
                   " @idalmacen as idalmacen," & _
                   " @idmovimiento as idmovimiento " & _
                   ",a.codigo_marca " & _
                   ", '" & movimiento_colas & "' as entrada_salida  " & _
                   ", a.codigo_padre " & _
                   ",a.codigo_producto  " & _
                   ", isnull((select precio as precio from lista_precios_detalle_item " & _
                   " where codigo_producto = a.codigo_padre and idlista = " & Row("idlista") & "),0.00) as precio " & _
                   ",isnull((select porc_descuento as porc_descuento from lista_precios_detalle_item " & _
                   "where codigo_producto = a.codigo_padre and idlista = " & Row("idlista") & "),0.00) as porc_descuento " & _
                   "from productos a  with (nolock)  " & _
                  "where a.codigo_producto in (" & productos & ")"

        sCommand = dbBase.GetSqlStringCommand(sSQL)
        ' The company id comes from the "idempresa" app setting, not from BE.
        dbBase.AddInParameter(sCommand, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        dbBase.AddInParameter(sCommand, "@idalmacen", DbType.String, BE.IdAlmacen)
        dbBase.AddInParameter(sCommand, "@idmovimiento", DbType.String, BE.IdMovimiento)
        sCommand.CommandTimeout = 100000000
        Using DR As Common.DbDataReader = dbBase.ExecuteReader(sCommand)
            If DR.HasRows Then
                While DR.Read
                    DetalleQueueAuto = New BusinessEntities.RabbitMQ_BE.DetalleColaAutoBE
                    ' Each result row takes its quantity from the first detalle with the same
                    ' code. Later detalles with that code add nothing, because Exit For stops the
                    ' scan.
                    For Each item In BE.Detalles
                        If DR("codigo_producto") = item.Codigo_Producto Then
                            DetalleQueueAuto.idempresa = IIf(IsDBNull(DR("idempresa")), "0", DR("idempresa"))
                            DetalleQueueAuto.idalmacen = IIf(IsDBNull(DR("idalmacen")), "0", DR("idalmacen"))
                            DetalleQueueAuto.idmovimiento = IIf(IsDBNull(DR("idmovimiento")), "0", DR("idmovimiento"))
                            DetalleQueueAuto.entrada_salida = IIf(IsDBNull(DR("entrada_salida")), "", DR("entrada_salida"))
                            DetalleQueueAuto.codigo_producto = IIf(IsDBNull(DR("codigo_producto")), "", DR("codigo_producto"))
                            DetalleQueueAuto.codigo_padre = IIf(IsDBNull(DR("codigo_padre")), "", DR("codigo_padre"))
                            DetalleQueueAuto.precio = Format(IIf(IsDBNull(DR("precio")), "0.0", DR("precio")), "##,##0.00")
                            ' Formatted like the price, so a quantity of 3 becomes "3.00". Brand
                            ' and weight are fixed values on this path.
                            DetalleQueueAuto.cantidad = Format(item.Cantidad, "##,##0.00")
                            DetalleQueueAuto.porc_descuento = Format(IIf(IsDBNull(DR("porc_descuento")), "0.0", DR("porc_descuento")), "##,##0.00")
                            DetalleQueueAuto.marca = ""
                            DetalleQueueAuto.peso = "0.00"
                            LISTADATA.Add(DetalleQueueAuto)
                            Exit For
                        End If
                    Next

                End While
            End If
        End Using
        Return LISTADATA
    End Function

    ''' <summary>
    ''' Returns every REPOSICIONES_COLAS row whose FLAG_ENVIADO is 'S'.
    ''' ActualizarReposicionesParaEnviarColas sets that flag to 'N', which keeps a processed row out
    ''' of later results. Failures are rethrown as a plain Exception that carries only the message.
    ''' </summary>
    Public Shared Function ListarReposicionesParaEnviarColas() As DataTable
        Dim sCommand As System.Data.Common.DbCommand
        Dim dbBase As SqlDatabase
        Dim consulta As DataTable = New DataTable
        Dim sSQL As String = "SELECT * FROM REPOSICIONES_COLAS WITH(NOLOCK) WHERE FLAG_ENVIADO='S'"
        dbBase = New SqlDatabase(General.Conexion)
        sCommand = dbBase.GetSqlStringCommand(sSQL)
        Try
            sCommand.CommandTimeout = 100000000
            consulta = dbBase.ExecuteDataSet(sCommand).Tables(0)
            Return consulta
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets FLAG_ENVIADO to 'N' for one reposition. The function returns True when at least one row
    ''' changed and False when the id matches nothing.
    ''' </summary>
    Public Shared Function ActualizarReposicionesParaEnviarColas(ByVal IDREPOSICION As String) As Boolean
        Dim sCommand As System.Data.Common.DbCommand
        Dim dbBase As SqlDatabase
        Dim valor As Boolean = False
        Dim InSuccess As Integer
        dbBase = New SqlDatabase(General.Conexion)

        Dim sSQL As String = ""

        sSQL = "UPDATE REPOSICIONES_COLAS SET FLAG_ENVIADO='N'  WHERE IDREPOSICION=@IDREPOSICION "
        sCommand = dbBase.GetSqlStringCommand(sSQL)
        dbBase.AddInParameter(sCommand, "@IDREPOSICION", DbType.String, IDREPOSICION)
        sCommand.CommandTimeout = 100000000
        InSuccess = dbBase.ExecuteNonQuery(sCommand)

        If InSuccess >= 1 Then
            valor = True
        End If

        Return valor

    End Function

    ''' <summary>
    ''' Reads the VW_TRANSFERENCIAS rows for one reposition id and appends one DetalleColaBE per row
    ''' to General.ListaDetMQ, as EnviarColasRabbit does, but takes the quantity from the view's
    ''' CANTIDAD column. It returns True even when no row is found, so callers must check
    ''' General.ListaDetMQ_Valor. The integer id is written into the SQL text as a number.
    ''' </summary>
    Public Shared Function EnviarColasRabbitTransferencias(ByVal IDTRANSACCION As Integer, ByVal TIPO As String) As Boolean
        Dim sCommand As System.Data.Common.DbCommand
        Dim dbBase As SqlDatabase
        Dim sSQL As String = ""
        dbBase = New SqlDatabase(General.Conexion)
        General.ListaDetMQ_Valor = False
        Dim Detalle As New TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaBE
        sSQL = "SELECT * FROM VW_TRANSFERENCIAS WHERE IDREPOSICION= " & IDTRANSACCION
        sCommand = dbBase.GetSqlStringCommand(sSQL)
        sCommand.CommandTimeout = 100000000
        Using DR As Common.DbDataReader = dbBase.ExecuteReader(sCommand)
            If DR.HasRows Then
                While DR.Read
                    Detalle = New TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaBE
                    Detalle.idempresa = IIf(IsDBNull(DR("IDEMPRESA")), "0", DR("IDEMPRESA"))
                    Detalle.idalmacen = IIf(IsDBNull(DR("IDALMACEN")), "0", DR("IDALMACEN"))
                    Detalle.idmovimiento = IIf(IsDBNull(DR("IDMOVIMIENTO")), "0", DR("IDMOVIMIENTO"))
                    ' TIPO "E" keeps the view's own direction and "A" forces "E". Any other value
                    ' leaves entrada_salida at its DetalleColaBE default.
                    If TIPO = "E" Then
                        Detalle.entrada_salida = IIf(IsDBNull(DR("ENTRADA_SALIDA")), "", DR("ENTRADA_SALIDA"))

                    ElseIf TIPO = "A" Then

                        Detalle.entrada_salida = "E"
                    End If
                    Detalle.codigo_producto = IIf(IsDBNull(DR("CODIGO_PRODUCTO")), "", DR("CODIGO_PRODUCTO"))
                    Detalle.codigo_padre = IIf(IsDBNull(DR("CODIGO_PADRE")), "", DR("CODIGO_PADRE"))
                    Detalle.marca = IIf(IsDBNull(DR("MARCA")), "", DR("MARCA"))
                    Detalle.precio = Format(IIf(IsDBNull(DR("PRECIO")), "0.0", DR("PRECIO")), "##,##0.00")
                    Detalle.cantidad = IIf(IsDBNull(DR("CANTIDAD")), "0", DR("CANTIDAD"))
                    Detalle.porc_descuento = Format(IIf(IsDBNull(DR("PORC_DESCUENTO")), "0.0", DR("PORC_DESCUENTO")), "##,##0.00")
                    Detalle.peso = Format(IIf(IsDBNull(DR("PESO")), "0.0", DR("PESO")), "##,##0.00")

                    General.ListaDetMQ.Add(Detalle)
                    General.ListaDetMQ_Valor = True
                End While
            End If
        End Using

        Return True
    End Function

End Class
