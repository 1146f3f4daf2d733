Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.DataAccess.UtilitarioDatos
Imports SPM.Datos
Imports SPM.Framework


Partial Public Class Producto_DAO

    ''' <summary>
    ''' Finds product codes for a barcode within the company given by the codigo_empresa application
    ''' setting. A missing setting or a null barcode is sent as an empty string. If several products
    ''' share the barcode, all of them are returned.
    ''' </summary>
    Public Shared Function ListarProd_CodBarras(ByVal Codigo_Barras As String) As DataTable

        Dim strSQL As String = "select codigo_producto from productos WITH (NOLOCK) where idempresa=@1 and codigo_Barras=@2"

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmdm As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmdm.CommandTimeout = 100000000
            objDbCmdm.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmdm.Parameters("@1").Value = If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), "")
            objDbCmdm.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            objDbCmdm.Parameters("@2").Value = If(Codigo_Barras, "")
            Return dbTelviZo.ExecuteDataSet(objDbCmdm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the characteristic items assigned to a product, with the item text and the
    ''' characteristic name. Because b.codigo_estado is tested in WHERE, assignments with no
    ''' matching active item are dropped despite the LEFT JOINs.
    ''' </summary>
    Public Shared Function traerCaracteristiasPorProducto(codigo_producto As String) As DataTable

        Try
            Dim scriptSQL As String = "select  a.codigo_producto,a.iditem,b.item,b.abreviado,c.caracteristica,identificador,c.idcaracteristica " & _
                                      "from productos_caracteristicas a left join caracteristicas_items b on a.iditem=b.iditem " & _
                                      "left join caracteristicas c on b.idcaracteristica=c.idcaracteristica " & _
                                      "where a.codigo_producto=@1 and b.codigo_estado='01' "
            Dim dbtorberio As New SqlDatabase(General.Conexion)
            Dim dbComand As System.Data.Common.DbCommand = dbtorberio.GetSqlStringCommand(scriptSQL)
            dbComand.CommandTimeout = 100000000
            dbComand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            ' The code is bound as given, without the null-to-empty conversion that other lookups
            ' in this class apply.
            dbComand.Parameters("@1").Value = codigo_producto
            Return dbtorberio.ExecuteDataSet(dbComand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Reads product rows from a table in the torberio_faro_reporting database through a three-part
    ''' name, so that database must be reachable through the same connection. The inner join keeps
    ''' only rows whose idpersona exists in m_personas and adds that person's name.
    ''' </summary>
    Public Shared Function traerParametrosTxDPorProducto(codigo_producto As String) As DataTable

        Try
            Dim scriptSQL As String = "select a.codigo_producto,a.RUC,a.IDPERSONA,a.SKU_TXD,a.TEMPORADA_TXD,b.persona " & _
                                      "from torberio_faro_reporting.dbo.DATAMART_LOGISTICA_PRODUCTOS_TXD a inner join m_personas b on a.idpersona=b.idpersona " & _
                                      "where a.codigo_producto=@1 "
            Dim dbtorberio As New SqlDatabase(General.Conexion)
            Dim dbComand As System.Data.Common.DbCommand = dbtorberio.GetSqlStringCommand(scriptSQL)
            dbComand.CommandTimeout = 100000000
            dbComand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            dbComand.Parameters("@1").Value = codigo_producto
            Return dbtorberio.ExecuteDataSet(dbComand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    Public Shared Function listaTelasConFichaTecnica(filtro As String, filtro2 As String) As DataTable
        Dim strSQL As String = "select a.codigo_padre, a.codigo_producto,a.producto,unidad_medida=b.abreviado,c.marca,a.idpersona ,temporada=z.item ,d.persona " & _
                                "from productos a " & _
                                "left join m_unidadmedida b on a.codigo_unimed=b.codigo_unimed " & _
                                "left join m_marcas c on a.codigo_marca=c.codigo_marca " & _
                                "left join m_personas d on a.idpersona = d.idpersona "
        ' The join type is chosen here and the closing of the derived table further down. Both
        ' must test filtro2 the same way, or the SQL text will not match the parameter bound
        ' later.
        Dim _cod_paso As Boolean = String.IsNullOrEmpty(filtro2)
        If _cod_paso = True Then
            strSQL &= " left join "
        Else
            strSQL &= " join "
        End If
        strSQL &= " (select a1.item, b1.CODIGO_PRODUCTO " & _
                              "             from  caracteristicas_items a1  " & _
                              "			  left join productos_caracteristicas b1 on  a1.iditem = b1.iditem " & _
                              "			     and idcaracteristica=(select idcaracteristica " & _
                              "        from caracteristicas " & _
                          "									   where identificador='TEMPORADAS')"
        _cod_paso = String.IsNullOrEmpty(filtro2)
        If _cod_paso = True Then
            strSQL &= " )  z on a.codigo_producto=z.codigo_producto "
        Else
            ' The item filter sits inside the derived table, before its alias z, so it narrows the
            ' joined rows rather than the outer query.
            strSQL = strSQL + " where a1.IDITEM = @1 )  z on a.codigo_producto=z.codigo_producto "
        End If

        strSQL &= " where flag_padre = 'S' "

        ' filtro is appended right after the flag_padre test with no connector, so it must start
        ' with its own, as in " and a.idpersona=5". A null filtro compares equal to "" in Visual
        ' Basic and is skipped.
        If filtro <> "" Then
            strSQL = strSQL + filtro + " "
        End If


        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmdm As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmdm.CommandTimeout = 100000000
            ' @1 is added only in the branch whose SQL text references it.
            If Not String.IsNullOrEmpty(filtro2) Then
                objDbCmdm.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                objDbCmdm.Parameters("@1").Value = filtro2
            End If
            Return dbTelviZo.ExecuteDataSet(objDbCmdm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the non-parent children of a parent code, with descriptive columns defaulted by
    ''' ISNULL, such as 'SIN U.M.' for a missing unit. cantidad, stock_cajas, stock_botellas and
    ''' idmaquinaria are constant zero columns. cuenta_gasto and cuenta_costo come from the plan row
    ''' matching the product's category, line and sublinea; a scalar subquery with more than one
    ''' match raises an error. Lines and sublineas join through the category row c, so a product
    ''' with no category also gets 'SIN LINEA' and 'SIN SUB-LINEA'.
    ''' </summary>
    Public Shared Function listasCodigosHijos(codigo_padre As String) As DataTable
        Dim strSQL As String = "SELECT a.codigo_producto,a.producto,a.producto2,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," &
                               "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea,ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea," &
                               "ISNULL(rtrim(a.codigo_unimed),'') AS codigo_unimed,ISNULL(a.flag_inafecto,'N') AS flag_inafecto,ISNULL(a.idauditoria,0) AS idauditoria," &
                               "ISNULL(f.codigo_compra,'NO DEFINIDO') AS codigo_compra,0.0 AS cantidad,0.0 as stock_cajas,0.0 as stock_botellas,a.flag_no_kardex," &
                               "ISNULL(a.codigo_barras,'NO DEFINIDO') AS codigo_barras,isnull(g.marca,'NO DEFINIDO') as marca ,a.codigo_barras,isnull(a.codigo_botella,'') as codigo_botella," &
                               "isnull(a.codigo_caja,'') as codigo_caja,isnull(flag_retornable,'N') as flag_retornable,cast(0 as int) as idmaquinaria ,cast(0 as int) as idmaquinaria ," &
                               "cuenta_gasto=(select cuenta_gasto from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA and x.idlinea=d.IDLINEA " &
                               "and x.idsublinea=e.IDSUBLINEA) ,cuenta_costo=(select cuenta_costo from FAMILIA_SUBLINEAS_PLANCONTABLE x where  x.idcategoria=c.IDCATEGORIA " &
                               "and x.idlinea=d.IDLINEA and x.idsublinea=e.IDSUBLINEA) ,isnull(codigo_padre,'') as codigo_padre " &
                               "FROM productos a LEFT JOIN m_unidadmedida b ON a.codigo_unimed=b.codigo_unimed LEFT JOIN familia_categorias c ON a.idcategoria=c.idcategoria " &
                               "LEFT JOIN familia_lineas d ON c.idcategoria=d.idcategoria AND a.idlinea=d.idlinea LEFT JOIN familia_sublineas e ON c.idcategoria=e.idcategoria " &
                               "AND d.idlinea=e.idlinea AND a.idsublinea=e.idsublinea LEFT JOIN productos_compras f ON a.codigo_producto=f.codigo_producto " &
                               "LEFT JOIN m_marcas g ON a.codigo_marca=g.codigo_marca WHERE isnull(a.flag_padre,'N')='N' and a.codigo_padre=@1 "

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmd.CommandTimeout = 100000000
            objDbCmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmd.Parameters("@1").Value = codigo_padre
            Return dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads a product's technical sheet into a FichaTecnicaBE. Null text fields become empty
    ''' strings and are trimmed; rendimiento defaults to "01" and codigo_insumos_linea_proveedor to
    ''' 0. If several rows match, the last one read fills the object.
    ''' </summary>
    Public Shared Function traerFichaTecnicaTelas(ByVal Codigo_Producto As String) As Producto_BE.FichaTecnicaBE

        Dim strSQL As String = "SELECT codigo_producto,ancho,densidad,rendimiento,tubular_abierta,codigo_insumos_linea_proveedor,observacion " &
                            "FROM productos_ficha_tecnica WHERE codigo_producto=@1"
        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmq As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)
        Dim objproducto As New Producto_BE.FichaTecnicaBE
        Try
            objDbCmq.CommandTimeout = 100000000
            objDbCmq.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmq.Parameters("@1").Value = If(Codigo_Producto, "")
            Using dr As System.Data.Common.DbDataReader = dbTelviZo.ExecuteReader(objDbCmq)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches before choosing one, which is harmless here
                        ' because both branches only read the current row.
                        objproducto.Codigo_generico = IIf(IsDBNull(dr("codigo_producto")) = True, "", dr("codigo_producto"))
                        objproducto.Ancho = Trim(IIf(IsDBNull(dr("ancho")) = True, "", dr("ancho")))
                        objproducto.Densidad = Trim(IIf(IsDBNull(dr("densidad")) = True, "", dr("densidad")))
                        objproducto.Rendimiento = Trim(IIf(IsDBNull(dr("rendimiento")) = True, "01", dr("rendimiento")))
                        objproducto.Tubular_abierta = Trim(IIf(IsDBNull(dr("tubular_abierta")) = True, "", dr("tubular_abierta")))
                        objproducto.Codigo_insumos_linea_proveedor = IIf(IsDBNull(dr("codigo_insumos_linea_proveedor")) = True, 0, dr("codigo_insumos_linea_proveedor"))
                        objproducto.Observacion = IIf(IsDBNull(dr("observacion")) = True, "", dr("observacion"))
                    End While
                    Return objproducto
                End If
            End Using
            ' No row was found, and an empty Codigo_generico marks that case.
            objproducto.Codigo_generico = ""

            Return objproducto
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns stock entries of document type '007', not in state '05', that are tied to a purchase
    ''' order, for every product whose code starts with codigo_padre. The value feeds LIKE, so % or
    ''' _ inside it act as wildcards, and an empty value matches every product.
    ''' </summary>
    Public Shared Function traerIngresosPorCompra(codigo_padre As String) As DataTable

        Dim strSQL As String
        strSQL = "select  a.idkardex,c.numero_orden,c.fecha_emision,numero_documento=dbo.formatnum(a.numero_documento,'000000') ,a.fecha ,c.titulo_uso from detalle_kardex b inner join  cabecera_kardex a on a.idkardex = b.idkardex " & _
                                    "left join compras_orden_cabecera c on b.idorden=c.idorden where a.codigo_estado<>'05' and a.codigo_documento='007' " & _
                                    "and isnull(c.idorden,0)<>0  and codigo_producto like @1 + '%' "
        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmq As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmq.CommandTimeout = 100000000
            objDbCmq.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmq.Parameters("@1").Value = codigo_padre
            Return dbTelviZo.ExecuteDataSet(objDbCmq).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Lists products not in state '05', filtering each family level only when its id is above
    ''' zero. Passing 0 leaves that level open, so (3,0,0,0) gives all products of category 3. Ids
    ''' are concatenated as numbers; the first two are written in quotes and compared after SQL
    ''' Server converts them.
    ''' </summary>
    Public Shared Function TraerProductosPorFamilia(ByVal idcategoria As Int32, ByVal idlinea As Int32, ByVal idsublinea As Int32, ByVal idgrupo As Integer) As DataTable
        Dim strSQL As String = "SELECT a.codigo_producto,a.producto,a.codigo_estado,ISNULL(b.abreviado,'SIN U.M.') AS unidad_medida," &
                           "ISNULL(c.categoria,'SIN CATEGORIA') AS categoria,ISNULL(d.linea,'SIN LINEA') AS linea," &
                           "ISNULL(e.sublinea,'SIN SUB-LINEA') AS sublinea,ISNULL(a.codigo_unimed,'') AS codigo_unimed,g.marca,flag_solo_padre=isnull(flag_solo_padre,'N') " &
                           "FROM productos a LEFT JOIN m_unidadmedida b ON a.codigo_unimed=b.codigo_unimed " &
                           "LEFT JOIN familia_categorias c ON a.idcategoria=c.idcategoria " &
                           "LEFT JOIN familia_lineas d ON a.idcategoria=d.idcategoria AND a.idlinea=d.idlinea " &
                           "LEFT JOIN familia_sublineas e ON a.idcategoria=e.idcategoria AND a.idlinea=e.idlinea AND a.idsublinea=e.idsublinea " &
                           "LEFT JOIN m_marcas g ON a.codigo_marca=g.codigo_marca WHERE a.codigo_estado<>'05' and NOT a.codigo_producto IS NULL "

        If idcategoria > 0 Then strSQL = strSQL + "AND a.idcategoria='" & idcategoria & "' "
        If idlinea > 0 Then strSQL = strSQL + "AND a.idlinea='" & idlinea & "' "
        If idsublinea > 0 Then strSQL = strSQL + "AND a.idsublinea =" & idsublinea
        If idgrupo > 0 Then strSQL = strSQL + "AND a.idgrupo =" & idgrupo

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)
        Dim dtt As New DataTable
        Dim column As New DataColumn

        Try
            objDbCmd.CommandTimeout = 100000000
            ' The DataTable created above is replaced by the one the query returns.
            dtt = dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
            Return dtt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the function returns an Object holding the DataTable. Product
    ''' types with a null state count as active ('01'), and the results are sorted by description.
    ''' </summary>
    Public Shared Function Lista_CB_Tipo_Producto()
        Dim strSQL As String = "SELECT tipo_producto,descripcion FROM m_tipo_producto " & _
                                "WHERE ISNULL(codigo_estado,'01')='01' ORDER BY descripcion"
        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmd.CommandTimeout = 100000000
            Return dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function TraerTipoProducto(filtro As String) As DataTable
        ' where 1=1 lets the optional filter always be appended with a leading and.
        Dim strSQL As String = "SELECT tipo_producto,descripcion,abreviado,codigo_estado FROM M_TIPO_PRODUCTO where 1=1 "

        If filtro <> "" Then
            ' filtro is raw SQL and must be a complete predicate.
            strSQL = strSQL + " and " & filtro
        End If

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmd.CommandTimeout = 100000000
            Return dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the account rows for one product type, bound as an integer. When filtro is given, it
    ''' is added after and as raw SQL to narrow the rows further.
    ''' </summary>
    Public Shared Function TraerTipoProductoCuenta(tipo_producto As Integer, filtro As String) As DataTable
        Dim strSQL As String = "SELECT IDPLANCONTABLE, TIPO_PRODUCTO, CUENTA_VTA, CUENTA_DVTA, CUENTA_DSCTO, CUENTA_COMPRA,CUENTA_GAST0,CUENTA_ACTIVO,CUENTA_COSTO FROM M_TIPO_PRODUCTO_CUENTA_ANIO where tipo_producto=@1"

        If filtro <> "" Then
            strSQL = strSQL + " and  " & filtro
        End If

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmd.CommandTimeout = 100000000
            objDbCmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            objDbCmd.Parameters("@1").Value = tipo_producto
            Return dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every image row stored for the product, each with its secuencia.
    ''' </summary>
    Public Shared Function TraerImagenesPorProducto(codigo_producto As String) As DataTable
        Dim strSQL As String = "SELECT codigo_producto,secuencia,imagen FROM PRODUCTOS_IMAGENES where codigo_producto=@1"

        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim objDbCmd As System.Data.Common.DbCommand = dbTelviZo.GetSqlStringCommand(strSQL)

        Try
            objDbCmd.CommandTimeout = 100000000
            objDbCmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmd.Parameters("@1").Value = codigo_producto
            Return dbTelviZo.ExecuteDataSet(objDbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the recipe lines whose idproducto equals the given code, each with its component's
    ''' unit and name. The LEFT JOIN keeps lines whose component is not in productos, leaving unit
    ''' and name null.
    ''' </summary>
    Public Shared Function traerReceta(codigo_producto As String) As DataTable


        Try
            Dim scriptSQL As String = "select a.idproducto,a.codigo_producto,a.cantidad,b.codigo_unimed,b.producto from productos_receta_produccion a left join productos b on a.codigo_producto = b.codigo_producto where a.idproducto=@1"
            Dim dbtorberio As New SqlDatabase(General.Conexion)
            Dim dbComand As System.Data.Common.DbCommand = dbtorberio.GetSqlStringCommand(scriptSQL)
            dbComand.CommandTimeout = 100000000
            dbComand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            dbComand.Parameters("@1").Value = codigo_producto
            Return dbtorberio.ExecuteDataSet(dbComand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns True only when exactly one product row has the code; zero rows and duplicated codes
    ''' both give False. COUNT always returns a number, so the scalar converts to Integer.
    ''' </summary>
    Public Shared Function validarCodigoExiste(codigo_producto As String) As Boolean
        Dim objDbCmq As System.Data.Common.DbCommand
        Dim dbTelviZo As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Try
            strSQL = "select  isnull(count(codigo_producto),0) from productos where codigo_producto=@1"

            objDbCmq = dbTelviZo.GetSqlStringCommand(strSQL)
            objDbCmq.CommandTimeout = 100000000
            objDbCmq.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmq.Parameters("@1").Value = codigo_producto
            Dim val As Integer = CInt(dbTelviZo.ExecuteScalar(objDbCmq))
            If val = 1 Then
                validarCodigoExiste = True
            Else
                validarCodigoExiste = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Computes the next three-digit sequence from characters 8 to 10 of codes that start with
    ''' filtro, among products with no parent. Values 3 and 4 run the same query and consider only
    ''' sequences below 700, so existing 001 to 041 gives "042" and none gives "001". Value 916
    ''' considers all sequences and starts at "700" when none exist. Any other CantidadCaracteres
    ''' leaves the command text empty, so execution raises an error that is rethrown.
    ''' </summary>
    Public Shared Function BuscarSecuenciaProductoPadre(filtro As String, CantidadCaracteres As Integer) As String

        Dim objDbCmq As System.Data.Common.DbCommand
        Dim strSQL As String = ""

        If CantidadCaracteres = 4 Then
            ' MAX works on the text, which matches numeric order because the substrings are
            ' fixed-width digits. Adding 1 converts it to a number, and RIGHT('000'+...,3) pads it
            ' back, so '041' becomes 42 and then '042'.
            strSQL = "select right('000' + convert(varchar,isnull(max(substring(CODIGO_PRODUCTO,8,3)),0)+1),3) AS CANTIDAD " & _
                "from productos with (nolock) where codigo_producto LIKE @1 + '%' AND CODIGO_PADRE is null and convert(int,substring(CODIGO_PRODUCTO,8,3))<700"
        ElseIf CantidadCaracteres = 3 Then
            strSQL = "select right('000' + convert(varchar,isnull(max(substring(CODIGO_PRODUCTO,8,3)),0)+1),3) AS CANTIDAD " & _
                                     "from productos with (nolock) where codigo_producto LIKE @1 + '%' AND CODIGO_PADRE is null and convert(int,substring(CODIGO_PRODUCTO,8,3))<700"
        ElseIf CantidadCaracteres = 916 Then
            strSQL = "select CANTIDAD=(case when max(substring(CODIGO_PRODUCTO,8,3)) IS null then '700' else right('000' + convert(varchar,isnull(max(substring(CODIGO_PRODUCTO,8,3)),0)+1),3) end) " & _
                         "from productos with (nolock) where codigo_producto LIKE @1 + '%' AND CODIGO_PADRE is null "
        End If
        Dim dbTelviZo As New SqlDatabase(General.Conexion)

        objDbCmq = dbTelviZo.GetSqlStringCommand(strSQL)

        Dim secuencia As String = ""


        Try
            objDbCmq.CommandTimeout = 100000000
            objDbCmq.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            objDbCmq.Parameters("@1").Value = If(filtro, "")
            Using dr As System.Data.Common.DbDataReader = dbTelviZo.ExecuteReader(objDbCmq)

                If dr.HasRows Then
                    While dr.Read
                        ' The aggregate query yields one row, whose CANTIDAD is the padded text
                        ' built in SQL.
                        secuencia = dr("CANTIDAD")
                    End While
                Else
                    secuencia = "001"
                End If
                dr.Close()
            End Using
            Return secuencia
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
