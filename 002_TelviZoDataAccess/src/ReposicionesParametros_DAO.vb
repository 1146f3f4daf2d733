Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities

Public Class ReposicionesParametros_DAO

    ''' <summary>
    ''' Returns the color/size parameter rows, with each characteristic id turned into its text
    ''' through two left joins on caracteristica. A parameter whose color or size id has no match
    ''' still appears, with a null name.
    ''' </summary>
    Public Shared Function Listar_Todos(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select a.idparametro, a.idcaracteristica_color, b.caracteristica as color, a.idcaracteristica_talla, c.caracteristica as talla " &
            "from reposiciones_parametros a WITH(NOLOCK)  left join caracteristica b WITH(NOLOCK)  on a.idcaracteristica_color = b.idcaracteristica " &
            "left join caracteristica c WITH(NOLOCK)  on a.idcaracteristica_talla = c.idcaracteristica where 1=1 "

        ' Filtro is appended verbatim after "AND", so it must be a complete SQL condition written
        ' against the aliases a, b and c. The "where 1=1" lets it be added without checking for an
        ' existing WHERE. An empty string, or Nothing (which VB compares equal to ""), returns
        ' every row.
        If Filtro <> "" Then
            SQL = SQL & "AND " & Filtro
        End If

        ' A new SqlDatabase is built on each call from General.Conexion; the Enterprise Library
        ' execute call opens and closes its own connection.
        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            ' CommandTimeout is measured in seconds, so this value leaves the query with no
            ' practical time limit.
            Dbcom.CommandTimeout = 100000000
            ' The single SELECT yields one result table, which is the only one returned.
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception holding only the original message; the original
            ' exception type and stack trace are not carried along.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists automatic replenishment parameters per product and local, adding the product and local
    ''' names by left joins. Rows whose product or local code has no match keep null names.
    ''' </summary>
    Public Shared Function Listar_Todos_Auto(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select a.idparametro_auto, a.codigo_producto, a.idlocal, c.local, b.producto, a.metodo, a.curva_min, a.curva_max, a.observaciones from reposiciones_parametros_auto a WITH(NOLOCK) left join productos b WITH(NOLOCK)  on a.codigo_producto = b.codigo_producto left join reposiciones_local c WITH(NOLOCK)  on a.idlocal = c.idlocal where 1=1 "

        ' Same filter rule as Listar_Todos, but conditions refer to aliases a
        ' (reposiciones_parametros_auto), b (productos) and c (reposiciones_local).
        If Filtro <> "" Then
            SQL = SQL & "AND " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds every brand/category pair from a comma cross join of m_MARCAs and FAMILIA_CATEGORIAS
    ''' and keeps only categories flagged 'S' as commercial. It then left joins the stored
    ''' percentages, so pairs never saved show zeros. Example: PORC_S0=20, PORC_S1=30 and the rest
    ''' null gives 20, 30, 0, 0, 0 and total 50.
    ''' </summary>
    Public Shared Function Listar_Categorias(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select " &
            "a.IDCATEGORIA, a.CATEGORIA, " &
            "isnull(PORC_S0,0) as PORC_S0, " &
            "isnull(PORC_S1,0) as PORC_S1, " &
            "isnull(PORC_S2,0) as PORC_S2, " &
            "isnull(PORC_S3,0) as PORC_S3, " &
            "isnull(PORC_S4,0) as PORC_S4, " &
            "(isnull(PORC_S0,0) + isnull(PORC_S1,0) + isnull(PORC_S2,0) + isnull(PORC_S3,0) + isnull(PORC_S4,0) ) as total, a.codigo_marca " &
            " from (select a.CODIGO_MARCA, a.MARCA ,b.IDCATEGORIA,b.CATEGORIA, b.FLAG_CATEGORIA_COMERCIAL from m_MARCAs a WITH(NOLOCK) , FAMILIA_CATEGORIAS b WITH(NOLOCK) ) a " &
            " left join REPOSICION_PARAMETRO_CATEGORIA b  WITH(NOLOCK) on a.CODIGO_MARCA=b.codigo_marca and a.IDCATEGORIA=b.IDCATEGORIA " &
            " where a.FLAG_CATEGORIA_COMERCIAL = 'S' "

        ' The filter is added after the FLAG_CATEGORIA_COMERCIAL condition. Columns qualified with
        ' a. refer to the derived brand/category table; b. refers to the stored percentages.
        If Filtro <> "" Then
            SQL = SQL & "AND " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads saved category percentages only, without isnull, so one null PORC column makes the
    ''' computed total null as well, unlike Listar_Categorias.
    ''' </summary>
    Public Shared Function Listar_Parametro_Categorias(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select IDCATEGORIA, PORC_S0, PORC_S1, PORC_S2, PORC_S3, PORC_S4, (PORC_S0 + PORC_S1 + PORC_S2 + PORC_S3 + PORC_S4 ) as total, CODIGO_MARCA from REPOSICION_PARAMETRO_CATEGORIA  WITH(NOLOCK) where 1=1 "

        ' Here the joiner carries its own leading space (" And "), so Filtro need not start with
        ' one.
        If Filtro <> "" Then
            SQL = SQL & " And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same shape as Listar_Parametro_Categorias at the line level: stored rows only, keyed by
    ''' line, category and brand, with a total that turns null if any PORC column is null.
    ''' </summary>
    Public Shared Function Listar_Parametro_Lineas(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select IDLINEA,IDCATEGORIA, PORC_S0, PORC_S1, PORC_S2, PORC_S3, PORC_S4, (PORC_S0 + PORC_S1 + PORC_S2 + PORC_S3 + PORC_S4 ) as total, CODIGO_MARCA from REPOSICION_PARAMETRO_LINEA  WITH(NOLOCK) where 1=1 "

        If Filtro <> "" Then
            SQL = SQL & " And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns just the brand codes already registered in REPOSICION_PARAMETRO_MARCA;
    ''' ActualizaFamilia inserts into this table the brands it does not find there.
    ''' </summary>
    Public Shared Function Listar_Parametro_Marcas(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select CODIGO_MARCA from REPOSICION_PARAMETRO_MARCA  WITH(NOLOCK) where 1=1 "

        If Filtro <> "" Then
            SQL = SQL & " And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Produces one row per brand, commercial category and line. Brands are cross joined with
    ''' categories, and categories are inner joined to their lines, so categories without lines drop
    ''' out. Stored line percentages are left joined and turned into 0 by isnull. The rows are
    ''' limited by the commercial flag and Filtro.
    ''' </summary>
    Public Shared Function Listar_Lineas_PorCategoria(idcategoria As Integer, Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select a.IDCATEGORIA, a.CATEGORIA, a.IDLINEA, a.LINEA, " &
            "isnull(PORC_S0,0) as PORC_S0, " &
            "isnull(PORC_S1,0) as PORC_S1, " &
            "isnull(PORC_S2,0) as PORC_S2, " &
            "isnull(PORC_S3,0) as PORC_S3, " &
            "isnull(PORC_S4,0) as PORC_S4, " &
            "(isnull(PORC_S0,0) + isnull(PORC_S1,0) + isnull(PORC_S2,0) + isnull(PORC_S3,0) + isnull(PORC_S4,0) ) as total, a.codigo_marca " &
            " from  " &
            "(select a.CODIGO_MARCA, a.MARCA ,b.IDCATEGORIA,b.CATEGORIA,c.IDLINEA, c.LINEA, b.FLAG_CATEGORIA_COMERCIAL from m_MARCAs a WITH(NOLOCK) , FAMILIA_CATEGORIAS b WITH(NOLOCK)    inner join FAMILIA_LINEAS c  WITH(NOLOCK) on b.IDCATEGORIA=c.IDCATEGORIA ) a  " &
            " left join REPOSICION_PARAMETRO_LINEA b  WITH(NOLOCK) on a.IDCATEGORIA=b.IDCATEGORIA and a.IDLINEA=b.idlinea and a.CODIGO_MARCA=b.codigo_marca " &
            " where a.FLAG_CATEGORIA_COMERCIAL = 'S' "

        ' Filtro follows "And " directly and relies on the trailing space of the preceding SQL
        ' fragment.
        If Filtro <> "" Then
            SQL = SQL & "And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists whitelist entries with fecha rendered as text through CONVERT style 103 (dd/mm/yyyy)
    ''' and semana as DATEPART(wk), which depends on the server's DATEFIRST setting. idlista_blanca
    ''' is the column ActualizaFamilia and ActualizaListaBlanca treat as the key of existing rows.
    ''' </summary>
    Public Shared Function Listar_Parametro_Lista_Blanca(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select idlista_blanca, CONVERT(varchar(10), fecha,103) as fecha, periodo, DATEPART(wk,fecha) as semana, glosa from reposicion_parametro_lista_blanca   WITH(NOLOCK) where 1 = 1"

        If Filtro <> "" Then
            SQL = SQL & " And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the order-roster rows, one column per weekday plus periodo; ActualizaFamilia
    ''' replaces all rows of a periodo with those of its TBRolPedido argument.
    ''' </summary>
    Public Shared Function Listar_Parametro_Rol_Pedido(Filtro As String) As DataTable
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As SqlDatabase

        SQL = "select idrol_pedido, dia_lunes, dia_martes, dia_miercoles, dia_jueves, dia_viernes, dia_sabado, dia_domingo, periodo from reposicion_parametro_rol_pedido WITH(NOLOCK)  where 1=1  "

        If Filtro <> "" Then
            SQL = SQL & " And " & Filtro
        End If

        Db = New SqlDatabase(General.Conexion)
        Dbcom = Db.GetSqlStringCommand(SQL)

        Try
            Dbcom.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Dbcom).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one color/size parameter and returns True only when the insert touched exactly one
    ''' row; the new key is max(idparametro)+1, computed inside the same transaction.
    ''' </summary>
    Public Shared Function Nuevo(BE As ReposicionesParametros_BE) As Boolean
        Dim Dbcom As DbCommand
        Dim Db As New SqlDatabase(General.Conexion)

        Dim i As Integer
        Dim MSQL As String = ""

        Try
            Using cn2 As DbConnection = Db.CreateConnection
                cn2.Open()
                Dim tx2 As DbTransaction = cn2.BeginTransaction

                Try

                    ' UPDLOCK with HOLDLOCK keeps a range lock on the table until commit or
                    ' rollback, so a second concurrent Nuevo waits here instead of reading the
                    ' same maximum. On an empty table isnull yields 0, so the first id is 1.
                    MSQL = "Select isnull(max(idparametro),0)+1 from reposiciones_parametros WITH(UPDLOCK, HOLDLOCK) "
                    Dbcom = Db.GetSqlStringCommand(MSQL)
                    Dbcom.CommandTimeout = 100000000
                    ' Passing tx2 runs the query on the transaction's connection; the Object
                    ' result is converted to Integer by VB's implicit conversion.
                    i = Db.ExecuteScalar(Dbcom, tx2)
                    Dbcom.Dispose()

                    ' All three values are embedded as quoted string literals, leaving SQL Server
                    ' to convert them to the column types.
                    MSQL = "INSERT INTO reposiciones_parametros (idparametro,idcaracteristica_color,idcaracteristica_talla ) VALUES ('" &
                        i & "','" &
                        BE.IdCaracteristica_Color & "','" &
                        BE.IdCaracteristica_Talla & "')"


                    Dbcom = Db.GetSqlStringCommand(MSQL)
                    Dbcom.CommandTimeout = 100000000


                    ' Any affected-row count other than 1 rolls back and returns False; exceptions
                    ' also roll back before being rethrown.
                    If Db.ExecuteNonQuery(Dbcom, tx2) = 1 Then
                        tx2.Commit()
                        Return True
                    End If
                    tx2.Rollback()

                    Return False

                Catch ex As Exception
                    tx2.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Saves the replenishment family setup in one transaction: brand registrations, then category
    ''' and line percentages inserted, updated or deleted to match BE, then the whitelist and the
    ''' order roster. The family writes are collected into one SQL string run as a single batch, and
    ''' any exception rolls back everything written through tx. When the family part produces no
    ''' SQL, nothing is written and False is returned.
    ''' </summary>
    Public Shared Function ActualizaFamilia(BE As ReposicionesParametros_BE, TBListaBlanca As DataTable, TBRolPedido As DataTable) As Boolean


        Dim DtCategorias As DataTable
        Dim DtLineas As DataTable

        Dim Dbcom As DbCommand

        Dim idfila As Integer

        Dim Db As New SqlDatabase(General.Conexion)

        Dim MSql As String = ""

        Dim MSqlCategoria As String = ""
        Dim MSqlLinea As String = ""

        idfila = 0

        Dim Idcategoria_ As Integer = 0
        Dim idlinea_ As Integer = 0


        Try
            Using cn As System.Data.Common.DbConnection = Db.CreateConnection
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction

                Try
                    Dim MSqlParametros As String = ""
                    Dim MSqlCategorias As String = ""
                    Dim MSqlLineas As String = ""
                    Dim MSqlMarcas As String = ""
                    Dim MSqlParametrosCategoria As String = ""
                    Dim MSqlParametrosLinea As String = ""
                    Dim ListaSql As String = ""
                    Dim Msql_listablanca As String = ""

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de graba categoria padre
                    MSqlCategoria = "select idcategoria, codigo_marca from REPOSICION_PARAMETRO_CATEGORIA order by idcategorIA ASC"
                    ' Stored category and line keys are read before any write, so the deletions
                    ' below are computed against the table as it was; these reads, like the
                    ' existence lookups later, run without tx.
                    Dbcom = Db.GetSqlStringCommand(MSqlCategoria)
                    Dbcom.CommandTimeout = 100000000
                    DtCategorias = Db.ExecuteDataSet(Dbcom).Tables(0)
                    Dbcom.Dispose()


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de graba linea padre
                    MSqlLinea = "select idlinea,idcategoria, codigo_marca from REPOSICION_PARAMETRO_LINEA order by idlinea ASC"
                    Dbcom = Db.GetSqlStringCommand(MSqlLinea)
                    Dbcom.CommandTimeout = 100000000
                    DtLineas = Db.ExecuteDataSet(Dbcom).Tables(0)
                    Dbcom.Dispose()


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de eliminación de data si en una actualización no se encuentra categoria
                    For Each row_Linea In DtCategorias.Rows

                        ' For each stored category row, id_fila counts the BE categories passed
                        ' before a match on IDCATEGORIA and codigo_marca, and Exit For stops the
                        ' count early. Example: with three BE categories, a match on the second
                        ' leaves id_fila at 1; no match leaves it at 3.
                        Dim id_fila As Integer = 0

                        For Each categoria As ReposicionesParametros_BE.Categoria In BE.Categorias

                            If row_Linea("IDCATEGORIA") = categoria.IdCategoria And
                                row_Linea("codigo_marca") = categoria.CODIGO_MARCA Then

                                Exit For

                            End If

                            id_fila = id_fila + 1

                        Next

                        ' Reaching BE.Categorias.Count means the stored row is absent from BE, so
                        ' a delete is queued. An empty BE.Categorias has Count 0, so every stored
                        ' category row is deleted.
                        If id_fila = BE.Categorias.Count Then

                            ' Keys are embedded without quotes, so codigo_marca must be a value
                            ' SQL Server accepts as a bare literal.
                            MSqlCategorias += "delete from reposicion_parametro_categoria where idcategoria = " & row_Linea("IDCATEGORIA") & " and codigo_marca= " & row_Linea("codigo_marca") & " ;"

                        End If

                    Next


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de eliminación de data si en una actualización no se encuentra linea
                    For Each row_Linea_Linea In DtLineas.Rows

                        ' Same not-found count for lines, matched on idlinea, IDCATEGORIA and
                        ' codigo_marca together, so a stored line whose brand differs from every
                        ' BE line counts as missing.
                        Dim id_fila_Linea As Integer = 0

                        For Each linea As ReposicionesParametros_BE.Linea In BE.Lineas

                            If row_Linea_Linea("idlinea") = linea.IdLinea And row_Linea_Linea("IDCATEGORIA") = linea.IdCategoria And
                                row_Linea_Linea("codigo_marca") = linea.CODIGO_MARCA Then

                                Exit For

                            End If

                            id_fila_Linea = id_fila_Linea + 1

                        Next

                        ' Lines absent from BE are queued for deletion; an empty BE.Lineas deletes
                        ' every stored line row.
                        If id_fila_Linea = BE.Lineas.Count Then
                            MSqlLineas += "delete from reposicion_parametro_linea where idlinea = " & row_Linea_Linea("idlinea") & " and idcategoria = " & row_Linea_Linea("IDCATEGORIA") & " and codigo_marca= " & row_Linea_Linea("codigo_marca") & " ;"
                        End If

                    Next


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de grabacion de data de marcas
                    For Each marca As ReposicionesParametros_BE.Marca In BE.Marcas

                        ' Existence is tested with ExecuteScalar: a missing row gives Nothing,
                        ' which converts to 0 in the Integer Idcategoria_, while a found row gives
                        ' its codigo_marca. Idcategoria_ serves here only as that flag.
                        MSql = "select codigo_marca from reposicion_parametro_marca where codigo_marca = " & marca.CODIGO_MARCA & "  order by codigo_marca asc"
                        Dbcom = Db.GetSqlStringCommand(MSql)
                        Dbcom.CommandTimeout = 100000000
                        Idcategoria_ = Db.ExecuteScalar(Dbcom)
                        Dbcom.Dispose()

                        ' Only missing brands produce SQL; brands already registered need no
                        ' change.
                        If Idcategoria_ <> 0 Then
                            '' si existe la marca
                        Else
                            '' no existe la marca
                            MSqlMarcas = MSqlMarcas & "insert into reposicion_parametro_marca (CODIGO_MARCA,USUARIO_CREACION,MAQUINA_CREACION,FECHA_CREACION,USUARIO_ACTUALIZA,MAQUINA_ACTUALIZA,FECHA_ACTUALIZA) " &
                            "values(" & marca.CODIGO_MARCA & ",'" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "','" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "'); "
                        End If


                    Next

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de grabacion de data de categorias
                    For Each categoria As ReposicionesParametros_BE.Categoria In BE.Categorias

                        ' Same existence check for the category and brand pair; idfila receives
                        ' the found idcategoria, or 0 when none exists.
                        MSql = "select idcategoria from reposicion_parametro_categoria where idcategoria = " & categoria.IdCategoria & " and codigo_marca= " & categoria.CODIGO_MARCA & "  order by idcategoria asc"
                        Dbcom = Db.GetSqlStringCommand(MSql)
                        Dbcom.CommandTimeout = 100000000
                        idfila = Db.ExecuteScalar(Dbcom)
                        Dbcom.Dispose()

                        ' Existing pairs get an update of the five percentages and the update
                        ' audit fields. New pairs get an insert whose creation and update audit
                        ' fields both take the user from AppSettings("usuario_id"),
                        ' Definiciones.Maquina and Definiciones.MiFecha(Date.Now).
                        If idfila <> 0 Then
                            '' si existe la categoria
                            MSqlParametrosCategoria = MSqlParametrosCategoria & "update reposicion_parametro_categoria set PORC_S0 = " & categoria.Porc_s0 &
                                ", PORC_S1 = " & categoria.Porc_s1 &
                                ", PORC_S2 = " & categoria.Porc_s2 &
                                ", PORC_S3 = " & categoria.Porc_s3 &
                                ", PORC_S4 = " & categoria.Porc_s4 &
                                ",USUARIO_ACTUALIZA = '" &
                                ConfigurationManager.AppSettings("usuario_id") & "', MAQUINA_ACTUALIZA = '" &
                                Definiciones.Maquina & "', FECHA_ACTUALIZA = '" &
                                Definiciones.MiFecha(Date.Now) & "' WHERE IDCATEGORIA = " & categoria.IdCategoria & " and codigo_marca=" & categoria.CODIGO_MARCA & " ;"

                        Else
                            '' no existe la categoria
                            MSqlParametrosCategoria = MSqlParametrosCategoria & "insert into reposicion_parametro_categoria (IDCATEGORIA,PORC_S0,PORC_S1,PORC_S2,PORC_S3,PORC_S4,USUARIO_CREACION,MAQUINA_CREACION,FECHA_CREACION,USUARIO_ACTUALIZA,MAQUINA_ACTUALIZA,FECHA_ACTUALIZA,CODIGO_MARCA) " &
                            "values(" & categoria.IdCategoria & "," &
                            categoria.Porc_s0 & "," &
                            categoria.Porc_s1 & "," &
                            categoria.Porc_s2 & "," &
                            categoria.Porc_s3 & "," &
                            categoria.Porc_s4 & ",'" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "','" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "', " & categoria.CODIGO_MARCA & "); "
                        End If

                    Next


                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de grabacion de data de lineas
                    For Each linea As ReposicionesParametros_BE.Linea In BE.Lineas

                        ' Same check for the line, category and brand triple, where only the first
                        ' value of the result is read.
                        MSql = "select idlinea from reposicion_parametro_linea where idlinea = " & linea.IdLinea & " and  idcategoria = " & linea.IdCategoria & " and codigo_marca= " & linea.CODIGO_MARCA
                        Dbcom = Db.GetSqlStringCommand(MSql)
                        Dbcom.CommandTimeout = 100000000
                        idlinea_ = Db.ExecuteScalar(Dbcom)
                        Dbcom.Dispose()

                        ' The update and insert for lines mirror the category statements, with
                        ' IDLINEA added to both the key and the column list.
                        If idlinea_ <> 0 Then
                            '' si existe la linea
                            MSqlParametrosLinea = MSqlParametrosLinea & "update reposicion_parametro_linea set PORC_S0 = " & linea.Porc_s0 &
                                            ", PORC_S1 = " & linea.Porc_s1 &
                                            ", PORC_S2 = " & linea.Porc_s2 &
                                            ", PORC_S3 = " & linea.Porc_s3 &
                                            ", PORC_S4 = " & linea.Porc_s4 &
                                            ",USUARIO_ACTUALIZA = '" &
                                            ConfigurationManager.AppSettings("usuario_id") & "', MAQUINA_ACTUALIZA = '" &
                                            Definiciones.Maquina & "', FECHA_ACTUALIZA = '" &
                                            Definiciones.MiFecha(Date.Now) & "' WHERE IDLINEA = " & linea.IdLinea & " and IDCATEGORIA = " & linea.IdCategoria & " and codigo_marca=" & linea.CODIGO_MARCA & " ;"

                        Else

                            '' no existe la linea
                            MSqlParametrosLinea = MSqlParametrosLinea & "insert into reposicion_parametro_linea (IDLINEA,IDCATEGORIA,PORC_S0,PORC_S1,PORC_S2,PORC_S3,PORC_S4,USUARIO_CREACION,MAQUINA_CREACION,FECHA_CREACION,USUARIO_ACTUALIZA,MAQUINA_ACTUALIZA,FECHA_ACTUALIZA,CODIGO_MARCA) " &
                            "values(" & linea.IdLinea & "," &
                            linea.IdCategoria & "," &
                            linea.Porc_s0 & "," &
                            linea.Porc_s1 & "," &
                            linea.Porc_s2 & "," &
                            linea.Porc_s3 & "," &
                            linea.Porc_s4 & ",'" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "','" &
                            ConfigurationManager.AppSettings("usuario_id") & "','" &
                            Definiciones.Maquina & "','" &
                            Definiciones.MiFecha(Date.Now) & "', " & linea.CODIGO_MARCA & "); "
                        End If


                    Next

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''desarrollo de mensaje de retorno y ejecucion de llamadas sql
                    ListaSql = MSqlMarcas & MSqlLineas & MSqlCategorias & MSqlParametrosCategoria & MSqlParametrosLinea

                    ' The batch order is brand inserts, line deletes, category deletes, category
                    ' upserts, then line upserts, all sent as one command in tx. If none of the
                    ' five parts produced SQL, the method rolls back and returns False, leaving
                    ' the whitelist and roster arguments unprocessed.
                    If ListaSql <> "" Then
                        ' Disposes the last lookup command before a new one is created for the
                        ' batch.
                        Dbcom.Dispose()
                        Dbcom = Db.GetSqlStringCommand(ListaSql)
                        Dbcom.CommandTimeout = 100000000
                        ' All queued statements run here in one round trip; a failing statement
                        ' raises an exception that rolls back the whole transaction.
                        Db.ExecuteNonQuery(Dbcom, tx)

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'termino de borrar data de lista blanca'
                        idfila = 0
                        ' The whitelist is synchronized in two steps: rows not sent in
                        ' TBListaBlanca are deleted, then rows with idlista_blanca <= 0 are
                        ' inserted with new ids.
                        Dim ListaBlanca As String = String.Empty
                        Dim IdsListaBlanca As New Dictionary(Of String, Object)
                        Msql_listablanca = String.Empty
                        ' Every row of TBListaBlanca, new or existing, gets a parameter
                        ' @idlista_blanca1, @idlista_blanca2, ... holding its id; names start at 1
                        ' because idfila is incremented before use.
                        For Each Rows As DataRow In TBListaBlanca.Rows
                            idfila = idfila + 1
                            If idfila = 1 Then
                                ListaBlanca = "@idlista_blanca" & idfila
                            Else
                                ListaBlanca = ListaBlanca + ",@idlista_blanca" & idfila
                            End If
                            IdsListaBlanca.Add("@idlista_blanca" & idfila, Rows("idlista_blanca"))
                        Next

                        ' An empty TBListaBlanca deletes every whitelist row. Example: rows with
                        ' ids 5, 7 and -1 give "not in
                        ' (@idlista_blanca1,@idlista_blanca2,@idlista_blanca3)" with values 5, 7,
                        ' -1, so only stored rows 5 and 7 survive.
                        If ListaBlanca = "" Then
                            Msql_listablanca = " delete from reposicion_parametro_lista_blanca where 1=1"
                        Else
                            Msql_listablanca = " delete from reposicion_parametro_lista_blanca where idlista_blanca not in ( " + ListaBlanca + ")"
                        End If

                        Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                        AgregarParametros(Dbcom, IdsListaBlanca)
                        Dbcom.CommandTimeout = 100000000
                        ' A delete returns no scalar value, and idfila is reset right after, so
                        ' only the deletion itself matters here.
                        idfila = Db.ExecuteScalar(Dbcom, tx)
                        Dbcom.Dispose()

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'controlador del id de lista blanca'
                        idfila = 0

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'grabacion de data de lista blanca'
                        MSql = "SELECT isnull(max(idlista_blanca),0)+1 FROM reposicion_parametro_lista_blanca  "
                        ' The next id is computed inside tx after the delete, so ids freed by it
                        ' can be handed out again; an empty table starts at 1.
                        Dbcom = Db.GetSqlStringCommand(MSql)
                        Dbcom.CommandTimeout = 100000000
                        idfila = Db.ExecuteScalar(Dbcom, tx)
                        Dbcom.Dispose()

                        Msql_listablanca = ""

                        Dim ValoresListaBlanca As New Dictionary(Of String, Object)
                        ' Only rows whose idlista_blanca is zero or negative are new, and each
                        ' gets the next consecutive id. Example: a maximum of 7 and two new rows
                        ' gives ids 8 and 9, with parameters @periodo8, @glosa8, @periodo9 and
                        ' @glosa9.
                        For Each filalb As DataRow In TBListaBlanca.Select("idlista_blanca <= 0")

                            ' fecha is cut to its date and embedded as a literal formatted by
                            ' Definiciones.MiFecha. periodo and glosa go in as parameters, and
                            ' glosa passes through ToString, so a DBNull glosa becomes an empty
                            ' string.
                            Msql_listablanca = Msql_listablanca & " insert into reposicion_parametro_lista_blanca (idlista_blanca, fecha, periodo, glosa) values (" &
                                idfila & ",'" &
                                Definiciones.MiFecha(CDate(filalb("fecha")).Date) & "',@periodo" &
                                idfila & ",@glosa" &
                                idfila & ");  "
                            ValoresListaBlanca.Add("@periodo" & idfila, filalb("periodo"))
                            ValoresListaBlanca.Add("@glosa" & idfila, filalb("glosa").ToString())

                            ' Incrementing after each insert keeps both the ids and the parameter
                            ' suffixes unique within the batch.
                            idfila = idfila + 1
                        Next


                        ' No command is sent when there are no new rows.
                        If Msql_listablanca <> "" Then
                            Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                            AgregarParametros(Dbcom, ValoresListaBlanca)
                            Dbcom.CommandTimeout = 100000000
                            idfila = Db.ExecuteScalar(Dbcom, tx)
                            Dbcom.Dispose()
                        End If


                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'termino de grabado LISTA BLANCA'

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'grabado de datos de rol pedido

                        Msql_listablanca = ""

                        Dim periodoRol As String = ""
                        ' TBRolPedido must hold at least one row; Rows(0) on an empty table
                        ' throws, which rolls back everything already written in tx. Only the
                        ' first row's periodo decides which roster rows are deleted.
                        Dim rowROL As DataRow = TBRolPedido.Rows(0)

                        periodoRol = rowROL.Item("periodo")

                        ' All roster rows of that periodo are replaced; rows sent with another
                        ' periodo are inserted without removing older rows of their own periodo.
                        Msql_listablanca = " delete from reposicion_parametro_rol_pedido where periodo = @periodo"

                        Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                        AgregarParametros(Dbcom, New Dictionary(Of String, Object) From {{"@periodo", rowROL.Item("periodo")}})
                        Dbcom.CommandTimeout = 100000000
                        idfila = Db.ExecuteScalar(Dbcom, tx)
                        Dbcom.Dispose()

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'grabacion de data de rol pedido'

                        Msql_listablanca = ""

                        ' Each roster row gets eight parameters named after the column plus a
                        ' zero-based row index, e.g. the second row uses @dia_lunes1 through
                        ' @periodo1, so names never collide in the single batch.
                        Dim ValoresRol As New Dictionary(Of String, Object)
                        Dim nRol As Integer = 0
                        Dim ColumnasRol As String() = {"dia_lunes", "dia_martes", "dia_miercoles", "dia_jueves", "dia_viernes", "dia_sabado", "dia_domingo", "periodo"}

                        ' Every row of TBRolPedido is inserted, taking values in the order of
                        ' ColumnasRol, which matches the insert's column list.
                        For Each filalb As DataRow In TBRolPedido.Rows

                            Dim NombresRol As New List(Of String)
                            For Each Columna As String In ColumnasRol
                                NombresRol.Add("@" & Columna & nRol)
                                ValoresRol.Add("@" & Columna & nRol, filalb(Columna))
                            Next

                            Msql_listablanca = Msql_listablanca + " insert into reposicion_parametro_rol_pedido (dia_lunes, dia_martes, dia_miercoles, dia_jueves, dia_viernes, dia_sabado, dia_domingo, periodo) values (" &
                                String.Join(",", NombresRol) & ");  "

                            nRol = nRol + 1
                            idfila = idfila + 1
                        Next

                        If Msql_listablanca <> "" Then
                            Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                            AgregarParametros(Dbcom, ValoresRol)
                            Dbcom.CommandTimeout = 100000000
                            idfila = Db.ExecuteScalar(Dbcom, tx)
                            Dbcom.Dispose()
                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        'termino de grabado  rol dia pedido
                        tx.Commit()
                        ' True is returned only after one commit covering the family batch, the
                        ' whitelist and the roster together.
                        Return True
                    Else
                        ' Nothing has been written in tx at this point; the rollback just ends the
                        ' transaction before the connection is disposed.
                        tx.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Any failure in the batch, the whitelist or the roster rolls back every write
                    ' made through tx.
                    tx.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs only the whitelist synchronization of ActualizaFamilia, in its own transaction: rows
    ''' missing from TBListaBlanca are deleted and rows with idlista_blanca &lt;= 0 are inserted
    ''' with new consecutive ids. Once committed it returns True; failures are rethrown rather than
    ''' reported as False.
    ''' </summary>
    Public Shared Function ActualizaListaBlanca(TBListaBlanca As DataTable) As Boolean

        Dim Dbcom As DbCommand
        Dim Db As New SqlDatabase(General.Conexion)

        Dim idfila As Integer

        Dim Msql_listablanca As String = ""
        Dim Msql As String = ""
        Dim Categoria As String = ""

        Try
            Using cn As System.Data.Common.DbConnection = Db.CreateConnection
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction

                Try
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'borrar data de lista blanca'
                    Msql_listablanca = ""
                    idfila = 0
                    Dim ListaBlanca As String = String.Empty
                    Dim IdsListaBlanca As New Dictionary(Of String, Object)

                    Msql_listablanca = String.Empty
                    ' Builds @idlista_blanca1..n from every row; an empty table turns the delete
                    ' into "where 1=1" and clears the whole whitelist.
                    For Each row As DataRow In TBListaBlanca.Rows
                        idfila = idfila + 1
                        If idfila = 1 Then
                            ListaBlanca = "@idlista_blanca" & idfila
                        Else
                            ListaBlanca = ListaBlanca + ",@idlista_blanca" & idfila
                        End If
                        IdsListaBlanca.Add("@idlista_blanca" & idfila, row("idlista_blanca"))
                    Next

                    If ListaBlanca = "" Then
                        Msql_listablanca = " delete from reposicion_parametro_lista_blanca where 1=1"
                    Else
                        Msql_listablanca = " delete from reposicion_parametro_lista_blanca where idlista_blanca not in ( " + ListaBlanca + ")"
                    End If

                    Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                    AgregarParametros(Dbcom, IdsListaBlanca)
                    Dbcom.CommandTimeout = 100000000
                    idfila = Db.ExecuteScalar(Dbcom, tx)
                    Dbcom.Dispose()

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'controlador del id de lista blanca'
                    idfila = 0

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'grabacion de data de lista blanca'
                    Msql = "SELECT isnull(max(idlista_blanca),0)+1 FROM reposicion_parametro_lista_blanca  "
                    Dbcom = Db.GetSqlStringCommand(Msql)
                    Dbcom.CommandTimeout = 100000000
                    ' The next id is max+1 read within tx after the delete. Example: ids 3 and 4
                    ' kept and one new row gives that row id 5.
                    idfila = Db.ExecuteScalar(Dbcom, tx)
                    Dbcom.Dispose()

                    Msql_listablanca = ""

                    Dim ValoresListaBlanca As New Dictionary(Of String, Object)
                    ' Same insert rules as ActualizaFamilia: a literal date from
                    ' Definiciones.MiFecha, with periodo and glosa as parameters suffixed by the
                    ' new id.
                    For Each filalb As DataRow In TBListaBlanca.Select("idlista_blanca <= 0")
                        Msql_listablanca = Msql_listablanca & " insert into reposicion_parametro_lista_blanca (idlista_blanca, fecha, periodo, glosa) values (" &
                            idfila & ",'" &
                            Definiciones.MiFecha(CDate(filalb("fecha")).Date) & "',@periodo" &
                            idfila & ",@glosa" &
                            idfila & ");  "
                        ValoresListaBlanca.Add("@periodo" & idfila, filalb("periodo"))
                        ValoresListaBlanca.Add("@glosa" & idfila, filalb("glosa").ToString())

                        idfila = idfila + 1
                    Next

                    If Msql_listablanca <> "" Then
                        Dbcom = Db.GetSqlStringCommand(Msql_listablanca)
                        AgregarParametros(Dbcom, ValoresListaBlanca)
                        Dbcom.CommandTimeout = 100000000
                        idfila = Db.ExecuteScalar(Dbcom, tx)
                        Dbcom.Dispose()
                    End If

                    ' The commit runs even when no new rows were inserted, so a delete-only change
                    ' is saved.
                    tx.Commit()
                    Return True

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
    ''' Loads one color/size parameter by id. If no row matches, a new ReposicionesParametros_BE
    ''' whose fields were never filled is returned rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener(idparametro As Integer) As ReposicionesParametros_BE
        Dim Dbcom As DbCommand
        Dim SQL As String
        Dim Db As New SqlDatabase(General.Conexion)


        ' The id is embedded in the WHERE clause as a quoted literal.
        SQL = "select a.idparametro, a.idcaracteristica_color, b.caracteristica as color, a.idcaracteristica_talla, c.caracteristica as talla from reposiciones_parametros a  WITH(NOLOCK) left join caracteristica b  WITH(NOLOCK) on a.idcaracteristica_color = b.idcaracteristica left join caracteristica c  WITH(NOLOCK) on a.idcaracteristica_talla = c.idcaracteristica where idparametro = '" & idparametro & "' "

        Dbcom = Db.GetSqlStringCommand(SQL)

        Dim row As DbDataReader

        Dim BE As New ReposicionesParametros_BE

        Try
            Dbcom.CommandTimeout = 100000000
            ' The reader is disposed by the Using block on both return paths.
            row = CType(Db.ExecuteReader(Dbcom), DbDataReader)

            Using row
                If row.HasRows Then

                    ' If several rows matched, each overwrites BE, so the last one read wins.
                    Do While row.Read

                        BE.IdParametro = idparametro

                        ' DBNull ids become 0. IIf evaluates both arguments, which only reads the
                        ' column twice.
                        BE.IdCaracteristica_Color = IIf(IsDBNull(row("idcaracteristica_color")) = True, 0, row("idcaracteristica_color"))
                        BE.IdCaracteristica_Talla = IIf(IsDBNull(row("idcaracteristica_talla")) = True, 0, row("idcaracteristica_talla"))

                    Loop

                    Return BE
                End If

            End Using
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates color and size of one parameter and returns True only when exactly one row changed,
    ''' so an unknown idparametro rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(BE As ReposicionesParametros_BE) As Boolean
        Dim Dbcom As DbCommand
        Dim MSQL As String = ""
        Dim Db As New SqlDatabase(General.Conexion)

        Try
            Using cn2 As DbConnection = Db.CreateConnection
                cn2.Open()
                Dim tx2 As DbTransaction = cn2.BeginTransaction

                Try

                    ' Values and key are embedded as quoted literals, as in Nuevo.
                    MSQL = "UPDATE reposiciones_parametros SET" &
                        " idcaracteristica_color='" & BE.IdCaracteristica_Color &
                        "',idcaracteristica_talla='" & BE.IdCaracteristica_Talla &
                        "' WHERE idparametro='" & BE.IdParametro & "'"


                    Dbcom = Db.GetSqlStringCommand(MSQL)
                    Dbcom.CommandTimeout = 100000000


                    If Db.ExecuteNonQuery(Dbcom, tx2) = 1 Then
                        tx2.Commit()
                        Return True
                    End If
                    tx2.Rollback()

                    Return False


                Catch ex As Exception
                    tx2.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Shared Sub AgregarParametros(Dbcom As DbCommand, Valores As Dictionary(Of String, Object))
        For Each Valor As KeyValuePair(Of String, Object) In Valores
            Dim Parametro As DbParameter = Dbcom.CreateParameter()
            Parametro.ParameterName = Valor.Key
            Parametro.Value = Valor.Value
            Dbcom.Parameters.Add(Parametro)
        Next
    End Sub

End Class
