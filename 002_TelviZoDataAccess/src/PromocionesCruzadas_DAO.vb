Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities

Public Class PromocionesCruzadas_DAO

    ''' <summary>
    ''' Creates a promotion with its branch and category links on one connection and one
    ''' transaction. The new id is the highest existing idpromocion_cruzada plus one. It returns
    ''' True after the commit. It returns False after a rollback when the header insert reports any
    ''' row count other than 1. Any exception rolls back and is rethrown as a new Exception that
    ''' carries only the original message.
    ''' </summary>
    Public Function nuevo(ByVal BE As PromocionesCruzadas_BE) As Boolean
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)

        Dim idrecibido As Integer
        Dim sql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' isnull makes the first id 1 on an empty table; with ids 1 to 7 present the
                    ' result is 8. This query goes through db.ExecuteScalar without trans, so it
                    ' is not part of the transaction opened above.
                    sql = "SELECT isnull(max(idpromocion_cruzada),0)+1 FROM m_promociones_cruzadas  "
                    cmd = db.GetSqlStringCommand(sql)
                    ' CommandTimeout is in seconds; every command in this class gets the same
                    ' value.
                    cmd.CommandTimeout = 100000000
                    idrecibido = db.ExecuteScalar(cmd)
                    cmd.Dispose()
                    ' The four free-text fields are sent as parameters, while numbers, dates and
                    ' flags are written into the text. Each date keeps only the first eight
                    ' characters that MiFecha returns. The two booleans become 'S' or 'N', so
                    ' False is stored as 'N'.
                    sql = "insert into m_promociones_cruzadas (idpromocion_cruzada,nom_promocion,fecha_inicio,fecha_fin,titulo,importe_minimo,consumo_actual,flag_stock_max,stock_max,vigencia_inicio,vigencia_fin,condiciones,flag_entre_empresas,flag_genera_vale,importe_vale,cliente_opciones,idmotivo_vale,porc_vale) values( '" & idrecibido & "'" & ",@nom_promocion" & ",'" & Left(MiFecha(BE.fecha_inicio), 8) & "'" & ",'" & Left(MiFecha(BE.fecha_fin), 8) & "'" & ",@titulo" & "," & BE.importe_minimo & "," & BE.Consumo_Actual & ",@flag_stock_max" & "," & BE.stock_max & ",'" & Left(MiFecha(BE.vigencia_inicio), 8) & "'" & ",'" & Left(MiFecha(BE.vigencia_fin), 8) & "'" & ",@condiciones" & ",'" & IIf(BE.flag_entre_empresas, "S", "N") & "'" & ",'" & IIf(BE.flag_genera_vale, "S", "N") & "'" & "," & BE.importe_vale & "" & "," & BE.cliente_opciones & "" & "," & BE.idmotivo_vale & "" & "," & BE.porc_vale & "" & ");"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' If(x, "") turns a Nothing string into an empty string, so these columns
                    ' receive "" and not NULL; the same holds for the other three parameters.
                    db.AddInParameter(cmd, "@nom_promocion", DbType.String, If(BE.nom_promocion, ""))
                    db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.titulo, ""))
                    db.AddInParameter(cmd, "@flag_stock_max", DbType.String, If(BE.flag_stock_max, ""))
                    db.AddInParameter(cmd, "@condiciones", DbType.String, If(BE.condiciones, ""))
                    ' Child rows are written only when the header insert affected exactly one row;
                    ' otherwise the else branch rolls back.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        cmd.Dispose()
                        Dim d As New PromocionesCruzadas_BE.SucursalesBE
                        sql = ""
                        ' Each branch adds one INSERT to a single batch, so all branches go to the
                        ' server in one call, each linked to the new id. For example, two branches
                        ' give two INSERT statements in one command.
                        For Each d In BE.sucursales
                            sql = "" & sql & "insert into m_promociones_cruzadas_sucursales (idpromocion_cruzada, idsucursal, stock_max, consumo_actual) " & "values('" & idrecibido & "','" & d.idsucursal & "'," & d.stock_max & "," & d.consumo_actual & ");"
                        Next
                        ' With no branches, sql stays empty and no batch is sent.
                        If sql <> Nothing Then
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.ExecuteNonQuery(cmd, trans)
                        End If
                        cmd.Dispose()

                        Dim d2 As New PromocionesCruzadas_BE.CategoriasBE
                        sql = ""
                        ' Categories are batched the same way as branches, one INSERT each, keyed
                        ' by the same new id.
                        For Each d2 In BE.categorias
                            sql = "" & sql & "insert into m_promociones_cruzadas_categorias (idpromocion_cruzada, idcategoria) " & "values('" & idrecibido & "','" & d2.idcategoria & "');"
                        Next
                        If sql <> Nothing Then
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.ExecuteNonQuery(cmd, trans)
                        End If
                        ' The commit happens only after the header and both child batches have run
                        ' in the transaction, so a failure in any of them undoes all three.
                        trans.Commit()
                        nuevo = True
                    Else
                        nuevo = False
                        trans.Rollback()
                    End If
                Catch ex As Exception
                    nuevo = False
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Records one customer purchase under a promotion and adds one to the usage count of both the
    ''' promotion and its branch row. When the caller passes trans, the writes join that transaction
    ''' and the commit is left to the caller. Otherwise a transaction is opened on the local
    ''' connection and committed here. On failure, whichever transaction was used is rolled back,
    ''' including one passed in by the caller.
    ''' </summary>
    Public Function nuevoCliente(ByVal BE As PromocionesCruzadas_BE, Optional trans As DbTransaction = Nothing) As Boolean

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()

                Dim internalTrans As DbTransaction

                If Not IsNothing(trans) Then
                    internalTrans = trans
                Else
                    internalTrans = cn.BeginTransaction
                End If


                Try

                    ' Every value, including the amount, is written as a quoted literal, and the
                    ' purchase date keeps the first eight characters from MiFecha.
                    sql = "insert into m_promociones_cruzadas_clientes (idpromocion_cruzada,idpersona,idtransaccion,idsucursal,fecha_compra,importe) " & "values( '" & BE.idpromocion_cruzada & "','" & BE.idPersona & "','" & BE.idTransaccion & "','" & BE.idSucursal & "','" & Left(MiFecha(BE.Fecha_Compra), 8) & "','" & BE.Importe & "');"

                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' The counters are touched only if the insert affected exactly one row. Any
                    ' other count returns False and rolls back.
                    If db.ExecuteNonQuery(cmd, internalTrans) = 1 Then
                        cmd.Dispose()

                        Dim d As New PromocionesCruzadas_BE.SucursalesBE
                        sql = ""

                        sql = "update m_promociones_cruzadas set consumo_actual = consumo_actual + 1  where idpromocion_cruzada = '" & BE.idpromocion_cruzada & "';"

                        ' This statement is appended to the previous one, so both updates run as
                        ' one batch. For example, consumo_actual 4 becomes 5 on the promotion and
                        ' on the row for BE.idSucursal. If that branch is not linked to the
                        ' promotion, the second update matches no rows and raises no error.
                        sql = "" & sql & "update m_promociones_cruzadas_sucursales set consumo_actual = consumo_actual + 1 " & "where idpromocion_cruzada = '" & BE.idpromocion_cruzada & "' and idsucursal = '" & BE.idSucursal & "';"

                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        db.ExecuteNonQuery(cmd, internalTrans)
                        cmd.Dispose()


                        If Not IsNothing(trans) Then
                            ' Do nothing. Si existe una Tx hacer el commit fuera.
                        Else
                            internalTrans.Commit()
                        End If

                        nuevoCliente = True

                    Else
                        nuevoCliente = False
                        internalTrans.Rollback()
                    End If

                Catch ex As Exception
                    nuevoCliente = False
                    internalTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per recorded purchase by the given person. An empty table means the person
    ''' has none under any promotion, so callers can test the row count.
    ''' </summary>
    Public Function PromocionesCruzadasClientes(ByVal idpersona As Integer) As DataTable

        Dim BE As New PromocionesCruzadas_BE
        Dim cmd As DbCommand
        Dim tbl As New DataTable
        Dim db As SqlDatabase
        Dim sql As String

        sql = "select idpersona from m_promociones_cruzadas_clientes where idpersona = '" & idpersona & "'"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Lists every recorded purchase with the person's name, branch name and a document label.
    ''' Because all joins are left joins, a purchase is still listed when its person, document,
    ''' branch or document type is missing, with those columns NULL.
    ''' </summary>
    Public Function PromocionesCruzadasListarClientes() As DataTable

        Dim BE As New PromocionesCruzadas_BE
        Dim cmd As DbCommand
        Dim tbl As New DataTable
        Dim db As SqlDatabase
        Dim sql As String

        sql = "select a.idpersona, " & _
        "b.persona, " & _
        "a.idtransaccion," & _
        "e.abreviado +'-' + dbo.formatnum(c.numero_serie,'000')+'-'+ dbo.formatnum(c.numero_documento,'000000') as documento, " & _
        "a.idsucursal, " & _
        "d.sucursal, " & _
        "a.fecha_compra, " & _
        "a.importe " & _
        "from m_promociones_cruzadas_clientes a " & _
        "left join m_personas b on a.idpersona = b.idpersona " & _
        "left join cabecera_documento c on a.idtransaccion = c.idtransaccion " & _
        "left join m_sucursales d on a.idsucursal = d.idsucursal " & _
        "left join documentos e on c.codigo_documento = e.codigo_documento"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the promotions now active for a branch: today within fecha_inicio to fecha_fin,
    ''' codigo_estado '01' and consumo_actual below stock_max. The category join yields one row per
    ''' promotion and category pair, so a promotion with three categories appears three times.
    ''' </summary>
    Public Function PromocionesCruzadasVigentes(ByVal idsucursal As Integer) As DataTable

        Dim BE As New PromocionesCruzadas_BE
        Dim cmd As DbCommand
        Dim tbl As New DataTable
        Dim db As SqlDatabase
        Dim sql As String

        sql = "select " & _
            "a.idpromocion_cruzada, " & _
            "c.idcategoria, " & _
            "a.nom_promocion, " & _
            "a.fecha_inicio, " & _
            "a.fecha_fin, " & _
            "a.titulo, " & _
            "a.importe_minimo, " & _
            "a.flag_stock_max," & _
            "a.stock_max, " & _
            "a.vigencia_inicio, " & _
            "a.vigencia_fin, " & _
            "a.consumo_actual, " & _
            "a.condiciones, " & _
            "a.flag_acumulable, " & _
            "a.flag_entre_empresas, " & _
            "a.flag_genera_vale, " & _
            "a.importe_vale, " & _
            "a.cliente_opciones, " & _
            "a.idmotivo_vale, " & _
            "a.porc_vale " & _
            "from m_promociones_cruzadas a with (nolock) " & _
            "left join m_promociones_cruzadas_sucursales b  with (nolock) on a.idpromocion_cruzada = b.idpromocion_cruzada " & _
            "left join m_promociones_cruzadas_categorias c  with (nolock) on a.idpromocion_cruzada = c.idpromocion_cruzada " & _
            "where a.fecha_inicio <= convert(char(10),getdate(),112) " & _
            "and a.fecha_fin >= convert(char(10),getdate(),112) " & _
            "and a.codigo_estado = '01' " & _
            "and a.consumo_actual < a.stock_max " & _
            "and b.idsucursal = @idsucursal"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' The value bound to @idsucursal is read from the idsucursal application setting, and
            ' becomes an empty string when that setting is absent.
            db.AddInParameter(cmd, "@idsucursal", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idsucursal"), ""))
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one active promotion with codigo_estado '01' is linked to the
    ''' branch; unlike the method above, it does not compare consumo_actual with stock_max.
    ''' ExecuteScalar gives the id in the first row, or Nothing when no row matches. Assigning
    ''' Nothing to the Integer gives 0, so no match returns False.
    ''' </summary>
    Public Function FlagPromocionesCruzadasVigentes(ByVal idsucursal As Integer) As Boolean

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim sql As String = ""
        db = New SqlDatabase(General.Conexion)
        Dim cant As Integer

        Try
            Try
                sql = "Select isnull(a.idpromocion_cruzada,0) from m_promociones_cruzadas a with (nolock) " & _
                    "left join m_promociones_cruzadas_sucursales b  with (nolock) on a.idpromocion_cruzada = b.idpromocion_cruzada " & _
                    "where a.fecha_inicio <= convert(char(10),getdate(),112) " & _
                    "and a.fecha_fin >= convert(char(10),getdate(),112) and a.codigo_estado = '01' and b.idsucursal = " & idsucursal
                cmd = db.GetSqlStringCommand(sql)
                cmd.CommandTimeout = 100000000
                cant = db.ExecuteScalar(cmd)
                ' Promotion ids start at 1 in nuevo, so any matching row makes cant at least 1.
                If cant >= 1 Then
                    FlagPromocionesCruzadasVigentes = True
                Else
                    FlagPromocionesCruzadasVigentes = False
                End If
            Catch ex As Exception
                ' Nothing assigned to a Boolean is False, but the exception that follows means the
                ' caller never sees this value.
                FlagPromocionesCruzadasVigentes = Nothing
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates a promotion's header by id and then replaces all of its branch and category links
    ''' with the lists in BE, inside one transaction. If the update matches other than one row, for
    ''' example an unknown id, it rolls back and returns False before any link is changed.
    ''' </summary>
    Public Function actualizar(ByVal BE As PromocionesCruzadas_BE) As Boolean
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim sql As String = ""
        db = New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    sql = "UPDATE m_promociones_cruzadas SET nom_promocion=@nom_promocion" _
                          & ",fecha_inicio='" & Left(MiFecha(BE.fecha_inicio), 8) & "' " _
                          & ",fecha_fin='" & Left(MiFecha(BE.fecha_fin), 8) & "' " _
                          & ",titulo=@titulo" _
                          & ",importe_minimo='" & BE.importe_minimo & "'" _
                          & ",flag_stock_max=@flag_stock_max " _
                          & ",stock_max='" & BE.stock_max & "' " _
                          & ",consumo_actual='" & BE.Consumo_Actual & "' " _
                          & ",vigencia_inicio='" & Left(MiFecha(BE.vigencia_inicio), 8) & "' " _
                          & ",vigencia_fin='" & Left(MiFecha(BE.vigencia_fin), 8) & "' " _
                          & ",condiciones=@condiciones " _
                          & ",flag_entre_empresas='" & IIf(BE.flag_entre_empresas, "S", "N") & "' " _
                          & ",flag_genera_vale='" & IIf(BE.flag_genera_vale, "S", "N") & "' " _
                          & ",importe_vale=" & BE.importe_vale & " " _
                          & ",cliente_opciones=" & BE.cliente_opciones & " " _
                          & ",idmotivo_vale=" & BE.idmotivo_vale & " " _
                          & ",porc_vale=" & BE.porc_vale & " " _
                          & "WHERE idpromocion_cruzada='" & BE.idpromocion_cruzada & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@nom_promocion", DbType.String, If(BE.nom_promocion, ""))
                    db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.titulo, ""))
                    db.AddInParameter(cmd, "@flag_stock_max", DbType.String, If(BE.flag_stock_max, ""))
                    db.AddInParameter(cmd, "@condiciones", DbType.String, If(BE.condiciones, ""))
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        cmd.Dispose()
                        Dim d As New PromocionesCruzadas_BE.SucursalesBE
                        sql = ""
                        ' Deleting the existing branch links first means branches removed from
                        ' BE.sucursales do not remain. An empty list leaves the promotion with no
                        ' branches, which keeps it out of the branch-based queries above.
                        sql = "Delete from m_promociones_cruzadas_sucursales where idpromocion_cruzada = '" & BE.idpromocion_cruzada & "'"
                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        db.ExecuteNonQuery(cmd, trans)


                        ' The branch batch reuses the stored promotion id, and each row takes its
                        ' stock_max and consumo_actual from the entity.
                        sql = ""
                        For Each d In BE.sucursales
                            sql = "" & sql & "insert into m_promociones_cruzadas_sucursales (idpromocion_cruzada, idsucursal, stock_max, consumo_actual) " & "values('" & BE.idpromocion_cruzada & "','" & d.idsucursal & "'," & d.stock_max & "," & d.consumo_actual & ");"
                        Next
                        If sql <> Nothing Then
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.ExecuteNonQuery(cmd, trans)
                        End If
                        cmd.Dispose()

                        Dim d2 As New PromocionesCruzadas_BE.CategoriasBE
                        sql = ""
                        sql = "Delete from m_promociones_cruzadas_categorias where idpromocion_cruzada = '" & BE.idpromocion_cruzada & "'"
                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        db.ExecuteNonQuery(cmd, trans)


                        ' sql still holds the category DELETE text here, so the batch runs that
                        ' DELETE again before the inserts. With no categories, the batch is only
                        ' the repeated DELETE.
                        For Each d2 In BE.categorias
                            sql = "" & sql & "insert into m_promociones_cruzadas_categorias (idpromocion_cruzada, idcategoria) " & "values('" & BE.idpromocion_cruzada & "','" & d2.idcategoria & "');"
                        Next
                        If sql <> Nothing Then
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.ExecuteNonQuery(cmd, trans)
                        End If
                        ' Nothing is committed until the header update and both delete-and-insert
                        ' rounds have succeeded.
                        trans.Commit()
                        actualizar = True
                    Else
                        trans.Rollback()
                        actualizar = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function eliminar(ByVal id As Integer) As Boolean

    End Function
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean

    End Function
    ''' <summary>
    ''' The argument is matched against vales_consumo.idtransaccion, not against a promotion id. It
    ''' returns the id, title and conditions of the promotion tied to the voucher issued for that
    ''' transaction. The WHERE condition on b makes the left join behave as an inner join. The
    ''' result table is handed to Util.llenaEntidad, and whatever that returns is what this method
    ''' returns.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As PromocionesCruzadas_BE

        Dim BE As New PromocionesCruzadas_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim tbl As DataTable = New DataTable
        Dim sql As String

        sql = "select a.idpromocion_cruzada, a.titulo, a.condiciones from m_promociones_cruzadas a left join vales_consumo b on a.idpromocion_cruzada = b.idpromocion_cruzada where b.idtransaccion =@1"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' The id is bound as a typed Int parameter, not concatenated into the text.
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            tbl = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, tbl)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return BE

    End Function

    ''' <summary>
    ''' Looks up a voucher by its number among vouchers with codigo_estado '01' whose emission date
    ''' has passed and whose expiry date has not, using yyyymmdd text for today. The row is mapped
    ''' through Util.llenaEntidad into a PromocionesCruzadas_BE.
    ''' </summary>
    Public Function traerPorNumero(ByVal id As String, Optional ByVal idPersona As Integer = 0, Optional filtro As String = "") As PromocionesCruzadas_BE

        Dim BE As New PromocionesCruzadas_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim tbl As DataTable = New DataTable
        Dim sql As String

        sql = "select idvale,numero_vale,idpersona,acreedor,importe,flag_automatico ,idmotivo,codigo_moneda,idauditoria from vales_consumo  where codigo_estado='01' and numero_vale=@1 and fecha_caducidad>=CONVERT(char(10), getdate(), 112) and  CONVERT(char(10), getdate(), 112)>=fecha_emision "
        ' The person filter is added only for positive ids, so the default 0 searches vouchers of
        ' all people.
        If idPersona > 0 Then sql = sql & " and idpersona = '" & idPersona & "'"
        ' filtro is raw SQL joined with AND, so it must be a complete condition valid on
        ' vales_consumo's columns.
        If filtro <> "" Then sql = sql & " and " & filtro

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = id
            tbl = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, tbl)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return BE

    End Function

    ''' <summary>
    ''' Returns promotion headers. The SQL text is built only from filtro, which callers must write
    ''' as a complete condition over alias a.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String) As DataTable

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim tbl As New DataTable
        Dim sql As String

        sql = "SELECT " _
            & "a.idpromocion_cruzada, " _
            & "a.nom_promocion, " _
            & "a.fecha_inicio, " _
            & "a.fecha_fin, " _
            & "a.titulo, " _
            & "a.importe_minimo ," _
            & "flag_stock_max=isnull(a.flag_stock_max,'N') ," _
            & "a.stock_max, " _
            & "a.vigencia_inicio, " _
            & "a.vigencia_fin, " _
            & "a.consumo_actual," _
            & "a.condiciones, " _
            & "a.flag_entre_empresas, " _
            & "a.importe_vale, " _
            & "a.flag_genera_vale, " _
            & "a.cliente_opciones, " _
            & "a.idmotivo_vale " _
            & "FROM m_promociones_cruzadas a where 1=1 "
        ' When filtro is Nothing or empty, no condition is added and every promotion is returned.
        If filtro <> Nothing Then
            sql = sql & " and " & filtro
        End If
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns the ids of the branches linked to a promotion, as stored by nuevo and actualizar. An
    ''' empty table means the promotion has no branch links.
    ''' </summary>
    Public Function traerSucursales(ByVal id As Integer) As DataTable

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim tbl As New DataTable
        Dim sql As String

        sql = "SELECT idsucursal FROM m_promociones_cruzadas_sucursales where idpromocion_cruzada = '" & id & "'"

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the ids of the categories linked to a promotion, with one row per link. An empty
    ''' table means no categories are linked.
    ''' </summary>
    Public Function traerCategorias(ByVal id As Integer) As DataTable

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim tbl As New DataTable
        Dim sql As String

        sql = "SELECT idcategoria FROM m_promociones_cruzadas_categorias where idpromocion_cruzada = '" & id & "'"

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
End Class
