Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Data access for the supply control report: its one shared method builds a single SQL batch, runs
''' it and returns the resulting table, keeping no state between calls.
''' </summary>
Public Class ControlAbastecimientos_DAO
    ''' <summary>
    ''' Returns rows of stock, cross-balance and wholesale amounts per product and document key.
    ''' filtro is appended right after "WHERE 1=1", so a non-empty value must start with a connector
    ''' such as AND and may use the aliases x, B, C, D and E. An empty string returns every product
    ''' that has stock.
    ''' </summary>
    Public Shared Function Busqueda_Detalle(ByVal filtro As String) As DataTable

        Dim dtListado As New DataTable
        Dim sql As String
        Dim ObjetoBd As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand
        Dim cn As DbConnection
        Try
            ' This connection is opened and later disposed, while the query itself runs through
            ' ObjetoBd.ExecuteDataSet.
            cn = ObjetoBd.CreateConnection
            Try
                cn.Open()
                Try


                    ' Loads today's stock from USP_STOCK_DISPONIBLE_CD, passing the date as a
                    ' yyyymmdd string, then keeps every other source to products present in that
                    ' stock. Cross-balance quantities come only from the highest idcruce and stay
                    ' positive. Replenishments of types 1 and 3, orders and separations in states
                    ' 01 or 29 are summed as negative amounts. The left joins can give several
                    ' rows per product, one per combination of matching ids, and LLAVE joins those
                    ' ids with '-', using 0 where nothing matched. STOCK_DISPONIBLE adds all four
                    ' amounts: cruce 100, replenishment -10, order -20 and separation -5 give 65.
                    sql = " declare @stock table (CODIGO_PRODUCTO varchar(20) ,cantidad  decimal(12,2),codigo_padre varchar(20))  declare @fecha varchar(8)  set @fecha= (select convert(varchar,year(getdate()))+RIGHT('00'+convert(varchar,month(getdate())) ,2)+RIGHT('00'+convert(varchar,day(getdate())) ,2))    insert into @stock  exec USP_STOCK_DISPONIBLE_CD @fecha     DECLARE @DMPRODUCTO TABLE (CODIGO_PRODUCTO varchar(20),PRODUCTO varchar(200),CATEGORIA varchar(100),LINEA varchar(50))  INSERT INTO @DMPRODUCTO  select A.CODIGO_PRODUCTO,a.PRODUCTO,A.CATEGORIA,A.LINEA from [torberio_faro_reporting].[dbo].[DATAMART_LOGISTICA_PRODUCTOS] A with(nolock)       inner join @stock b on  a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO       DECLARE @ALMACENES_CRUCE_DETALLE TABLE (IDITEM int,CODIGO_PRODUCTO varchar(20),CANTIDAD decimal(12,2))  INSERT INTO @ALMACENES_CRUCE_DETALLE  select a.IDITEM ,a.codigo_producto,SUM(a.cantidad) AS CANTIDAD  	from ALMACENES_CRUCE_DETALLE a with(nolock)  	inner join @stock b on  a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO  	where idcruce in (select max(idcruce) from almacenes_cruce_cabecera with(nolock) )  	  	GROUP BY a.IDITEM ,a.codigo_producto  	     	  DECLARE @reposiciones_detalle TABLE (IDITEM int,CODIGO_PRODUCTO varchar(20),CANTIDAD decimal(12,2))  INSERT INTO @reposiciones_detalle  select a.IDITEM ,a.codigo_producto,SUM(abs(a.cantidad))*-1 AS CANTIDAD    	from reposiciones_detalle a with(nolock)    	  	 inner join reposiciones_cabecera b with(nolock) on a.idreposicion = b.idreposicion     	  	 inner join @stock c on  a.CODIGO_PRODUCTO=c.CODIGO_PRODUCTO  	 where isnull(b.idinterface,1)=1    	and b.idtipo in ('1','3')    	and b.codigo_estado in ('01','29')  	  	 GROUP BY a.IDITEM ,a.codigo_producto	    DECLARE @pedido_detalle TABLE (IDPEDIDO int,CODIGO_PRODUCTO varchar(20),CANTIDAD decimal(12,2))  INSERT INTO @pedido_detalle	   select ax.IDPEDIDO ,ax.codigo_producto,SUM(abs(ax.cantidad))*-1 AS CANTIDAD    	from pedido_detalle ax with(nolock)    	  		 inner join pedido_cabecera bx with(nolock) on ax.idpedido = bx.idpedido     	  		 inner join @stock c on  ax.CODIGO_PRODUCTO=c.CODIGO_PRODUCTO  		 where   	bx.codigo_estado in ('01','29')  	  		 GROUP BY ax.IDPEDIDO ,ax.codigo_producto  		   DECLARE @SEPARACION_DETALLE TABLE (IDORDEN int,CODIGO_PRODUCTO varchar(20),CANTIDAD decimal(12,2))  INSERT INTO @SEPARACION_DETALLE	   select ax.IDORDEN,ax.codigo_producto,SUM(abs(ax.cantidad))*-1 AS CANTIDAD    	from SEPARACION_DETALLE ax with(nolock)    	  			 inner join SEPARACION_CABECERA bx with(nolock) on ax.IDSEPARACION = bx.IDSEPARACION     	  			 inner join @stock c on  ax.CODIGO_PRODUCTO=c.CODIGO_PRODUCTO  			 where   	bx.codigo_estado in ('01','29')    	  			 GROUP BY ax.IDORDEN,ax.codigo_producto    DECLARE @TABLA table (LLAVE varchar(50),CODIGO_PRODUCTO varchar(20),PRODUCTO varchar(200),CATEGORIA varchar(100),LINEA varchar(50),	  					CRUCE_SALDOS decimal(12,2),	TRANS_REGULARES  decimal(12,2),	MAYORISTA_NETO  decimal(12,2),	  					STOCK_DISPONIBLE  decimal(12,2),MAYORISTA_NETO1  decimal(12,2),PEDIDO_COMERCIAL  decimal(12,2),	MAYORISTA_NETO2  decimal(12,2))  DECLARE @TABLA_FINAL table (LLAVE varchar(50),CODIGO_PRODUCTO varchar(20),PRODUCTO varchar(200),CATEGORIA varchar(100),LINEA varchar(50),	  					CRUCE_SALDOS decimal(12,2),	TRANS_REGULARES  decimal(12,2),	MAYORISTA_NETO  decimal(12,2),	  					STOCK_DISPONIBLE  decimal(12,2),MAYORISTA_NETO1  decimal(12,2),PEDIDO_COMERCIAL  decimal(12,2),	MAYORISTA_NETO2  decimal(12,2))		  insert into @TABLA					   select convert(varchar,ISNULL(b.IDITEM,0)) +'-'+ convert(varchar,ISNULL(d.IDPEDIDO,0)) + '-'+ convert(varchar,ISNULL(c.IDITEM,0)) +'-'+convert(varchar,ISNULL (e.IDORDEN,0)) as LLAVE,   ISNULL(X.CODIGO_PRODUCTO,'') AS CODIGO_PRODUCTO,ISNULL(X.PRODUCTO,'') AS PRODUCTO,ISNULL(X.CATEGORIA,'') AS CATEGORIA,ISNULL(X.LINEA,'') AS LINEA  ,     ISNULL(B.CANTIDAD,0) AS CRUCE_SALDOS    ,ISNULL(C.CANTIDAD,0) AS TRANS_REGULARES  ,ISNULL(E.CANTIDAD,0) + ISNULL(D.CANTIDAD,0) AS MAYORISTA_NETO    ,ISNULL(B.CANTIDAD,0)+ ISNULL(C.CANTIDAD,0) + ISNULL(D.CANTIDAD,0) +  ISNULL(E.CANTIDAD,0)  AS STOCK_DISPONIBLE       ,ISNULL(E.CANTIDAD,0)*-1 AS MAYORISTA_NETO1  ,ISNULL(D.CANTIDAD,0) AS PEDIDO_COMERCIAL     ,ISNULL(E.CANTIDAD,0)*-1 + ISNULL(D.CANTIDAD,0) AS MAYORISTA_NETO2      FROM @DMPRODUCTO x   LEFT JOIN @ALMACENES_CRUCE_DETALLE  B ON X.CODIGO_PRODUCTO=B.CODIGO_PRODUCTO       LEFT JOIN @reposiciones_detalle C ON C.CODIGO_PRODUCTO=X.CODIGO_PRODUCTO       LEFT JOIN @pedido_detalle D ON D.CODIGO_PRODUCTO=X.CODIGO_PRODUCTO       LEFT JOIN @SEPARACION_DETALLE E ON E.CODIGO_PRODUCTO=X.CODIGO_PRODUCTO    	   WHERE 1=1   "


                    ' With an empty filter the batch ends at "WHERE 1=1", which matches every row.
                    If filtro <> "" Then
                        sql = sql & filtro
                    End If

                    ' A cursor over @TABLA, grouped by product, copies single-row products
                    ' unchanged into @TABLA_FINAL. It walks multi-row products in LLAVE string
                    ' order to draw down the cross balance. The first row is copied as is and
                    ' starts a running balance of CRUCE_SALDOS minus |MAYORISTA_NETO|. Each later
                    ' row shows that balance as CRUCE_SALDOS and shows the balance minus its own
                    ' |MAYORISTA_NETO| as STOCK_DISPONIBLE, which becomes the new balance. With
                    ' cruce 100 and wholesale -30, -20 and -10, the second row shows 70 and 50 and
                    ' the third shows 50 and 40. A balance of exactly zero makes the next row be
                    ' treated as a first row.
                    sql = sql & "  order by 1,2     DECLARE @CODIGO_PRODUCTO VARCHAR(100)  DECLARE @REPETIDO AS nvarchar(3)    DECLARE CursorTabla CURSOR FOR SELECT CODIGO_PRODUCTO, COUNT (*) as REPETIDO  FROM  @TABLA GROUP BY CODIGO_PRODUCTO order by CODIGO_PRODUCTO    OPEN CursorTabla       FETCH NEXT FROM CursorTabla INTO @CODIGO_PRODUCTO,@REPETIDO        WHILE @@fetch_status = 0      	BEGIN      		IF (@REPETIDO=1)  			BEGIN  			INSERT INTO @TABLA_FINAL  			SELECT * FROM @TABLA WHERE CODIGO_PRODUCTO=@CODIGO_PRODUCTO  			END  		ELSE  			BEGIN  				DECLARE @LLAVE2 VARCHAR(100)  				DECLARE @CODIGO_PRODUCTO2 VARCHAR(100)  				DECLARE @CRUCE_SALDOS2 DECIMAL(12,2)  				DECLARE @MAYORISTA_NETO2 DECIMAL(12,2)  				DECLARE @TEMPORAL DECIMAL(12,2)  				DECLARE @TEMPORAL2 DECIMAL(12,2)  				DECLARE CursorTablaStock CURSOR FOR SELECT LLAVE, CODIGO_PRODUCTO, CRUCE_SALDOS, MAYORISTA_NETO FROM  @TABLA WHERE  CODIGO_PRODUCTO=@CODIGO_PRODUCTO ORDER BY LLAVE  				SET @TEMPORAL=0  				OPEN CursorTablaStock      				 FETCH NEXT FROM CursorTablaStock INTO @LLAVE2, @CODIGO_PRODUCTO2, @CRUCE_SALDOS2, @MAYORISTA_NETO2     				  WHILE @@fetch_status = 0      					BEGIN  						IF (@TEMPORAL=0)  							BEGIN  								SET @TEMPORAL=@CRUCE_SALDOS2 - ABS(@MAYORISTA_NETO2)  								INSERT INTO @TABLA_FINAL  								SELECT  LLAVE,CODIGO_PRODUCTO,PRODUCTO,CATEGORIA,LINEA,CRUCE_SALDOS,TRANS_REGULARES,MAYORISTA_NETO,STOCK_DISPONIBLE,  								MAYORISTA_NETO1,PEDIDO_COMERCIAL,MAYORISTA_NETO2 FROM @TABLA WHERE LLAVE=@LLAVE2  							END  						ELSE  							BEGIN  								SET @TEMPORAL2=@TEMPORAL- ABS(@MAYORISTA_NETO2)  								INSERT INTO @TABLA_FINAL  								SELECT LLAVE,CODIGO_PRODUCTO,PRODUCTO,CATEGORIA,LINEA,@TEMPORAL AS  CRUCE_SALDOS,TRANS_REGULARES,MAYORISTA_NETO, @TEMPORAL2 AS STOCK_DISPONIBLE,  								MAYORISTA_NETO1,PEDIDO_COMERCIAL,MAYORISTA_NETO2 FROM @TABLA WHERE LLAVE=@LLAVE2  								SET @TEMPORAL=@TEMPORAL2  							END  					  					FETCH NEXT FROM CursorTablaStock INTO @LLAVE2, @CODIGO_PRODUCTO2, @CRUCE_SALDOS2, @MAYORISTA_NETO2    					END     				CLOSE CursorTablaStock      				DEALLOCATE CursorTablaStock    			END    	FETCH NEXT FROM CursorTabla INTO @CODIGO_PRODUCTO,@REPETIDO       	END       CLOSE CursorTabla  DEALLOCATE CursorTabla      SELECT * FROM @TABLA_FINAL "

                    ' The batch is sent as plain text with the filter already embedded, not as
                    ' parameters.
                    dbCommand = ObjetoBd.GetSqlStringCommand(sql)
                    dbCommand.CommandTimeout = 100000000
                    ' Only the first table is read. The earlier statements all write into table
                    ' variables, so the closing SELECT from @TABLA_FINAL supplies it.
                    dtListado = ObjetoBd.ExecuteDataSet(dbCommand).Tables(0)

                    Return dtListado

                Catch ex As Exception
                    ' Any failure while building or running the query is rethrown as a plain
                    ' Exception carrying only the message, so callers lose the original type and
                    ' stack trace.
                    Throw New Exception(ex.Message)
                End Try
            Finally
                ' Runs whether the query succeeded or failed, releasing the connection created
                ' above.
                If Not cn Is Nothing Then cn.Dispose()
            End Try
        Catch ex As Exception
            ' Catches failures from creating or opening the connection, as well as those rethrown
            ' from the inner block, and again wraps just the message.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
