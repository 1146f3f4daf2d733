' Reads and writes production phases in ProduccionFases, the responsible links in
' ProduccionFasesResponsables, and the phase movements recorded per order in
' PRODUCCION_OD_FASES_MOVIMIENTO, all through the Enterprise Library SqlDatabase. Each method
' builds its own SqlDatabase from BusinessEntities.General.Conexion, so calls share no state.
' Nuevo and Actualiza follow the same sequence inside one transaction: they get or create the
' audit id through Auditoria_DAO, log an audit movement, write the phase row and then write its
' responsibles; a step that reports failure rolls everything back and the method returns False.
' Read methods return DataTables, or fill entities and replace nulls with defaults. Every catch
' rethrows a new Exception carrying only the original message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Public Class Fases_DAO

#Region "Fases"


    ''' <summary>
    ''' Returns every phase ordered by Orden; the single SELECT fills table 0 of the DataSet.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT IdFase,fase,Flag_Desarrollo,Flag_produccion,Codigo_Estado,IdAuditoria,Orden " & _
                     "from ProduccionFases ORDER BY orden"

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)

        Catch ex As Exception
            ' Only the message survives; the original exception type, inner exception and stack
            ' trace are dropped, so callers can catch only Exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a phase and its responsibles in one transaction. It returns True after commit,
    ''' returns False after a rollback when a step reports failure, and throws after a rollback on
    ''' any exception. The new id is the current maximum IdFase plus one, so existing ids 1, 2 and 7
    ''' give 8.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Fases_BE) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim dbCommand, dbCommand1 As System.Data.Common.DbCommand

        Dim str_Comando, str_coman As String

        Dim detalleODBE As New BusinessEntities.Fases_BE.DetalleBE
        Dim correlativo As Integer = 0

        Dim id_fase As Integer
        Try

            ' The connection is opened by hand so the audit calls and every command below run on
            ' the same transaction tr; the Using closes it even when a Return leaves from inside.
            Using cn As IDbConnection = db.CreateConnection
                cn.Open()
                Dim tr As System.Data.Common.DbTransaction
                tr = CType(cn.BeginTransaction(), System.Data.Common.DbTransaction)

                Try

                    ' An IdAuditoria of 0 means the entity has no audit record yet, so one is
                    ' created for "ProduccionFases" inside tr. The new id is written back into BE,
                    ' so the caller's object keeps it even if the transaction is rolled back
                    ' later.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = TelviZo.DataAccess.Auditoria_DAO.Nuevo("ProduccionFases", tr)
                    End If
                    ' A non-positive audit id counts as failure and falls through to the rollback
                    ' at the end.
                    If BE.IdAuditoria > 0 Then
                        ' Nuevo passes movement code 1 where Actualiza passes 2; only a True
                        ' result lets the insert go ahead.
                        If TelviZo.DataAccess.Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Fase, tr) = True Then

                            'verificar correlativo interno
                            str_Comando = "SELECT TOP 1 IdFase FROM ProduccionFases WITH (UPDLOCK, HOLDLOCK) ORDER BY IdFase DESC"
                            ' UPDLOCK with HOLDLOCK in the query above keeps the read locked until
                            ' tr ends, so a concurrent Nuevo waits instead of reading the same
                            ' maximum and computing the same id.
                            dbCommand = db.GetSqlStringCommand(str_Comando)
                            dbCommand.CommandTimeout = 100000000
                            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand, tr)
                                If dr.HasRows = True Then
                                    ' TOP 1 yields at most one row, so the loop runs once; a
                                    ' highest IdFase of 41 gives id_fase 42.
                                    Do While dr.Read
                                        id_fase = dr("idfase") + 1
                                    Loop
                                Else
                                    ' An empty table starts the numbering at 1.
                                    id_fase = 1
                                End If
                                ' The reader is closed before the next command runs, because an
                                ' open reader would block further commands on this connection.
                                dr.Close()
                            End Using
                            str_Comando = ""
                            dbCommand.Dispose()


                            ' id_fase, IdAuditoria and orden are concatenated into the text as
                            ' quoted literals that SQL Server converts to the column types, while
                            ' the four text fields go in as parameters.
                            str_Comando = "INSERT INTO ProduccionFases (IdFase, Fase,Flag_Desarrollo,Flag_Produccion,codigo_estado,idauditoria, Orden) VALUES ('" & id_fase & "',@Fase,@Flag_Desarrollo,@Flag_Produccion,@Codigo_Estado,'" & BE.IdAuditoria & "','" & BE.orden & "')"

                            dbCommand = db.GetSqlStringCommand(str_Comando)
                            ' If(x, "") sends an empty string when a property is Nothing, so this
                            ' method never writes NULL into these four columns.
                            db.AddInParameter(dbCommand, "@Fase", DbType.String, If(BE.Fase, ""))
                            db.AddInParameter(dbCommand, "@Flag_Desarrollo", DbType.String, If(BE.Flag_Desarrollo, ""))
                            db.AddInParameter(dbCommand, "@Flag_Produccion", DbType.String, If(BE.Flag_Produccion, ""))
                            db.AddInParameter(dbCommand, "@Codigo_Estado", DbType.String, If(BE.Codigo_Estado, ""))
                            dbCommand.CommandTimeout = 100000000

                            ' The insert must affect exactly one row; any other count leads to the
                            ' rollback.
                            If db.ExecuteNonQuery(dbCommand, tr) = 1 Then
                                correlativo = 0
                                str_coman = ""


                                ' One INSERT per detail is appended to a single batch and
                                ' correlativo counts them; duplicate responsibles are inserted as
                                ' given. If BE.detalles is Nothing, For Each throws and the catch
                                ' rolls back.
                                For Each detalleODBE In BE.detalles
                                    correlativo = correlativo + 1
                                    str_coman = str_coman & "insert into ProduccionFasesResponsables (idfase,idresponsable) values('" & id_fase & "','" & detalleODBE.idresponsable & "')"


                                Next
                                ' dbCommand1 is created only when there is at least one detail,
                                ' which is why the test below checks correlativo = 0 first and
                                ' never executes an unassigned command.
                                If correlativo > 0 Then
                                    dbCommand1 = db.GetSqlStringCommand(str_coman)
                                    dbCommand1.CommandTimeout = 100000000
                                End If

                                ' For a batch, ExecuteNonQuery returns the rows affected by all of
                                ' its statements together, so three details must report 3; a
                                ' mismatch rolls back the phase and the audit rows too.
                                If correlativo = 0 OrElse db.ExecuteNonQuery(dbCommand1, tr) = correlativo Then


                                    tr.Commit()
                                    Return True
                                End If
                            End If

                        End If

                    End If


                    ' Reached whenever a check above failed; the audit rows were written on tr, so
                    ' they are undone as well.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The outer catch also covers failures to open the connection or begin the
            ' transaction.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one phase by id. Null columns become defaults: 0 for numbers, "" for the name, "N" for
    ''' the flags and "01" for the state. When no row matches, a new entity with IdFase 0 is
    ''' returned instead of Nothing, so callers test IdFase.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdFase As Integer) As BusinessEntities.Fases_BE

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT IdFase,Fase,Flag_Desarrollo,Flag_Produccion,codigo_estado,idauditoria,orden FROM ProduccionFases WHERE IdFase='" & IdFase & "' "

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Dim _Fases_BE As New BusinessEntities.Fases_BE

        Try
            _dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(_dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object, which late binding
                        ' converts to the property type; reading the column twice does no harm
                        ' here.
                        _Fases_BE.IdFase = IIf(IsDBNull(dr("IdFase")), 0, dr("Idfase"))
                        _Fases_BE.Fase = IIf(IsDBNull(dr("fase")), "", dr("fase"))
                        _Fases_BE.Flag_Desarrollo = IIf(IsDBNull(dr("Flag_Desarrollo")), "N", dr("Flag_Desarrollo"))
                        _Fases_BE.Flag_Produccion = IIf(IsDBNull(dr("Flag_Produccion")), "N", dr("Flag_Produccion"))
                        _Fases_BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        _Fases_BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        _Fases_BE.orden = IIf(IsDBNull(dr("Orden")), 0, dr("Orden"))

                    End While
                    Return _Fases_BE
                End If
            End Using

            ' IdFase 0 is the not-found marker the caller checks.
            _Fases_BE.IdFase = 0
            Return _Fases_BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates a phase with the same audit sequence as Nuevo, using movement code 2, and then
    ''' replaces the responsible list as a whole. Old responsibles {3,5} and new {5,9} cause both
    ''' old rows to be deleted and two rows to be inserted, leaving {5,9}.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Fases_BE) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim correlativo As Integer = 0
        Dim detalleODBE As New BusinessEntities.Fases_BE.DetalleBE
        Dim dbCommand, dbCommand1 As System.Data.Common.DbCommand
        Dim str_Comando, str_coman As String

        Try


            Using cn As System.Data.Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As System.Data.Common.DbTransaction
                ' cn is typed DbConnection here, so BeginTransaction already returns a
                ' DbTransaction and no CType is needed, unlike in Nuevo.
                tr = cn.BeginTransaction

                Try

                    ' As in Nuevo, a missing audit id is created inside tr and stored back into
                    ' BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = TelviZo.DataAccess.Auditoria_DAO.Nuevo("ProduccionFases", tr)
                    End If

                    If BE.IdAuditoria > 0 Then
                        If TelviZo.DataAccess.Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Fase, tr) = True Then

                            str_Comando = "UPDATE ProduccionFases SET fase=@Fase,Flag_Desarrollo=@Flag_Desarrollo,Flag_Produccion=@Flag_Produccion,idauditoria='" & BE.IdAuditoria & "',codigo_estado=@Codigo_Estado,Orden='" & BE.orden & "' " & _
                                   "WHERE IdFase='" & BE.IdFase & "' "

                            dbCommand = db.GetSqlStringCommand(str_Comando)
                            db.AddInParameter(dbCommand, "@Fase", DbType.String, If(BE.Fase, ""))
                            db.AddInParameter(dbCommand, "@Flag_Desarrollo", DbType.String, If(BE.Flag_Desarrollo, ""))
                            db.AddInParameter(dbCommand, "@Flag_Produccion", DbType.String, If(BE.Flag_Produccion, ""))
                            db.AddInParameter(dbCommand, "@Codigo_Estado", DbType.String, If(BE.Codigo_Estado, ""))
                            dbCommand.CommandTimeout = 100000000

                            ' An IdFase that matches no row updates 0 rows and leads to the
                            ' rollback.
                            If db.ExecuteNonQuery(dbCommand, tr) = 1 Then
                                'GRABAR DETALLE DE LA FASE


                                str_coman = "Delete from Produccionfasesresponsables where idfase='" & BE.IdFase & "'"

                                dbCommand1 = db.GetSqlStringCommand(str_coman)
                                dbCommand1.CommandTimeout = 100000000
                                ' The delete count is not checked, so a phase that had no
                                ' responsibles deletes 0 rows and still continues.
                                db.ExecuteNonQuery(dbCommand1, tr)
                                dbCommand1.Dispose()

                                correlativo = 0
                                str_coman = ""
                                For Each detalleODBE In BE.detalles
                                    correlativo = correlativo + 1
                                    str_coman = str_coman & "insert into ProduccionFasesResponsables (idfase,idresponsable) values('" & BE.IdFase & "','" & detalleODBE.idresponsable & "')"


                                Next
                                If correlativo > 0 Then
                                    dbCommand1 = db.GetSqlStringCommand(str_coman)
                                    dbCommand1.CommandTimeout = 100000000
                                End If

                                ' With an empty list the commit leaves the phase with no
                                ' responsibles at all.
                                If correlativo = 0 OrElse db.ExecuteNonQuery(dbCommand1, tr) = correlativo Then
                                    tr.Commit()
                                    Return True
                                End If

                            End If

                        End If

                    End If


                    ' Any failed check ends here, and the update and audit movement are undone
                    ' along with the rest.
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Eliminar(ByVal IdFase As BusinessEntities.Fases_BE) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim _comando As String

        Try
            Using cn As IDbConnection = db.CreateConnection

                cn.Open()

                Dim _tran As System.Data.Common.DbTransaction


                _tran = cn.BeginTransaction

                _dbCommand = db.GetSqlStringCommand(_comando)

                _dbCommand.CommandTimeout = 100000000


                ' The commit happens only when exactly one row is affected; otherwise the
                ' transaction is never committed and ends when the Using disposes the connection.
                If db.ExecuteNonQuery(_dbCommand, _tran) = 1 Then
                    _tran.Commit()
                End If

            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' True is returned whenever no exception escapes, whatever the row count was.
        Return True

    End Function

    ''' <summary>
    ''' Lists active phases, treating a NULL codigo_estado as '01', with a label built from
    ''' dbo.FormatNum(orden,'00'), " - " and the name. A flag of "S" filters on flag_desarrollo='S',
    ''' "N" filters on flag_produccion='S', and any other value adds no filter. An orden of 3 with
    ''' flag "N" keeps active production phases whose orden is above 3.
    ''' </summary>
    Public Shared Function Listar_CB(ByVal orden As Integer, Optional ByVal flag As String = "") _
        As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT idfase,fase=(dbo.FormatNum(orden,'00') + ' - ' + Fase),orden from ProduccionFases WHERE ISNULL(codigo_estado,'01')='01' "

        If flag = "S" Then
            str_Comando = str_Comando & "and flag_desarrollo='S' "
        ElseIf flag = "N" Then
            str_Comando = str_Comando & "and flag_produccion='S' "
        Else

        End If

        'condicion para agregar el orden
        If orden > 0 Then
            ' Each fragment ends with a space so the appended clauses and the ORDER BY stay
            ' separated.
            str_Comando = str_Comando & " and orden> " & orden & " "
        End If
        str_Comando = str_Comando & "ORDER BY orden"


        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the responsibles linked to a phase, with names from FASE_RESPONSABLE. The left join
    ''' keeps ids that have no name row, with responsable NULL, and SQL Server sorts those first in
    ''' ascending order.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal idfase As Integer) As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT a.idresponsable,b.responsable from Produccionfasesresponsables a left join FASE_RESPONSABLE b on a.idresponsable=b.idresponsable " & _
                     "WHERE a.idfase='" & idfase & "' order by b.responsable"

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#Region "DATA FASES SEGUIMIENTO "

    ''' <summary>
    ''' Returns the orden of a phase, or 0 when the id is absent or the column is NULL.
    ''' </summary>
    Public Shared Function Obtener_orden(ByVal idfase As Integer) As Integer
        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT TOP 1 orden " & _
                      "FROM ProduccionFases " & _
                      "WHERE idfase='" & idfase & "'"


        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Dim orden As Integer

        Try
            _dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(_dbCommand)
                If dr.HasRows Then
                    While dr.Read

                        orden = IIf(IsDBNull(dr("orden")), 0, dr("orden"))
                    End While
                    Return orden
                End If
            End Using

            orden = 0

            Return orden

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns idfase, fase and orden for exactly the id passed, the same query as
    ''' Obtener_Fases_editar; the table is empty when the id does not exist.
    ''' </summary>
    Public Shared Function Obtener_Fase_Anterior(ByVal idfase As Integer) As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT idfase,fase,orden " &
        "FROM ProduccionFases WHERE idfase=" & idfase & ""

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)
        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' COUNT(column) skips NULLs, so the result counts the order's rows that have a
    ''' FECHA_INICIO_FASE, and 0 means none has one.
    ''' </summary>
    Public Shared Function obtener_fecha_inicio(ByVal idod As Integer) As Integer

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String
        Dim conteo As Integer


        str_Comando = "SELECT COUNT(FECHA_INICIO_FASE) FROM produccion_od WHERE idod=" & idod & ""
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Try
            _dbCommand.CommandTimeout = 100000000
            conteo = db.ExecuteScalar(_dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return conteo


    End Function

    ''' <summary>
    ''' Builds the phase timeline of an order. For each movement, fecha_operacion is the earliest
    ''' movement of the same order on or after it in a different phase, or GETDATE() if there is
    ''' none, and dias_fase is the DATEDIFF in days between the two. Phases entered on days 1, 5 and
    ''' 12 give 4, 7, and the days elapsed so far for the last one. Consecutive movements in the
    ''' same phase both measure up to the next different phase. Here orden is the ROW_NUMBER by
    ''' fecha, not ProduccionFases.orden.
    ''' </summary>
    Public Shared Function Obtener_Seguimiento_Fases(ByVal idod As Integer) As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "select  b.idfase,iditem,fase=(dbo.FormatNum(b.orden,'00') + ' - ' + b.Fase),DATEDIFF(day,fecha,fecha_operacion) as dias_fase," & _
                      "fecha_inicio=(fecha),OBS,ROW_NUMBER() OVER(ORDER BY fecha asc ) AS orden from " & _
                      "(select *,fecha_operacion=isnull((select top 1 FECHA from PRODUCCION_OD_FASES_MOVIMIENTO where fecha>=f.FECHA and IDOD=f.IDOD and IDFASE<>f.idfase order by FECHA asc),GETDATE()) " & _
                      " from PRODUCCION_OD_FASES_MOVIMIENTO f  where idod = " & idod & _
                      " ) as ddd  left join ProduccionFases b " & _
                      "on ddd.idfase=b.IdFase  order by fecha asc "


        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)
        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns idfase, fase and orden of one phase, or an empty table when the id is unknown.
    ''' </summary>
    Public Shared Function Obtener_Fases_editar(ByVal idfase As Integer) As DataTable

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT idfase,fase,orden " & _
                     "FROM ProduccionFases WHERE idfase=" & idfase & ""


        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)
        Try
            _dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(_dbCommand)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one movement by iditem, turning nulls into 0 or "". When no row matches it returns an
    ''' entity with idfase 0; when several match, the last row read wins.
    ''' </summary>
    Public Shared Function Obtener_Fases_Movimientos(ByVal Id_Registro As Integer) As BusinessEntities.Fases_BE.Fases_Movimientos

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        str_Comando = "SELECT idfase,idfase_anterior,obs,fecha " & _
                    "FROM PRODUCCION_OD_FASES_MOVIMIENTO WHERE iditem='" & Id_Registro & "' "

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)

        Dim _Fases_BE_Movimientos_BE As New BusinessEntities.Fases_BE.Fases_Movimientos

        Try
            _dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(_dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        _Fases_BE_Movimientos_BE.idfase = IIf(IsDBNull(dr("IdFase")), 0, dr("Idfase"))
                        _Fases_BE_Movimientos_BE.idfase_anterior = IIf(IsDBNull(dr("idfase_anterior")), 0, dr("idfase_anterior"))
                        _Fases_BE_Movimientos_BE.fecha = IIf(IsDBNull(dr("fecha")), "", dr("fecha"))
                        _Fases_BE_Movimientos_BE.obs = IIf(IsDBNull(dr("obs")), "", dr("obs"))

                    End While
                    Return _Fases_BE_Movimientos_BE
                End If
            End Using

            _Fases_BE_Movimientos_BE.idfase = 0
            Return _Fases_BE_Movimientos_BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' ExecuteScalar returns Nothing when no row matches, so the result is either "S" or Nothing,
    ''' and callers should compare it with "S".
    ''' </summary>
    Public Shared Function Obtener_Reproceso_Fase(ByVal idfase As Integer) As String

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        Dim reproceso_fase As String


        str_Comando = "SELECT reproceso FROM produccionfases WHERE idfase=" & idfase & " " & _
                      " and reproceso= 'S' "

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)
        Try
            _dbCommand.CommandTimeout = 100000000
            reproceso_fase = db.ExecuteScalar(_dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return reproceso_fase

    End Function

    ''' <summary>
    ''' Returns the highest IDFASE among the order's movements, which is not necessarily the most
    ''' recent by date. With no movements the scalar is Nothing, and CInt of a Nothing string gives
    ''' 0.
    ''' </summary>
    Public Shared Function Obtener_ultimo_idfase_Seguimiento(ByVal idod As Integer) As Integer

        Dim _dbCommand As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        Dim str_Comando As String

        Dim id As String

        str_Comando = " select  top 1 IDFASE from PRODUCCION_OD_FASES_MOVIMIENTO where IDOD=" & idod & " order by IDFASE desc "

        db = New SqlDatabase(BusinessEntities.General.Conexion)
        _dbCommand = db.GetSqlStringCommand(str_Comando)
        Try
            _dbCommand.CommandTimeout = 100000000
            id = db.ExecuteScalar(_dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return CInt(id)

    End Function


#End Region


#End Region

End Class
