' Handles product data access against SQL Server through the Enterprise Library SqlDatabase
' wrapper. It covers guarded deletion of a product; lookups of a sales account, an agreed supplier
' price, the next internal sequence and a linked container product; and maintenance of
' per-warehouse stock limits in almacenes_topes. Every method is Shared and builds its own
' SqlDatabase from General.Conexion, so no state is kept between calls. Values travel as typed
' SqlParameters, and queries scoped by company read the id from the idempresa appSetting. Each
' method's Catch rethrows as a new Exception carrying only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Producto_DAO
#Region "Principal"

    ''' <summary>
    ''' Deletes a product only when nothing else refers to it. Up to six usage checks run in a fixed
    ''' order, and the first one that yields a label stops the rest. The function returns that
    ''' label, naming where the product is used. Otherwise it returns "OK" when the delete batch
    ''' touched at least one row, or "ERROR" when it touched none, for example with an unknown code.
    ''' </summary>
    Public Shared Function eliminar(ByVal codigo_producto As String) As String
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand
        Dim NuevaFila As TelviZo.BusinessEntities.Producto_BE.CompraBE
        Dim rpta As String
        NuevaFila = New TelviZo.BusinessEntities.Producto_BE.CompraBE
        Try
            Dim MiTransaccionSQL As System.Data.Common.DbTransaction
            Dim gc_consulta As String
            Dim ga_mensaje As String
            ' Using disposes the connection on every exit path, and disposing a connection also
            ' ends any transaction that was not committed.
            Using MiConexion As DbConnection = MiBaseDatos.CreateConnection()
                MiConexion.Open()
                ' The transaction is handed only to the final delete batch; the checks below call
                ' MiBaseDatos without it.
                MiTransaccionSQL = MiConexion.BeginTransaction()
                Try

                    ' Check 1 looks for documents whose detail lines hold the product, within the
                    ' configured company. The label is built from the document abbreviation,
                    ' series and number.
                    gc_consulta = "select top 1 documento=c.abreviado+' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') from cabecera_documento a " & _
                                          "left join detalle_documento b on a.idtransaccion=b.idtransaccion " & _
                                          "left join documentos c on a.codigo_documento=c.codigo_documento " & _
                                          "where a.idempresa=@idempresa and b.codigo_producto =@codigo_producto"

                    MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                    MiComando.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
                    ' A missing appSetting is sent as an empty string rather than NULL; the same
                    ' coalescing is repeated in each company-scoped check.
                    MiComando.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                    MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                    MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                    MiComando.CommandTimeout = 100000000
                    ' ExecuteScalar yields the first column of the first row, or Nothing when
                    ' there are no rows. VB compares Nothing as equal to "", so the next test
                    ' treats "no rows" and "empty label" alike.
                    ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)

                    If ga_mensaje = "" Then
                        ' Check 2 looks at purchase orders and builds a label starting with "OC ".
                        ' There is no TOP 1, but ExecuteScalar still returns only the first row's
                        ' label.
                        gc_consulta = "select documento='OC'+' '+dbo.formatnum(numero_orden,'000000') from compras_orden_cabecera a " & _
                                                "left join compras_orden_detalle b on a.idorden=b.idorden " & _
                                                "where a.idempresa=@idempresa and b.codigo_producto =@codigo_producto"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
                        MiComando.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                        MiComando.CommandTimeout = 100000000
                        ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)
                    End If

                    If ga_mensaje = "" Then
                        ' Check 3 looks at purchase requests and builds a label starting with "SC
                        ' ". The same first-row rule applies.
                        gc_consulta = "select documento='SC'+' '+dbo.formatnum(numero_solicitud,'000000') from compras_solicitud_cabecera a " & _
                                               "left join compras_solicitud_detalle b on a.idsolicitud=b.idsolicitud " & _
                                               "where a.idempresa=@idempresa and b.codigo_producto =@codigo_producto"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
                        MiComando.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                        MiComando.CommandTimeout = 100000000
                        ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)
                    End If

                    If ga_mensaje = "" Then
                        ' Check 4 looks at kardex movements and labels them the same way as check
                        ' 1, through the documents table.
                        gc_consulta = "select top 1 documento=c.abreviado+' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') from cabecera_kardex a " & _
                                           "left join detalle_kardex b on a.idkardex=b.idkardex " & _
                                           "left join documentos c on a.codigo_documento=c.codigo_documento " & _
                                           "where a.idempresa=@idempresa and b.codigo_producto =@codigo_producto"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
                        MiComando.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                        MiComando.CommandTimeout = 100000000
                        ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)
                    End If

                    If ga_mensaje = "" Then
                        ' Check 5 looks at price lists. Unlike checks 1 to 4, it has no company
                        ' condition, so an entry in any price list blocks the delete. NOLOCK lets
                        ' it read without waiting on locks held by other sessions.
                        gc_consulta = "select top 1 documento='LISTA DE PRECIOS: '+a.lista from lista_precios_cabecera a with (nolock) " & _
                                           "left join lista_precios_detalle_item b with (nolock) on a.idlista=b.idlista " & _
                                           "where b.codigo_producto =@codigo_producto"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                        MiComando.CommandTimeout = 100000000
                        ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)
                    End If

                    If ga_mensaje = "" Then
                        ' Check 6 looks at yearly opening balances, also across all companies. A
                        ' subquery puts the warehouse name into the label.
                        gc_consulta = "select top 1  documento='SALDOS INICIALES: '+(select almacen from almacenes where idalmacen=a.idalmacen) from ALMACENES_SALDO_INICIAL_ANIO a " & _
                                           "where a.codigo_producto =@codigo_producto"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
                        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
                        MiComando.CommandTimeout = 100000000
                        ga_mensaje = MiBaseDatos.ExecuteScalar(MiComando)

                    End If

                    If ga_mensaje = "" Then
                        ' This branch is reached only when all six checks came back empty.
                        MiComando.Dispose()
                        ' Dependent rows are deleted first and the productos row last, all in one
                        ' batch under the transaction. The batch therefore persists as a whole or
                        ' not at all. Unlike in the checks, the parameter here is the raw code,
                        ' not coalesced to "".
                        gc_consulta = "delete from productos_caracteristicas where codigo_producto=@1;" + _
                                      "delete from productos_compras where codigo_producto=@1 ;" + _
                                      "delete from almacenes_saldos where codigo_producto=@1 ;" + _
                                      "delete from productos_receta_produccion where idproducto=@1;" + _
                                      "delete from productos where codigo_producto=@1"

                        MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                        MiComando.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                        MiComando.Parameters("@1").Value = codigo_producto
                        MiComando.CommandTimeout = 100000000
                        ' ExecuteNonQuery returns the rows affected summed over the batch, so a
                        ' match in any of the five tables commits. For example, 3 characteristic
                        ' rows plus 1 product row give 4, which returns "OK". A result of 0 means
                        ' nothing matched, and the batch is rolled back.
                        If MiBaseDatos.ExecuteNonQuery(MiComando, MiTransaccionSQL) >= 1 Then
                            MiTransaccionSQL.Commit()
                            rpta = "OK"
                        Else
                            MiTransaccionSQL.Rollback()
                            rpta = "ERROR"
                        End If
                    Else
                        ' The label from the first check that matched goes back to the caller as
                        ' the reason the product was kept.
                        rpta = ga_mensaje
                    End If

                Catch ex As Exception
                    ' The rollback runs before rethrowing so nothing from the batch persists; the
                    ' outer handler then wraps the message a second time.
                    MiTransaccionSQL.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return rpta


    End Function

    ''' <summary>
    ''' Looks up the sales account for a category/line pair. The reader loop keeps overwriting res,
    ''' so when several rows match, the last one read wins. No row or a NULL column yields "", and
    ''' Nothing arguments are sent as "".
    ''' </summary>
    Public Shared Function obtenerCuentaVentaPorCategoriaYLinea(codigo_categoria As String, codigo_linea As String) As String
        Dim gc_Consulta As String = "select cuenta_venta from PLAN_CONTABLE_FAMILIA_LINEAS where codigo_categoria = @codigo_categoria and codigo_linea=@codigo_linea"
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_Consulta)
        MiComando.Parameters.Add(New SqlParameter("@codigo_categoria", SqlDbType.VarChar))
        MiComando.Parameters("@codigo_categoria").Value = If(codigo_categoria, "")
        MiComando.Parameters.Add(New SqlParameter("@codigo_linea", SqlDbType.VarChar))
        MiComando.Parameters("@codigo_linea").Value = If(codigo_linea, "")
        Dim res As String = ""
        Try
            MiComando.CommandTimeout = 100000000
            Using MiDataReader As DbDataReader = MiBaseDatos.ExecuteReader(MiComando)
                If MiDataReader.HasRows Then
                    While MiDataReader.Read
                        res = IIf(IsDBNull(MiDataReader("cuenta_venta")) = True, "", MiDataReader("cuenta_venta"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return res
    End Function

#End Region


#Region "PRECIO DE ACUERDO"

    ''' <summary>
    ''' Returns a DataTable with at most one row for a product's agreed supplier price: importe
    ''' (NULL becomes 0), currency abbreviation and supplier name. Only agreement headers with
    ''' codigo_estado '03' count. Descending order on idacuerdo picks the highest agreement id, and
    ''' the table is empty when no agreement qualifies.
    ''' </summary>
    Public Shared Function buscarPrecioAcuerdo(ByVal codigo_producto As String) As DataTable
        Try
            Dim _gc_sql As String = "select top 1 isnull(importe,0) as importe,m.abreviado as moneda,p.persona as proveedor from acuerdo_proveedor_cabecera ac " & _
                                    "left join  acuerdo_proveedor_Detalle ad on ac.idacuerdo = ad.idacuerdo left join m_moneda m on ac.codigo_moneda = m.codigo_moneda " & _
                                    "left join m_personas p on ac.idpersona = p.idpersona where ac.codigo_estado = '03'  and codigo_producto =  @codigo_producto order by ad.idacuerdo desc"


            Dim _MiBaseDatos As New SqlDatabase(General.Conexion)
            Dim _MiComando As DbCommand = _MiBaseDatos.GetSqlStringCommand(_gc_sql)
            _MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
            _MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
            _MiComando.CommandTimeout = 100000000
            Return _MiBaseDatos.ExecuteDataSet(_MiComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Generar Codigo Interno"
    ''' <summary>
    ''' Computes the next internal product sequence as the highest secuencia_producto plus one. For
    ''' example, a top value of 57 returns 58, and an empty productos table returns 1. The method
    ''' only reads; no row is written here.
    ''' </summary>
    Public Shared Function obtenerUltimoCorrelativo() As Integer
        Dim gc_SQL As String = "select top 1 secuencia_producto from productos order by secuencia_producto desc"
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_SQL)
        Dim correlativo As Integer = 0
        Try
            MiComando.CommandTimeout = 100000000
            Using MiDataReadercorrelativo As DbDataReader = MiBaseDatos.ExecuteReader(MiComando)
                If MiDataReadercorrelativo.HasRows Then
                    While MiDataReadercorrelativo.Read
                        ' TOP 1 with descending order means this loop runs at most once, on the
                        ' largest value.
                        correlativo = MiDataReadercorrelativo.Item("secuencia_producto") + 1
                    End While
                Else
                    correlativo = 1
                End If
                MiDataReadercorrelativo.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return correlativo
    End Function
#End Region


#Region "buscar Codigo Envase"

    ''' <summary>
    ''' Resolves the container product linked to a product. An envase of "B" reads codigo_botella,
    ''' and any other value reads codigo_caja. A second query then fetches that container's name and
    ''' unit. Codigo_Producto, Producto and Codigo_UniMed are filled only when the container row
    ''' exists; otherwise a freshly constructed Producto_BE is returned.
    ''' </summary>
    Public Shared Function buscarCodigoEnvase(ByVal codigo_producto As String, ByVal envase As String) As Producto_BE
        ' Only one of two fixed column names is spliced into the text; the product code itself
        ' still travels as a parameter.
        Dim gc_consulta As String = "select " & IIf(envase = "B", "codigo_botella", "codigo_caja") & " from productos where codigo_producto=@codigo_producto"
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_consulta)
        MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
        MiComando.Parameters("@codigo_producto").Value = If(codigo_producto, "")
        Dim ls_codigoEnvase As String = ""
        Dim cls_producto As New Producto_BE
        Try
            MiComando.CommandTimeout = 100000000
            Using MiDataReader As DbDataReader = MiBaseDatos.ExecuteReader(MiComando)
                If MiDataReader.HasRows Then
                    While MiDataReader.Read
                        If envase = "B" Then
                            ls_codigoEnvase = IIf(IsDBNull(MiDataReader("codigo_botella")) = True, "", MiDataReader("codigo_botella"))
                        Else
                            ls_codigoEnvase = IIf(IsDBNull(MiDataReader("codigo_caja")) = True, "", MiDataReader("codigo_caja"))
                        End If
                    End While
                End If
            End Using
            ' The first command is disposed and replaced. The second query searches for the
            ' container code found above, which is "" when the product or its link is missing.
            MiComando.Dispose()
            gc_consulta = "select codigo_unimed,producto from productos where codigo_producto=@codigo_producto"
            MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
            MiComando.Parameters.Add(New SqlParameter("@codigo_producto", SqlDbType.VarChar))
            MiComando.Parameters("@codigo_producto").Value = If(ls_codigoEnvase, "")
            MiComando.CommandTimeout = 100000000
            Using DtrEnvase As DbDataReader = MiBaseDatos.ExecuteReader(MiComando)
                If DtrEnvase.HasRows Then
                    While DtrEnvase.Read()
                        cls_producto.Codigo_Producto = ls_codigoEnvase
                        cls_producto.Producto = IIf(IsDBNull(DtrEnvase("producto")) = True, "", DtrEnvase("producto"))
                        cls_producto.Codigo_UniMed = IIf(IsDBNull(DtrEnvase("codigo_unimed")) = True, "", DtrEnvase("codigo_unimed"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return cls_producto
    End Function

#End Region

#Region "Tope Almacenes"

    ''' <summary>
    ''' Inserts the minimum and maximum stock limits for a product in one warehouse, inside its own
    ''' transaction. It returns True only when exactly one row was inserted. The function has no
    ''' declared return type, so callers receive the Boolean as Object.
    ''' </summary>
    Public Shared Function nuevoTope(ByVal idalmacen As Integer, ByVal minimo As Decimal, ByVal maximo As Decimal, ByVal codigo_producto As String)
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand
        Dim gc_consulta As String
        Dim ga_registro1 As Boolean = False
        Try
            Dim MiTransaccionSQL As System.Data.Common.DbTransaction
            Using MiConexion As DbConnection = MiBaseDatos.CreateConnection()
                MiConexion.Open()
                MiTransaccionSQL = MiConexion.BeginTransaction()
                Try
                    gc_consulta = "insert into almacenes_topes (idalmacen,tope_minimo,tope_maximo,codigo_producto) values(@1,@2,@3,@4) "
                    MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                    MiComando.CommandTimeout = 100000000
                    MiComando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    MiComando.Parameters("@1").Value = idalmacen
                    MiComando.Parameters.Add(New SqlParameter("@2", SqlDbType.Decimal))
                    MiComando.Parameters("@2").Value = minimo
                    MiComando.Parameters.Add(New SqlParameter("@3", SqlDbType.Decimal))
                    MiComando.Parameters("@3").Value = maximo
                    MiComando.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                    MiComando.Parameters("@4").Value = codigo_producto
                    ' Any count other than 1 rolls back, so the table changes only when exactly
                    ' one row was added.
                    If MiBaseDatos.ExecuteNonQuery(MiComando, MiTransaccionSQL) = 1 Then
                        ga_registro1 = True
                        MiTransaccionSQL.Commit()
                    Else
                        MiTransaccionSQL.Rollback()
                        ga_registro1 = False
                    End If
                Catch ex As Exception
                    MiTransaccionSQL.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ga_registro1
    End Function

    ''' <summary>
    ''' Updates the limits of a warehouse/product pair inside its own transaction. It returns True
    ''' only when exactly one row matched. Zero rows (no limits recorded for the pair) or several
    ''' duplicate rows both roll back and return False. Like nuevoTope, it has no declared return
    ''' type.
    ''' </summary>
    Public Shared Function actualizaTope(ByVal idalmacen As Integer, ByVal minimo As Decimal, ByVal maximo As Decimal, ByVal codigo_producto As String)
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand
        Dim gc_consulta As String
        Dim ga_registro1 As Boolean = False
        Try
            Dim MiTransaccionSQL As System.Data.Common.DbTransaction
            Using MiConexion As DbConnection = MiBaseDatos.CreateConnection()
                MiConexion.Open()
                MiTransaccionSQL = MiConexion.BeginTransaction()
                Try
                    gc_consulta = "update almacenes_topes set tope_minimo=@2 ,tope_maximo=@3 where idalmacen=@1 and codigo_producto=@4"
                    MiComando = MiBaseDatos.GetSqlStringCommand(gc_consulta)
                    MiComando.CommandTimeout = 100000000
                    MiComando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    MiComando.Parameters("@1").Value = idalmacen
                    MiComando.Parameters.Add(New SqlParameter("@2", SqlDbType.Decimal))
                    MiComando.Parameters("@2").Value = minimo
                    MiComando.Parameters.Add(New SqlParameter("@3", SqlDbType.Decimal))
                    MiComando.Parameters("@3").Value = maximo
                    MiComando.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                    MiComando.Parameters("@4").Value = codigo_producto
                    If MiBaseDatos.ExecuteNonQuery(MiComando, MiTransaccionSQL) = 1 Then
                        ga_registro1 = True
                        MiTransaccionSQL.Commit()
                    Else
                        MiTransaccionSQL.Rollback()
                        ga_registro1 = False
                    End If
                Catch ex As Exception
                    MiTransaccionSQL.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ga_registro1
    End Function

    ''' <summary>
    ''' Lists the stock limits of one warehouse with product descriptions, ordered by product code.
    ''' The list can be narrowed by category, lines, brands and a text filter. Missing lookups
    ''' become placeholders such as 'SIN CATEGORIA', and several columns are constant empty strings,
    ''' so the result always has the same set of columns.
    ''' </summary>
    Public Shared Function TraerTopes(ByVal idalmacen As Integer, ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String) As DataTable
        Dim gc_sql As String
        ' @idempresa appears only inside the LEFT JOIN condition on almacenes_empresas, and no g
        ' column is selected, so it removes no rows. The warehouse id is an Integer written into
        ' the text as a quoted literal.
        gc_sql = "SELECT a.idalmacen,a.codigo_producto,b.producto,h.almacen,ISNULL((select abreviado from m_unidadmedida where codigo_estado='01' and codigo_unimed=b.codigo_unimed),'SIN U.M.') AS unidad_medida,ISNULL(d.categoria,'SIN CATEGORIA') AS categoria,b.codigo_unimed,ISNULL(e.linea,'SIN LINEA') AS linea,ISNULL(f.marca,'SIN MARCA') AS marca,'' AS temporada,ISNULL(b.codigo_barras,'NO DEFINIDO') AS codigo_barras,'' AS codigo_generico,'' AS generico,'' AS diseno,'' AS color,tope_minimo,tope_maximo " & _
                      "FROM almacenes_topes a " & _
                      "LEFT JOIN productos b ON a.codigo_producto=b.codigo_producto " & _
                      "LEFT JOIN m_familia_categorias d ON b.codigo_categoria=d.codigo_categoria " & _
                      "LEFT JOIN m_familia_lineas e ON b.codigo_categoria=e.codigo_categoria AND b.codigo_linea=e.codigo_linea " & _
                      "LEFT JOIN m_marcas f ON b.codigo_marca=f.codigo_marca " & _
                      "LEFT JOIN almacenes h ON a.idalmacen=h.idalmacen " & _
                      "left join almacenes_empresas g on h.idalmacen=g.idalmacen AND g.idempresa=@idempresa " & _
                      "WHERE a.idalmacen='" & CStr(idalmacen) & "' "
        ' In VB, Nothing <> "" is False, so a Nothing category is handled like an empty one. The
        ' same test guards the parameter below, keeping the SQL and its parameters in step.
        If Codigo_Categoria <> "" Then
            gc_sql = gc_sql + "AND b.codigo_categoria=@codigo_categoria "
        End If
        ' The text that Definiciones.Concatenar returns for the line and brand arrays is spliced
        ' in after the category condition and before the text filter.
        gc_sql = gc_sql + Definiciones.Concatenar(Codigo_Linea, "b", "codigo_linea", True, "S") + " " + Definiciones.Concatenar(Codigo_Marca, "b", "codigo_marca", True, "I") + " "
        ' The filter may appear in either the code or the name. An empty filter, LIKE '%%',
        ' matches every non-null code.
        gc_sql = gc_sql + "AND (a.codigo_producto LIKE '%'+@filtro+'%' "
        gc_sql = gc_sql + "OR b.producto LIKE '%'+@filtro+'%') "
        gc_sql = gc_sql + "ORDER BY a.codigo_producto "
        Dim MiBaseDatos As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim MiComando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_sql)
        MiComando.Parameters.Add(New SqlParameter("@idempresa", SqlDbType.VarChar))
        MiComando.Parameters("@idempresa").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
        If Codigo_Categoria <> "" Then
            MiComando.Parameters.Add(New SqlParameter("@codigo_categoria", SqlDbType.VarChar))
            MiComando.Parameters("@codigo_categoria").Value = Codigo_Categoria
        End If
        MiComando.Parameters.Add(New SqlParameter("@filtro", SqlDbType.VarChar))
        ' A Nothing filter is sent as "" and so behaves exactly like the empty filter.
        MiComando.Parameters("@filtro").Value = If(Filtro, "")
        Try
            MiComando.CommandTimeout = 100000000
            Return MiBaseDatos.ExecuteDataSet(MiComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the limits of one warehouse/product pair into a Hashtable keyed codigo_producto,
    ''' idalmacen, tope_minimo and tope_maximo. No match returns an empty Hashtable. A second
    ''' matching row would repeat a key, and Hashtable.Add throws on a duplicate key; that exception
    ''' is rewrapped like any other failure.
    ''' </summary>
    Public Shared Function buscarTope(ByVal idalmacen As Integer, ByVal codigo_producto As String) As Hashtable
        Dim MiBaseDatos As SqlDatabase
        Dim gc_consulta As String
        Dim tabla As New Hashtable
        gc_consulta = " select idalmacen,codigo_producto,tope_minimo,tope_maximo from almacenes_topes " & _
                      " where idalmacen = @1 and codigo_producto = @2 "
        MiBaseDatos = New SqlDatabase(General.Conexion)
        Try
            Dim ga_comando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_consulta)
            ga_comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ga_comando.Parameters("@1").Value = idalmacen
            ga_comando.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ga_comando.Parameters("@2").Value = codigo_producto
            ga_comando.CommandTimeout = 100000000
            Using ga_reader As DbDataReader = MiBaseDatos.ExecuteReader(ga_comando)
                If ga_reader.HasRows Then
                    While ga_reader.Read
                        tabla.Add("codigo_producto", ga_reader("codigo_producto"))
                        tabla.Add("idalmacen", ga_reader("idalmacen"))
                        tabla.Add("tope_minimo", ga_reader("tope_minimo"))
                        tabla.Add("tope_maximo", ga_reader("tope_maximo"))
                    End While
                End If
                ga_reader.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return tabla
    End Function

    ''' <summary>
    ''' Deletes the limits of one warehouse/product pair without a transaction. It returns True only
    ''' when exactly one row was removed. If duplicate rows existed, all of them are deleted, yet
    ''' False is returned.
    ''' </summary>
    Public Shared Function eliminaTope(ByVal idalmacen As Integer, ByVal codigo_producto As String) As Boolean
        Dim tabla As New Hashtable
        Dim gc_consulta As String = "delete from almacenes_topes where idalmacen=@1 and codigo_producto=@2"
        Dim MiBaseDatos As New SqlDatabase(General.Conexion)
        Dim ga_registro1 As Boolean
        Try
            Dim ga_comando As DbCommand = MiBaseDatos.GetSqlStringCommand(gc_consulta)
            ga_comando.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ga_comando.Parameters("@1").Value = idalmacen
            ga_comando.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ga_comando.Parameters("@2").Value = codigo_producto
            ga_comando.CommandTimeout = 100000000
            ' ExecuteNonQuery without a transaction argument runs the delete on a connection that
            ' the library opens for this call, and the delete commits at once.
            If MiBaseDatos.ExecuteNonQuery(ga_comando) = 1 Then
                ga_registro1 = True
            Else
                ga_registro1 = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ga_registro1
    End Function
#End Region
End Class
