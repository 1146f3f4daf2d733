' Reads and writes reservations: a header in separaciones_cabecera with lines in
' separaciones_detalle, plus the dispatch rows (separaciones_despacho) and return rows
' (separaciones_devolucion) recorded against them. Every method builds its own SqlDatabase from
' General.Conexion. The writers open a connection, start a transaction and run batched SQL on it,
' binding product codes as @c1, @c2, … parameters, and check the affected-row count before
' committing. actualizaMovimiento and devolucion insert dispatch or return rows. They then read
' totalAtencionPorID and traerSeparacionPorID inside the same transaction and pass the result to
' cambiaEstadoSP, which moves the header to '10' or '32'. The read methods return DataTables whose
' disponible and pending columns net stock against reserved, returned and dispatched quantities,
' leaving out rows whose header or kardex has state '05'.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
''' <summary>
''' Holds no fields, so calls share nothing but the database, and each call opens its own
''' connections.
''' </summary>
Public Class Separaciones_DAO
    ''' <summary>
    ''' Creates a header and its lines and returns the new id. Past the id query, the return is the
    ''' computed id on every path, including the paths that roll back on a row-count mismatch, so
    ''' the id alone does not show that the rows were saved. When the audit id is not above 0 or the
    ''' audit movement is not recorded, nothing is inserted and 0 is returned. SQL failures roll
    ''' back and rethrow.
    ''' </summary>
    Public Function nuevo(ByVal BE As Separaciones_BE) As Integer
        Dim regs As Integer
        Dim instruccion As String = ""
        Dim cmd As System.Data.Common.DbCommand
        Dim instruccion2 As String = ""
        Dim guardado As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim iddevolucion As Integer
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()

                ' The audit header, audit movement, id read, header insert and line batch all run
                ' on this transaction, so they commit or roll back together.
                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()

                Try

                    ' When IDAUDITORIA equals Nothing, an audit header is created inside the same
                    ' transaction and its id is stored back on BE before the check below.
                    If BE.IDAUDITORIA = Nothing Then
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("separaciones_cabecera", trans)
                    End If

                    If BE.IDAUDITORIA > 0 Then

                        ' Left caps the audit text at 100 characters, and a Nothing glosa gives an
                        ' empty string there. The header insert runs only when this movement is
                        ' recorded.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, AccionDB.Insert, Left(BE.GLOSA, 100), trans) Then
                            ' The next id is the highest existing id plus one. If the highest is
                            ' 1042, the new id is 1043. An empty table starts at 1000. TOP 1 means
                            ' the loop reads only one row. The read holds its lock until the
                            ' transaction ends, so a second user waits and cannot take the same id.
                            instruccion = "SELECT TOP 1  idseparacion FROM separaciones_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idseparacion  DESC"

                            cmd = db.GetSqlStringCommand(instruccion)
                            cmd.CommandTimeout = 100000000
                            Using res As Common.DbDataReader = db.ExecuteReader(cmd, trans)
                                If res.HasRows Then
                                    Do While res.Read
                                        iddevolucion = res("idseparacion") + 1
                                    Loop
                                Else
                                    iddevolucion = 1000
                                End If
                            End Using
                            cmd.Dispose()

                            ' New headers always start with codigo_estado '01'. cambiaEstadoSP
                            ' later sets '32' or '10', and traerDetalleSeparacionesPorResponsable
                            ' lists only headers in '01' or '32'.
                            instruccion = "insert into SEPARACIONES_CABECERA (idseparacion,fecha,idalmacen,glosa,idempresa,codigo_estado,idauditoria,responsable) " & _
                            " values(@1,@2,@3,@4,@5,@6,@7,@8)"
                            cmd = db.GetSqlStringCommand(instruccion)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = iddevolucion
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            ' Only the first eight characters of the MiFecha text are stored in
                            ' fecha.
                            cmd.Parameters("@2").Value = Left(Definiciones.MiFecha(BE.FECHA), 8)
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                            cmd.Parameters("@3").Value = BE.IDALMACEN
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            ' VB's = treats Nothing and "" as equal, so either glosa is stored as
                            ' a single space.
                            cmd.Parameters("@4").Value = If(BE.GLOSA = Nothing, " ", BE.GLOSA)
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                            ' The company comes from the idempresa app setting, not from BE. The
                            ' read methods filter on the same setting, so a reservation saved
                            ' under one setting is invisible under another.
                            cmd.Parameters("@5").Value = ConfigurationManager.AppSettings("idempresa")
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = "01"
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.Int))
                            cmd.Parameters("@7").Value = BE.IDAUDITORIA
                            cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                            cmd.Parameters("@8").Value = BE.Responsable

                            If db.ExecuteNonQuery(cmd, trans) = 1 Then

                                instruccion2 = ""
                                Dim parametros As New List(Of SqlParameter)
                                ' All lines go in one batch. Each line adds an insert whose
                                ' product code is bound as @c1, @c2, … in loop order, while the
                                ' new id and the quantity's text are written into the SQL. Three
                                ' lines leave regs at 3. With no lines, instruccion2 stays empty,
                                ' SqlClient refuses the empty command, and the catch path rolls
                                ' back the header too.
                                For Each d As Separaciones_BE.DetallesBE In BE.Detalles
                                    regs += 1
                                    instruccion2 = instruccion2 & _
                               "insert into separaciones_detalle (idseparacion,codigo_producto,cantidad)" & _
                               " values('" & iddevolucion & "',@c" & regs & ",'" & d.Cantidad & "');"
                                    ' A Nothing product code is bound as "" because SqlClient does
                                    ' not send a parameter whose Value is Nothing.
                                    parametros.Add(New SqlParameter("@c" & regs, If(d.Codigo_producto, "")))
                                Next

                                cmd = db.GetSqlStringCommand(instruccion2)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.AddRange(parametros.ToArray())

                                ' ExecuteNonQuery reports the rows affected across the whole
                                ' batch, so three inserts give 3. Fewer than regs rolls back the
                                ' header together with the lines.
                                If db.ExecuteNonQuery(cmd, trans) >= regs Then
                                    trans.Commit()
                                    guardado = True
                                Else
                                    guardado = False
                                    trans.Rollback()
                                End If
                            Else
                                guardado = False
                                trans.Rollback()
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Callers receive a new Exception carrying only the message. The outer catch
                    ' wraps it once more in the same way.
                    guardado = False
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return iddevolucion
    End Function

    ''' <summary>
    ''' Rewrites a header and replaces all its lines. idalmacen, glosa and responsable are updated
    ''' for IDSEPARACION, and fecha and codigo_estado stay as they were. Returns True after commit
    ''' and False after a rollback. When the audit id is not above 0 or the movement is not
    ''' recorded, the function ends without a Return, giving False with nothing committed or rolled
    ''' back.
    ''' </summary>
    Public Function actualizar(ByVal BE As Separaciones_BE) As Boolean
        Dim instruccion As String = ""
        Dim regs As Integer
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion2 As String = ""
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()

                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()

                Try

                    'AUDITORIA
                    If BE.IDAUDITORIA = Nothing Then
                        ' The audit header created here gets a single space as its table argument,
                        ' while nuevo passes the table name.
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo(" ", trans)
                    End If

                    If BE.IDAUDITORIA > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, AccionDB.Update, "Actualizado", trans) = True Then

                            ' Parameters are matched by name, so @4 appearing before @3 in the
                            ' text and in the Add calls does not matter.
                            instruccion = " update separaciones_cabecera set idalmacen=@1, glosa=@2, responsable=@4 where idseparacion=@3"
                            cmd = db.GetSqlStringCommand(instruccion)
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = BE.IDALMACEN

                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = BE.GLOSA
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                            cmd.Parameters("@3").Value = BE.IDSEPARACION
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = BE.Responsable
                            cmd.CommandTimeout = 100000000
                            ' An unknown IDSEPARACION updates 0 rows and rolls back before any
                            ' line is touched.
                            If db.ExecuteNonQuery(cmd, trans) = 1 Then

                                instruccion2 = ""
                                ' The delete leads the same batch, so the inserts rebuild the full
                                ' line set, and lines absent from BE.Detalles are gone after
                                ' commit.
                                instruccion2 = "delete from separaciones_detalle where idseparacion='" & BE.IDSEPARACION & "';"

                                Dim parametros As New List(Of SqlParameter)
                                For Each d As Separaciones_BE.DetallesBE In BE.Detalles
                                    regs += 1
                                    instruccion2 = instruccion2 & _
                               "insert into separaciones_detalle (idseparacion,codigo_producto,cantidad)" & _
                               " values('" & BE.IDSEPARACION & "',@c" & regs & ",'" & d.Cantidad & "');"
                                    parametros.Add(New SqlParameter("@c" & regs, If(d.Codigo_producto, "")))
                                Next

                                cmd = db.GetSqlStringCommand(instruccion2)
                                cmd.CommandTimeout = 100000000
                                cmd.Parameters.AddRange(parametros.ToArray())

                                ' The count includes the deleted rows. Two old lines with no new
                                ' ones give 2 and commit. A reservation with no old lines and no
                                ' new ones gives 0, which also rolls back the header update.
                                If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                                    trans.Commit()
                                    Return True
                                Else
                                    trans.Rollback()
                                    Return False
                                End If
                            Else
                                trans.Rollback()
                                Return False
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
    End Function

    ''' <summary>
    ''' Changes only cantidad on existing lines, matching each by IDSEPARACION and product code.
    ''' Lines not in BE.Detalles keep their quantities. A product with no existing line updates
    ''' nothing and adds no row. Apart from the audit movement, the header is untouched.
    ''' </summary>
    Public Function actualizaDetalles(ByVal BE As Separaciones_BE) As Boolean
        Dim instruccion As String = ""
        Dim regs As Integer
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion2 As String = ""
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()

                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()

                Try

                    'AUDITORIA
                    If BE.IDAUDITORIA = Nothing Then
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo(" ", trans)
                    End If

                    If BE.IDAUDITORIA > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, AccionDB.Update, "Actualizado", trans) = True Then

                            instruccion2 = ""

                            Dim parametros As New List(Of SqlParameter)
                            For Each d As Separaciones_BE.DetallesBE In BE.Detalles
                                regs += 1
                                ' The quantity's string form and the id are quoted into the text;
                                ' only the product code is a parameter.
                                instruccion2 = instruccion2 & _
                                "update separaciones_detalle set cantidad='" & d.Cantidad & "' where idseparacion='" & BE.IDSEPARACION _
                                & "' and codigo_producto=@c" & regs & " ;"
                                parametros.Add(New SqlParameter("@c" & regs, If(d.Codigo_producto, "")))
                            Next

                            cmd = db.GetSqlStringCommand(instruccion2)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.AddRange(parametros.ToArray())
                            ' Commits when at least one line matched across the batch. If three
                            ' lines are sent and one exists, the count is 1 and the batch commits.
                            ' If none exists, the count is 0 and it rolls back. An empty
                            ' BE.Detalles leaves empty command text, which throws and takes the
                            ' catch path.
                            If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                                trans.Commit()
                                Return True
                            Else
                                trans.Rollback()
                                Return False
                            End If

                        Else
                            trans.Rollback()
                            Return False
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
    End Function
    ''' <summary>
    ''' Lists the configured company's headers whose fecha lies between desde and hasta, both ends
    ''' included by BETWEEN. The bounds are passed as MiFecha text, so matching depends on fecha
    ''' comparing in that same form. usuario_responsable comes from a sys_usuarios subquery and is
    ''' NULL when no user matches responsable.
    ''' </summary>
    Public Function traerSeparaciones(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String = _
         " select idseparacion,fecha,a.idauditoria,a.glosa,c.almacen," & _
         "a.idalmacen,e.estado ,usuario_responsable=(select nombre from sys_usuarios where codigo_usuario=a.responsable),c.codigo_estado from separaciones_cabecera a " & _
         "left join m_estados b on a.codigo_estado=b.codigo_estado " & _
         "left join almacenes c on a.idalmacen=c.idalmacen left join almacenes_empresas d on c.idalmacen=d.idalmacen and d.idempresa=@1 left join m_estados e on e.codigo_estado=a.codigo_estado " & _
         "where a.fecha between @2 and @3 and a.idempresa=@1"

        cmd = db.GetSqlStringCommand(instruccion)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
        cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
        cmd.Parameters("@2").Value = Definiciones.MiFecha(desde)
        cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
        cmd.Parameters("@3").Value = Definiciones.MiFecha(hasta)

        Try
            cmd.CommandTimeout = 100000000
            ' The single SELECT produces one result set, read as Tables(0).
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one reservation's lines with product, unit, returned and dispatched quantities. It
    ''' also returns disponible for the header's warehouse: stock_fecha, less lines reserved there
    ''' in headers not in '05' net of their returns, less dispatches from that warehouse on kardex
    ''' not in '05'. The reserved figure includes this reservation's own lines. Example: stock 100,
    ''' reserved 30, returned 5, dispatched 10 gives 100 − (30 − 5) − 10 = 65. With no saldo row the
    ''' whole expression is NULL, and ISNULL makes it 0.
    ''' </summary>
    Public Function traerDetalleSeparacionesPorID(ByVal id As Integer) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)

        ' In cantidad_atendida the WHERE test on the joined kardex state excludes dispatch rows
        ' with a NULL idkardex, since NULL <> '05' is not true.
        Dim instruccion As String = "select a.codigo_producto,cantidad,c.abreviado as unidad_medida,b.codigo_unimed,b.producto " & _
            ",disponible=isnull((select stock_fecha from almacenes_saldos where idalmacen=d.idalmacen and idempresa=@2 and codigo_producto=a.codigo_producto)-(isnull(( select sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0)  from separaciones_cabecera ax left join separaciones_Detalle bx on ax.idseparacion=bx.idseparacion left join (select idseparacion,codigo_producto,sum(cantidad_devuelta) as cantidad_devuelta from SEPARACIONES_DEVOLUCION group by idseparacion,codigo_producto) dx on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO  where ax.idempresa=@2  and ax.idalmacen=d.idalmacen  and ax.codigo_estado<>'05'  and bx.codigo_producto=a.codigo_producto),0) - isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 left join cabecera_kardex x2 on x1.idkardex=x2.idkardex left join separaciones_cabecera x3 on x1.idseparacion=x3.idseparacion where x2.codigo_estado<>'05' and x1.codigo_producto = a.codigo_producto  and x3.idalmacen=d.idalmacen),0)),0) " & _
            ",cantidad_devuelta=isnull((select sum(cantidad_devuelta) from separaciones_devolucion x where x.idseparacion=d.idseparacion and x.codigo_producto = a.codigo_producto ),0)" & _
            ",cantidad_atendida=isnull((select sum(cantidad_despacho) from separaciones_despacho x3 left join cabecera_kardex x4 on x3.idkardex=x4.idkardex where x4.codigo_estado<>'05' and x3.idseparacion=@1 and x3.codigo_producto=a.codigo_producto),0) " & _
            "from SEPARACIONES_DETALLE a " & _
            "left join productos b on a.codigo_producto=b.codigo_producto " & _
            "left join separaciones_cabecera d on a.idseparacion=d.idseparacion " & _
            "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
            "where a.idseparacion=@1 "

        cmd = db.GetSqlStringCommand(instruccion)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            ' An unset idempresa setting is bound as "" rather than leaving @2 without a value.
            cmd.Parameters("@2").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per reservation dispatched on the kardex with its summed cantidad_despacho.
    ''' The sum column has no alias, so it can only be read by position.
    ''' </summary>
    Public Function traerDespachoSeparacionesPorIDKardex(ByVal idkardex As Integer) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String = _
        "select idseparacion,sum(cantidad_despacho) " & _
        "from separaciones_despacho where idkardex=@1 group by idseparacion "

        cmd = db.GetSqlStringCommand(instruccion)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idkardex
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one reservation id among the kardex's dispatches, then deletes every dispatch row of
    ''' that kardex. The read and the delete each run on their own connection with no transaction
    ''' around them. ExecuteScalar takes whichever row comes first, so with several reservations
    ''' only one id is returned. With no rows it yields Nothing, which becomes 0. The id is returned
    ''' whatever the delete affected.
    ''' </summary>
    Public Function eliminaDespachoSeparacionesPorIDKardex(ByVal idkardex As Integer) As Integer
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String
        Dim eliminado As Boolean = False
        Dim idseparacion As Integer

        instruccion = "select idseparacion from separaciones_despacho where idkardex=@1"

        cmd = db.GetSqlStringCommand(instruccion)
        cmd.CommandTimeout = 100000000
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idkardex
        idseparacion = db.ExecuteScalar(cmd)
        cmd.Dispose()


        instruccion = "delete from separaciones_despacho where idkardex=@1"

        cmd = db.GetSqlStringCommand(instruccion)
        cmd.CommandTimeout = 100000000
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idkardex


        If db.ExecuteNonQuery(cmd) = 1 Then
            eliminado = True
        Else
            eliminado = False
        End If

        Return idseparacion
    End Function
    ''' <summary>
    ''' Returns one row for a reservation. cantidad_separacion is the sum of line quantities less
    ''' all its returns, and cantidad_atendida is its dispatches on kardex not in '05'. Lines of 10
    ''' and 5 with 3 returned give 12. As an aggregate without GROUP BY, the query always yields one
    ''' row, with both totals 0 when nothing matches. Dispatch rows with NULL idkardex fail the
    ''' kardex state test and are not counted.
    ''' </summary>
    Public Function totalAtencionPorID(ByVal idseparacion As Integer, Optional ByVal transaction As System.Data.Common.DbTransaction = Nothing) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String = _
        "select cantidad_separacion=isnull(sum(cantidad),0) - isnull((select sum(x3.cantidad_devuelta) from separaciones_devolucion x3 where x3.idseparacion=@1),0) " & _
        ",cantidad_atendida=isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 left join cabecera_kardex x2 on x1.idkardex=x2.idkardex where x1.idseparacion=@1 and x2.codigo_estado<>'05'),0) from SEPARACIONES_DETALLE a " & _
            " where a.idseparacion=@1 "

        cmd = db.GetSqlStringCommand(instruccion)
        Dim tp As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idseparacion
            ' With a transaction passed, the totals include dispatch and return rows that
            ' transaction inserted but has not committed.
            If IsNothing(transaction) Then
                tp = db.ExecuteDataSet(cmd).Tables(0)

            Else
                tp = db.ExecuteDataSet(cmd, transaction).Tables(0)

            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return tp
    End Function

    ''' <summary>
    ''' Reads a reservation header on its own connection, or in the caller's transaction when one is
    ''' passed. When the id is not found, it returns an empty entity whose IDAUDITORIA is 0.
    ''' </summary>
    Public Function traerSeparacionPorID(ByVal id As Integer, Optional ByVal transaction As System.Data.Common.DbTransaction = Nothing) As BusinessEntities.Separaciones_BE
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String = _
            "select idseparacion,idauditoria,idalmacen,codigo_estado,glosa,fecha,responsable from separaciones_cabecera " & _
            "where idseparacion=@1 "

        cmd = db.GetSqlStringCommand(instruccion)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = id
        Dim s As New BusinessEntities.Separaciones_BE
        Try
            cmd.CommandTimeout = 100000000
            ' Callers that have already changed the header in their transaction pass it, so the read
            ' does not wait on that transaction's lock.
            Using res As Common.DbDataReader = If(IsNothing(transaction), db.ExecuteReader(cmd), db.ExecuteReader(cmd, transaction))
                If res.HasRows Then

                    While res.Read

                        ' IIf evaluates both branches. Each value is read from the reader again,
                        ' and a NULL column becomes 0, "" or Nothing.
                        s.IDALMACEN = IIf(IsDBNull(res("idalmacen")), 0, res("idalmacen"))
                        s.IDAUDITORIA = IIf(IsDBNull(res("idauditoria")), 0, res("idauditoria"))
                        ' A NULL codigo_estado falls back to the number 0, not to a text code.
                        s.CODIGO_ESTADO = IIf(IsDBNull(res("codigo_estado")), 0, res("codigo_estado"))
                        s.GLOSA = IIf(IsDBNull(res("glosa")), "", res("glosa"))
                        s.IDSEPARACION = IIf(IsDBNull(res("idseparacion")), 0, res("idseparacion"))
                        s.FECHA = IIf(IsDBNull(res("fecha")), Nothing, res("fecha"))
                        s.Responsable = IIf(IsDBNull(res("responsable")), Nothing, res("responsable"))
                    End While
                End If
            End Using
            Return s
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists open lines of one warehouse: headers in '01' or '32', the code cambiaEstadoSP receives
    ''' with ENTREGA PARCIAL, optionally for one responsable. cantidad is net of returns.
    ''' por_atender also subtracts dispatches on kardex not in '05'. Example: 10 reserved, 4
    ''' dispatched and 1 returned give cantidad 9 and por_atender 5. disponible here is summed stock
    ''' less all quantities reserved in non-'05' headers of the warehouse, with no return or
    ''' dispatch terms.
    ''' </summary>
    Public Function traerDetalleSeparacionesPorResponsable(ByVal responsable As String, ByVal idalmacen As Integer) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String = "select d.idseparacion,d.fecha,a.codigo_producto,d.glosa, cantidad= cantidad - isnull((select sum(x3.cantidad_devuelta) from separaciones_devolucion x3 where x3.idseparacion=d.idseparacion and x3.codigo_producto=a.codigo_producto),0) ,c.abreviado as unidad_medida,b.producto ,disponible=isnull((select sum(aex.stock_fecha) from almacenes_saldos aex where aex.idempresa=@1 and aex.idalmacen=d.idalmacen and aex.codigo_producto=a.codigo_producto),0)-isnull((select sum(isnull(bx.cantidad,0)) from separaciones_cabecera ax left join separaciones_Detalle bx on ax.idseparacion=bx.idseparacion where ax.idempresa=@1 and ax.codigo_estado<>'05' and ax.idalmacen=d.idalmacen and bx.codigo_producto=b.codigo_producto),0) " & _
        ",cantidad_atendida=isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 left join cabecera_kardex x2 on x1.idkardex=x2.idkardex where x1.idseparacion=d.idseparacion and x2.codigo_estado<>'05' and x1.codigo_producto = a.codigo_producto),0) " & _
        ",por_atender= (a.cantidad-isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 left join cabecera_kardex x2 on x1.idkardex=x2.idkardex where x1.idseparacion=d.idseparacion and x2.codigo_estado<>'05' and x1.codigo_producto = a.codigo_producto),0)) - isnull((select sum(x3.cantidad_devuelta) from separaciones_devolucion x3 where x3.idseparacion=d.idseparacion and x3.codigo_producto=a.codigo_producto),0) " & _
        ",c.codigo_unimed ,f.almacen " & _
        "from SEPARACIONES_DETALLE a " & _
        "left join productos b on a.codigo_producto=b.codigo_producto " & _
        "left join separaciones_cabecera d on a.idseparacion=d.idseparacion " & _
        "left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed " & _
        "left join almacenes f on d.idalmacen = f.idalmacen " & _
        "where d.idalmacen=@2  and d.codigo_estado in ('01','32')"

        ' An empty or Nothing responsable leaves out both the filter and its @3 parameter. The two
        ' checks must agree, or the command would name @3 without a value.
        If Not responsable = "" Then
            instruccion = instruccion & " and  d.responsable=@3"
        End If


        cmd = db.GetSqlStringCommand(instruccion)
        Try
            cmd.CommandTimeout = 100000000
            ' The integer idalmacen is bound as VarChar, and SQL Server converts it when comparing
            ' with d.idalmacen.
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = idalmacen
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
            If Not responsable = "" Then
                cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                cmd.Parameters("@3").Value = responsable
            End If
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a reservation in one transacted batch: returns, dispatches and lines first, then the
    ''' header. The count is the total across the four deletes. True means at least one row of any
    ''' of them went, while an id with no rows gives 0, a rollback and False. No audit movement is
    ''' written.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Dim instruccion As String
        Dim db As Database = New SqlDatabase(General.Conexion)
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()

                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()
                Try

                    instruccion = "delete from SEPARACIONES_DEVOLUCION where idseparacion=@1;delete from SEPARACIONES_despacho where idseparacion=@1;delete from separaciones_detalle where idseparacion=@1;delete from separaciones_cabecera where idseparacion=@1;"
                    cmd = db.GetSqlStringCommand(instruccion)
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id
                    cmd.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(cmd, transaction:=trans) >= 1 Then
                        trans.Commit()

                        Return True
                    Else
                        trans.Rollback()

                        Return False
                    End If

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
    ''' Returns one row per header and line pair for all dates of the configured company. A header
    ''' without lines still yields one row with NULL line fields, through the LEFT JOIN. disponible
    ''' follows the traerDetalleSeparacionesPorID formula but sums stock rows first, so a missing
    ''' saldo counts as 0 instead of zeroing the whole value.
    ''' </summary>
    Public Function analisisSeparaciones() As DataTable
        Dim cmd As System.Data.Common.DbCommand

        Dim db As Database = New SqlDatabase(General.Conexion)
        ' cantidad_atendida sums detalle_kardex lines for this product on every kardex that
        ' dispatched the reservation, not cantidad_despacho, and it is NULL when nothing matches.
        ' documento describes one such kardex: 'GR' when CODIGO_DOCUMENTO is '005', otherwise
        ' 'PS', followed by serie and number passed through dbo.formatnum.
        Dim instruccion As String = _
         " select a.idseparacion,a.fecha,a.glosa,c.almacen,a.idalmacen,e.estado ,usuario_responsable=(select nombre from sys_usuarios where codigo_usuario=a.responsable) ,f.codigo_producto,f.cantidad,g.producto, unidad_medida=h.abreviado " &
         ",disponible=isnull((select sum(aex.stock_fecha) from almacenes_saldos aex where  aex.codigo_producto=g.codigo_producto and aex.idempresa=@1 and aex.idalmacen=a.idalmacen),0)-(isnull(( select sum(isnull(bx.cantidad,0))  - isnull(SUM(CANTIDAD_DEVUELTA),0)  from separaciones_cabecera ax left join separaciones_Detalle bx on ax.idseparacion=bx.idseparacion left join (select idseparacion,codigo_producto,sum(cantidad_devuelta) as cantidad_devuelta from SEPARACIONES_DEVOLUCION group by idseparacion,codigo_producto) dx on ax.IDSEPARACION =dx.IDSEPARACION and bx.CODIGO_PRODUCTO = dx.CODIGO_PRODUCTO  where ax.idempresa=@1  and ax.idalmacen=a.idalmacen  and ax.codigo_estado<>'05'  and bx.codigo_producto=f.codigo_producto),0) - isnull((select sum(cantidad_despacho) from SEPARACIONES_DESPACHO x1 left join cabecera_kardex x2 on x1.idkardex=x2.idkardex left join separaciones_cabecera x3 on x1.idseparacion=x3.idseparacion where x2.codigo_estado<>'05' and x1.codigo_producto = f.codigo_producto  and x3.idalmacen=a.idalmacen),0)) " &
         ",cantidad_devuelta=isnull((select sum(cantidad_devuelta) from separaciones_devolucion x2 where x2.idseparacion=a.idseparacion and x2.codigo_producto=f.codigo_producto),0) " &
         ",cantidad_atendida=(select  sum(r.cantidad)  " &
         "             	   from  detalle_kardex r " &
         "		               left join cabecera_kardex j on r.idkardex=j.idkardex " &
         "		               where r.CODIGO_PRODUCTO = f.CODIGO_PRODUCTO  and j.codigo_estado<>'05' and  r.idkardex  in (select distinct idkardex from SEPARACIONES_DESPACHO where idseparacion = a.IDSEPARACION ))" &
         ",documento=( select top 1 case when CODIGO_DOCUMENTO='005' then 'GR' else 'PS' end+ ' ' +  dbo.formatnum(numero_serie,'000') +'-'+ dbo.formatnum(numero_documento,'000000') from cabecera_kardex where idkardex =(select distinct top 1   x.idkardex from SEPARACIONES_DESPACHO x where idseparacion = a.IDSEPARACION)) from separaciones_cabecera a " &
         "left join m_estados b on a.codigo_estado=b.codigo_estado " &
         "left join separaciones_detalle f on  a.idseparacion = f.idseparacion " &
         "left join productos g on f.codigo_producto=g.codigo_producto " &
         "left join m_unidadmedida h on g.codigo_unimed=h.codigo_unimed " &
         "left join almacenes c on a.idalmacen=c.idalmacen left join almacenes_empresas d on c.idalmacen=d.idalmacen and d.idempresa=@1 left join m_estados e on e.codigo_estado=a.codigo_estado " &
         "where a.idempresa=@1 and a.idempresa=@1  "

        cmd = db.GetSqlStringCommand(instruccion)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Records a kardex movement's dispatches against reservations, then audits and re-states each
    ''' reservation touched, all in one transaction. Each BE detail carries its Idseparacion,
    ''' product and quantity. When BE.Codigo_produccion is nonzero, each detail also writes a
    ''' produccion_costos line costed through dbo.UFN_OBTIENE_COSTOKARDEX_NET. Returns True after
    ''' commit and False after the row-count rollback. Other failures roll back and rethrow.
    ''' </summary>
    Public Function actualizaMovimiento(ByVal idkardex As Integer, ByVal BE As Kardex_BE) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Dim instruccion As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd3 As System.Data.Common.DbCommand
        Dim registros As Integer
        Dim separaciones_be As New BusinessEntities.Separaciones_BE
        Dim idauditoria As Integer
        Dim costo As Decimal
        Dim costo_unitario_mn, costo_unitario_me As Decimal
        Dim productos_be As New BusinessEntities.Producto_BE
        Dim idseparacion_tmp As Integer
        Dim item_numero = 0
        Dim detalle As New BusinessEntities.Kardex_BE.DetalleBE
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()
                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()
                Try
                    ' Item numbers continue from this production code's current maximum, or 0 when
                    ' it has none. With a maximum of 4, the details get 5, 6 and so on.
                    instruccion = "select isnull(max(nro_item),0) from produccion_costos where codigo_produccion=@1"

                    cmd = db.GetSqlStringCommand(instruccion)
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = BE.Codigo_produccion
                    cmd.CommandTimeout = 100000000
                    item_numero = db.ExecuteScalar(cmd, trans)
                    cmd.Dispose()
                    instruccion = ""
                    Dim parametros As New List(Of SqlParameter)
                    ' The company id is prefixed with "0" as text, so a setting of 1 becomes "01".
                    ' Every produccion_costos insert in the batch shares it.
                    parametros.Add(New SqlParameter("@emp", "0" & ConfigurationManager.AppSettings("idempresa")))
                    For Each detalle In BE.Detalles

                        registros = registros + 1
                        parametros.Add(New SqlParameter("@c" & registros, If(detalle.Codigo_Producto, "")))

                        If Not BE.Codigo_produccion = 0 Then
                            item_numero = item_numero + 1
                            ' BE.IdAlmacen is written into the call text, while company and
                            ' product are bound.
                            cmd3 = db.GetSqlStringCommand("(select dbo.UFN_OBTIENE_COSTOKARDEX_NET(@1,@2,GETDATE()," & BE.IdAlmacen & "))")
                            cmd3.CommandTimeout = 100000000
                            cmd3.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd3.Parameters("@1").Value = If(ConfigurationManager.AppSettings("idempresa"), "")
                            cmd3.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd3.Parameters("@2").Value = If(detalle.Codigo_Producto, "")
                            costo = IIf(IsDBNull(db.ExecuteScalar(cmd3, trans)), 0, db.ExecuteScalar(cmd3, trans))
                            cmd3.Dispose()
                            ' A zero cost stays zero without dividing. Cost 12.60 with
                            ' Tipo_Cambio_Almacen 4.20 gives precio_unitario 3.00 and
                            ' precio_unitario_mn 12.60. A DBNull cost is taken as 0.
                            costo_unitario_me = If(costo = 0, 0, costo / BE.Tipo_Cambio_Almacen)
                            costo_unitario_mn = costo

                            ' An idkardex of 0 becomes NULL in separaciones_despacho but is
                            ' written as '0' in produccion_costos. Dispatch rows with NULL
                            ' idkardex are later left out of cantidad_atendida totals. The fecha
                            ' is MiFecha(Now) at batch-build time.
                            instruccion = instruccion & _
                                "insert into separaciones_despacho(idseparacion,idkardex,codigo_producto,cantidad_despacho) " & _
                                 "values('" & detalle.Idseparacion & "'," & IIf(idkardex = 0, "NULL", idkardex) & ",@c" & registros & ",'" & detalle.Cantidad & "'); " & _
                                "insert into produccion_costos (codigo_produccion,idkardex,codigo_producto,cantidad,precio_unitario,precio_unitario_mn,factor,codigo_estado,codigo_empresa,NRO_ITEM,fecha,numero_lote,tipo_auxiliar) " & _
                                "values('" & BE.Codigo_produccion & "','" & idkardex & "',@c" & registros & ",'" & detalle.Cantidad & "','" & costo_unitario_me & "','" & costo_unitario_mn & "',1,'01',@emp,'" & item_numero & "','" & Definiciones.MiFecha(Now) & "','1','02')"

                        Else
                            instruccion = instruccion & _
                                "insert into separaciones_despacho(idseparacion,idkardex,codigo_producto,cantidad_despacho) " & _
                                 "values('" & detalle.Idseparacion & "'," & IIf(idkardex = 0, "NULL", idkardex) & ",@c" & registros & ",'" & detalle.Cantidad & "'); "
                        End If

                    Next

                    ' With no details, instruccion stays empty, no batch is sent, and the method
                    ' commits with no changes and returns True.
                    If Not instruccion = "" Then

                        cmd = db.GetSqlStringCommand(instruccion)
                        cmd.CommandTimeout = 100000000
                        cmd.Parameters.AddRange(parametros.ToArray())
                        ' Each detail adds one row, or two when Codigo_produccion is nonzero, so a
                        ' complete batch reports at least registros rows.
                        If db.ExecuteNonQuery(cmd, trans) >= registros Then

                        Else
                            actualizaMovimiento = False
                            trans.Rollback()

                            ' Jumps to Salir with the function value already False. Leaving the
                            ' Using disposes the connection.
                            GoTo Salir
                        End If
                    End If


                    For Each detalle In BE.Detalles


                        ' Writes one audit movement per run of equal Idseparacion values,
                        ' comparing only with the previous detail. Ids 7, 7, 9 give two movements,
                        ' and 7, 9, 7 give three. A detail with Idseparacion 0 matches the
                        ' starting value and gets none. The header is read on a separate
                        ' connection outside the transaction, and the movement's result does not
                        ' change the flow.
                        If Not idseparacion_tmp = detalle.Idseparacion Then
                            separaciones_be = traerSeparacionPorID(detalle.Idseparacion)
                            idauditoria = separaciones_be.IDAUDITORIA
                            'AUDITORIA

                            If Auditoria_DAO.Nuevo_Movimientos(idauditoria, AccionDB.Update, "SE ACTUALIZA MOVIMIENTO DE SEPARACIÓN", trans) = True Then

                            End If

                            idseparacion_tmp = detalle.Idseparacion
                        End If


                    Next

                    Dim total_separacion As Decimal
                    Dim cantidad_separacion As Decimal
                    Dim tsp As New DataTable
                    Dim separaciones_be_2 As New BusinessEntities.Separaciones_BE
                    ' Reset so the state pass visits the same runs as the audit pass.
                    idseparacion_tmp = 0

                    For Each detalle In BE.Detalles


                        If Not idseparacion_tmp = detalle.Idseparacion Then

                            separaciones_be_2 = traerSeparacionPorID(detalle.Idseparacion, trans)
                            ' The totals are read on the transaction, so they already include the
                            ' dispatch rows inserted above.
                            tsp = totalAtencionPorID(detalle.Idseparacion, trans)

                            If Not IsNothing(tsp) Then
                                If tsp.Rows.Count > 0 Then
                                    ' total_separacion takes the cantidad_separacion column, and
                                    ' cantidad_separacion takes the cantidad_atendida column.
                                    total_separacion = tsp.Rows(0).Item("cantidad_separacion")
                                    cantidad_separacion = tsp.Rows(0).Item("cantidad_atendida")

                                    ' With 12 reserved net of returns, 12 or more dispatched sets
                                    ' '10' with SEPARACION ATENDIDA. Anything less, 0 included,
                                    ' sets '32' with ENTREGA PARCIAL. The Boolean from
                                    ' cambiaEstadoSP does not affect the flow.
                                    If cantidad_separacion >= total_separacion Then
                                        cambiaEstadoSP(detalle.Idseparacion, separaciones_be_2.IDAUDITORIA, "10", "SEPARACION ATENDIDA", "", trans)
                                    Else
                                        cambiaEstadoSP(detalle.Idseparacion, separaciones_be_2.IDAUDITORIA, "32", "ENTREGA PARCIAL", "", trans)
                                    End If
                                End If
                            End If


                            idseparacion_tmp = detalle.Idseparacion
                        End If


                    Next
                    trans.Commit()

                    Return True


                Catch ex As Exception
                    actualizaMovimiento = False
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
Salir:
    End Function

    ''' <summary>
    ''' Records returned quantities as separaciones_devolucion rows, then audits and re-states each
    ''' reservation touched, all in one transaction. It has no declared return type, so it returns
    ''' an Object, True after commit.
    ''' </summary>
    Public Function devolucion(ByVal BE As Kardex_BE)

        Dim cmd As System.Data.Common.DbCommand
        Dim instruccion As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim registros As Integer
        Dim separaciones_be As New BusinessEntities.Separaciones_BE
        Dim idauditoria As Integer
        Dim productos_be As New BusinessEntities.Producto_BE
        Dim idseparacion_tmp As Integer
        Dim item_numero = 0
        Dim detalle As New BusinessEntities.Kardex_BE.DetalleBE
        Try
            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()
                Dim trans As System.Data.Common.DbTransaction = cnx.BeginTransaction()
                Try

                    instruccion = ""
                    Dim parametros As New List(Of SqlParameter)
                    For Each detalle In BE.Detalles

                        registros = registros + 1

                        ' Idseparacion and the quantity's text go into the SQL; only the product
                        ' code is bound as @cN.
                        instruccion = instruccion & _
                            "insert into separaciones_devolucion(idseparacion,codigo_producto,cantidad_devuelta) " & _
                            "values('" & detalle.Idseparacion & "',@c" & registros & ",'" & detalle.Cantidad & "'); "
                        parametros.Add(New SqlParameter("@c" & registros, If(detalle.Codigo_Producto, "")))

                    Next

                    If Not instruccion = "" Then

                        cmd = db.GetSqlStringCommand(instruccion)
                        cmd.CommandTimeout = 100000000
                        cmd.Parameters.AddRange(parametros.ToArray())
                        If db.ExecuteNonQuery(cmd, trans) >= registros Then

                        Else
                            devolucion = False
                            trans.Rollback()
                        End If
                    End If


                    For Each detalle In BE.Detalles


                        ' One audit movement per run of equal Idseparacion values, with the header
                        ' read outside the transaction, as in actualizaMovimiento. Here the
                        ' movement is logged as an Insert.
                        If Not idseparacion_tmp = detalle.Idseparacion Then
                            separaciones_be = traerSeparacionPorID(detalle.Idseparacion)
                            idauditoria = separaciones_be.IDAUDITORIA
                            'AUDITORIA

                            Auditoria_DAO.Nuevo_Movimientos(idauditoria, AccionDB.Insert, "DEVOLUCION DE SEPARACION", trans)

                            idseparacion_tmp = detalle.Idseparacion
                        End If


                    Next

                    Dim tsp As New DataTable
                    Dim separaciones_be_2 As New BusinessEntities.Separaciones_BE
                    Dim ca, t As Decimal
                    idseparacion_tmp = 0
                    For Each detalle In BE.Detalles


                        If Not idseparacion_tmp = detalle.Idseparacion Then
                            separaciones_be_2 = traerSeparacionPorID(detalle.Idseparacion, trans)

                            ' Returns lower the reserved total, so a return can complete a
                            ' reservation: 10 reserved, 6 dispatched and 4 returned give 6 of 6
                            ' and '10'. When ca is below t and also 0, the state is left alone.
                            ' Returning everything with nothing dispatched gives 0 of 0, which
                            ' sets '10'.
                            tsp = totalAtencionPorID(detalle.Idseparacion, trans)
                            If Not IsNothing(tsp) Then
                                If tsp.Rows.Count > 0 Then
                                    t = tsp.Rows(0)("cantidad_separacion")
                                    ca = tsp.Rows(0)("cantidad_atendida")

                                    If ca >= t Then
                                        cambiaEstadoSP(detalle.Idseparacion, separaciones_be_2.IDAUDITORIA, "10", "SEPARACION ATENDIDA", "", trans)
                                    ElseIf ca > 0 Then
                                        cambiaEstadoSP(detalle.Idseparacion, separaciones_be_2.IDAUDITORIA, "32", "ENTREGA PARCIAL", "", trans)
                                    End If

                                End If
                            End If

                            idseparacion_tmp = detalle.Idseparacion
                        End If


                    Next
                    trans.Commit()

                    Return True


                Catch ex As Exception
                    devolucion = False
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets codigo_estado on one header. campos_adicionales is pasted between SET and
    ''' codigo_estado, so a non-empty value must be assignments ending in a comma, such as
    ''' "glosa='x', ". Every call in this class passes "". Returns True only when exactly one row
    ''' changed.
    ''' </summary>
    Public Shared Function cambiaEstadoSP(ByVal idseparacion As Integer, ByVal idauditoria As Integer, ByVal codigo_estado As String, ByVal glosa As String, ByVal campos_adicionales As String, Optional ByVal transaction As System.Data.Common.DbTransaction = Nothing) As Boolean
        Dim instruccion As String = _
                "update separaciones_cabecera set " & campos_adicionales & "  codigo_estado = @estado " & _
                "where idseparacion=" & idseparacion
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(instruccion)
        cmd.Parameters.Add(New SqlParameter("@estado", SqlDbType.VarChar))
        cmd.Parameters("@estado").Value = If(codigo_estado, "")
        Dim operacion_ok As Boolean = False
        Dim crearTransaction As Boolean = False
        Try

            Using cnx As System.Data.Common.DbConnection = db.CreateConnection()
                cnx.Open()
                ' With a caller's transaction, the update runs on that transaction's connection
                ' and is left for the caller to commit or roll back. Without one, a transaction is
                ' started here and committed only on a one-row update.
                If IsNothing(transaction) Then
                    transaction = cnx.BeginTransaction()
                    crearTransaction = True
                End If

                idauditoria = 0
                cmd.CommandTimeout = 100000000
                If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                    operacion_ok = True
                    If crearTransaction Then
                        transaction.Commit()
                    End If
                End If

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return operacion_ok
    End Function


    ''' <summary>
    ''' Returns one document label for a reservation of the configured company. The label is
    ''' documentos.abreviado plus serie and number when codigo_documento is '005', and abreviado
    ''' plus number otherwise. TOP 1 without ORDER BY picks any one dispatch. A reservation with no
    ''' dispatch still yields a row through the LEFT JOINs and gives ''. An id not found for the
    ''' company gives Nothing.
    ''' </summary>
    Public Function buscaDespachosPorID(ByVal idseparacion As Object) As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim instruccion As String
        Dim result As String
        instruccion = "select top 1  documento=isnull(case when c.codigo_documento='005' then d.abreviado + ' ' + dbo.formatnum(c.numero_serie,'000')+'-'+dbo.formatnum(c.numero_documento,'000000') else d.abreviado+' '+dbo.formatnum(c.numero_documento,'000000') end,'') from separaciones_cabecera a" & _
                     " left join separaciones_despacho b on a.idseparacion=b.idseparacion left join cabecera_kardex c on b.idkardex=c.idkardex left join documentos d on c.codigo_documento = d.codigo_documento " & _
                     " where a.idempresa=@1 and a.idseparacion=@2"
        cmd = db.GetSqlStringCommand(instruccion)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")
        cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
        cmd.Parameters("@2").Value = idseparacion

        Try
            cmd.CommandTimeout = 100000000
            result = db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

End Class
