Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Data access for the product category table familia_categorias and its ties to lines, sublines,
''' groups, accounting accounts and the audit trail. Every method is Shared and builds its own
''' SqlDatabase, so no state is kept between calls. Methods that write open their own connection and
''' transaction and pass that transaction to every helper so that all steps commit or roll back
''' together. Any failure is rethrown as a plain Exception that carries only the message, so callers
''' cannot catch SqlException by type.
''' </summary>
Public Class FamiliaCategoria_DAO

    ''' <summary>
    ''' Builds one flat DataTable holding the whole category tree. Categories come from the query as
    ''' nivel 1, lines from FamiliaLinea_DAO as nivel 2 and sublines from FamiliaSubLinea_DAO as
    ''' nivel 3. Codes are dot-joined paths. Each familia_padre equals the familia_codigo of the row
    ''' one level up, so a caller can rebuild the tree from the table.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_SC As Boolean) As DataTable
        ' When Flag_SC is True the connection string comes from the conexion_central app setting,
        ' otherwise from General.Conexion. The same flag is passed to the line and subline calls,
        ' so all three levels are read from the same database.
        Dim cn As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))

        Dim cmd As DbCommand
        ' This query fixes the column set of the returned table. The blank line and subline
        ' columns and the constant nivel 1 only reserve columns that the nivel 2 and 3 rows fill
        ' in later. Any column removed here makes a later dr(...) assignment throw.
        Dim sql As String = "SELECT idcategoria AS familia_codigo,categoria AS familia_descripcion,idcategoria,'' AS codigo_linea,'' AS codigo_sublinea,categoria,'' AS linea,'' AS sublinea,'' AS familia_padre,codigo_estado,ISNULL(idauditoria,0) AS idauditoria,abreviado,idcategoria AS niveles,1 AS nivel, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador) FROM familia_categorias a"

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim _dtc As New DataTable

        Dim _dts As New DataTable

        Try
            cmd.CommandTimeout = 100000000
            ' Only the first result table is used; its columns act as the schema for every row
            ' that is appended afterwards.
            dt = cn.ExecuteDataSet(cmd).Tables(0)

            _dtc = FamiliaLinea_DAO.Listar_Todos("", Nothing, Flag_SC)

            _dts = FamiliaSubLinea_DAO.Listar_Todos("", "", Flag_SC)


            ' Each line becomes a nivel 2 row. Line rows must expose idcategoria, codigo_linea,
            ' linea, categoria, codigo_estado, idauditoria, abreviado and comprador, or the
            ' indexers throw.
            For Each _r As DataRow In _dtc.Rows
                Dim dr As DataRow
                dr = dt.NewRow
                dr("familia_codigo") = _r("idcategoria") & "." & _r("codigo_linea")
                dr("familia_descripcion") = _r("linea")
                dr("idcategoria") = _r("idcategoria")
                dr("codigo_linea") = _r("codigo_linea")
                dr("codigo_sublinea") = ""
                dr("categoria") = _r("categoria")
                dr("linea") = _r("linea")
                dr("sublinea") = ""
                ' The parent is the bare category id, which matches the familia_codigo of the
                ' nivel 1 row for that category.
                dr("familia_padre") = _r("idcategoria")
                dr("codigo_estado") = _r("codigo_estado")
                dr("idauditoria") = _r("idauditoria")
                dr("abreviado") = _r("abreviado")
                dr("niveles") = _r("idcategoria") & "." & _r("codigo_linea")
                dr("nivel") = 2
                dr("comprador") = _r("comprador")
                dt.Rows.Add(dr)

            Next

            For Each _r As DataRow In _dts.Rows
                Dim dr As DataRow
                dr = dt.NewRow
                dr("familia_codigo") = _r("idcategoria") & "." & _r("codigo_linea") & "." & _r("codigo_sublinea")
                dr("familia_descripcion") = _r("sublinea")
                dr("idcategoria") = _r("idcategoria")
                dr("codigo_linea") = _r("codigo_linea")
                dr("codigo_sublinea") = _r("codigo_sublinea")
                dr("categoria") = _r("categoria")
                dr("linea") = _r("linea")
                dr("sublinea") = _r("sublinea")
                dr("familia_padre") = _r("idcategoria") & "." & _r("codigo_linea")
                dr("codigo_estado") = _r("codigo_estado")
                dr("idauditoria") = _r("idauditoria")
                dr("abreviado") = _r("abreviado")
                dr("niveles") = _r("idcategoria") & "." & _r("codigo_linea") & "." & _r("codigo_sublinea")
                dr("nivel") = 3
                dr("comprador") = _r("comprador")
                dt.Rows.Add(dr)
            Next
            ' Marks all appended rows as Unchanged, so GetChanges or a data adapter update does
            ' not treat them as new inserts.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Newer form of Listar_Todos. It also returns accounting accounts, SUNAT segment and family
    ''' columns, sequence numbers and a fourth level of groups from FamiliaGrupos_DAO. Nivel 1 codes
    ''' are built from secuencia_categoria. Nivel 2 and 3 codes use idcategoria, idlinea and
    ''' idsublinea, and nivel 4 codes use the secuencia_* values.
    ''' </summary>
    Public Shared Function ListarTodosNuevo(ByVal Flag_SC As Boolean) As DataTable
        Dim cn As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))

        Dim cmd As DbCommand

        ' Both joins are left joins, so a category with no plan contable row or no SUNAT segment
        ' is still listed, with its accounts ISNULLed to empty strings. The constant idgrupo,
        ' grupo and secuencia_* columns exist so that lower-level rows have somewhere to put their
        ' values. SUNAT repeats segmento_sunat under a second name.
        Dim sql As String = "SELECT cast(a.secuencia_categoria AS varchar) as familia_codigo,a.categoria AS familia_descripcion,a.idcategoria,'' AS idlinea,'' AS idsublinea,categoria,'' AS linea,'' AS sublinea,idgrupo=0,grupo='' ,'' AS familia_padre,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado,cast(a.secuencia_categoria AS varchar) as niveles,1 AS nivel, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador) ,isnull(b.cuenta_venta,'') as cuenta_venta,isnull(b.cuenta_compra,'') as cuenta_compra,isnull(b.cuenta_activo,'') as cuenta_activo,isnull(b.cuenta_gasto,'') as cuenta_gasto,isnull(b.cuenta_costo,'') as cuenta_costo ,a.secuencia_categoria,secuencia_linea=0,secuencia_sublinea=0,secuencia_grupo=0,c.idsegmento_sunat,c.segmento_sunat,c.segmento_sunat as SUNAT, '' as idfamilia_sunat, '' as familia_sunat FROM familia_categorias a left join FAMILIA_CATEGORIAS_PLAN_CONTABLE b on a.idcategoria=b.idcategoria left join familia_segmento_sunat c with(nolock) on c.idsegmento_sunat = a.idsegmento_sunat "

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim _dtc As New DataTable

        Dim _dts As New DataTable
        Dim _dtg As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)


            ' Lines and sublines are read with zero ids and the same Flag_SC. Groups are read
            ' through an instance of FamiliaGrupos_DAO that takes no Flag_SC.
            _dtc = FamiliaLinea_DAO.ListarTodosNuevos(0, Nothing, Flag_SC)

            _dts = FamiliaSubLinea_DAO.ListarTodosNuevo(0, 0, Flag_SC)

            Dim _daoGrupos As New FamiliaGrupos_DAO
            _dtg = _daoGrupos.traerGrupos(0, 0, 0, 0)

            ' Line rows become nivel 2. Besides the fields Listar_Todos copies, they also copy
            ' SUNAT fields, secuencia_linea and the five account columns, so a line row must
            ' supply all of these.
            For Each _r As DataRow In _dtc.Rows
                Dim dr As DataRow
                dr = dt.NewRow
                dr("familia_codigo") = _r("idcategoria") & "." & _r("idlinea")
                dr("familia_descripcion") = _r("linea")
                dr("idcategoria") = _r("idcategoria")
                dr("idsegmento_sunat") = _r("idsegmento_sunat")
                dr("segmento_sunat") = _r("segmento_sunat")
                dr("idfamilia_sunat") = _r("idfamilia_sunat")
                dr("familia_sunat") = _r("familia_sunat")
                dr("SUNAT") = _r("SUNAT")
                dr("idlinea") = _r("idlinea")
                dr("idsublinea") = ""
                dr("categoria") = _r("categoria")
                dr("secuencia_linea") = _r("secuencia_linea")
                dr("linea") = _r("linea")
                dr("sublinea") = ""
                dr("familia_padre") = _r("idcategoria")
                dr("codigo_estado") = _r("codigo_estado")
                dr("idauditoria") = _r("idauditoria")
                dr("abreviado") = _r("abreviado")
                ' Example: idcategoria 4 and idlinea 2 give familia_codigo and niveles "4.2", with
                ' familia_padre "4".
                dr("niveles") = _r("idcategoria") & "." & _r("idlinea")
                dr("nivel") = 2
                dr("comprador") = _r("comprador")
                dr("cuenta_venta") = _r("cuenta_venta")
                dr("cuenta_compra") = _r("cuenta_compra")
                dr("cuenta_activo") = _r("cuenta_activo")
                dr("cuenta_gasto") = _r("cuenta_gasto")
                dr("cuenta_costo") = _r("cuenta_costo")
                dt.Rows.Add(dr)

            Next

            ' Subline rows become nivel 3, with code idcategoria.idlinea.idsublinea and the line
            ' path as parent. This loop copies segmento_sunat but leaves idsegmento_sunat unset.
            For Each _r As DataRow In _dts.Rows
                Dim dr As DataRow
                dr = dt.NewRow
                dr("familia_codigo") = _r("idcategoria") & "." & _r("idlinea") & "." & _r("idsublinea")
                dr("familia_descripcion") = _r("sublinea")
                dr("idcategoria") = _r("idcategoria")
                dr("segmento_sunat") = _r("segmento_sunat")
                dr("idfamilia_sunat") = _r("idfamilia_sunat")
                dr("familia_sunat") = _r("familia_sunat")
                dr("SUNAT") = _r("SUNAT")
                dr("idlinea") = _r("idlinea")
                dr("idsublinea") = _r("idsublinea")
                dr("categoria") = _r("categoria")
                dr("linea") = _r("linea")
                dr("sublinea") = _r("sublinea")
                dr("secuencia_sublinea") = _r("secuencia_sublinea")
                dr("familia_padre") = _r("idcategoria") & "." & _r("idlinea")
                dr("codigo_estado") = _r("codigo_estado")
                dr("idauditoria") = _r("idauditoria")
                dr("abreviado") = _r("abreviado")
                dr("niveles") = _r("idcategoria") & "." & _r("idlinea") & "." & _r("idsublinea")
                dr("nivel") = 3
                dr("comprador") = _r("comprador")
                dr("cuenta_venta") = _r("cuenta_venta")
                dr("cuenta_compra") = _r("cuenta_compra")
                dr("cuenta_activo") = _r("cuenta_activo")
                dr("cuenta_gasto") = _r("cuenta_gasto")
                dr("cuenta_costo") = _r("cuenta_costo")
                dt.Rows.Add(dr)
            Next

            ' Group rows become nivel 4. A NewRow is made on every pass but is added only in the
            ' Else branch, so groups whose secuencia_sublinea is null are silently dropped.
            For Each _r As DataRow In _dtg.Rows
                Dim dr As DataRow = Nothing
                dr = dt.NewRow
                If IsDBNull(_r("secuencia_sublinea")) Then
                Else
                    dr("familia_codigo") = IIf(IsDBNull(_r("secuencia_categoria")), "", _r("secuencia_categoria")) & "." & IIf(IsDBNull(_r("secuencia_linea")), "0", _r("secuencia_linea")) & "." & IIf(IsDBNull(_r("secuencia_sublinea")), "0", _r("secuencia_sublinea")) & "." & IIf(IsDBNull(_r("secuencia_grupo")), "0", _r("secuencia_grupo"))
                    dr("familia_descripcion") = _r("grupo")
                    dr("idcategoria") = _r("idcategoria")
                    dr("idlinea") = _r("idlinea")
                    dr("idsublinea") = _r("idsublinea")
                    dr("idgrupo") = _r("idgrupo")
                    dr("categoria") = _r("categoria")
                    dr("linea") = _r("linea")
                    dr("sublinea") = _r("sublinea")
                    dr("grupo") = _r("grupo")
                    dr("SUNAT") = ""
                    dr("secuencia_sublinea") = _r("secuencia_sublinea")
                    dr("secuencia_grupo") = _r("secuencia_grupo")
                    ' Parent and niveles are joined from the raw sequence values without the null
                    ' substitution used for familia_codigo.
                    dr("familia_padre") = _r("secuencia_categoria") & "." & _r("secuencia_linea") & "." & _r("secuencia_sublinea")
                    dr("codigo_estado") = _r("codigo_estado")
                    dr("idauditoria") = _r("idauditoria")
                    dr("abreviado") = IIf(IsDBNull(_r("abreviado")), "", _r("abreviado"))
                    dr("niveles") = _r("secuencia_categoria") & "." & _r("secuencia_linea") & "." & _r("secuencia_sublinea") & "." & _r("secuencia_grupo")
                    dr("nivel") = 4
                    ' Groups carry no SUNAT data, so these columns are set to empty strings.
                    dr("idsegmento_sunat") = ""
                    dr("segmento_sunat") = ""
                    dr("idfamilia_sunat") = ""
                    dr("familia_sunat") = ""
                    dt.Rows.Add(dr)
                End If

            Next

            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when some category already uses the given secuencia_categoria. It always uses
    ''' the local connection. The scalar comes back as Object and is compared to 0 through late
    ''' binding.
    ''' </summary>
    Public Shared Function buscaSecuencia(secuencia As Integer) As Boolean
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim cmd As DbCommand
        Dim sql As String = "select count(secuencia_categoria) from familia_categorias where secuencia_categoria=@1"

        cmd = cn.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = secuencia
            If cn.ExecuteScalar(cmd) > 0 Then Return True Else Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same check against FAMILIA_CATEGORIAS_SUNAT, matching the text code CODIGO_CATEGORIA instead
    ''' of a number.
    ''' </summary>
    Public Shared Function buscaSecuenciaSUNAT(secuencia As String) As Boolean
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim cmd As DbCommand
        Dim sql As String = "select count(secuencia_categoria) from FAMILIA_CATEGORIAS_SUNAT where CODIGO_CATEGORIA=@1"

        cmd = cn.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.NVarChar))
            cmd.Parameters("@1").Value = secuencia
            If cn.ExecuteScalar(cmd) > 0 Then Return True Else Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns how many categories have this idcategoria; 0 means none. A Nothing id is sent as "",
    ''' so it only matches rows whose id is an empty string.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idcategoria As String) As Integer
        Dim sql As String = "SELECT COUNT(idcategoria) FROM familia_categorias WHERE idcategoria=@1"
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = If(idcategoria, "")
            Return cn.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a category inside one transaction. The steps run in order: audit header if needed,
    ''' audit movement type 1, choice of id, insert of the category and its plan contable link, and
    ''' copying of the buyer to lines and sublines. Any step that returns False rolls back and
    ''' returns "". Success returns the new id as text.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Familia_Categoria_BE, ByVal Cod_Def As Boolean) As String
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim id As Integer
        Dim sql As String = ""

        id = 0

        Try
            Using _cnx As DbConnection = cn.CreateConnection
                _cnx.Open()

                Dim _trans As DbTransaction = _cnx.BeginTransaction

                Try
                    ' The audit header is created only when the entity has none. The new id is
                    ' written back into BE and stays there even if the transaction later rolls
                    ' back, so a retry with the same BE skips creating the header.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_categorias", _trans)
                    If BE.IdAuditoria > 0 Then
                        Dim v_ret As Boolean
                        v_ret = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Categoria, _trans)

                        If v_ret = True Then
                            ' With Cod_Def the caller's Idcategoria is used as is. Otherwise the
                            ' next id is computed from the table.
                            If Cod_Def Then
                                id = BE.Idcategoria
                            Else
                                ' Sorting on CAST AS INT gives numeric order: ids 1, 2 and 10 give
                                ' 10, and the new id is 11, where text order would give 2. UPDLOCK
                                ' with HOLDLOCK keeps the range locked until commit, so a second
                                ' Nuevo waits here instead of reading the same maximum.
                                sql = "SELECT TOP 1 CAST(idcategoria AS INT) AS idcategoria FROM familia_categorias WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(idcategoria AS INT) DESC"
                                cmd = cn.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                Using dr As DbDataReader = cn.ExecuteReader(cmd, _trans)
                                    If dr.HasRows Then
                                        While dr.Read
                                            id = Val(dr("idcategoria")) + 1
                                        End While
                                    Else
                                        ' An empty table starts numbering at 1.
                                        id = 1
                                    End If
                                End Using
                                cmd.Dispose()
                            End If


                            ' Two statements run in one batch and share @1. The second links the
                            ' category to the plan contable row chosen by year and company through
                            ' a subquery. If that subquery matches more than one plan, SQL Server
                            ' raises an error and the catch below rolls back.
                            sql = "INSERT INTO familia_categorias (idcategoria,categoria,codigo_estado,idauditoria,abreviado,usuario_comprador,secuencia_categoria,idsegmento_sunat) VALUES (@1,@2,@3,@4,@5,@6,@7,@8);"
                            sql = sql & "insert into FAMILIA_CATEGORIAS_PLAN_CONTABLE(idcategoria,idplancontable) values(@1,(select idplancontable from PLAN_CONTABLE_EMPRESA_ANIO where anio=@9 and idempresa=@10))"


                            cmd = cn.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = CStr(id)
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = If(BE.Categoria, "")
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = If(BE.Codigo_Estado, "")
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = CStr(BE.IdAuditoria)
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = If(BE.Abreviado, "")
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = If(BE.Usuario_comprador, "")
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = CStr(BE.Secuencia_categoria)
                            cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                            cmd.Parameters("@8").Value = If(BE.IdSegmento_Sunat, "")
                            cmd.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
                            ' The year comes from the local clock at call time, not from the
                            ' database server.
                            cmd.Parameters("@9").Value = CStr(Now.Year)
                            cmd.Parameters.Add(New SqlParameter("@10", SqlDbType.VarChar))
                            ' A missing idempresa app setting is sent as "", so the subquery finds
                            ' no plan for it.
                            cmd.Parameters("@10").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                            ' The count covers both inserts in the batch, so one row each gives 2.
                            ' A result of 1 or 0 means the pair did not both run, and the method
                            ' falls through to the rollback.
                            If cn.ExecuteNonQuery(cmd, _trans) > 1 Then
                                ' A brand-new id normally has no lines or sublines yet.
                                ' actualizaCompradorTrans still returns True when zero rows
                                ' change, so these calls do not block the commit.
                                v_ret = actualizaCompradorTrans(cn, "familia_lineas", CStr(id), BE.Usuario_comprador, _trans)
                                If v_ret Then
                                    v_ret = actualizaCompradorTrans(cn, "familia_sublineas", CStr(id), BE.Usuario_comprador, _trans)
                                    If v_ret Then
                                        _trans.Commit()
                                        ' The Integer id is converted to the String return type
                                        ' here.
                                        Return id
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when the audit header id is not positive, the movement insert fails,
                    ' the row count is short, or a buyer update reports failure.
                    _trans.Rollback()
                    Return ""
                Catch ex As Exception
                    ' Rolls back before rethrowing, so nothing from the audit steps or inserts is
                    ' kept.
                    _trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one category by idcategoria. Nulls are replaced with defaults: "" for text, "01" for
    ''' codigo_estado, "N" for flag_predeterminado and 0 for idauditoria and secuencia_categoria. If
    ''' no row exists, the result is a fresh entity with Idcategoria set to 0, which callers can
    ''' test.
    ''' </summary>
    Public Shared Function Obtener(ByVal idcategoria As String, ByVal Flag_SC As Boolean) As BusinessEntities.Familia_Categoria_BE
        Dim cn As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))

        Dim sql As String = "SELECT idcategoria,categoria,codigo_estado,flag_predeterminado,idauditoria,abreviado,usuario_comprador,secuencia_categoria,Idsegmento_sunat FROM familia_categorias a WHERE idcategoria=@1"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim be As New BusinessEntities.Familia_Categoria_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = If(idcategoria, "")
            Using dr As DbDataReader = cn.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' If several rows matched, each read overwrites the same entity, so the last
                    ' row wins.
                    While dr.Read
                        be.Idcategoria = IIf(IsDBNull(dr("idcategoria")), "", dr("idcategoria"))
                        be.Categoria = IIf(IsDBNull(dr("categoria")), "", dr("categoria"))
                        be.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        be.Flag_Predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "N", dr("flag_predeterminado"))
                        be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        be.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        be.Usuario_comprador = IIf(IsDBNull(dr("usuario_comprador")), "", dr("usuario_comprador"))
                        be.Secuencia_categoria = IIf(IsDBNull(dr("secuencia_categoria")), 0, dr("secuencia_categoria"))
                        be.IdSegmento_Sunat = IIf(IsDBNull(dr("IdSegmento_Sunat")), "", dr("IdSegmento_Sunat"))
                    End While
                    Return be
                End If
            End Using

            be.Idcategoria = 0
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Public wrapper that copies a buyer onto every line of a category in its own transaction. It
    ''' commits and returns True whenever the update runs, even if no line matches.
    ''' </summary>
    Public Shared Function actualizaCompradorLineas(ByVal idcategoria As String, ByVal comprador As String) As Boolean
        Dim resultado As Boolean = False

        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            Using _cnx As DbConnection = cn.CreateConnection
                _cnx.Open()
                Dim _trans As DbTransaction = _cnx.BeginTransaction

                Try
                    If actualizaCompradorTrans(cn, "familia_lineas", idcategoria, comprador, _trans) Then
                        _trans.Commit()
                        resultado = True
                        Return resultado
                    Else
                        resultado = False
                        _trans.Rollback()
                        Return resultado
                    End If
                Catch ex As Exception
                    resultado = False
                    _trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same as actualizaCompradorLineas, but for familia_sublineas.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(ByVal idcategoria As String, ByVal comprador As String) As Boolean
        Dim resultado As Boolean = False

        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            Using _cnx As DbConnection = cn.CreateConnection
                _cnx.Open()
                Dim _trans As DbTransaction = _cnx.BeginTransaction

                Try
                    If actualizaCompradorTrans(cn, "familia_sublineas", idcategoria, comprador, _trans) Then
                        _trans.Commit()
                        resultado = True
                        Return resultado
                    Else
                        resultado = False
                        _trans.Rollback()
                        Return resultado
                    End If
                Catch ex As Exception
                    resultado = False
                    _trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets usuario_comprador on every row of the given table that belongs to the category. Table
    ''' names cannot be SQL parameters, so tabla is spliced into the text. Within this class it only
    ''' receives the literals familia_lineas and familia_sublineas. Returns True for any row count
    ''' of 0 or more.
    ''' </summary>
    Private Shared Function actualizaCompradorTrans(ByVal cn As SqlDatabase, ByVal tabla As String, ByVal idcategoria As String, ByVal comprador As String, ByVal _trans As DbTransaction) As Boolean
        Dim cmd As DbCommand = cn.GetSqlStringCommand("update " & tabla & " set usuario_comprador = @1 where idcategoria = @2 ")
        cmd.CommandTimeout = 100000000
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
        cmd.Parameters("@1").Value = If(comprador, "")
        cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
        cmd.Parameters("@2").Value = If(idcategoria, "")
        Return cn.ExecuteNonQuery(cmd, _trans) >= 0
    End Function
    ''' <summary>
    ''' Updates a category inside one transaction. The audit header is created if missing and a type
    ''' 2 movement is logged under the category name. Then the row is updated and the buyer is
    ''' copied to the category's lines and sublines. Any failed step rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Familia_Categoria_BE) As Boolean
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = ""


        Try
            Using _cnx As DbConnection = cn.CreateConnection
                _cnx.Open()
                Dim _trans As DbTransaction = _cnx.BeginTransaction

                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_categorias", _trans)
                    If BE.IdAuditoria > 0 Then
                        Dim v_ret As Boolean
                        v_ret = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Categoria, _trans)

                        If v_ret = True Then

                            sql = "UPDATE familia_categorias SET " & _
                                "categoria=@1," & _
                                "codigo_estado=@2," & _
                                "flag_predeterminado=@3," & _
                                "abreviado=@4, " & _
                                "usuario_comprador=@5," & _
                                "idauditoria=@6, " & _
                                "IdSegmento_sunat=@7 " & _
                                "WHERE idcategoria=@8"

                            cmd = cn.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = If(BE.Categoria, "")
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = If(BE.Codigo_Estado, "")
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = If(BE.Flag_Predeterminado, "")
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = If(BE.Abreviado, "")
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = If(BE.Usuario_comprador, "")
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = CStr(BE.IdAuditoria)
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = If(BE.IdSegmento_Sunat, "")
                            cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                            cmd.Parameters("@8").Value = CStr(BE.Idcategoria)
                            ' Exactly one row must change. An unknown idcategoria gives 0, so the
                            ' whole transaction, audit rows included, is rolled back.
                            v_ret = cn.ExecuteNonQuery(cmd, _trans) = 1
                            If v_ret Then
                                v_ret = actualizaCompradorTrans(cn, "familia_lineas", CStr(BE.Idcategoria), BE.Usuario_comprador, _trans)
                                If v_ret Then
                                    Dim v_retorno As Boolean
                                    v_retorno = actualizaCompradorTrans(cn, "familia_sublineas", CStr(BE.Idcategoria), BE.Usuario_comprador, _trans)
                                    If v_retorno Then
                                        _trans.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    _trans.Rollback()
                    Return False
                Catch ex As Exception
                    _trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists active categories for a combo box; a null codigo_estado counts as active ('01').
    ''' filtro is appended verbatim after AND, so it must be a valid SQL predicate on
    ''' familia_categorias columns. A Nothing filtro equals "" in VB string comparison, so no filter
    ''' is added.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal filtro As String) As DataTable
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sql As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria,IsNull(flag_categoria_comercial,'N') As flag_categoria_comercial FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' "
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If

        sql = sql & " ORDER BY categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same as Lista_CB, but only the categories with idcategoria 8 or 13 are returned.
    ''' </summary>
    Public Shared Function Lista_CB_Pedidos_Suministros(ByVal filtro As String) As DataTable
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sql As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' and idcategoria in ( 8, 13 ) "
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If

        sql = sql & " ORDER BY categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Active categories sorted by name. With Flag_Todos a row with id 0 and the text TODAS LAS
    ''' CATEGORIAS is appended after the sorted rows, so it comes last. Its other columns are left
    ''' null.
    ''' </summary>
    Public Shared Function Lista_CB2(ByVal Flag_Todos As Boolean) As DataTable
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sql As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' "

        sql = sql & "ORDER BY categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            If Flag_Todos Then
                Dim dr As DataRow
                dr = dt.NewRow
                dr("idcategoria") = 0
                dr("categoria") = "TODAS LAS CATEGORIAS"
                dt.Rows.Add(dr)
                dt.AcceptChanges()
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns categories in every state, with codigo_estado included, but only where
    ''' FLAG_CATEGORIA_COMERCIAL is 'S'. Rows with a null flag are excluded, because NULL = 'S' is
    ''' not true. filtro is appended as in Lista_CB.
    ''' </summary>
    Public Shared Function Lista_Todas_CB(ByVal filtro As String) As DataTable
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sql As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria, codigo_estado  FROM familia_categorias WITH (NOLOCK) WHERE 1=1 and  FLAG_CATEGORIA_COMERCIAL='S' "
        If filtro <> "" Then
            sql = sql & " and " & filtro
        End If

        sql = sql & " ORDER BY categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Distinct categories that appear in vw_parametro_surtidos, skipping rows with no idcategoria,
    ''' sorted by name, with an optional raw filter.
    ''' </summary>
    Public Shared Function Lista_Todas_CB2(ByVal filtro As String) As DataTable
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sql As String = "select distinct idcategoria,categoria from vw_parametro_surtidos where idcategoria is not null "
        If filtro <> "" Then sql &= " and  " & filtro
        sql &= " order by categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a category and its plan contable link rows in one batch, with the link rows first.
    ''' There is no explicit transaction. Returns True when the statements together affected at
    ''' least one row.
    ''' </summary>
    Public Shared Function Elimina(ByVal idcategoria As String) As Boolean
        Dim sql As String = ""
        Dim cmd As DbCommand

        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)

        Try
            sql = "delete from FAMILIA_CATEGORIAS_PLAN_CONTABLE WHERE idcategoria=@1;" & _
            "DELETE FROM familia_categorias WHERE idcategoria=@1;" & _
            "delete from FAMILIA_CATEGORIAS_PLAN_CONTABLE where  idcategoria=@1"

            cmd = cn.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = If(idcategoria, "")
            Return cn.ExecuteNonQuery(cmd) >= 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets the five account columns and idplancontable for a category. The same values are written
    ''' to the category, line and subline plan contable tables in one batch, so every line and
    ''' subline of the category gets the category's accounts. The audit header and movement are
    ''' logged first in the same transaction.
    ''' </summary>
    Public Shared Function ActualizaCuentaCategoria(ByVal BE As BusinessEntities.Familia_Categoria_BE) As Boolean
        Dim cn As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = ""
        Try
            Using _cnx As DbConnection = cn.CreateConnection
                _cnx.Open()
                Dim _trans As DbTransaction = _cnx.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("FAMILIA_CATEGORIAS_PLAN_CONTABLE", _trans)
                    If BE.IdAuditoria > 0 Then
                        Dim v_ret As Boolean
                        v_ret = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZACION DE CUENTA CONTABLE", _trans)
                        If v_ret = True Then
                            sql = "UPDATE FAMILIA_CATEGORIAS_PLAN_CONTABLE " + _
                                    "SET cuenta_venta=@1," + _
                                    "cuenta_compra=@2," + _
                                    "cuenta_activo=@3," + _
                                    "cuenta_gasto=@6," + _
                                    "cuenta_costo=@7," + _
                                    "idplancontable=@4 WHERE idcategoria=@5; " + _
                                    "UPDATE FAMILIA_LINEAS_PLANCONTABLE " + _
                                    "SET cuenta_venta=@1, " + _
                                    "cuenta_compra=@2, " + _
                                    "cuenta_activo=@3, " + _
                                    "cuenta_gasto=@6," + _
                                    "cuenta_costo=@7," + _
                                    "idplancontable=@4 WHERE idcategoria=@5; " + _
                                    "UPDATE FAMILIA_SUBLINEAS_PLANCONTABLE " + _
                                    "SET cuenta_venta=@1," + _
                                    "cuenta_compra=@2," + _
                                    "cuenta_activo=@3," + _
                                    "cuenta_gasto=@6," + _
                                    "cuenta_costo=@7," + _
                                    "idplancontable=@4 WHERE idcategoria=@5 "


                            cmd = cn.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            ' Empty account strings are stored as NULL. A Nothing value also
                            ' compares equal to "" in VB, so it becomes NULL too.
                            cmd.Parameters("@1").Value = IIf(BE.Cuenta_venta = "", DBNull.Value, BE.Cuenta_venta)
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = IIf(BE.Cuenta_compra = "", DBNull.Value, BE.Cuenta_compra)
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = IIf(BE.Cuenta_activo = "", DBNull.Value, BE.Cuenta_activo)
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@4").Value = BE.Idplancontable
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                            ' Here the category id is sent as Int, while the other methods send it
                            ' as VarChar.
                            cmd.Parameters("@5").Value = BE.Idcategoria
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = IIf(BE.Cuenta_gasto = "", DBNull.Value, BE.Cuenta_gasto)
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = IIf(BE.Cuenta_costo = "", DBNull.Value, BE.Cuenta_costo)
                            Dim resultado As Integer
                            resultado = cn.ExecuteNonQuery(cmd, _trans)
                            ' Success needs the three updates together to report at least one row.
                            ' Otherwise the transaction rolls back and the method returns False.
                            v_ret = cn.ExecuteNonQuery(cmd, _trans) >= 1
                            If v_ret Then
                                _trans.Commit()
                                Return True
                            Else
                                _trans.Rollback()
                                Return False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    _trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the account row or rows for a category from FAMILIA_CATEGORIAS_PLAN_CONTABLE. Null
    ''' accounts come back as "", and idplancontable is returned unchanged.
    ''' </summary>
    Public Shared Function traerCuentaCategoria(ByVal idcategoria As Integer) As DataTable
        Dim sql As String = "SELECT isnull(cuenta_venta,'') as cuenta_venta,isnull(cuenta_compra,'') as cuenta_compra,isnull(cuenta_activo,'') as cuenta_activo,isnull(cuenta_gasto,'') as cuenta_gasto ,isnull(cuenta_costo,'') as cuenta_costo ,idplancontable from FAMILIA_CATEGORIAS_PLAN_CONTABLE where idcategoria=@1"
        Dim cn As New SqlDatabase(General.Conexion)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            Dim cmd As DbCommand
            cmd = cn.GetSqlStringCommand(sql)
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idcategoria
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Active categories for promotions, read from the central or local database according to
    ''' Flag_SC. An empty imagen column is added for the caller to fill, and an optional TODAS LAS
    ''' CATEGORIAS row with id 0 is placed last.
    ''' </summary>
    Public Shared Function Lista_Promociones(ByVal Flag_Todos As Boolean, ByVal Flag_SC As Boolean) As DataTable
        Dim cn As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim sql As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' ORDER BY categoria"
        Dim cmd As DbCommand

        cmd = cn.GetSqlStringCommand(sql)
        Dim dt As New DataTable
        Dim dc As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = cn.ExecuteDataSet(cmd).Tables(0)
            dc = New DataColumn
            ' Typed as Object so the column can hold a value of any type.
            dc.DataType = Type.GetType("System.Object")
            dc.ColumnName = "imagen"
            dt.Columns.Add(dc)
            dt.AcceptChanges()
            If Flag_Todos Then
                Dim dr As DataRow
                dr = dt.NewRow
                dr("idcategoria") = 0
                dr("categoria") = "TODAS LAS CATEGORIAS"
                dt.Rows.Add(dr)
                dt.AcceptChanges()
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
