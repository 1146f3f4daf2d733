Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json
Imports System.Configuration

''' <summary>
''' Shared data-access helpers with no instance state, each building its own SqlDatabase per call.
''' The listing methods build a three-level tree in one flat DataTable: level 1 comes from the
''' segment table, and levels 2 and 3 come from the line/sub-line DAOs. The write methods (Nuevo,
''' Actualiza, ActualizaCuentaCategoria) run inside one transaction in a fixed order: ensure an
''' audit header, log an audit movement, run the main statement, then copy the buyer down to lines
''' and sub-lines. Any failure in that chain rolls back.
''' </summary>
Public Class FamiliaSegmento_SUNAT_DAO
    ''' <summary>
    ''' Returns the flattened category tree for the segment table. Level-1 rows come first, then
    ''' every line (level 2), then every sub-line (level 3), in the order the DAOs return them.
    ''' Callers rebuild the tree from familia_codigo, familia_padre and nivel.
    ''' </summary>
    Public Shared Function Listar_Todos(Flag_SC As Boolean) As DataTable
        Dim cmd As DbCommand
        ' Flag_SC picks the central connection string from AppSettings instead of the local one.
        ' IIf evaluates both branches and returns Object, so both values are read before the
        ' chosen one is handed to SqlDatabase.
        Dim db As New SqlDatabase(IIf(Flag_SC = True, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        ' Level-1 rows leave the line and sub-line fields as empty strings and reuse idcategoria
        ' as code, niveles and key. The added child rows then share one schema whose column names
        ' match those assigned in the loops below.
        Dim strSQL As String = "SELECT idcategoria AS familia_codigo,categoria AS familia_descripcion,idcategoria,'' AS codigo_linea,"
        strSQL &= "'' AS codigo_sublinea,categoria,'' AS linea,'' AS sublinea,'' AS familia_padre,codigo_estado,ISNULL(idauditoria,0) AS idauditoria,"
        ' The buyer name comes from a correlated subquery on sys_usuarios. It is NULL when
        ' usuario_comprador has no matching user, and it must return at most one row per user code
        ' or the query fails.
        strSQL &= "abreviado,idcategoria AS niveles,1 AS nivel, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador) FROM familia_segmento_sunat a"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Try
            ' CommandTimeout is in seconds, so this value effectively removes the time limit for
            ' the query.
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' Passing empty filters and Nothing asks the line DAO for all lines. Flag_SC is
            ' forwarded so all three levels come from the same database.
            dt1 = FamiliaLinea_DAO.Listar_Todos("", Nothing, Flag_SC)
            dt2 = FamiliaSubLinea_DAO.Listar_Todos("", "", Flag_SC)

            Dim row, newRow As DataRow
            ' Each line becomes a level-2 row. Its code is "categoria.linea": for idcategoria 5
            ' and codigo_linea 02, familia_codigo and niveles are "5.02" and familia_padre is "5".
            ' This links it to the level-1 row whose familia_codigo is 5.
            For Each row In dt1.Rows
                newRow = dt.NewRow
                newRow("familia_codigo") = row("idcategoria") & "." & row("codigo_linea")
                newRow("familia_descripcion") = row("linea")
                newRow("idcategoria") = row("idcategoria")
                newRow("codigo_linea") = row("codigo_linea")
                newRow("codigo_sublinea") = ""
                newRow("categoria") = row("categoria")
                newRow("linea") = row("linea")
                newRow("sublinea") = ""
                newRow("familia_padre") = row("idcategoria")
                newRow("codigo_estado") = row("codigo_estado")
                newRow("idauditoria") = row("idauditoria")
                newRow("abreviado") = row("abreviado")
                newRow("niveles") = row("idcategoria") & "." & row("codigo_linea")
                ' nivel tells callers how deep the row sits: 1 segment/category, 2 line, 3
                ' sub-line.
                newRow("nivel") = 2
                newRow("comprador") = row("comprador")
                dt.Rows.Add(newRow)
            Next

            For Each row In dt2.Rows
                newRow = dt.NewRow

                newRow("familia_codigo") = row("idcategoria") & "." & row("codigo_linea") & "." & row("codigo_sublinea")
                newRow("familia_descripcion") = row("sublinea")
                newRow("idcategoria") = row("idcategoria")
                newRow("codigo_linea") = row("codigo_linea")
                newRow("codigo_sublinea") = row("codigo_sublinea")
                newRow("categoria") = row("categoria")
                newRow("linea") = row("linea")
                newRow("sublinea") = row("sublinea")
                newRow("familia_padre") = row("idcategoria") & "." & row("codigo_linea")
                newRow("codigo_estado") = row("codigo_estado")
                newRow("idauditoria") = row("idauditoria")
                newRow("abreviado") = row("abreviado")
                newRow("niveles") = row("idcategoria") & "." & row("codigo_linea") & "." & row("codigo_sublinea")
                newRow("nivel") = 3
                newRow("comprador") = row("comprador")

                dt.Rows.Add(newRow)
            Next

            ' Marks every added row as Unchanged, so the returned table reports no pending inserts
            ' to anything that later inspects row states.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message; the original
            ' exception type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Newer variant of the tree listing. Level 1 is read from FAMILIA_SEGMENTO_SUNAT, while levels
    ''' 2 and 3 come from the SUNAT family and class DAOs. It also carries sequence and
    ''' accounting-account columns so the child rows can fill them.
    ''' </summary>
    Public Shared Function ListarTodosNuevo(Flag_SC As Boolean) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(IIf(Flag_SC = True, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        ' The id is cast to varchar so familia_codigo and niveles are string columns. That lets
        ' the dotted codes of the child rows, such as "3.7", be stored in the same column.
        Dim strSQL As String = "SELECT 		    cast(a.idsegmento_sunat AS varchar) as familia_codigo"
        strSQL &= "			,a.segmento_sunat as familia_descripcion"
        strSQL &= "			,a.idsegmento_sunat as idcategoria"
        strSQL &= "			,'' AS idlinea"
        strSQL &= "		    ,'' AS idsublinea"
        strSQL &= "			,a.segmento_sunat as categoria"
        strSQL &= "			,'' AS linea"
        strSQL &= "			,'' AS sublinea"
        ' Group columns and all cuenta_* columns exist only to give the DataTable its full schema.
        ' Level-1 rows carry 0 or '' there, and child rows leave idgrupo, grupo and
        ' secuencia_grupo as DBNull.
        strSQL &= "			,idgrupo=0"
        strSQL &= "			,grupo=''"
        strSQL &= "			,'' as familia_padre"
        strSQL &= "			,a.codigo_estado"
        strSQL &= "			,ISNULL(a.idauditoria,0) AS idauditoria"
        strSQL &= "			,'' as abreviado"
        strSQL &= "			,cast(a.idsegmento_sunat AS varchar) as niveles"
        strSQL &= "			,1 AS nivel          "
        strSQL &= "			,a.secuencia_segmento"
        strSQL &= "			,secuencia_linea=0"
        strSQL &= "		    ,secuencia_sublinea=0,comprador='',cuenta_venta='',cuenta_compra='',cuenta_activo='',cuenta_gasto='',cuenta_costo='',secuencia_grupo=0 "
        ' NOLOCK reads without taking shared locks, so rows from uncommitted transactions may
        ' appear.
        strSQL &= "		FROM FAMILIA_SEGMENTO_SUNAT a WITH(NOLOCK) "

        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' Zero and Nothing are passed as filters, with Flag_SC forwarded so every level is
            ' read from the same database as the segment query.
            dt1 = FamiliaFamilia_SUNAT_DAO.ListarTodosNuevos(0, Nothing, Flag_SC)
            dt2 = FamiliaClase_SUNAT_DAO.ListarTodosNuevo(0, 0, Flag_SC)

            Dim row, newRow As DataRow
            For Each row In dt1.Rows
                newRow = dt.NewRow
                ' Level-2 code follows the same scheme as Listar_Todos but uses idlinea. For
                ' idcategoria 3 and idlinea 7, familia_codigo is "3.7" and familia_padre is "3".
                newRow("familia_codigo") = row("idcategoria") & "." & row("idlinea")
                newRow("familia_descripcion") = row("linea")
                newRow("idcategoria") = row("idcategoria")
                newRow("idlinea") = row("idlinea")
                newRow("idsublinea") = ""
                newRow("categoria") = row("categoria")
                ' Only the level-2 sequence is copied here. secuencia_sublinea stays DBNull on
                ' these rows, and secuencia_segmento is filled only on level-1 rows.
                newRow("secuencia_linea") = row("secuencia_linea")
                newRow("linea") = row("linea")
                newRow("sublinea") = ""
                newRow("familia_padre") = row("idcategoria")
                newRow("codigo_estado") = row("codigo_estado")
                newRow("idauditoria") = row("idauditoria")
                newRow("abreviado") = row("abreviado")
                newRow("niveles") = row("idcategoria") & "." & row("idlinea")
                newRow("nivel") = 2
                newRow("comprador") = row("comprador")
                ' Accounting accounts are copied from the child DAO rows. The source tables must
                ' expose cuenta_venta, cuenta_compra, cuenta_activo, cuenta_gasto and
                ' cuenta_costo, or the indexer throws.
                newRow("cuenta_venta") = row("cuenta_venta")
                newRow("cuenta_compra") = row("cuenta_compra")
                newRow("cuenta_activo") = row("cuenta_activo")
                newRow("cuenta_gasto") = row("cuenta_gasto")
                newRow("cuenta_costo") = row("cuenta_costo")

                dt.Rows.Add(newRow)
            Next


            For Each row In dt2.Rows
                newRow = dt.NewRow

                ' Level-3 code: idcategoria 3, idlinea 7, idsublinea 2 gives "3.7.2", with parent
                ' "3.7".
                newRow("familia_codigo") = row("idcategoria") & "." & row("idlinea") & "." & row("idsublinea")
                newRow("familia_descripcion") = row("sublinea")
                newRow("idcategoria") = row("idcategoria")
                newRow("idlinea") = row("idlinea")
                newRow("idsublinea") = row("idsublinea")
                newRow("categoria") = row("categoria")
                newRow("linea") = row("linea")
                newRow("sublinea") = row("sublinea")
                newRow("secuencia_sublinea") = row("secuencia_sublinea")
                newRow("familia_padre") = row("idcategoria") & "." & row("idlinea")
                newRow("codigo_estado") = row("codigo_estado")
                newRow("idauditoria") = row("idauditoria")
                newRow("abreviado") = row("abreviado")
                newRow("niveles") = row("idcategoria") & "." & row("idlinea") & "." & row("idsublinea")
                newRow("nivel") = 3
                newRow("comprador") = row("comprador")
                newRow("cuenta_venta") = row("cuenta_venta")
                newRow("cuenta_compra") = row("cuenta_compra")
                newRow("cuenta_activo") = row("cuenta_activo")
                newRow("cuenta_gasto") = row("cuenta_gasto")
                newRow("cuenta_costo") = row("cuenta_costo")

                dt.Rows.Add(newRow)
            Next

            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one familia_categorias row already uses the given
    ''' secuencia_categoria, so callers can detect a duplicate sequence before saving.
    ''' </summary>
    Public Shared Function buscaSecuencia(secuencia As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlComando As String
        sqlComando = "select count(secuencia_categoria) from familia_categorias where secuencia_categoria=@1"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sqlComando)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = secuencia
            ' ExecuteScalar returns Object and is compared to 0 by late binding. A count is always
            ' returned, so an empty table yields False rather than an error.
            If db.ExecuteScalar(cmd) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a segment code is already present, matching CODIGO_SEGMENTO against the
    ''' string argument. It always uses the local connection.
    ''' </summary>
    Public Shared Function buscaSecuenciaSUNAT(secuencia As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlComando As String
        sqlComando = "select count(secuencia_segmento) from FAMILIA_SEGMENTO_SUNAT where CODIGO_SEGMENTO=@1"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sqlComando)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.NVarChar))
            cmd.Parameters("@1").Value = secuencia
            If db.ExecuteScalar(cmd) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns how many familia_segmento rows have the given id. A null argument is sent as an
    ''' empty string, and the Object from ExecuteScalar is converted to Integer on return.
    ''' </summary>
    Public Shared Function Contar_Registro(idsegmento As String) As Integer
        Dim strSQL As String = "SELECT COUNT(idsegmento) FROM familia_segmento WHERE idsegmento=@1"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", If(idsegmento, "")))
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a category inside one transaction, along with its plan-contable link, and copies the
    ''' buyer to its lines and sub-lines. Returns the new id as a string, or an empty string when
    ''' any step reports failure. Cod_Def True keeps the caller-supplied Idcategoria; False computes
    ''' the next numeric id.
    ''' </summary>
    Public Shared Function Nuevo(BE As Familia_Categoria_BE, Cod_Def As Boolean) As String
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim iCodigo As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' Everything below, including the audit calls and the next-id read, shares this
                ' transaction, so a rollback also discards the audit rows.
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' Reuses an existing audit header when the entity already has one; otherwise
                    ' creates it. A non-positive result skips to the rollback at the end.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_categorias", trans)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Logs an audit movement of type 1 with the category name. A False result
                        ' also falls through to the rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Categoria, trans) Then
                            If Cod_Def Then
                                iCodigo = BE.Idcategoria
                            Else
                                ' The id is cast to INT so ordering is numeric: "10" sorts above
                                ' "9". UPDLOCK with HOLDLOCK keeps the lock until the transaction
                                ' ends, so a concurrent Nuevo cannot read the same maximum before
                                ' this insert commits.
                                strSQL = "SELECT TOP 1 CAST(idcategoria AS INT) AS idcategoria FROM familia_categorias WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(idcategoria AS INT) DESC"
                                cmd = db.GetSqlStringCommand(strSQL)
                                cmd.CommandTimeout = 100000000
                                Using dr As DbDataReader = db.ExecuteReader(cmd, trans)
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            ' With a current maximum of 12 the new id is 13. Val
                                            ' accepts the numeric value read above.
                                            iCodigo = Val(dr("idcategoria")) + 1
                                        Loop
                                    Else
                                        ' An empty familia_categorias table starts numbering at 1.
                                        iCodigo = 1
                                    End If
                                End Using
                                cmd.Dispose()
                            End If
                            strSQL = "INSERT INTO familia_categorias (idcategoria,categoria,codigo_estado,idauditoria,abreviado,usuario_comprador,secuencia_categoria,IDSEGMENTO_SUNAT) VALUES (@1,@2,@3,@4,@5,@6,@7,@8);"
                            ' The plan-contable link uses the plan for the current calendar year
                            ' and the idempresa from AppSettings, both concatenated into the SQL
                            ' text. @1 is reused, so the link row gets the same id as the new
                            ' category.
                            strSQL += "insert into FAMILIA_CATEGORIAS_PLAN_CONTABLE(idcategoria,idplancontable) values(@1,(select idplancontable from PLAN_CONTABLE_EMPRESA_ANIO where anio='" & Now.Year & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'))"
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            ' Numeric fields are sent as strings via CStr, and null strings become
                            ' empty strings, so no parameter is ever passed as null.
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", CStr(iCodigo)))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", If(BE.Categoria, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@3", If(BE.Codigo_Estado, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@4", CStr(BE.IdAuditoria)))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@5", If(BE.Abreviado, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@6", If(BE.Usuario_comprador, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@7", CStr(BE.Secuencia_categoria)))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@8", If(BE.IdSegmento_Sunat, "")))
                            ' The batch returns the combined rows affected by both INSERTs.
                            ' Requiring more than one means both the category and its
                            ' plan-contable row must have been written.
                            If db.ExecuteNonQuery(cmd, trans) > 1 Then
                                ' Buyer propagation to lines and then sub-lines runs in the same
                                ' transaction. Both steps report success even when no child rows
                                ' exist yet.
                                If actualizaCompradorTrans(db, "familia_lineas", CStr(iCodigo), BE.Usuario_comprador, trans) Then
                                    If actualizaCompradorTrans(db, "familia_sublineas", CStr(iCodigo), BE.Usuario_comprador, trans) Then
                                        trans.Commit()
                                        ' The Integer id is implicitly converted to the String
                                        ' return type, for example 13 becomes "13".
                                        Return iCodigo
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when any step returned False. The transaction is rolled back and the
                    ' empty string signals failure to the caller.
                    trans.Rollback()
                    Return ""
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one category by id from the local or central database. If the id does not exist, it
    ''' returns a new entity whose Idcategoria is 0, which callers can test to detect not-found.
    ''' </summary>
    Public Shared Function Obtener(idcategoria As String, Flag_SC As Boolean) As Familia_Categoria_BE
        Dim db As New SqlDatabase(IIf(Flag_SC = True, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        ' a is an unused alias. The key is compared as a string parameter, with a null argument
        ' sent as an empty string.
        Dim strSQL As String = "SELECT idcategoria,categoria,codigo_estado,flag_predeterminado,idauditoria,abreviado,usuario_comprador,secuencia_categoria,IDSEGMENTO_SUNAT FROM familia_categorias a WHERE idcategoria=@1"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim obj As New Familia_Categoria_BE

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", If(idcategoria, "")))
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read
                        obj.Idcategoria = IIf(IsDBNull(dr("idcategoria")), "", dr("idcategoria"))
                        obj.Categoria = IIf(IsDBNull(dr("categoria")), "", dr("categoria"))
                        ' Null columns get defaults: estado "01", flag "N", empty strings for text
                        ' and 0 for numbers. This means the returned entity never holds DBNull.
                        obj.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        obj.Flag_Predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "N", dr("flag_predeterminado"))
                        obj.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        obj.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        obj.Usuario_comprador = IIf(IsDBNull(dr("usuario_comprador")), "", dr("usuario_comprador"))
                        obj.Secuencia_categoria = IIf(IsDBNull(dr("secuencia_categoria")), 0, dr("secuencia_categoria"))
                        obj.IdSegmento_Sunat = IIf(IsDBNull(dr("IDSEGMENTO_SUNAT")), "", dr("IDSEGMENTO_SUNAT"))
                    Loop
                    ' If several rows matched, the loop leaves the values of the last one read.
                    Return obj
                End If
            End Using
            obj.Idcategoria = 0
            Return obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Public wrapper that copies a buyer to every line of a category in its own transaction. It
    ''' returns True after commit, False after rollback, and rethrows database errors after rolling
    ''' back.
    ''' </summary>
    Public Shared Function actualizaCompradorLineas(idcategoria As String, comprador As String) As Boolean
        Dim Db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim retorno As Boolean = False
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try
                    If actualizaCompradorTrans(Db, "familia_lineas", idcategoria, comprador, tran) Then
                        tran.Commit()
                        retorno = True
                    Else
                        retorno = False
                        tran.Rollback()
                    End If
                Catch ex As Exception
                    retorno = False
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Same as actualizaCompradorLineas but targets familia_sublineas. The two wrappers run in
    ''' separate transactions, so one can commit while the other fails.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(idcategoria As String, comprador As String) As Boolean
        Dim Db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim retorno As Boolean = False
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try
                    If actualizaCompradorTrans(Db, "familia_sublineas", idcategoria, comprador, tran) Then
                        tran.Commit()
                        retorno = True
                    Else
                        retorno = False
                        tran.Rollback()
                    End If
                Catch ex As Exception
                    retorno = False
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Shared step used by the insert, update and buyer wrappers. It must be given the same
    ''' transaction as the caller so its update commits or rolls back with the rest.
    ''' </summary>
    Private Shared Function actualizaCompradorTrans(Db As SqlDatabase, tabla As String, idcategoria As String, comprador As String, tran As DbTransaction) As Boolean
        ' The table name is concatenated into the SQL, while buyer and category go in as
        ' parameters. Only the fixed names familia_lineas and familia_sublineas are passed within
        ' this class.
        Dim cmd As DbCommand = Db.GetSqlStringCommand("update " & tabla & " set usuario_comprador = @1 where idcategoria = @2 ")
        cmd.CommandTimeout = 100000000
        cmd.Parameters.Add(New SqlClient.SqlParameter("@1", If(comprador, "")))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@2", If(idcategoria, "")))
        ' Zero rows affected still counts as success, so a category with no lines or sub-lines
        ' does not block the surrounding commit. Errors surface as exceptions rather than False.
        Return Db.ExecuteNonQuery(cmd, tran) >= 0
    End Function

    ''' <summary>
    ''' Updates a category and copies its buyer to lines and sub-lines inside one audited
    ''' transaction. Returns True only when everything committed, and False after a rollback.
    ''' </summary>
    Public Shared Function Actualiza(BE As Familia_Categoria_BE) As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' Audit handling mirrors Nuevo: the header is created only when missing, and
                    ' the movement is logged with type 2.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_categorias", trans)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Categoria, trans) Then
                            strSQL = "UPDATE familia_categorias SET categoria=@1,codigo_estado=@2,flag_predeterminado=@3,abreviado=@4, usuario_comprador=@5,idauditoria=@6, secuencia_categoria=@7, IDSEGMENTO_SUNAT=@8 WHERE idcategoria=@9"
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", If(BE.Categoria, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", If(BE.Codigo_Estado, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@3", If(BE.Flag_Predeterminado, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@4", If(BE.Abreviado, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@5", If(BE.Usuario_comprador, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@6", CStr(BE.IdAuditoria)))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@7", CStr(BE.Secuencia_categoria)))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@8", If(BE.IdSegmento_Sunat, "")))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@9", CStr(BE.Idcategoria)))
                            ' Exactly one category row must change. An unknown Idcategoria yields
                            ' 0 rows and the whole transaction is rolled back.
                            If db.ExecuteNonQuery(cmd, trans) = 1 Then
                                ' Buyer propagation runs only after the main update succeeded, and
                                ' within the same transaction, so lines, sub-lines and category
                                ' stay consistent.
                                If actualizaCompradorTrans(db, "familia_lineas", CStr(BE.Idcategoria), BE.Usuario_comprador, trans) Then
                                    If actualizaCompradorTrans(db, "familia_sublineas", CStr(BE.Idcategoria), BE.Usuario_comprador, trans) Then
                                        trans.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Active SUNAT segments for a combo box. A NULL codigo_estado counts as active "01", and each
    ''' text shows id and name joined by a dash, for example "A1-Name".
    ''' </summary>
    Public Shared Function Lista_CB() As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "SELECT IDSEGMENTO_SUNAT,(IDSEGMENTO_SUNAT +'-'+ SEGMENTO_SUNAT) AS SEGMENTO_SUNAT FROM FAMILIA_SEGMENTO_SUNAT WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' "
        strSQL = strSQL + "ORDER BY IDSEGMENTO_SUNAT"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Active categories limited to ids 8 and 13, for supply orders. Any non-empty filtro is
    ''' appended verbatim after AND, so it must be a complete SQL condition.
    ''' </summary>
    Public Shared Function Lista_CB_Pedidos_Suministros(filtro As String) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' and idcategoria in ( 8, 13 ) "
        If filtro <> "" Then
            strSQL = strSQL & " and " & filtro
        End If
        strSQL = strSQL & " ORDER BY categoria"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Active categories ordered by name for a combo box. With Flag_Todos, a row with id 0 and the
    ''' text "TODAS LAS CATEGORIAS" is added after the query, so it sits last, not sorted, with
    ''' abreviado and secuencia left DBNull.
    ''' </summary>
    Public Shared Function Lista_CB2(Flag_Todos As Boolean) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' "
        strSQL = strSQL + "ORDER BY categoria"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)

            If Flag_Todos = True Then
                Dim newRow As DataRow
                newRow = dt.NewRow
                newRow("idcategoria") = 0
                newRow("categoria") = "TODAS LAS CATEGORIAS"
                dt.Rows.Add(newRow)

                dt.AcceptChanges()
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists commercial categories (FLAG_CATEGORIA_COMERCIAL 'S') regardless of estado, returning
    ''' codigo_estado so callers can show inactive ones. The optional filtro is appended as raw SQL
    ''' after AND.
    ''' </summary>
    Public Shared Function Lista_Todas_CB(filtro As String) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria, codigo_estado  FROM familia_categorias WITH (NOLOCK) WHERE 1=1 and  FLAG_CATEGORIA_COMERCIAL='S' "
        If filtro <> "" Then
            strSQL = strSQL & " and " & filtro
        End If
        strSQL = strSQL & " ORDER BY categoria"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Distinct category ids and names taken from the assortment-parameter view, skipping null ids.
    ''' filtro is appended as raw SQL after AND.
    ''' </summary>
    Public Shared Function Lista_Todas_CB2(filtro As String) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = "select distinct idcategoria,categoria from vw_parametro_surtidos where idcategoria is not null "
        If filtro <> "" Then strSQL &= " and  " & filtro
        strSQL &= " order by categoria"

        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes the plan-contable link before the category row, so a reference from the link table
    ''' to the category does not block the delete. Returns True when the batch affected at least one
    ''' row.
    ''' </summary>
    Public Shared Function Elimina(idcategoria As String) As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            strSQL = "delete from FAMILIA_CATEGORIAS_PLAN_CONTABLE WHERE idcategoria=@1;DELETE FROM familia_categorias WHERE idcategoria=@1;delete from FAMILIA_CATEGORIAS_PLAN_CONTABLE where  idcategoria=@1"
            cmd = db.GetSqlStringCommand(strSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", If(idcategoria, "")))
            Return db.ExecuteNonQuery(cmd) >= 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets the accounting accounts and plan for a category and copies the same values to all of
    ''' its lines and sub-lines in three UPDATE statements, within one audited transaction. Returns
    ''' True only after commit.
    ''' </summary>
    Public Shared Function ActualizaCuentaCategoria(BE As Familia_Categoria_BE) As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim rpta As Boolean
        Dim filas As Integer
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' The audit header is created against FAMILIA_CATEGORIAS_PLAN_CONTABLE when
                    ' the entity has none. The movement is logged with type 2 and a fixed
                    ' description.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("FAMILIA_CATEGORIAS_PLAN_CONTABLE", trans)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZACION DE CUENTA CONTABLE", trans) Then
                            strSQL = "UPDATE FAMILIA_CATEGORIAS_PLAN_CONTABLE SET cuenta_venta=@1,cuenta_compra=@2,cuenta_activo=@3,cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idcategoria=@5; UPDATE FAMILIA_LINEAS_PLANCONTABLE SET cuenta_venta=@1, cuenta_compra=@2, cuenta_activo=@3, cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idcategoria=@5; UPDATE FAMILIA_SUBLINEAS_PLANCONTABLE SET cuenta_venta=@1,cuenta_compra=@2,cuenta_activo=@3,cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idcategoria=@5 "
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            ' An empty account string is stored as NULL instead of '', so cleared
                            ' accounts become NULL in all three tables.
                            cmd.Parameters("@1").Value = IIf(BE.Cuenta_venta = "", DBNull.Value, BE.Cuenta_venta)
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = IIf(BE.Cuenta_compra = "", DBNull.Value, BE.Cuenta_compra)
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = IIf(BE.Cuenta_activo = "", DBNull.Value, BE.Cuenta_activo)
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            ' Plan and category ids are typed Int here, unlike Nuevo and
                            ' Actualiza, which send them as strings.
                            cmd.Parameters("@4").Value = BE.Idplancontable
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            cmd.Parameters("@5").Value = BE.Idcategoria
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = IIf(BE.Cuenta_gasto = "", DBNull.Value, BE.Cuenta_gasto)
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = IIf(BE.Cuenta_costo = "", DBNull.Value, BE.Cuenta_costo)
                            filas = db.ExecuteNonQuery(cmd, trans)
                            ' Commits only when the update batch reports at least one affected row
                            ' across the three tables; otherwise it rolls back and returns False.
                            If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                                trans.Commit()
                                rpta = True
                            Else
                                rpta = False
                                trans.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' rpta starts as False, so False is also returned when the audit header or movement step
        ' does not succeed.
        Return rpta
    End Function

    ''' <summary>
    ''' Reads the account settings of one category. NULL accounts come back as empty strings, which
    ''' matches ActualizaCuentaCategoria turning empty strings back into NULL. idplancontable is
    ''' returned as stored.
    ''' </summary>
    Public Shared Function traerCuentaCategoria(idcategoria As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlQuery As String = "SELECT isnull(cuenta_venta,'') as cuenta_venta,isnull(cuenta_compra,'') as cuenta_compra,isnull(cuenta_activo,'') as cuenta_activo,isnull(cuenta_gasto,'') as cuenta_gasto ,isnull(cuenta_costo,'') as cuenta_costo ,idplancontable from FAMILIA_CATEGORIAS_PLAN_CONTABLE where idcategoria=@1"
        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            Dim cmd As DbCommand = db.GetSqlStringCommand(sqlQuery)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idcategoria
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Active categories for promotions, read from the local or central database. An empty Object
    ''' column named imagen is added for the caller to fill. With Flag_Todos, the id 0 "TODAS LAS
    ''' CATEGORIAS" row is added last, as in Lista_CB2.
    ''' </summary>
    Public Shared Function Lista_Promociones(Flag_Todos As Boolean, Flag_SC As Boolean) As DataTable
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(IIf(Flag_SC = True, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))

        Dim strSQL As String = "SELECT idcategoria,categoria,ISNULL(abreviado,'') AS abreviado,secuencia_categoria FROM familia_categorias WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' "
        strSQL = strSQL + "ORDER BY categoria"
        cmd = db.GetSqlStringCommand(strSQL)

        Dim dt As New DataTable
        Dim dCol As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' The imagen column is added after the fill, so every row holds DBNull there until the
            ' caller assigns a value.
            dCol = New DataColumn
            dCol.DataType = Type.GetType("System.Object")
            dCol.ColumnName = "imagen"
            dt.Columns.Add(dCol)
            dt.AcceptChanges()

            If Flag_Todos = True Then
                Dim newRow As DataRow
                newRow = dt.NewRow
                newRow("idcategoria") = 0
                newRow("categoria") = "TODAS LAS CATEGORIAS"
                dt.Rows.Add(newRow)
                dt.AcceptChanges()
            End If
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
