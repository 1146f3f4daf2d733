Imports TelviZo.BusinessEntities.RabbitMQ_BE
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.DataAccess.SooModificaciones
Imports TelviZo.DataAccess.General_DAO

Imports System.Data.SqlServerCe
Imports Utilitarios

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Reads product, brand, price, discount, weight and movement-direction data into DetalleColaBE
    ''' records, and tracks which text-log headers are still pending through the FLAG_COLA column of
    ''' LOG_TXT_CABECERA. TraerLogTxtCabecera lists pending text-log ids with their kardex ids.
    ''' EnviarColasRabbitLog loads every detail row of one kardex into the shared
    ''' General.ListaDetMQLog and raises General.ListaDetMQ_Valor when rows exist.
    ''' ActualizarLogTxtCabecera sets FLAG_COLA to 'S', which takes that id out of the pending
    ''' query. EnviarColasRabbitItem builds a record for a single product with a quantity given by
    ''' the caller. Every method opens its own SqlDatabase on General.Conexion.
    ''' </summary>
    Public Shared Function EnviarColasRabbitItem(ByVal IdAlmacen As String, ByVal idempresa As String, ByVal IdMovimiento As String, ByVal Codigo_Producto As String, ByVal Cantidad As Integer, ByVal filtro As String) As DetalleColaBE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim sql As String = ""
        db = New SqlDatabase(General.Conexion)
        ' The shared flag is reset here but this method never sets it back to True, so after this
        ' call it reads False no matter how many rows are found.
        General.ListaDetMQ_Valor = False
        Dim lista As New DetalleColaBE

        ' The filtro text is pasted as raw SQL into both subqueries, ahead of the parameter
        ' conditions. It must be a complete boolean predicate. Because the W subquery only has
        ' aliases a, b and c, it may reference only those. The Y subquery is left-joined, so a
        ' product with no price line for its parent code still returns, with PRECIO,
        ' PORC_DESCUENTO and PESO defaulted to 0. The W subquery is an inner join, so the
        ' product's brand must be tied to a queue permission for the given store, company and
        ' movement, or nothing is returned.
        sql = "select distinct w.idempresa,w.idalmacen,w.idmovimiento,w.idlista,z.codigo_marca,z.MARCA,w.flag_mayorista,w.MOVIMIENTO_ALMACEN,w.ENTRADA_SALIDA, " & _
        " x.CODIGO_PADRE,x.CODIGO_PRODUCTO, isnull(y.PRECIO,0.0) as PRECIO, isnull(y.PORC_DESCUENTO,0.0) as PORC_DESCUENTO , x.IDLINEA, isnull(U.PESO ,0.0) AS PESO  from productos x  with (nolock) " & _
        " inner join FAMILIA_LINEAS U with (nolock) on x.IDLINEA=U.IDLINEA " & _
        " Left Join " & _
        " (select a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA, f.CODIGO_PRODUCTO as CODIGO_PADRE, f.PRECIO, f.PORC_DESCUENTO  " & _
        " from almacenes_permisos_queue a with (nolock)  " & _
        " inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa  " & _
        " inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
        " inner join LISTA_PRECIOS_DETALLE_ITEM f with (nolock) on  a.idlista=f.IDLISTA  " & _
        " where " & filtro & " and a.idalmacen=@idalmacen and a.idempresa=@idempresa and a.idmovimiento=@idmovimiento  )Y" & _
        " on x.CODIGO_PADRE=y.CODIGO_PADRE " & _
        " inner join M_MARCAS z with (nolock) on x.codigo_marca=z.CODIGO_MARCA  " & _
        " inner join" & _
        " (select a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA  " & _
        " from almacenes_permisos_queue a with (nolock)  " & _
        " inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa  " & _
        " inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
        " where " & filtro & " and a.idalmacen=@idalmacen and a.idempresa=@idempresa and a.idmovimiento=@idmovimiento ) W" & _
        " on z.CODIGO_MARCA=w.codigo_marca " & _
        " where x.CODIGO_PRODUCTO=@codigo_producto "

        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idalmacen", DbType.String, IdAlmacen)
        db.AddInParameter(cmd, "@idempresa", DbType.String, idempresa)
        db.AddInParameter(cmd, "@idmovimiento", DbType.String, IdMovimiento)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        ' CommandTimeout is in seconds, so this value lets the query run for a practically
        ' unlimited time.
        cmd.CommandTimeout = 100000000

        Using dr As DbDataReader = db.ExecuteReader(cmd)
            If dr.HasRows Then
                While dr.Read
                    ' Each row replaces lista. The returned object therefore holds the last row
                    ' read, or the blank DetalleColaBE from above when the query finds no rows.
                    lista = New DetalleColaBE

                    lista.idempresa = IIf(IsDBNull(dr("idempresa")), "0", dr("idempresa"))
                    lista.idalmacen = IIf(IsDBNull(dr("idalmacen")), "0", dr("idalmacen"))
                    lista.idmovimiento = IIf(IsDBNull(dr("idmovimiento")), "0", dr("idmovimiento"))
                    lista.entrada_salida = IIf(IsDBNull(dr("ENTRADA_SALIDA")), "", dr("ENTRADA_SALIDA"))
                    lista.codigo_producto = IIf(IsDBNull(dr("CODIGO_PRODUCTO")), "", dr("CODIGO_PRODUCTO"))
                    lista.codigo_padre = IIf(IsDBNull(dr("CODIGO_PADRE")), "", dr("CODIGO_PADRE"))
                    lista.marca = IIf(IsDBNull(dr("MARCA")), "", dr("MARCA"))
                    ' Numbers are formatted as text with two decimals and grouping, for example
                    ' 1234.5 becomes "1,234.50", using the current culture's separators.
                    lista.precio = Format(IIf(IsDBNull(dr("PRECIO")), "0.0", dr("PRECIO")), "##,##0.00")
                    ' The quantity is not read from the database; it is always the Cantidad
                    ' argument passed in.
                    lista.cantidad = Cantidad
                    lista.porc_descuento = Format(IIf(IsDBNull(dr("PORC_DESCUENTO")), "0.0", dr("PORC_DESCUENTO")), "##,##0.00")
                    lista.peso = Format(IIf(IsDBNull(dr("PESO")), "0.0", dr("PESO")), "##,##0.00")
                End While
            End If
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Fills General.ListaDetMQLog with one record per product line of the given kardex. It always
    ''' returns True, so callers must check General.ListaDetMQ_Valor or the list to learn whether
    ''' anything was found.
    ''' </summary>
    Public Shared Function EnviarColasRabbitLog(ByVal IDKARDEX As String) As Boolean
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim sql As String = ""
        db = New SqlDatabase(General.Conexion)
        ' The shared list is cleared first, so it only ever holds the rows of the latest call; a
        ' kardex with no rows leaves it empty and the flag False.
        General.ListaDetMQLog.Clear()

        General.ListaDetMQ_Valor = False
        Dim lista As New DetalleColaBE

        ' XA sums detail_KARDEX quantities per product of the kardex, limited to brands with
        ' flag_mayorista 'S'. XB is left-joined only where its quantity exceeds XA's. Example: XA
        ' 3 and XB 5 join, giving ENTRADA_SALIDA 'E' and CANTIDAD 2. XA 3 and XB 3 do not join,
        ' because the difference 0 fails the join condition. XB is then null, so the row keeps the
        ' movement's own direction and CANTIDAD 3. The XB side also requires a reposition matching
        ' the kardex's IDREPOSICION, with no IDPEDIDO and the literal store id 196 as origin or
        ' destination.
        sql = "	    SELECT xa.idempresa, xa.idalmacen, xa.idmovimiento, xa.idlista, xa.codigo_marca, xa.MARCA, xa.flag_mayorista, xa.MOVIMIENTO_ALMACEN, " & _
    "	    case  " & _
    "	    when xb.CANTIDAD-xa.CANTIDAD=0 then 'S' " & _
    "	    when xb.CANTIDAD-xa.CANTIDAD>0 then 'E'  " & _
    "      when xb.CANTIDAD is null then xa.ENTRADA_SALIDA " & _
    "	    end as ENTRADA_SALIDA, " & _
    "	    xa.CODIGO_PADRE, xa.CODIGO_PRODUCTO, xa.PRECIO, xa.PORC_DESCUENTO, xa.IDLINEA, xa.PESO, " & _
    "	    case  " & _
    "	    when xb.CANTIDAD-xa.CANTIDAD=0 then 0 " & _
    "	    when xb.CANTIDAD-xa.CANTIDAD>0 then xb.CANTIDAD-xa.CANTIDAD  " & _
    "      when xb.CANTIDAD is null then xa.CANTIDAD " & _
    "	    end as CANTIDAD " & _
    "	    FROM (select  xx.IDREPOSICION,w.idempresa,w.idalmacen,w.idmovimiento,w.idlista,z.codigo_marca,z.MARCA,w.flag_mayorista,w.MOVIMIENTO_ALMACEN,w.ENTRADA_SALIDA, " & _
    "         x.CODIGO_PADRE,x.CODIGO_PRODUCTO, isnull(y.PRECIO,0.0) as PRECIO, isnull(y.PORC_DESCUENTO,0.0) as PORC_DESCUENTO , x.IDLINEA, isnull(U.PESO ,0.0) AS PESO , SUM(xx.CANTIDAD) AS CANTIDAD " & _
    "         from productos x  with (nolock) " & _
    "         inner join FAMILIA_LINEAS U with (nolock) on x.IDLINEA=U.IDLINEA   " & _
    "         Left Join " & _
    "           (select g.IDREPOSICION,a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA, f.CODIGO_PRODUCTO as CODIGO_PADRE, f.PRECIO, f.PORC_DESCUENTO  " & _
    "            from almacenes_permisos_queue a with (nolock)  " & _
    "            inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa  " & _
    "            inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
    "            inner join LISTA_PRECIOS_DETALLE_ITEM f with (nolock) on  a.idlista=f.IDLISTA  " & _
    "            inner join CABECERA_KARDEX g  with (nolock) on g.IDKARDEX=@idkardex and a.idalmacen=g.IDALMACEN and a.idempresa=g.IDEMPRESA and a.idmovimiento=g.IDMOVIMIENTO   " & _
    "	    INNER JOIN PRODUCTOS H with (nolock) on F.CODIGO_PRODUCTO=H.CODIGO_PRODUCTO AND B.codigo_marca=H.CODIGO_MARCA " & _
    "         where b.flag_mayorista='S' )Y on x.CODIGO_PADRE=y.CODIGO_PADRE   " & _
    "         inner join M_MARCAS z with (nolock) on x.codigo_marca=z.CODIGO_MARCA   " & _
    "         inner join " & _
    "(select g.IDREPOSICION,a.idempresa,a.idalmacen,a.idmovimiento,a.idlista,b.codigo_marca,b.flag_mayorista,c.MOVIMIENTO_ALMACEN,c.ENTRADA_SALIDA  " & _
    "            from almacenes_permisos_queue a with (nolock)  " & _
    "            inner join marca_empresas b with (nolock)  on a.idempresa=b.idempresa  " & _
    "            inner join almacenes_movimientos c with (nolock) on a.idmovimiento=c.IDMOVIMIENTO  " & _
    "            inner join CABECERA_KARDEX g  with (nolock) on g.IDKARDEX=@idkardex and a.idalmacen=g.IDALMACEN and a.idempresa=g.IDEMPRESA and a.idmovimiento=g.IDMOVIMIENTO   " & _
    "           where b.flag_mayorista='S' ) W on z.CODIGO_MARCA=w.codigo_marca   " & _
    "         inner join (select a.IDREPOSICION,a.IDMOVIMIENTO,a.IDEMPRESA,a.IDALMACEN,b.CODIGO_PRODUCTO, b.CANTIDAD " & _
    " 			from CABECERA_KARDEX a  with (nolock), detalle_KARDEX b  with (nolock) where a.IDKARDEX=b.IDKARDEX and a.IDKARDEX=@idkardex) XX on XX.CODIGO_PRODUCTO=x.CODIGO_PRODUCTO  " & _
    "	     GROUP BY xx.IDREPOSICION,w.idempresa,w.idalmacen,w.idmovimiento,w.idlista,z.codigo_marca,z.MARCA,w.flag_mayorista,w.MOVIMIENTO_ALMACEN,w.ENTRADA_SALIDA, " & _
    "          x.CODIGO_PADRE,x.CODIGO_PRODUCTO, isnull(y.PRECIO,0.0) , isnull(y.PORC_DESCUENTO,0.0) , x.IDLINEA, isnull(U.PESO ,0.0) " & _
    "				) XA " & _
    "	   left JOIN (select * from [dbo].[VW_TRANSFERENCIAS]  with (nolock) where " & _
    "			 IDREPOSICION IN (SELECT IDREPOSICION FROM REPOSICIONES_CABECERA  with (nolock) " & _
    "			 WHERE IDPEDIDO IS NULL AND (IDALMACEN_ORIGEN= 196 OR IDALMACEN_DESTINO=196)  " & _
    "			 AND IDREPOSICION=(SELECT IDREPOSICION FROM CABECERA_KARDEX  with (nolock) WHERE IDKARDEX=@idkardex))) XB ON XA.IDREPOSICION=xb.IDREPOSICION and xa.CODIGO_PRODUCTO=xb.CODIGO_PRODUCTO " & _
    "			 and xb.CANTIDAD-xa.CANTIDAD>0  "

        cmd = db.GetSqlStringCommand(sql)
        ' The same @idkardex parameter serves all four places it appears in the query.
        db.AddInParameter(cmd, "@idkardex", DbType.String, IDKARDEX)
        cmd.CommandTimeout = 100000000

        Using dr As DbDataReader = db.ExecuteReader(cmd)
            If dr.HasRows Then
                While dr.Read
                    ' A new object is created per row so that each list entry is distinct; reusing
                    ' one instance would make every entry equal the last row.
                    lista = New DetalleColaBE

                    lista.idempresa = IIf(IsDBNull(dr("idempresa")), "0", dr("idempresa"))
                    lista.idalmacen = IIf(IsDBNull(dr("idalmacen")), "0", dr("idalmacen"))
                    lista.idmovimiento = IIf(IsDBNull(dr("idmovimiento")), "0", dr("idmovimiento"))
                    lista.entrada_salida = IIf(IsDBNull(dr("ENTRADA_SALIDA")), "", dr("ENTRADA_SALIDA"))
                    lista.codigo_producto = IIf(IsDBNull(dr("CODIGO_PRODUCTO")), "", dr("CODIGO_PRODUCTO"))
                    lista.codigo_padre = IIf(IsDBNull(dr("CODIGO_PADRE")), "", dr("CODIGO_PADRE"))
                    lista.marca = IIf(IsDBNull(dr("MARCA")), "", dr("MARCA"))
                    lista.precio = Format(IIf(IsDBNull(dr("PRECIO")), "0.0", dr("PRECIO")), "##,##0.00")
                    ' Unlike the item method, CANTIDAD here comes from the query's CASE result,
                    ' not from an argument.
                    lista.cantidad = IIf(IsDBNull(dr("CANTIDAD")), "0", dr("CANTIDAD"))
                    lista.porc_descuento = Format(IIf(IsDBNull(dr("PORC_DESCUENTO")), "0.0", dr("PORC_DESCUENTO")), "##,##0.00")
                    lista.peso = Format(IIf(IsDBNull(dr("PESO")), "0.0", dr("PESO")), "##,##0.00")

                    ' The flag turns True on the first row added and stays True for the rest of
                    ' the loop.
                    General.ListaDetMQLog.Add(lista)
                    General.ListaDetMQ_Valor = True
                End While
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns a table with columns idtxt and idkardex for every text-log header still marked
    ''' FLAG_COLA 'N' whose kardex matches a queue permission on movement and store.
    ''' </summary>
    Public Shared Function TraerLogTxtCabecera() As DataTable
        ' Type 'DM' rows also require a non-null IDREPOSICION, while 'RM' rows do not. UNION ALL
        ' keeps duplicates, so one idtxt may appear once per matching permission row.
        Dim sql As String = "  select IDTXT_DINET as idtxt,idkardex from CABECERA_KARDEX a with (nolock) inner join almacenes_permisos_queue b with (nolock)  on a.IDMOVIMIENTO=b.idmovimiento and a.IDALMACEN=b.idalmacen where IDTXT_DINET in (select idtxt from LOG_TXT_CABECERA a  with (nolock) where tipo IN ('DM')  and FLAG_COLA='N')  and IDREPOSICION is not null  " & _
                " union all " & _
                "select IDTXT_DINET as idtxt,idkardex from CABECERA_KARDEX a with (nolock)  inner join almacenes_permisos_queue b with (nolock)  on a.IDMOVIMIENTO=b.idmovimiento and a.IDALMACEN=b.idalmacen where IDTXT_DINET in (select idtxt from LOG_TXT_CABECERA a  with (nolock) where tipo IN ('RM')  and FLAG_COLA='N') "

        Dim dbms As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = dbms.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return dbms.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks one text-log header as processed. After this, TraerLogTxtCabecera no longer returns
    ''' it, because that query only selects FLAG_COLA 'N'.
    ''' </summary>
    Public Shared Function ActualizarLogTxtCabecera(ByVal idtxt As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Dim ok As Boolean = False

        sql = ""
        sql = sql & "update LOG_TXT_CABECERA set FLAG_COLA='S' where idtxt=@idtxt "
        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idtxt", DbType.String, idtxt)
        cmd.CommandTimeout = 100000000

        ' Returns True when at least one row was updated. An unknown idtxt updates zero rows and
        ' returns False; running it again on an id already marked 'S' still counts the row and
        ' returns True.
        If db.ExecuteNonQuery(cmd) >= 1 Then ok = True

        Return ok
    End Function

End Class
