Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration
''' <summary>
''' Stores and reads approval rules, approver groups and approver types in SQL Server through the
''' Enterprise Library Database wrapper, building a new SqlDatabase from General.Conexion() on every
''' call. Approval rules are a header row in aprobacion_cabecera with detail rows in
''' aprobacion_detalle that point to approver groups and levels. Groups are a header in
''' aprobacion_grupo_cabecera with member users and accounting accounts. Each write opens its own
''' connection and transaction, takes a new id as the highest existing id plus one, and inserts the
''' header and then its children as one batched command. It commits only when the affected-row
''' checks pass. Reads return DataTables or a filled entity, and every catch rethrows a new
''' Exception that carries only the original message.
''' </summary>
Public Class Aprobaciones_DAO

    ''' <summary>
    ''' Creates a rule header and all its details atomically and returns the new idaprobacion. It
    ''' returns 0 when the audit step fails or when a row-count check does not match; in those cases
    ''' the audit rows written in this call are rolled back too.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As Aprobaciones_BE) As Integer
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd, cmdDetalle As DbCommand
        Dim cont As Integer = 0
        Dim correlativo As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' The audit calls, the id lookup and all inserts get this same transaction, so
                ' they run on cn and either all commit or all roll back together.
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    ' An audit id the caller already set is reused. Otherwise a new audit header
                    ' is created inside the transaction. A result of 0 or less skips every insert
                    ' and falls through to the rollback that returns 0.
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("APROBACION_CABECERA", tx)
                    If BE.Idauditoria > 0 Then
                        ' Logs action code 1 against the audit id. A False result means nothing is
                        ' written and the method returns 0.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "NUEVO GRUPO DE APROBACION", tx) Then

                            ' The next id is the current maximum plus one. UPDLOCK with HOLDLOCK
                            ' keeps the lock until tx ends, so a concurrent call running this
                            ' query waits instead of reading the same maximum. Example: a highest
                            ' id of 41 gives 42, and an empty table gives 1.
                            sSQL = "SELECT TOP 1 idaprobacion FROM APROBACION_CABECERA WITH (UPDLOCK, HOLDLOCK) ORDER BY idaprobacion DESC"
                            cmd = db.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000
                            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd, tx)
                                If dr.HasRows Then
                                    ' TOP 1 returns at most one row, so this loop sets correlativo
                                    ' at most once.
                                    While dr.Read
                                        correlativo = dr("idaprobacion") + 1
                                    End While
                                Else
                                    correlativo = 1
                                End If
                                ' The reader has to be closed before another command runs on the
                                ' same connection inside the transaction.
                                dr.Close()
                            End Using
                            cmd.Dispose()

                            sSQL = ""
                            ' The new header always starts with codigo_estado '01'. The id, audit
                            ' id and company are written into the text as quoted literals. The
                            ' free-text fields go through parameters, where Nothing becomes "".
                            sSQL = "INSERT INTO  [aprobacion_cabecera] ([idaprobacion] ,[glosa] ,[importe] ,[idauditoria],codigo_estado,codigo_moneda,idempresa,flag_secuencia)  " & _
                                    "VALUES ('" & correlativo & "',@glosa,@importe,'" & BE.Idauditoria & "','01',@codigo_moneda,'" & BE.Idempresa & "',@flag_secuencia) "

                            cmd = db.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@glosa", If(BE.Glosa, "")))
                            cmd.Parameters.Add(New SqlParameter("@importe", BE.Importe))
                            cmd.Parameters.Add(New SqlParameter("@codigo_moneda", If(BE.Codigo_moneda, "")))
                            cmd.Parameters.Add(New SqlParameter("@flag_secuencia", If(BE.Flag_secuencia, "")))
                            ' Exactly one header row must be inserted. Any other count skips the
                            ' details and reaches the rollback.
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                Dim sSQLDetalle As String = ""
                                Dim paramsDetalle As New List(Of SqlParameter)
                                ' Builds every detail INSERT into one batch. cont numbers the
                                ' parameters from 1, so two items produce @requerido1 and
                                ' @requerido2 with no name clash.
                                For Each item As Aprobaciones_BE.AprobacionesDetalle_BE In BE.Detalles
                                    cont = cont + 1
                                    ' tipo_aprobador is always inserted as NULL; only the group,
                                    ' the required flag and the level come from each item.
                                    sSQLDetalle = sSQLDetalle & "INSERT INTO [aprobacion_detalle] ([idaprobacion] ,[idgrupo_aprobacion] ,[requerido] ,[tipo_aprobador],nivel) " & _
                                                "VALUES ('" & correlativo & "','" & item.Idgrupo_aprobacion & "',@requerido" & cont & ",NULL,'" & item.Nivel & "'); "
                                    paramsDetalle.Add(New SqlParameter("@requerido" & cont, If(item.Requerido, "")))
                                Next

                                cmdDetalle = db.GetSqlStringCommand(sSQLDetalle)
                                cmdDetalle.CommandTimeout = 100000000
                                cmdDetalle.Parameters.AddRange(paramsDetalle.ToArray())
                                ' ExecuteNonQuery adds up the rows affected by every statement in
                                ' the batch, so with three details the batch must report at least
                                ' 3. A lower count leaves the transaction uncommitted and the
                                ' method rolls back and returns 0.
                                If db.ExecuteNonQuery(cmdDetalle, tx) >= cont Then
                                    tx.Commit()
                                    Return correlativo
                                End If

                            End If

                        End If

                    End If
                    ' Reached whenever an earlier check failed. The rollback also removes the
                    ' audit header and movement created in this call.
                    tx.Rollback()
                    Return 0
                Catch ex As Exception
                    tx.Rollback()
                    ' Rolls back before rethrowing. Only the message survives; the original
                    ' exception type and stack trace are not kept.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches connection or transaction-start failures. An exception from the inner
            ' catch gets wrapped a second time here.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the header identified by be.Idaprobacion and replaces its whole detail set. It
    ''' returns True only after a commit. If the audit step fails or the header update does not
    ''' touch exactly one row, this method neither commits nor rolls back; result stays False and
    ''' the transaction ends when the Using block disposes the connection.
    ''' </summary>
    Public Shared Function actualizar(ByVal be As Aprobaciones_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd, cmdDetalle As DbCommand
        Dim cont As Integer = 0
        Dim correlativo As Integer = 0
        Dim result As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    ' Same reuse-or-create rule for the audit id as in nuevo. Here the movement is
                    ' logged with action code 2.
                    If be.Idauditoria = 0 Then be.Idauditoria = Auditoria_DAO.Nuevo("APROBACION_CABECERA", tx)
                    If be.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 2, "ACTUALIZA GRUPO DE APROBACION", tx) Then

                            ' The header keeps its id. Its idauditoria is overwritten with the
                            ' audit id used for this call.
                            sSQL = "UPDATE [aprobacion_cabecera]    SET [glosa] = @glosa       ,[importe] = @importe       ,[idauditoria] = '" & be.Idauditoria & "'       ,codigo_moneda = @codigo_moneda       ,flag_secuencia = @flag_secuencia  WHERE idaprobacion='" & be.Idaprobacion & "' "
                            cmd = db.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@glosa", If(be.Glosa, "")))
                            cmd.Parameters.Add(New SqlParameter("@importe", be.Importe))
                            cmd.Parameters.Add(New SqlParameter("@codigo_moneda", If(be.Codigo_moneda, "")))
                            cmd.Parameters.Add(New SqlParameter("@flag_secuencia", If(be.Flag_secuencia, "")))
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                cmd.Dispose()
                                ' Delete-then-reinsert replaces all details. The delete's row
                                ' count is not checked, so a header that had no details is still
                                ' accepted.
                                sSQL = "delete from [aprobacion_detalle] where idaprobacion='" & be.Idaprobacion & "'"
                                cmd = db.GetSqlStringCommand(sSQL)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, tx)
                                Dim sSQLDetalle As String = ""
                                Dim paramsDetalle As New List(Of SqlParameter)
                                For Each item As Aprobaciones_BE.AprobacionesDetalle_BE In be.Detalles
                                    cont = cont + 1
                                    ' Details are reinserted under the existing be.Idaprobacion.
                                    ' Parameter names are numbered exactly as in nuevo.
                                    sSQLDetalle = sSQLDetalle & "INSERT INTO [aprobacion_detalle] ([idaprobacion] ,[idgrupo_aprobacion] ,[requerido] ,[tipo_aprobador],nivel) " & _
                                                "VALUES ('" & be.Idaprobacion & "','" & item.Idgrupo_aprobacion & "',@requerido" & cont & ",NULL,'" & item.Nivel & "'); "
                                    paramsDetalle.Add(New SqlParameter("@requerido" & cont, If(item.Requerido, "")))
                                Next

                                cmdDetalle = db.GetSqlStringCommand(sSQLDetalle)
                                cmdDetalle.CommandTimeout = 100000000
                                cmdDetalle.Parameters.AddRange(paramsDetalle.ToArray())
                                ' Same rule as in nuevo: the batch must report at least one row
                                ' per detail, or the method rolls back and returns False.
                                If db.ExecuteNonQuery(cmdDetalle, tx) >= cont Then
                                    tx.Commit()
                                    result = True
                                Else
                                    tx.Rollback()
                                    result = False
                                End If

                            End If

                        End If
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Stays False on every path that skipped the commit.
        Return result
    End Function

    ''' <summary>
    ''' Lists the current company's rules, with the company taken from the idempresa app setting.
    ''' Because of the left joins, a header with several details appears once per detail, and a
    ''' header with no details appears once with a NULL group name and requerido 'N'.
    ''' </summary>
    Public Shared Function traerAprobaciones() As DataTable
        Dim sSQL As String = "SELECT a.idaprobacion ,a.importe ,a.glosa ,a.idauditoria ,a.codigo_estado ,c.nombre as nombre_grupo,d.abreviado as moneda " & _
            ",isnull(b.requerido,'N') as requerido ,a.idauditoria FROM aprobacion_cabecera a left join aprobacion_detalle b on a.idaprobacion = b.idaprobacion left join" & _
            " aprobacion_grupo_cabecera c on b.idgrupo_aprobacion = c.idgrupo_aprobacion left join m_moneda d on a.codigo_moneda=d.codigo_moneda where a.idempresa=@1"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' AppSettings returns a string; the parameter is typed Int, so the value is converted
            ' when the command runs.
            dr.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Returns the raw detail rows of one header, in whatever order the database yields them.
    ''' </summary>
    Public Shared Function traerDetalleAprobaciones(ByVal idaprobacion As Integer) As DataTable
        Dim sSQL As String = "SELECT idaprobacion ,secuencia_aprobacion ,idgrupo_aprobacion ,requerido ,tipo_aprobador ,nivel" & _
                                " FROM [aprobacion_detalle] where idaprobacion='" & idaprobacion & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000

            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header into a new entity. When no row matches, the entity comes back with its
    ''' default values instead of Nothing.
    ''' </summary>
    Public Shared Function traeAprobacionPoriD(ByVal idaprobacion As Integer) As BusinessEntities.Aprobaciones_BE
        Dim sSQL As String = "SELECT [idaprobacion] ,[nombre_grupo] ,[importe] ,[idauditoria] ,[codigo_estado] ,[codigo_moneda] ,flag_secuencia FROM  [aprobacion_cabecera] where idaprobacion='" & idaprobacion & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim be = New Aprobaciones_BE()

        Try
            dr.CommandTimeout = 100000000

            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(dr)
                If drs.HasRows Then
                    While drs.Read()
                        ' IIf evaluates both branches, so drs(...) is read either way. A NULL
                        ' column becomes 0, "" for currency or "N" for flag_secuencia.
                        be.Idaprobacion = IIf(IsDBNull(drs("idaprobacion")) = True, 0, drs("idaprobacion"))
                        be.Nombre_grupo = IIf(IsDBNull(drs("nombre_grupo")) = True, 0, drs("nombre_grupo"))
                        be.Importe = IIf(IsDBNull(drs("importe")) = True, 0, drs("importe"))
                        be.Idauditoria = IIf(IsDBNull(drs("idauditoria")) = True, 0, drs("idauditoria"))
                        be.Codigo_estado = IIf(IsDBNull(drs("codigo_estado")) = True, 0, drs("codigo_estado"))
                        be.Codigo_moneda = IIf(IsDBNull(drs("codigo_moneda")) = True, "", drs("codigo_moneda"))
                        be.Flag_secuencia = IIf(IsDBNull(drs("flag_secuencia")) = True, "N", drs("flag_secuencia"))
                    End While
                End If
            End Using
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the details and then the header in one batch. It returns True when the combined
    ''' count is at least 1. Example: a header with 3 details reports 4; a header with none reports
    ''' 1; an unknown id reports 0 and is rolled back.
    ''' </summary>
    Public Shared Function anular(ByVal idaprobacion As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim correlativo As Integer = 0
        Dim result As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sSQL = "delete from aprobacion_detalle where idaprobacion='" & idaprobacion & "';delete from  [APROBACION_CABECERA]   where idaprobacion='" & idaprobacion & "'"

                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    ' Any positive total commits, so deleting only detail rows with no matching
                    ' header also counts as success.
                    If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                        tx.Commit()
                        result = True
                    Else
                        tx.Rollback()
                        result = False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Chooses one rule header for the configured company and currency: the one with the smallest
    ''' importe that is still at least the requested amount. That header is expanded into one row
    ''' per group member. Example: with headers of 1000, 5000 and 20000, an amount of 3000 selects
    ''' 5000, and 25000 selects none, giving an empty table.
    ''' </summary>
    Public Shared Function traerAprobadores(ByVal importe As Decimal, ByVal codigo_moneda As String) As DataTable
        Dim sSQL As String
        sSQL = "SELECT a.idaprobacion" & _
               " ,f.nombre as nombre_grupo" & _
               " ,a.importe" & _
               " ,a.idauditoria" & _
               " ,a.codigo_estado" & _
               " ,c.codigo_usuario" & _
               " ,d.abreviado as moneda" & _
               " ,isnull(b.requerido,'N') as requerido,c.idgrupo_aprobacion,b.nivel FROM [aprobacion_cabecera] a" & _
               " left join aprobacion_detalle b on a.idaprobacion = b.idaprobacion" & _
               " left join APROBACION_GRUPO_detalle c on b.idgrupo_aprobacion = c.idgrupo_aprobacion" & _
               " left join APROBACION_GRUPO_CABECERA f on c.idgrupo_aprobacion = f.idgrupo_aprobacion " & _
               " left join m_moneda d on a.codigo_moneda=d.codigo_moneda " & _
               " where a.idaprobacion = (select top 1 idaprobacion from aprobacion_cabecera where idempresa=@1 and  codigo_moneda=@2 and importe>=@3  order by importe  asc)"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' The company filter here comes from the idempresa_aprobacion setting, while
            ' traerAprobaciones uses idempresa.
            dr.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa_aprobacion")
            dr.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ' A Nothing currency is sent as "", which matches only headers stored with an empty
            ' codigo_moneda.
            dr.Parameters("@2").Value = If(codigo_moneda, "")
            dr.Parameters.Add(New SqlParameter("@3", SqlDbType.Decimal))
            dr.Parameters("@3").Value = importe
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure with idorden written into the text as an integer and returns only
    ''' its first result set.
    ''' </summary>
    Public Shared Function traerAprobadoresGrupoNivel(ByVal idorden As Integer) As DataTable
        Dim sSQL As String = "exec USP_TRAER_GRUPO_APROBADORES " & idorden
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The command is disposed on every exit, including the rethrow path.
            dr.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Produces rows shaped like those of traerAprobadores from the GRUPO_APROBACION tables, so
    ''' callers can treat both results the same way. Several columns are constants (audit '0', state
    ''' '01', currency 'S/', required 'S'), and nivel repeats idgrupo_aprobador.
    ''' </summary>
    Public Shared Function traerAprobadoresServicios(ByVal idgrupo As Integer, ByVal nivel As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT a.idgrupo as idaprobacion, a.grupo_aprobador as nombre_grupo, a.importe_aprobacion as importe, idauditoria = '0', codigo_estado = '01', b.codigo_usuario, moneda = 'S/', requerido = 'S', b.idgrupo_aprobador as idgrupo_aprobacion, b.idgrupo_aprobador as nivel FROM GRUPO_APROBACION_DETALLE a " & _
            " left join GRUPO_APROBACION_USUARIO b on a.idgrupo = b.idgrupo and a.idgrupo_aprobador = b.idgrupo_aprobador" & _
            " where a.idgrupo = @1 and b.idgrupo_aprobador <= @2 "

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dr.Parameters("@1").Value = idgrupo
            dr.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            dr.Parameters("@2").Value = nivel
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the requerido flag of the last matching detail row. It returns "N" when the column
    ''' is NULL and "" when no row matches at all.
    ''' </summary>
    Public Shared Function consultarAprobadorRequerido(ByVal idaprobacion As Integer, ByVal codigo_usuario As String) As String
        Dim sSQL As String
        sSQL = "SELECT isnull(requerido,'N') as requerido FROM aprobacion_detalle where idaprobacion='" & idaprobacion & "' and codigo_usuario=@1"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim result As String = ""
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            dr.Parameters("@1").Value = If(codigo_usuario, "")

            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(dr)
                If drs.HasRows Then
                    While drs.Read()
                        result = IIf(IsDBNull(drs("requerido")) = True, "N", drs("requerido"))
                    End While
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Same data as traerTipoAprobadores but with peso before descripcion; callers that read
    ''' columns by position depend on this order.
    ''' </summary>
    Public Shared Function aprobacionTipos() As DataTable
        Dim sSQL As String = "select idtipo_aprobador,peso,descripcion from aprobacion_tipos"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds an approver type with the next id after the current maximum. It returns True only when
    ''' exactly one row is inserted.
    ''' </summary>
    Public Shared Function nuevoTipoAprobador(ByVal be As Aprobaciones_BE.AprobacionesTipo_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim correlativo As Integer
        Dim result As Boolean = False
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try

                    ' The maximum is read inside the transaction, without the UPDLOCK/HOLDLOCK
                    ' hints that nuevo and nuevoGrupoAprobador use. An empty table gives id 1.
                    sSQL = "SELECT TOP 1 idtipo_aprobador FROM aprobacion_tipos ORDER BY idtipo_aprobador DESC"
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd, tx)
                        If dr.HasRows Then
                            While dr.Read
                                correlativo = dr("idtipo_aprobador") + 1
                            End While
                        Else
                            correlativo = 1
                        End If
                        dr.Close()
                    End Using
                    cmd.Dispose()

                    sSQL = ""
                    ' Peso is written as a quoted literal; descripcion is passed as a parameter,
                    ' with Nothing sent as "".
                    sSQL = "INSERT INTO [APROBACION_TIPOS] ([idtipo_aprobador] ,[peso] ,[descripcion]) " & _
                            "VALUES ('" & correlativo & "','" & be.Peso & "',@descripcion) "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@descripcion", If(be.Descripcion, "")))
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        tx.Commit()
                        result = True
                    Else
                        tx.Rollback()
                        result = False
                    End If


                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' The entity's Idtipo_aprobacion property selects the idtipo_aprobador row. The method
    ''' succeeds only when exactly one row is updated, so an unknown id rolls back and returns
    ''' False.
    ''' </summary>
    Public Shared Function actualizarTipoAprobador(ByVal be As Aprobaciones_BE.AprobacionesTipo_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim result As Boolean = False
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sSQL = "update APROBACION_TIPOS set peso='" & be.Peso & "' ,descripcion=@descripcion where idtipo_aprobador='" & be.Idtipo_aprobacion & "' "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@descripcion", If(be.Descripcion, "")))
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        tx.Commit()
                        result = True
                    Else
                        tx.Rollback()
                        result = False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Succeeds only when exactly one row is deleted. An unknown id rolls back and returns False.
    ''' </summary>
    Public Shared Function eliminarTipoAprobador(ByVal idtipo_aprobador As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim result As Boolean = False
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sSQL = "delete from aprobacion_tipos where idtipo_aprobador='" & idtipo_aprobador & "' "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        tx.Commit()
                        result = True
                    Else
                        tx.Rollback()
                        result = False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists all approver types with no filter.
    ''' </summary>
    Public Shared Function traerTipoAprobadores() As DataTable
        Dim sSQL As String = "select idtipo_aprobador,descripcion,peso from aprobacion_tipos"

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one approver type. When no row matches, the new entity comes back with its default
    ''' values, and NULL columns become 0 or "".
    ''' </summary>
    Public Shared Function traerTipoAprobador(ByVal idtipo_aprobador As Integer) As Aprobaciones_BE.AprobacionesTipo_BE
        Dim sSQL As String = "select idtipo_aprobador,descripcion,peso from aprobacion_tipos where idtipo_aprobador='" & idtipo_aprobador & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim be As New Aprobaciones_BE.AprobacionesTipo_BE
        Try
            dr.CommandTimeout = 100000000


            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(dr)
                If drs.HasRows Then
                    While drs.Read
                        be.Idtipo_aprobacion = IIf(IsDBNull(drs("idtipo_aprobador")) = True, 0, drs("idtipo_aprobador"))
                        be.Descripcion = IIf(IsDBNull(drs("descripcion")) = True, "", drs("descripcion"))
                        be.Peso = IIf(IsDBNull(drs("peso")) = True, 0, drs("peso"))
                    End While
                End If
            End Using
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists every group header with no company filter, unlike traerCabecerasGrupoAprobaciones.
    ''' </summary>
    Public Shared Function traerGrupoAprobadores() As DataTable
        Dim sSQL As String = "select idgrupo_aprobador,nombre from aprobacion_grupo_cabecera"

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a group header with the next id, then its member users, then its accounting
    ''' accounts, all in one transaction. It returns True once committed.
    ''' </summary>
    Public Shared Function nuevoGrupoAprobador(ByVal be As Aprobaciones_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim correlativo As Integer
        Dim result As Boolean = False
        ' These variables only serve as the For Each loop variables below; each loop overwrites
        ' them with the collection's items.
        Dim bedetalle As New Aprobaciones_BE.AprobacionesGrupos_BE
        Dim bedetalleCuentas As New Aprobaciones_BE.AprobacionCuentaContable_BE
        Dim paramsGrupo As New List(Of SqlParameter)
        Dim paramsCuentas As New List(Of SqlParameter)
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try

                    ' Same locked max-plus-one lookup as in nuevo, here over the group ids.
                    sSQL = "SELECT TOP 1 idgrupo_aprobacion FROM aprobacion_grupo_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idgrupo_aprobacion DESC"
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd, tx)
                        If dr.HasRows Then
                            While dr.Read
                                correlativo = dr("idgrupo_aprobacion") + 1
                            End While
                        Else
                            correlativo = 1
                        End If
                        dr.Close()
                    End Using
                    cmd.Dispose()

                    sSQL = ""
                    sSQL = "INSERT INTO [aprobacion_grupo_cabecera] (idgrupo_aprobacion ,nombre,flag_ppto,flag_solicitud,idempresa) " & _
                            "VALUES ('" & correlativo & "',@nombre,@flag_ppto,@flag_solicitud,'" & be.Idempresa & "') "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@nombre", If(be.Nombre_grupo, "")))
                    cmd.Parameters.Add(New SqlParameter("@flag_ppto", If(be.Flag_ppto, "")))
                    cmd.Parameters.Add(New SqlParameter("@flag_solicitud", If(be.Flag_solicitud, "")))
                    ' Exactly one header row must be inserted, otherwise the method rolls back and
                    ' returns False.
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        cmd.Dispose()
                        sSQL = ""
                        For Each bedetalle In be.Grupos
                            ' Parameter names use the list's Count before each Add, so members are
                            ' numbered @usuario0, @usuario1 and so on. The statements are
                            ' separated only by spaces.
                            sSQL = sSQL & "INSERT INTO [aprobacion_grupo_detalle] ([idgrupo_aprobacion] ,[codigo_usuario]) " & _
                                        "VALUES ('" & correlativo & "',@usuario" & paramsGrupo.Count & ") "
                            paramsGrupo.Add(New SqlParameter("@usuario" & paramsGrupo.Count, If(bedetalle.Codigo_usuario, "")))
                        Next
                        cmd = db.GetSqlStringCommand(sSQL)
                        cmd.CommandTimeout = 100000000
                        cmd.Parameters.AddRange(paramsGrupo.ToArray())
                        ' The member batch must report at least one row; otherwise everything,
                        ' including the header, is rolled back.
                        If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                            cmd.Dispose()
                            sSQL = ""
                            For Each bedetalleCuentas In be.Cuentas_contables
                                ' Idplancontable is written unquoted as a number; the account text
                                ' goes through @cuentaN, numbered from 0.
                                sSQL = sSQL & "insert into APROBACION_GRUPO_CUENTACONTABLE (idgrupo_aprobacion,idplancontable,cuenta) values(" & _
                                    "'" & correlativo & "'," & _
                                    bedetalleCuentas.Idplancontable & "," & _
                                    "@cuenta" & paramsCuentas.Count & ");"
                                paramsCuentas.Add(New SqlParameter("@cuenta" & paramsCuentas.Count, If(bedetalleCuentas.Cuenta, "")))
                            Next
                            ' The account batch runs only when accounts were supplied, and its row
                            ' count is not checked before the commit.
                            If be.Cuentas_contables.Count > 0 Then
                                cmd = db.GetSqlStringCommand(sSQL)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.AddRange(paramsCuentas.ToArray())
                                db.ExecuteNonQuery(cmd, tx)
                            End If

                            tx.Commit()
                            result = True

                        Else
                            tx.Rollback()
                            result = False
                        End If
                    Else
                        tx.Rollback()
                        result = False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Updates the group header named by be.Idgrupo_aprobacion and replaces its members and
    ''' accounts with the lists on be. It commits only when the header update touches exactly one
    ''' row and the member reinsert reports at least one.
    ''' </summary>
    Public Shared Function actualizaGrupoAprobador(ByVal be As Aprobaciones_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim result As Boolean = False
        Dim bedetalle As New Aprobaciones_BE.AprobacionesGrupos_BE
        Dim bedetalleCuentas As New Aprobaciones_BE.AprobacionCuentaContable_BE
        Dim paramsGrupo As New List(Of SqlParameter)
        Dim paramsCuentas As New List(Of SqlParameter)
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sSQL = "update aprobacion_grupo_cabecera set nombre=@nombre, flag_ppto=@flag_ppto" & _
                                ", flag_solicitud=@flag_solicitud where idgrupo_aprobacion='" & be.Idgrupo_aprobacion & "' "

                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@nombre", If(be.Nombre_grupo, "")))
                    cmd.Parameters.Add(New SqlParameter("@flag_ppto", If(be.Flag_ppto, "")))
                    cmd.Parameters.Add(New SqlParameter("@flag_solicitud", If(be.Flag_solicitud, "")))
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        cmd.Dispose()
                        ' Members are deleted without checking the count, so a group that had no
                        ' members is still accepted.
                        sSQL = "delete from aprobacion_grupo_detalle where idgrupo_aprobacion='" & be.Idgrupo_aprobacion & "'"
                        cmd = db.GetSqlStringCommand(sSQL)
                        cmd.CommandTimeout = 100000000
                        db.ExecuteNonQuery(cmd, tx)
                        cmd.Dispose()
                        sSQL = ""
                        For Each bedetalle In be.Grupos
                            sSQL = sSQL & "INSERT INTO [aprobacion_grupo_detalle] ([idgrupo_aprobacion] ,[codigo_usuario]) " & _
                                        "VALUES ('" & be.Idgrupo_aprobacion & "',@usuario" & paramsGrupo.Count & ") "
                            paramsGrupo.Add(New SqlParameter("@usuario" & paramsGrupo.Count, If(bedetalle.Codigo_usuario, "")))
                        Next
                        cmd = db.GetSqlStringCommand(sSQL)
                        cmd.CommandTimeout = 100000000
                        cmd.Parameters.AddRange(paramsGrupo.ToArray())
                        ' A zero count here also discards the header update.
                        If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                            cmd.Dispose()
                            sSQL = ""
                            ' The account delete is placed at the start of the batch, so an empty
                            ' Cuentas_contables list clears all the group's accounts.
                            sSQL = "delete from APROBACION_GRUPO_CUENTACONTABLE where idgrupo_aprobacion='" & be.Idgrupo_aprobacion & "';"
                            For Each bedetalleCuentas In be.Cuentas_contables
                                sSQL = sSQL & "insert into APROBACION_GRUPO_CUENTACONTABLE (idgrupo_aprobacion,idplancontable,cuenta) values(" & _
                                    "'" & be.Idgrupo_aprobacion & "'," & _
                                    bedetalleCuentas.Idplancontable & "," & _
                                    "@cuenta" & paramsCuentas.Count & ");"
                                paramsCuentas.Add(New SqlParameter("@cuenta" & paramsCuentas.Count, If(bedetalleCuentas.Cuenta, "")))
                            Next
                            ' sSQL always holds at least the delete, so this block always runs,
                            ' and its row count is not checked.
                            If sSQL <> "" Then

                                cmd = db.GetSqlStringCommand(sSQL)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.AddRange(paramsCuentas.ToArray())
                                db.ExecuteNonQuery(cmd, tx)
                            End If
                            tx.Commit()
                            result = True
                        Else
                            tx.Rollback()
                            result = False
                        End If
                    Else
                        tx.Rollback()
                        result = False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Deletes the members and then the header in one batch; the group's rows in
    ''' APROBACION_GRUPO_CUENTACONTABLE are left in place. It returns True when the combined count
    ''' is at least 1.
    ''' </summary>
    Public Shared Function eliminarGrupoAprobador(ByVal idgrupo_aprobacion As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String
        Dim cmd As DbCommand
        Dim result As Boolean = False
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sSQL = "delete from aprobacion_grupo_detalle where idgrupo_aprobacion='" & idgrupo_aprobacion & "'; delete from aprobacion_grupo_cabecera where idgrupo_aprobacion='" & idgrupo_aprobacion & "' "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                        tx.Commit()
                        result = True
                    Else
                        tx.Rollback()
                        result = False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads one group header. The SQL isnull already turns NULL flags into 'N', so the IIf
    ''' fallbacks only handle nombre. When no row matches, the entity keeps its default values.
    ''' </summary>
    Public Shared Function traerGrupoAprobacionPorID(ByVal idgrupo_aprobacion As Integer) As Aprobaciones_BE
        Dim be As New Aprobaciones_BE
        Dim db As Database = New SqlDatabase(General.Conexion())
        Try
            Dim sSQL As String = "select idgrupo_aprobacion,nombre,isnull(flag_ppto,'N') as flag_ppto,isnull(flag_solicitud,'N') as flag_solicitud from aprobacion_grupo_cabecera where idgrupo_aprobacion=@1"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idgrupo_aprobacion

            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If drs.HasRows Then
                    While drs.Read()
                        be.Nombre_grupo = IIf(IsDBNull(drs("nombre")) = True, "", drs("nombre"))
                        ' idgrupo_aprobacion is the filter column, so it is not NULL on any
                        ' returned row and is assigned without a check.
                        be.Idgrupo_aprobacion = drs("idgrupo_aprobacion")
                        be.Flag_ppto = IIf(IsDBNull(drs("flag_ppto")) = True, "", drs("flag_ppto"))
                        be.Flag_solicitud = IIf(IsDBNull(drs("flag_solicitud")) = True, "N", drs("flag_solicitud"))
                    End While
                End If
                drs.Close()
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be

    End Function
    ''' <summary>
    ''' Returns the member users of one group.
    ''' </summary>
    Public Shared Function traerDetalleGrupoAprobacion(ByVal idgrupo_aprobacion As Integer) As DataTable
        Dim sSQL As String = "SELECT idgrupo_aprobacion ,codigo_usuario" & _
                                " FROM [aprobacion_grupo_detalle] where idgrupo_aprobacion='" & idgrupo_aprobacion & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' An instance member rather than Shared, so callers need an Aprobaciones_DAO object. It
    ''' returns members only when the group has flag_ppto 'S' and belongs to the
    ''' idempresa_aprobacion company. A qualifying group with no members yields one row with NULL
    ''' codigo_usuario.
    ''' </summary>
    Function traerUsuariosPPTO(ByVal idgrupo_aprobacion As Integer) As DataTable
        Dim sSQL As String = "SELECT a.idgrupo_aprobacion ,codigo_usuario" & _
                                " FROM aprobacion_grupo_cabecera a left join aprobacion_grupo_detalle b on a.idgrupo_aprobacion = b.idgrupo_aprobacion where isnull(flag_ppto,'N')='S' and idempresa=@1 and a.idgrupo_aprobacion=@2"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dr.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa_aprobacion")
            dr.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            dr.Parameters("@2").Value = idgrupo_aprobacion
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns members of every group flagged with flag_solicitud 'S', from all companies, one row
    ''' per member.
    ''' </summary>
    Function traerUsuariosSolicitudes() As DataTable
        Dim sSQL As String = "SELECT a.idgrupo_aprobacion ,codigo_usuario" & _
                                " FROM aprobacion_grupo_cabecera a left join aprobacion_grupo_detalle b on a.idgrupo_aprobacion = b.idgrupo_aprobacion where isnull(flag_solicitud,'N')='S' "
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists groups of the company in the idempresa setting, as (id, name) pairs.
    ''' </summary>
    Public Shared Function traerCabecerasGrupoAprobaciones() As DataTable
        Dim sSQL As String = "select idgrupo_aprobacion,nombre from aprobacion_grupo_cabecera where idempresa=@1"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            dr.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dr.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function anulaGrupoAprobacion(ByVal idgrupo_aprobacion As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL As String = ""
        Dim cmd As DbCommand
        Dim result As Boolean = False
        Dim be As New Aprobaciones_BE.AprobacionesGrupos_BE
        Try
            sSQL = "delete from APROBACION_GRUPO_CABECERA where idgrupo_aprobacion=@1;delete from APROBACION_GRUPO_DETALLE where idgrupo_aprobacion=@1"
            cmd = db.GetSqlStringCommand(sSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idgrupo_aprobacion
            If db.ExecuteNonQuery(cmd) >= 1 Then
                result = True
            End If
            cmd.Dispose()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns currency abbreviation + space + importe for one rule header whose details use this
    ''' group, or "" when none do. Example: "S/" and 1500.00 give "S/ 1500.00". A non-empty result
    ''' therefore means at least one detail row references the group.
    ''' </summary>
    Public Shared Function buscarGrupoenAprobacion(ByVal idgrupo_aprobacion As Integer) As String
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim result As String = ""
        Try
            ' The condition on b.idgrupo_aprobacion keeps only headers that have a detail for the
            ' group. A header without a currency still yields a string, starting with the empty
            ' prefix.
            Dim sSQL As String = "select top 1 grupo=isnull(c.abreviado,'') + ' '+ cast(a.importe as varchar(10)) from aprobacion_cabecera a left join aprobacion_detalle b on a.idaprobacion = b.idaprobacion left join m_moneda c on a.codigo_moneda=c.codigo_moneda where b.idgrupo_aprobacion=@1"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idgrupo_aprobacion

            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If drs.HasRows Then
                    While drs.Read()
                        result = drs("grupo")
                    End While
                End If
                drs.Close()
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the accounting accounts linked to one group.
    ''' </summary>
    Public Shared Function traerCuentasContablesPorGrupo(ByVal idgrupo_aprobacion As Integer) As DataTable
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim sSQL = "select idgrupo_aprobacion, cuenta,idplancontable from APROBACION_GRUPO_CUENTACONTABLE where idgrupo_aprobacion=@1"

        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idgrupo_aprobacion
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds which group an account belongs to. If several groups hold the account, the last row
    ''' read wins. Idplancontable is not filled, and an unknown account returns an entity with
    ''' default values.
    ''' </summary>
    Public Shared Function buscarCuentaContable(ByVal cuenta As String) As Aprobaciones_BE.AprobacionCuentaContable_BE
        Dim sSQL = "select idgrupo_aprobacion, cuenta " & _
                    "  from APROBACION_GRUPO_CUENTACONTABLE where cuenta=@1"
        Dim be As New Aprobaciones_BE.AprobacionCuentaContable_BE
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = cuenta
            Using drs As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If drs.HasRows Then
                    While drs.Read()
                        be.Idgrupo_aprobacion = IIf(IsDBNull(drs("idgrupo_aprobacion")) = True, 0, drs("idgrupo_aprobacion"))
                        be.Cuenta = IIf(IsDBNull(drs("cuenta")) = True, "", drs("cuenta"))
                    End While
                End If
                drs.Close()
            End Using
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the members of the group whose id is fixed in the query, joined to sys_usuarios so
    ''' that members without a user row are excluded. A non-empty filtro is appended after " and ",
    ''' so it must be a complete SQL condition over aliases a and b.
    ''' </summary>
    Public Shared Function traerDisenadores(ByVal filtro As String) As DataTable
        Dim sSQL As String = "select a.idgrupo_aprobacion,a.codigo_usuario,b.nombre,b.codigo_estado" & _
                            " from aprobacion_grupo_detalle a" & _
                            " inner join sys_usuarios b on b.codigo_usuario=a.codigo_usuario" & _
                            " where idgrupo_aprobacion = 4 "
        If filtro <> "" Then
            sSQL = sSQL & " and " & filtro
        End If
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dr As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dr).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
