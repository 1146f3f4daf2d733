' Reads and writes development orders in produccion_od, together with their recipe rows, phase
' movements, photos and several lookup lists. Each write method opens its own connection and
' transaction, makes sure an audit id exists through Auditoria_DAO.Nuevo, logs a movement with
' Auditoria_DAO.Nuevo_Movimientos, and then runs its SQL. It commits only when the affected-row
' count is the expected one; otherwise it rolls back and returns False. Read methods run a single
' command and return a DataTable, a scalar or a filled OrdenDesarrollo_BE. Errors are rethrown as
' a new Exception that carries only the message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
''' <summary>
''' Holds no fields and only Shared functions, so each call builds its own SqlDatabase from
''' General.Conexion and no connection or state is shared between calls.
''' </summary>
Public Class OrdenDesarrollo_DAO

    ''' <summary>
    ''' Returns the orders whose fecha_creacion falls between the two dates, inclusive at both ends
    ''' through BETWEEN. Each row is enriched with lookup names through left joins, so an order that
    ''' lacks a phase, brand, auditor or workshop still appears, with NULL in those columns.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        ' unidades is not the stored column but the sum of PRODUCCION_OD_TALLA_COLOR quantities,
        ' and isnull makes it 0 when there are no rows. FECHA_INICIO_FASE is the newest date in
        ' PRODUCCION_OD_FASES_MOVIMIENTO, or NULL if none exists. DIAS_FASE comes from a database
        ' function per order.
        sql = "SELECT a.idod,a.codigo,a.descripcion,unidades=(select isnull(SUM(CANTIDAD),0) as  cantidad from PRODUCCION_OD_TALLA_COLOR where IDOD=a.idod),a.idauditoria,a.codigo_estado,isnull(a.idfase,0) as idfase,isnull(a.idresponsable,0) as idresponsable,b.fase,c.responsable,d.estado ,e.marca,a.USUARIO_CREACION,a.FECHA_CREACION,FECHA_INICIO_FASE=(select top 1 fecha from PRODUCCION_OD_FASES_MOVIMIENTO where idod=a.idod order by fecha desc),i.persona,g.auditor,h.coleccion ,DIAS_FASE=([dbo].[OBTIENE_DIAS_FASE_OD](a.idOD)) from produccion_od a left join produccionfases b on a.idfase=b.idfase left join fase_responsable c on a.idresponsable=c.idresponsable left join m_estados d on a.codigo_estado=d.codigo_estado left join m_marcas e on a.codigo_marca=e.codigo_marca left join m_auditores g on a.codigo_auditor=g.codigo_auditor left join m_colecciones h on a.idcoleccion=h.idcoleccion left join vista_talleres i On a.idpersona=i.idpersona where a.fecha_creacion between @1 and @2 ORDER BY a.idod"
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            ObjCmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            ' Both bounds are sent as VarChar holding the first eight characters of the string
            ' that Definiciones.MiFecha returns, and SQL Server converts that text when it
            ' compares it with fecha_creacion.
            ObjCmd.Parameters("@1").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(desde), 8)
            ObjCmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ObjCmd.Parameters("@2").Value = Microsoft.VisualBasic.Left(Definiciones.MiFecha(hasta), 8)
            ' Tables(0) is the single result set of the SELECT.
            Return db.ExecuteDataSet(ObjCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates an order in one transaction, in this order: audit id, audit movement of type 1,
    ''' photo, next idod, then the INSERT. If any step fails, everything rolls back, so no audit,
    ''' photo or order row is left without the others.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As OrdenDesarrollo_BE, ByVal be_foto As foto_produccion_be) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Try
            ' The Using block disposes the connection on every exit path, including the early
            ' Return statements after Commit.
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try
                    If BE.idauditoria = 0 Then
                        ' An order with no audit id gets a new one. The call receives the same
                        ' transaction, so its work is part of the later commit or rollback.
                        BE.idauditoria = Auditoria_DAO.Nuevo("produccion_od", ocn)
                    End If
                    ' If audit creation returned 0 or less, all nested steps are skipped and
                    ' control falls to the rollback at the end.
                    If BE.idauditoria > 0 Then
                        Dim Resp As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, BE.descripcion, ocn)
                        If Resp = True Then
                            ' The returned photo id is stored on BE, and the INSERT below writes
                            ' it to IDFOTO.
                            BE.IDFOTO = Foto_Produccion_DAO.nuevo(be_foto, ocn)
                            ' The photo step counts as successful when it produced a positive id,
                            ' or when no photo object was passed and the id is 0. Example: be_foto
                            ' Nothing and result 0 gives True, so the order is saved with IDFOTO
                            ' NULL. be_foto given but result 0 gives False, so the transaction
                            ' rolls back.
                            Resp = BE.IDFOTO > 0 Or (BE.IDFOTO = 0 And IsNothing(be_foto))
                            If Resp = True Then

                                Dim idMax As Integer
                                ' UPDLOCK with HOLDLOCK keeps a lock on the read until this
                                ' transaction ends. A concurrent Nuevo in another transaction
                                ' therefore waits here instead of reading the same highest idod
                                ' and computing a duplicate id.
                                sql = "SELECT TOP 1 idod FROM produccion_od WITH (UPDLOCK, HOLDLOCK) ORDER BY idod DESC"
                                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000

                                Using dr As DbDataReader = db.ExecuteReader(cmd, ocn)
                                    ' TOP 1 yields at most one row. Example: if the highest idod
                                    ' is 41, idMax becomes 42; on an empty table the Else branch
                                    ' starts numbering at 1.
                                    If (dr.HasRows) Then
                                        While (dr.Read)
                                            idMax = dr("idod") + 1
                                        End While
                                    Else
                                        idMax = 1
                                    End If
                                    dr.Close()
                                End Using
                                sql = ""
                                cmd.Dispose()
                                ' The id comes from idMax above and not from an identity column.
                                ' Free-text fields go through the @ parameters added below, while
                                ' numeric fields and the creation date are written as quoted
                                ' literals that SQL Server converts to the column types. IDFOTO 0
                                ' is written as NULL.
                                sql = "INSERT INTO produccion_od (idod, codigo, descripcion, unidades, codigo_estado,idauditoria,FECHA_CREACION,IDCOLECCION,CODIGO_MARCA,CODIGO_AUDITOR,IDPERSONA,USUARIO_CREACION,CODIGO_TELA,ANCHO_TELA,PROVEEDOR,PROCESO,EMPAQUE,COMPOSICION,CODIGO_PATRONISTA,IDEMPRESA,IDFOTO) VALUES ('" & idMax & "'," &
                                "@codigo," &
                                "@descripcion," &
                                "'" & BE.unidades & "'," &
                                "@codigo_estado," &
                                "'" & BE.idauditoria & "'," &
                                "'" & Definiciones.MiFecha(BE.FECHA_CREACION.Date) & "'," &
                                "'" & BE.IDCOLECCION & "'," &
                                "'" & BE.CODIGO_MARCA & "'," &
                                "'" & BE.IDAUDITOR & "'," &
                                "'" & BE.IDPERSONA & "'," &
                                "@usuario_creacion," &
                                "@codigo_tela," &
                                "'" & BE.ANCHO_TELA & "'," &
                                "@proveedor," &
                                "@proceso," &
                                "@empaque," &
                                "@composicion," &
                                "'" & BE.CODIGO_PATRONISTA & "'," &
                                "'" & BE.IDEMPRESA & "'," &
                                "" & IIf(BE.IDFOTO = 0, "NULL", "'" & BE.IDFOTO & "'") & ")"
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                ' Each If(x, "") turns a Nothing property into an empty string, so
                                ' missing text fields are stored as '' rather than NULL.
                                db.AddInParameter(cmd, "@codigo", DbType.String, If(BE.codigo, ""))
                                db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.descripcion, ""))
                                db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                                db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.USUARIO_CREACION, ""))
                                db.AddInParameter(cmd, "@codigo_tela", DbType.String, If(BE.CODIGO_TELA, ""))
                                db.AddInParameter(cmd, "@proveedor", DbType.String, If(BE.PROVEEDOR, ""))
                                db.AddInParameter(cmd, "@proceso", DbType.String, If(BE.PROCESO, ""))
                                db.AddInParameter(cmd, "@empaque", DbType.String, If(BE.EMPAQUE, ""))
                                db.AddInParameter(cmd, "@composicion", DbType.String, If(BE.COMPOSICION, ""))
                                Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                                ' Commits only when exactly one row was inserted; any other count
                                ' falls through to the rollback below.
                                If rowsAffected = 1 Then
                                    ocn.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Reached when any step returned a failing value. Rolling back here undoes the
                    ' audit and photo rows made earlier in the same transaction.
                    ocn.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing, so an exception in any step leaves nothing
                    ' committed; the outer Catch wraps the message once more.
                    ocn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Updates an existing order with the same audit, photo and row-count rules as Nuevo, but logs
    ''' movement type 2. It leaves codigo_estado, USUARIO_CREACION, FECHA_CREACION, IDEMPRESA and
    ''' the phase columns untouched.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As OrdenDesarrollo_BE, ByVal be_foto As foto_produccion_be) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try

                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("produccion_od", ocn)
                    End If
                    If BE.idauditoria > 0 Then
                        ' The description is logged as the audit movement text, as in Nuevo.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, BE.descripcion, ocn) = True Then
                            ' A positive IDFOTO means the order already has a photo, so that
                            ' record is updated. Otherwise a new photo is created. In both cases
                            ' BE.IDFOTO is replaced by the id the call returns.
                            If BE.IDFOTO > 0 Then
                                BE.IDFOTO = Foto_Produccion_DAO.actualizar(be_foto, ocn)
                            Else
                                BE.IDFOTO = Foto_Produccion_DAO.nuevo(be_foto, ocn)
                            End If


                            ' The same acceptance rule as in Nuevo: a positive photo id, or id 0
                            ' with no photo object. In the second case the order's idfoto is set
                            ' to NULL.
                            If BE.IDFOTO > 0 Or (BE.IDFOTO = 0 And IsNothing(be_foto)) Then

                                ' The WHERE clause matches on idod, so an idod that does not exist
                                ' updates zero rows. The row-count check then turns that into a
                                ' rollback and False.
                                sql = "UPDATE produccion_od SET codigo=@codigo," &
                                "descripcion=@descripcion," &
                                "unidades='" & BE.unidades & "'," &
                                "idauditoria='" & BE.idauditoria & "', " &
                                "idcoleccion='" & BE.IDCOLECCION & "', " &
                                "codigo_marca='" & BE.CODIGO_MARCA & "', " &
                                "codigo_auditor='" & BE.IDAUDITOR & "', " &
                                "idpersona='" & BE.IDPERSONA & "'," &
                                "codigo_tela=@codigo_tela," &
                                "ancho_tela='" & BE.ANCHO_TELA & "'," &
                                "proveedor=@proveedor," &
                                "proceso=@proceso," &
                                "empaque=@empaque," &
                                "composicion=@composicion," &
                                "codigo_patronista='" & BE.CODIGO_PATRONISTA & "'," &
                                "idfoto=" & IIf(BE.IDFOTO = 0, "NULL", "'" & BE.IDFOTO & "'") & " " &
                                "WHERE idod='" & BE.idod & "' "
                                ' Only the free-text fields are bound as parameters; the other
                                ' values are already part of the SQL text.
                                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                db.AddInParameter(cmd, "@codigo", DbType.String, If(BE.codigo, ""))
                                db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.descripcion, ""))
                                db.AddInParameter(cmd, "@codigo_tela", DbType.String, If(BE.CODIGO_TELA, ""))
                                db.AddInParameter(cmd, "@proveedor", DbType.String, If(BE.PROVEEDOR, ""))
                                db.AddInParameter(cmd, "@proceso", DbType.String, If(BE.PROCESO, ""))
                                db.AddInParameter(cmd, "@empaque", DbType.String, If(BE.EMPAQUE, ""))
                                db.AddInParameter(cmd, "@composicion", DbType.String, If(BE.COMPOSICION, ""))
                                Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                                If rowsAffected = 1 Then
                                    ocn.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ocn.Rollback()
                    Return False
                Catch ex As Exception
                    ocn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one order into a new OrdenDesarrollo_BE. If no row matches, it returns an empty entity
    ''' with idod 0, so callers can test idod to tell found from not found. FECHA_INICIO_FASE and
    ''' DIAS_FASE come from the stored columns here, while Listar_Todos derives them from other
    ''' tables.
    ''' </summary>
    Public Shared Function Obtener(ByVal idod As Integer) As OrdenDesarrollo_BE
        Dim sql As String = "SELECT idod, codigo,descripcion,unidades,codigo_estado,idauditoria,idfase,idresponsable, CODIGO_MARCA,USUARIO_CREACION,FECHA_CREACION,IDCOLECCION,CODIGO_AUDITOR,FECHA_INICIO_FASE,DIAS_FASE,IDPERSONA,IDFOTO, CODIGO_TELA,ANCHO_TELA,PROVEEDOR,COMPOSICION,PROCESO,EMPAQUE,CODIGO_PATRONISTA FROM produccion_od WHERE idod='" & idod & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd = db.GetSqlStringCommand(sql)
        Dim oBE = New OrdenDesarrollo_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If (dr.HasRows) Then
                    While (dr.Read())
                        ' Each NULL column is replaced by a default: 0 for numeric fields, "" for
                        ' text and Nothing for dates. CODIGO_MARCA, USUARIO_CREACION, PROCESO and
                        ' CODIGO_PATRONISTA default to 0 rather than "".
                        oBE.idod = IIf(IsDBNull(dr("idod")), 0, dr("idod"))
                        oBE.codigo = IIf(IsDBNull(dr("codigo")), "", dr("codigo"))
                        oBE.descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))
                        oBE.unidades = IIf(IsDBNull(dr("unidades")), 0, dr("unidades"))
                        oBE.codigo_estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        oBE.idauditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        oBE.IdFase = IIf(IsDBNull(dr("IdFase")), 0, dr("IdFase"))
                        oBE.Idresponsable = IIf(IsDBNull(dr("idresponsable")), 0, dr("idresponsable"))
                        oBE.CODIGO_MARCA = IIf(IsDBNull(dr("CODIGO_MARCA")), 0, dr("CODIGO_MARCA"))
                        oBE.USUARIO_CREACION = IIf(IsDBNull(dr("USUARIO_CREACION")), 0, dr("USUARIO_CREACION"))
                        oBE.FECHA_CREACION = IIf(IsDBNull(dr("FECHA_CREACION")), Nothing, dr("FECHA_CREACION"))
                        oBE.IDCOLECCION = IIf(IsDBNull(dr("IDCOLECCION")), 0, dr("IDCOLECCION"))
                        ' The database column CODIGO_AUDITOR is mapped to the IDAUDITOR property,
                        ' matching how Nuevo and Actualiza write it back.
                        oBE.IDAUDITOR = IIf(IsDBNull(dr("CODIGO_AUDITOR")), 0, dr("CODIGO_AUDITOR"))
                        oBE.FECHA_INICIO_FASE = IIf(IsDBNull(dr("FECHA_INICIO_FASE")), Nothing, dr("FECHA_INICIO_FASE"))
                        oBE.DIAS_FASE = IIf(IsDBNull(dr("DIAS_FASE")), 0, dr("DIAS_FASE"))
                        oBE.IDPERSONA = IIf(IsDBNull(dr("IDPERSONA")), 0, dr("IDPERSONA"))
                        oBE.IDFOTO = IIf(IsDBNull(dr("IDFOTO")), 0, dr("IDFOTO"))
                        oBE.CODIGO_TELA = IIf(IsDBNull(dr("CODIGO_TELA")), "", dr("CODIGO_TELA"))
                        oBE.ANCHO_TELA = IIf(IsDBNull(dr("ANCHO_TELA")), 0, dr("ANCHO_TELA"))
                        oBE.PROVEEDOR = IIf(IsDBNull(dr("PROVEEDOR")), "", dr("PROVEEDOR"))
                        oBE.COMPOSICION = IIf(IsDBNull(dr("COMPOSICION")), "", dr("COMPOSICION"))
                        oBE.PROCESO = IIf(IsDBNull(dr("PROCESO")), 0, dr("PROCESO"))
                        oBE.EMPAQUE = IIf(IsDBNull(dr("EMPAQUE")), "", dr("EMPAQUE"))
                        oBE.CODIGO_PATRONISTA = IIf(IsDBNull(dr("CODIGO_PATRONISTA")), 0, dr("CODIGO_PATRONISTA"))
                    End While
                    ' The query filters on idod, so the loop normally runs once; if several rows
                    ' came back, the last one would overwrite the earlier values.
                    Return oBE
                End If
            End Using
            ' Reached only when the reader had no rows.
            oBE.idod = 0
            Return oBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest idod, or 0 when the table is empty. Unlike the read inside Nuevo, this
    ''' one takes no lock, so the value can change before the caller uses it.
    ''' </summary>
    Public Shared Function Obtener_idod() As Integer
        Dim _idod As Integer
        Dim sql As String
        sql = "SELECT TOP 1 idod FROM produccion_od ORDER BY idod DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If (dr.HasRows) Then
                    While (dr.Read)
                        _idod = IIf(IsDBNull(dr("idod")), 0, dr("idod"))
                    End While
                    Return _idod
                End If
            End Using
            _idod = 0
            Return _idod
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Cancels an order by setting codigo_estado to '05' and the audit id, after logging audit
    ''' movement type 5 with a fixed text, all in one transaction. It returns False and rolls back
    ''' when the idod matches no row.
    ''' </summary>
    Public Shared Function Anula(ByVal idod As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Try
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("produccion_od", ocn)
                    End If
                    If IdAuditoria > 0 Then
                        Dim Resp As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE ORDEN DE DESARROLLO", ocn)
                        If Resp = True Then
                            sql = "UPDATE produccion_od SET idauditoria='" & IdAuditoria & "',codigo_estado='05' WHERE idod='" & idod & "'"
                            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                            If rowsAffected = 1 Then
                                ocn.Commit()
                                Return True
                            End If

                        End If
                    End If
                    ocn.Rollback()
                    Return False
                Catch ex As Exception
                    ocn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets the current phase, responsible person and phase start date on the order after logging
    ''' audit movement type 2. Resp starts as False and becomes True only after a single-row update
    ''' commits. No row is added to PRODUCCION_OD_FASES_MOVIMIENTO here, so the FECHA_INICIO_FASE
    ''' that Listar_Todos derives from that table does not reflect this change.
    ''' </summary>
    Public Shared Function Actualizar_Fase(ByVal IdOd As Integer, ByVal IdAuditoria As Integer, ByVal IdFase As Integer, ByVal idresponsable As Integer, ByVal fecha_inicio As Date) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Resp As Boolean
        Try
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("produccion_od", ocn)
                    End If
                    If IdAuditoria > 0 Then
                        Dim Resp1 As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "ACTUALIZAR FASE", ocn)
                        Dim sql As String
                        If Resp1 = True Then
                            ' fecha_inicio is reduced to its date part before it is formatted, so
                            ' any time of day is dropped.
                            sql = "UPDATE produccion_od SET idauditoria='" & IdAuditoria & "',idfase='" & IdFase & "', " &
                            "idresponsable='" & idresponsable & "', " &
                            "fecha_inicio_fase='" & Definiciones.MiFecha(fecha_inicio.Date) & "' " &
                            "WHERE idod='" & IdOd & "'"
                            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                            ' An unknown IdOd updates zero rows, which leads to a rollback and
                            ' Resp False.
                            If rowsAffected = 1 Then
                                ocn.Commit()
                                Resp = True
                            Else
                                ocn.Rollback()
                                Resp = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ocn.Rollback()
                    Resp = False
                    ' Setting Resp here has no effect on the caller, because the exception is
                    ' rethrown.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resp
    End Function


    ''' <summary>
    ''' Replaces an order's whole recipe in one transaction. It first writes idauditoria to the
    ''' order, which also confirms that the order exists; then it deletes every PRODUCCION_OD_RECETA
    ''' row for that idod and inserts BE.detalles again as one batch. If BE.detalles is Nothing, the
    ''' For Each throws and the Catch rolls back the delete.
    ''' </summary>
    Public Shared Function Actualiza_receta(ByVal BE As OrdenDesarrollo_BE) As Boolean
        Dim comando, comando1 As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim Correcto As Integer = 0
        Dim sql1 As String
        Dim sql As String
        Try
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("PRODUCCION_OD", ocn)
                    End If
                    If BE.idauditoria > 0 Then
                        Dim Resp As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "ACTUALIZAR RECETA", ocn)
                        If Resp = True Then
                            sql = "UPDATE PRODUCCION_OD SET idauditoria='" & BE.idauditoria & "' " &
                            "WHERE idod='" & BE.idod & "'"
                            comando = db.GetSqlStringCommand(sql)
                            comando.CommandTimeout = 100000000
                            Dim rowsAffected As Integer = db.ExecuteNonQuery(comando, ocn)
                            ' Continues only when exactly one order row was updated; otherwise it
                            ' falls to the rollback.
                            If rowsAffected = 1 Then
                                sql = ""
                                comando.Dispose()


                                sql = "DELETE FROM PRODUCCION_OD_RECETA WHERE idod='" & BE.idod & "'"
                                comando = db.GetSqlStringCommand(sql)
                                comando.CommandTimeout = 100000000
                                ' The number of deleted rows is not checked, because an order may
                                ' have had no recipe lines.
                                db.ExecuteNonQuery(comando, ocn)
                                sql1 = ""
                                Dim parametros As New List(Of SqlParameter)
                                ' Correcto numbers the detail lines so each INSERT gets its own
                                ' parameter names. Example: three lines produce @cp1, @de1, @um1
                                ' up to @cp3, @de3, @um3 (nine parameters in one batch), and
                                ' Correcto ends at 3.
                                For Each detalle In BE.detalles
                                    Correcto += 1
                                    ' The product code, description and unit are bound as
                                    ' parameters. Quantity, unit cost and category are written as
                                    ' quoted literals and take the string form that VB gives them.
                                    sql1 = sql1 & "INSERT INTO PRODUCCION_OD_RECETA (idod,codigo_producto,descripcion,cantidad,codigo_unimed,costo_unitario,idcategoria) VALUES ('" & BE.idod & "',@cp" & Correcto & ",@de" & Correcto & ",'" & detalle.cantidad & "',@um" & Correcto & ",'" & detalle.costo_unitario & "','" & detalle.idcategoria & "'); "
                                    parametros.Add(New SqlParameter("@cp" & Correcto, If(detalle.codigo_producto, "")))
                                    parametros.Add(New SqlParameter("@de" & Correcto, If(detalle.descripcion, "")))
                                    parametros.Add(New SqlParameter("@um" & Correcto, If(detalle.unimed, "")))
                                Next
                                ' An empty detail list commits right after the delete, which
                                ' leaves the order with no recipe lines.
                                If Correcto = 0 Then
                                    ocn.Commit()
                                    Return True
                                End If
                                comando1 = db.GetSqlStringCommand(sql1)
                                comando1.CommandTimeout = 100000000
                                comando1.Parameters.AddRange(parametros.ToArray())
                                rowsAffected = db.ExecuteNonQuery(comando1, ocn)
                                ' ExecuteNonQuery returns the total rows affected across the
                                ' batch. Each INSERT adds one row, so the total must equal the
                                ' line count; for example, three lines must report 3 before the
                                ' commit.
                                If rowsAffected = Correcto Then
                                    ocn.Commit()
                                    Return True
                                End If
                            End If
                        End If
                        ' Reached when the order update or the audit movement failed, or when the
                        ' inserted count did not match, so the delete is undone.
                        ocn.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ocn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists an order's recipe lines sorted by idreceta. descripcion comes from the products table,
    ''' not the stored column. NULL quantities, units, costs and categories become 0, and
    ''' costo_total is quantity times unit cost; for example, 2.5 × 4 gives 10. NOLOCK reads without
    ''' waiting for writers' locks.
    ''' </summary>
    Public Shared Function Listar_Todos_receta(ByVal idod As Integer) As DataTable
        Dim sql As String
        sql = "SELECT  a.idod,a.idreceta,a.codigo_producto,descripcion=(d.producto),cantidad=isnull(a.cantidad,0),codigo_unimed=isnull(a.codigo_unimed,0) ,costo_unitario=isnull(a.costo_unitario,0),idcategoria=isnull(a.idcategoria,0) ,b.categoria,c.unidad_medida,costo_total=(isnull(a.cantidad,0)*isnull(a.costo_unitario,0)) FROM  produccion_od_receta a WITH (NOLOCK) LEFT JOIN familia_categorias b ON a.idcategoria=b.idcategoria LEFT JOIN m_unidadmedida c ON a.codigo_unimed=c.codigo_unimed LEFT JOIN productos d ON a.codigo_producto=d.codigo_producto WHERE a.idod=" & idod & "ORDER BY idreceta"
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ObjCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Works in two modes chosen by Actualiza, after logging audit movement type 2. When Actualiza
    ''' is 1, it rewrites the phase movement row identified by IdOd and Iditem and does not touch
    ''' the order row or idresponsable. With any other value, it sets the order's current phase,
    ''' responsible person and start date, and then appends a new movement row. Each statement must
    ''' affect exactly one row before the commit.
    ''' </summary>
    Public Shared Function Actualizar_dias_Fase(ByVal IdOd As Integer, ByVal IdAuditoria As Integer, ByVal IdFase As Integer, ByVal idresponsable As Integer, ByVal idfase_anterior As Integer, ByVal fecha_inicio As Date, ByVal Actualiza As Integer, ByVal Iditem As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Try
            Using dbconex = db.CreateConnection
                dbconex.Open()
                Dim ocn As DbTransaction = dbconex.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("PRODUCCION_OD", ocn)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "ACTUALIZAR FASE", ocn) = True Then
                            If Actualiza = 1 Then
                                ' This branch changes the movement history only, so an audit id
                                ' created just above is not written back to PRODUCCION_OD.
                                sql = "UPDATE PRODUCCION_OD_FASES_MOVIMIENTO SET fecha='" & Definiciones.MiFecha(fecha_inicio.Date) & "' " & ",idfase= " & IdFase & ",idfase_anterior= " & idfase_anterior & " where idod=" & IdOd & " and iditem= " & Iditem & ""
                                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                                If rowsAffected = 1 Then
                                    ocn.Commit()
                                    Return True
                                End If
                            Else
                                ' Both statements in this branch run in the same transaction, so
                                ' the order row is never left updated without its matching
                                ' movement row.
                                sql = "UPDATE PRODUCCION_OD SET idauditoria='" & IdAuditoria & "'" &
                                    ",idfase='" & IdFase & "'," &
                                    " fecha_inicio_fase='" & Definiciones.MiFecha(fecha_inicio.Date) & "'," &
                                    " idresponsable='" & idresponsable & "' "
                                sql = sql + "WHERE idod='" & IdOd & "'"
                                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ocn)
                                If rowsAffected = 1 Then
                                    sql = ""
                                    cmd.Dispose()
                                    ' The new movement records the previous phase next to the new
                                    ' one. Its fecha becomes the latest FECHA_INICIO_FASE that
                                    ' Listar_Todos reports for the order.
                                    sql = "INSERT INTO PRODUCCION_OD_FASES_MOVIMIENTO (idod,fecha,idfase,idfase_anterior) VALUES (" & IdOd & ",'" & Definiciones.MiFecha(fecha_inicio.Date) & "'," & IdFase & ", " & idfase_anterior & ")"
                                    cmd = db.GetSqlStringCommand(sql)
                                    cmd.CommandTimeout = 100000000
                                    rowsAffected = db.ExecuteNonQuery(cmd, ocn)
                                    If rowsAffected = 1 Then
                                        ocn.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ocn.Rollback()
                    Return False
                Catch ex As Exception
                    ocn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same sum as the unidades column in Listar_Todos, giving 0 when the order has no
    ''' PRODUCCION_OD_TALLA_COLOR rows. The scalar is converted implicitly to Integer on return.
    ''' </summary>
    Public Shared Function Obtener_Cantidad_Desarrollo(ByVal idod As Integer) As Integer
        Dim sql As String
        sql = "select isnull(SUM(CANTIDAD),0) as  cantidad from PRODUCCION_OD_TALLA_COLOR where IDOD=" & idod & ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            Return db.ExecuteScalar(ObjCmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function listar_reporte_od(idempresa As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        cmd = db.GetStoredProcCommand("USP_CONSULTA_CUADRO_OD")
        Dim dt As New DataTable
        Try
            Dim col As New DataColumn
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every collection, whatever its state, sorted by name.
    ''' </summary>
    Public Shared Function Listar_Colecciones() As DataTable
        Dim sql As String = "SELECT IDCOLECCION,COLECCION,CODIGO_ESTADO,ABREVIADO FROM M_COLECCIONES with (nolock) ORDER BY COLECCION"
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ObjCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the production templates for one company and brand. A NULL codigo_estado counts as
    ''' '01', so templates with no state are included. The company code is formatted to two digits;
    ''' for example, 3 becomes '03'.
    ''' </summary>
    Public Shared Function Listar_Plantillas_Produccion(ByVal codigo_empresa As Integer, ByVal marca As Integer) As DataTable
        Dim sql = "SELECT codigo_empresa,codigo_plantilla,glosa,codigo_marca FROM PRODUCCION_PLANTILLA_CABECERA WHERE ISNULL(codigo_estado,'01')='01' and CODIGO_EMPRESA='" & Format(codigo_empresa, "00") & "' and CODIGO_MARCA=" & marca & "ORDER BY glosa asc  "
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ObjCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a template's products with the same column names as Listar_Todos_receta, apart from
    ''' idod and idreceta, plus codigo_plantilla. Category and unit come from the product record,
    ''' quantity is fixed at 1.0 and both costs start at 0.0.
    ''' </summary>
    Public Shared Function Listar_Detalle_Plantilla(ByVal codigo_plantilla As Integer) As DataTable
        Dim sql As String = "SELECT  codigo_plantilla,a.codigo_producto,d.producto as descripcion,d.idcategoria,b.categoria, d.codigo_unimed,c.unidad_medida,1.0 as cantidad,0.0 as costo_unitario,0.0 as costo_total FROM  PRODUCCION_PLANTILLA_DETALLE a WITH (NOLOCK) LEFT JOIN productos d WITH (NOLOCK)  ON a.codigo_producto=d.codigo_producto LEFT JOIN familia_categorias b WITH (NOLOCK)  ON d.idcategoria=b.idcategoria LEFT JOIN m_unidadmedida c WITH (NOLOCK)  ON d.codigo_unimed=c.codigo_unimed WHERE codigo_plantilla=" & codigo_plantilla
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(ObjCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored codigo when an order already uses that code, and Nothing when
    ''' ExecuteScalar finds no row. A Nothing argument is searched as "".
    ''' </summary>
    Public Shared Function Validar_Codigo_Idod(ByVal codigo As String) As String
        Dim sql As String = "SELECT codigo FROM produccion_od WHERE codigo=@codigo"
        Dim db As New SqlDatabase(General.Conexion)
        Dim ObjCmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ObjCmd.CommandTimeout = 100000000
            db.AddInParameter(ObjCmd, "@codigo", DbType.String, If(codigo, ""))
            Dim coidod As String = db.ExecuteScalar(ObjCmd)
            Return coidod
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
