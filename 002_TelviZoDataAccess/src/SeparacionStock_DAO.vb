Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common


''' <summary>
''' Keeps stock-separation records (a header in SEPARACION_CABECERA plus product lines in
''' SEPARACION_DETALLE) in SQL Server through Enterprise Library's SqlDatabase, and each shared
''' method opens its own connection from General.Conexion. The read methods return DataTables, a
''' quantity or a flag. The write methods (Nuevo, Actualizar, Anular, Entregado) run inside one
''' transaction on that connection. Each write first gets or creates an audit id through
''' Auditoria_DAO and logs an audit movement, and only after that changes the tables. The header's
''' CODIGO_ESTADO carries the lifecycle: Anular writes '05', Entregado writes '23', and
''' BuscarEnSeparacion counts only '01'.
''' </summary>
Public Class SeparacionStock_DAO

    ''' <summary>
    ''' Lists headers joined to their type name and state name whose FECHA_EMISION falls between the
    ''' two dates, both ends included. Both bounds are cut to midnight with .Date, and headers
    ''' written by Nuevo and Actualizar also store a midnight date, so headers on the end day still
    ''' match. The BE argument is not read.
    ''' </summary>
    Public Shared Function Buscar_Cabecera(BE As SeparacionStock_BE, FechaInicio As Date, FechaFin As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String
        Dim tb As New DataTable

        Dim cmd As DbCommand
        Try
            Using cn = db.CreateConnection
                cn.Open()
                Try
                    ' A NUMERO_ORDEN of 0 comes back as NULL, so callers get DBNull instead of a
                    ' zero order number. The inner joins drop any header whose type or state code
                    ' has no matching row.
                    sqlstr = "select a.IDSEPARACION, b.IDSEPARACION_TIPO,b.SEPARACION, a.GLOSA, a.IDORDEN,case when a.NUMERO_ORDEN=0 then null else a.NUMERO_ORDEN end as NUMERO_ORDEN , a.CODIGO_ESTADO,c.ESTADO, a.FECHA_EMISION, A.IDAUDITORIA " & _
                            "from dbo.SEPARACION_CABECERA a with(nolock)" & _
                            " inner join dbo.SEPARACION_TIPO b with(nolock) on a.IDSEPARACION_TIPO=b.IDSEPARACION_TIPO " & _
                            "  inner join M_ESTADOS c with(nolock) on a.CODIGO_ESTADO=c.CODIGO_ESTADO " & _
                            " where a.FECHA_EMISION between '" & MiFecha(FechaInicio.Date) & "' and '" & MiFecha(FechaFin.Date) & "'    "

                    cmd = db.GetSqlStringCommand(sqlstr)
                    ' CommandTimeout is in seconds, so 100,000,000 seconds (about 3.17 years)
                    ' means the command in practice never times out. Every command in this class
                    ' uses the same value.
                    cmd.CommandTimeout = 100000000
                    tb = db.ExecuteDataSet(cmd).Tables(0)

                    Return tb
                Catch ex As Exception
                    ' Rethrowing as a new Exception keeps only the message, so callers lose the
                    ' original exception type, the inner exception and the stack trace. Every
                    ' method in the class follows this pattern.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns detail lines with their header's IDAUDITORIA, joined through the WHERE clause, which
    ''' works like an inner join. observacion and cantidadtmp are empty-string columns that come
    ''' from no table.
    ''' </summary>
    Public Shared Function Buscar_Detalle(filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String
        Dim tb As New DataTable

        Dim cmd As DbCommand
        Try
            Using cn = db.CreateConnection
                cn.Open()
                Try
                    sqlstr = "select a.idseparacion, a.idsecuencia, a.codigo_producto, a.producto, a.cantidad, '' as observacion,'' as cantidadtmp , b.idauditoria from dbo.separacion_detalle a with(nolock), " & _
                                "SEPARACION_CABECERA b with(nolock) " & _
                                "where 1=1 and a.IDSEPARACION=b.IDSEPARACION  "

                    ' filtro is appended unchanged after the fixed condition, so it must begin
                    ' with " and ..." and may use the aliases a and b, for example " and
                    ' a.IDSEPARACION=7". An empty filtro returns every detail line of every
                    ' separation.
                    If filtro <> "" Then
                        sqlstr = sqlstr & filtro
                    End If

                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    tb = db.ExecuteDataSet(cmd).Tables(0)

                    Return tb
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists separation types. The trailing "where 1=1 " lets filtro be appended unchanged, with
    ''' the same " and ..." form as Buscar_Detalle, using alias a. An empty filtro returns all
    ''' types.
    ''' </summary>
    Public Shared Function Listar_Tipos(filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String
        Dim tb As New DataTable

        Dim cmd As DbCommand
        Try
            Using cn = db.CreateConnection
                cn.Open()
                Try
                    sqlstr = "select IDSEPARACION_TIPO, SEPARACION from dbo.SEPARACION_TIPO a with(nolock) where 1=1 "

                    If filtro <> "" Then
                        sqlstr = sqlstr & filtro
                    End If

                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    tb = db.ExecuteDataSet(cmd).Tables(0)

                    Return tb
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new header plus one detail line per TBMov row with CANTIDAD above zero, all inside
    ''' a single transaction. It returns True only after the commit. If the audit movement is not
    ''' recorded, nothing is inserted and the result stays False.
    ''' </summary>
    Public Shared Function Nuevo(BE As SeparacionStock_BE, TBMov As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlstr As String = ""
        Dim BEDetalle As New Despachos_BE.DetelleBE
        Dim id As Integer = 0
        Dim detalle_id As Integer = 0
        Dim parametros As New Dictionary(Of String, Object)

        Try
            Using cn = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try


                    ' The next header id is the current maximum plus one, so an empty table gives
                    ' 1. updlock and holdlock keep the lock until the transaction ends, so a
                    ' concurrent Nuevo waits here instead of reading the same maximum.
                    sqlstr = "select isnull(max(IDSEPARACION),0)+1 from SEPARACION_CABECERA with(updlock, holdlock)"
                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    ' ExecuteScalar returns an Object, which is converted implicitly to Integer
                    ' here.
                    id = db.ExecuteScalar(cmd, tran)

                    ' Sequence numbers run across the whole detail table, not per header. For
                    ' example, if the highest IDSECUENCIA is 40, this separation's lines get 41,
                    ' 42 and so on.
                    sqlstr = "select isnull(max(IDSECUENCIA),0)+1 from SEPARACION_DETALLE with(updlock, holdlock)"
                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    detalle_id = db.ExecuteScalar(cmd, tran)

                    ' An audit id supplied by the caller is reused. A zero id gets a new audit
                    ' record created in this transaction, so a rollback removes that record as
                    ' well.
                    If BE.IDAUDITORIA = 0 Then
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("SEPARACION_CABECERA", tran)
                    End If

                    If BE.IDAUDITORIA > 0 Then

                        ' The audit text is cut to its first 100 characters by Left.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, Auditoria_DAO.Operaciones.Actualizar, Left("SEPARACION STOCK Nro" & id & " - " & MiFechaDDMMYYY(BE.FECHA_EMISION), 100), tran) = True Then
                            cmd.Dispose()

                            ' The header insert and every detail insert are collected into one
                            ' batch string. FECHA_EMISION is stored without its time part, and the
                            ' creating user comes from the usuario_id app setting.
                            sqlstr = "insert into SEPARACION_CABECERA  (IDSEPARACION, IDSEPARACION_TIPO, GLOSA, IDORDEN, NUMERO_ORDEN , CODIGO_ESTADO, FECHA_EMISION, USUARIO_CREACION, MAQUINA_CREACION, FECHA_CREACION, IDAUDITORIA) " & _
                            " values ('" & id & "', '" & BE.IDSEPARACION_TIPO & "', @GLOSA, '" & BE.IDORDEN & "', '" & BE.NUMERO_ORDEN & "', '" & BE.CODIGO_ESTADO & "', '" & MiFecha(BE.FECHA_EMISION.Date.AddHours(0).AddMinutes(0)) & "', '" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "', '" & Maquina() & "', '" & MiFecha(Now()) & "','" & BE.IDAUDITORIA & "') "
                            ' A null GLOSA is sent as an empty string.
                            parametros.Add("@GLOSA", If(BE.GLOSA, ""))

                            ' Rows with CANTIDAD of zero or less are skipped. Each line's
                            ' parameter names take the current detail_id as a suffix, for example
                            ' @CODIGO_PRODUCTO41 and @PRODUCTO41, so the names in the batch never
                            ' collide.
                            For Each NewMov As DataRow In TBMov.Rows
                                If NewMov("CANTIDAD") > 0 Then
                                    ' The insert has no column list, so the values must follow the
                                    ' table's column order. Here IDORDEN is taken from each TBMov
                                    ' row, whereas Actualizar takes it from BE.
                                    sqlstr = sqlstr & " insert into SEPARACION_DETALLE values ('" & id & "', '" & detalle_id & "', @CODIGO_PRODUCTO" & detalle_id & ", @PRODUCTO" & detalle_id & ", '" & NewMov("CANTIDAD") & "', '" & NewMov("IDORDEN") & "') "
                                    parametros.Add("@CODIGO_PRODUCTO" & detalle_id, NewMov("CODIGO_PRODUCTO").ToString())
                                    parametros.Add("@PRODUCTO" & detalle_id, NewMov("PRODUCTO").ToString())

                                    ' detail_id only advances for inserted lines, so the lines of
                                    ' one separation get consecutive sequence numbers.
                                    detalle_id = detalle_id + 1
                                End If
                            Next

                            ' The header and all detail lines run in one round trip. If no row has
                            ' a positive CANTIDAD, only the header is inserted.
                            cmd = db.GetSqlStringCommand(sqlstr)
                            cmd.CommandTimeout = 100000000
                            ' Every collected parameter is sent as DbType.String, so the server
                            ' converts the values to the column types.
                            For Each parametro As KeyValuePair(Of String, Object) In parametros
                                db.AddInParameter(cmd, parametro.Key, DbType.String, parametro.Value)
                            Next
                            db.ExecuteNonQuery(cmd, tran)

                            tran.Commit()
                            Nuevo = True

                        End If
                    End If

                Catch ex As Exception
                    ' Rolling back undoes the new audit record, the audit movement and the
                    ' inserts.
                    Nuevo = False
                    tran.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The caller's BE loses its audit id, so a retry creates a fresh audit record instead
            ' of reusing an id whose creation may have been rolled back.
            BE.IDAUDITORIA = 0
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the header, then replaces all of its detail lines with the TBMov rows that have a
    ''' positive CANTIDAD. The work is committed only when exactly one header row changes and the
    ''' detail batch succeeds, or when there are no lines to insert.
    ''' </summary>
    Public Shared Function Actualizar(BE As SeparacionStock_BE, TBMov As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim BEDetalle As New Despachos_BE.DetelleBE
        Dim id As Integer = 0
        Dim detalle_id As Integer = 0
        Dim parametros As New Dictionary(Of String, Object)

        Dim sqlstr As String = ""

        Try
            Using cn = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try
                    If BE.IDAUDITORIA = 0 Then
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("SEPARACION_CABECERA", tran)
                    End If


                    If BE.IDAUDITORIA > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, Auditoria_DAO.Operaciones.Actualizar, Left("ACTUALIZACION SEPARACION STOCK Nro" & BE.IDSEPARACION & " - " & MiFechaDDMMYYY(BE.FECHA_EMISION), 100), tran) = True Then

                            sqlstr = "  UPDATE dbo.SEPARACION_CABECERA SET " & _
                            "IDSEPARACION_TIPO='" & BE.IDSEPARACION_TIPO & "', " & _
                            "GLOSA=@GLOSA, " & _
                            "IDORDEN='" & BE.IDORDEN & "', " & _
                            "NUMERO_ORDEN='" & BE.NUMERO_ORDEN & "', " & _
                            "CODIGO_ESTADO='" & BE.CODIGO_ESTADO & "', " & _
                            "FECHA_EMISION='" & MiFecha(BE.FECHA_EMISION.Date.AddHours(0).AddMinutes(0)) & "', " & _
                            "FECHA_ACTUALIZA='" & MiFecha(Now()) & "', " & _
                            "MAQUINA_ACTUALIZA='" & Maquina() & "', " & _
                            "USUARIO_ACTUALIZA='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "', " & _
                            "IDAUDITORIA='" & BE.IDAUDITORIA & "' " & _
                            "WHERE IDSEPARACION='" & BE.IDSEPARACION & "' "

                            cmd = db.GetSqlStringCommand(sqlstr)
                            cmd.CommandTimeout = 100000000
                            db.AddInParameter(cmd, "@GLOSA", DbType.String, If(BE.GLOSA, ""))
                            ' Any count other than 1, such as 0 for an unknown IDSEPARACION, skips
                            ' the detail replacement and leaves the result False without a commit.
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then
                                cmd.Dispose()


                                ' All existing lines are deleted and rebuilt, so the lines get new
                                ' IDSECUENCIA values rather than keeping their old ones.
                                sqlstr = "DELETE FROM dbo.SEPARACION_DETALLE WHERE IDSEPARACION='" & BE.IDSEPARACION & "'"
                                cmd = db.GetSqlStringCommand(sqlstr)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, tran)
                                cmd.Dispose()

                                ' The maximum is read after the delete, so sequence numbers can be
                                ' reused. For example, if this separation held 41 to 43 and those
                                ' were the highest, the rebuilt lines start again at 41.
                                sqlstr = "select isnull(max(IDSECUENCIA),0)+1 from SEPARACION_DETALLE with(updlock, holdlock)"
                                cmd = db.GetSqlStringCommand(sqlstr)
                                cmd.CommandTimeout = 100000000
                                detalle_id = db.ExecuteScalar(cmd, tran)
                                ' sqlstr is cleared here so that an empty string later means no
                                ' lines to insert.
                                sqlstr = ""

                                For Each NewMov As DataRow In TBMov.Rows
                                    If NewMov("CANTIDAD") > 0 Then
                                        ' Unlike in Nuevo, every line takes IDORDEN from the
                                        ' header entity rather than from the TBMov row.
                                        sqlstr = sqlstr & " insert into SEPARACION_DETALLE values ('" & BE.IDSEPARACION & "', '" & detalle_id & "', @CODIGO_PRODUCTO" & detalle_id & ", @PRODUCTO" & detalle_id & ", '" & NewMov("CANTIDAD") & "','" & BE.IDORDEN & "') "
                                        parametros.Add("@CODIGO_PRODUCTO" & detalle_id, NewMov("CODIGO_PRODUCTO").ToString())
                                        parametros.Add("@PRODUCTO" & detalle_id, NewMov("PRODUCTO").ToString())

                                        detalle_id = detalle_id + 1
                                    End If
                                Next

                                If sqlstr <> "" Then
                                    cmd = db.GetSqlStringCommand(sqlstr)
                                    cmd.CommandTimeout = 100000000
                                    For Each parametro As KeyValuePair(Of String, Object) In parametros
                                        db.AddInParameter(cmd, parametro.Key, DbType.String, parametro.Value)
                                    Next
                                End If
                                ' OrElse skips execution when nothing was queued, so a TBMov whose
                                ' CANTIDAD values are all zero commits a header with no lines and
                                ' returns True. With lines queued, the batch must report at least
                                ' one affected row.
                                If sqlstr = "" OrElse db.ExecuteNonQuery(cmd, tran) >= 1 Then
                                    tran.Commit()
                                    Actualizar = True
                                Else
                                    Actualizar = False
                                    ' This rollback also undoes the header update and the delete
                                    ' already run in this transaction.
                                    tran.Rollback()
                                End If

                            End If
                        End If
                    End If
                Catch ex As Exception
                    Actualizar = False
                    tran.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the CANTIDAD recorded for the product in the most recent cross-check, the one with
    ''' the highest idcruce across all headers. If several rows match, only the first is used. If no
    ''' row matches, ExecuteScalar returns Nothing, which converts to 0.
    ''' </summary>
    Public Shared Function BuscarEnAlmacen(CODIGO_PRODUCTO As String) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String
        Dim cantidad As Integer = 0
        Dim cmd As DbCommand
        Try
            Using cn = db.CreateConnection
                cn.Open()
                Try
                    sqlstr = "select CANTIDAD from ALMACENES_CRUCE_DETALLE a with(nolock) " & _
                                " where idcruce in (select max(idcruce) from almacenes_cruce_cabecera with(nolock) ) and CODIGO_PRODUCTO=@CODIGO_PRODUCTO"


                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    ' A null product code is sent as an empty string.
                    db.AddInParameter(cmd, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
                    cantidad = db.ExecuteScalar(cmd)

                    Return cantidad
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the product appears on any line of a separation whose state is '01'. The
    ''' fecha argument is not used in the query.
    ''' </summary>
    Public Shared Function BuscarEnSeparacion(CODIGO_PRODUCTO As String, fecha As DateTime) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String
        Dim tb As DataTable
        Dim cmd As DbCommand
        Try
            Using cn = db.CreateConnection
                cn.Open()
                Try
                    sqlstr = "select * from SEPARACION_DETALLE a with(nolock) , SEPARACION_CABECERA B with(nolock)  " & _
                                " where a.IDSEPARACION=b.IDSEPARACION   " & _
                                "and CODIGO_PRODUCTO=@CODIGO_PRODUCTO and b.CODIGO_ESTADO='01'"

                    cmd = db.GetSqlStringCommand(sqlstr)
                    cmd.CommandTimeout = 100000000
                    db.AddInParameter(cmd, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
                    tb = db.ExecuteDataSet(cmd).Tables(0)

                    ' Every matching row is loaded, and only the row count is checked.
                    If tb.Rows.Count > 0 Then
                        BuscarEnSeparacion = True
                    Else
                        BuscarEnSeparacion = False
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks a separation with state '05' and records the audit movement in the same transaction.
    ''' IdAuditoria is passed ByVal, so an audit id created here is not returned to the caller.
    ''' </summary>
    Public Shared Function Anular(IdSeparacion As Integer, IdAuditoria As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlstr As String = ""
        Dim cantidad As Integer = 0

        Try
            Using cn = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("SEPARACION_CABECERA", tran)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Operaciones.Actualizar, Left("ANULACION SEPARACION STOCK Nro" & IdSeparacion, 100), tran) = True Then

                            sqlstr = "  UPDATE dbo.SEPARACION_CABECERA SET " & _
                            "CODIGO_ESTADO='05', " & _
                            "FECHA_ACTUALIZA='" & MiFecha(Now()) & "', " & _
                            "MAQUINA_ACTUALIZA='" & Maquina() & "', " & _
                            "USUARIO_ACTUALIZA='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "', " & _
                            "IDAUDITORIA='" & IdAuditoria & "' " & _
                            "WHERE IDSEPARACION='" & IdSeparacion & "' "

                            cmd = db.GetSqlStringCommand(sqlstr)
                            cmd.CommandTimeout = 100000000
                            ' The commit happens only if exactly one header changes. A missing
                            ' IdSeparacion rolls back and returns False, and the rollback also
                            ' discards a newly created audit record.
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then

                                tran.Commit()
                                Anular = True
                            Else
                                Anular = False
                                tran.Rollback()
                            End If

                        End If
                    End If

                Catch ex As Exception
                    Anular = False
                    tran.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks a separation as delivered by setting state '23'. It follows the same audit, update and
    ''' commit steps as Anular, including the rule that exactly one row must change.
    ''' </summary>
    Public Shared Function Entregado(IdSeparacion As Integer, IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sqlstr As String = ""
        Dim cantidad As Integer = 0

        Try
            Using cn = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("SEPARACION_CABECERA", tran)
                    End If


                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Operaciones.Actualizar, Left("ENTREGA DE SEPARACION STOCK Nro" & IdSeparacion, 100), tran) = True Then
                            sqlstr = "  UPDATE dbo.SEPARACION_CABECERA SET " & _
                            "CODIGO_ESTADO='23', " & _
                            "FECHA_ACTUALIZA='" & MiFecha(Now()) & "', " & _
                            "MAQUINA_ACTUALIZA='" & Maquina() & "', " & _
                            "USUARIO_ACTUALIZA='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "', " & _
                            "IDAUDITORIA='" & IdAuditoria & "' " & _
                            "WHERE IDSEPARACION='" & IdSeparacion & "' "

                            cmd = db.GetSqlStringCommand(sqlstr)
                            cmd.CommandTimeout = 100000000
                            ' Zero affected rows means the IdSeparacion does not exist. The
                            ' rollback then also removes the audit movement logged above.
                            If db.ExecuteNonQuery(cmd, tran) = 1 Then

                                tran.Commit()
                                Entregado = True
                            Else
                                Entregado = False
                                tran.Rollback()
                            End If

                        End If
                    End If

                Catch ex As Exception
                    Entregado = False
                    tran.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
