' Reads and writes warehouse inventory counts: a header row per count and numbered product lines
' under it, scoped to a company code read from AppSettings and to a warehouse code. Each query
' method opens its own SqlDatabase on General.Conexion and adds values through Agregar_Parametro,
' so each parameter reaches SQL Server as a string. Nuevo and Actualiza put the header and its
' lines in one transaction and commit only when the row counts match what was sent. Anular voids
' linked kardex guides through Kardex_POS_DAO before setting header and lines to state '05'.
' Obtener_Cabecera reports a missing header with Codigo_Inventario 0 instead of Nothing, and
' errors reach callers as a plain Exception carrying only the original message.
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Inventario_DAO

    ''' <summary>
    ''' Every parameter is added as a String input, with Nothing becoming an empty string; Integer
    ''' arguments such as Codigo_Inventario are converted implicitly, so 7 is sent as "7" and any
    ''' conversion to the column type happens on the server.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(db As SqlDatabase, dbCommand As System.Data.Common.DbCommand, Nombre As String, Valor As String)
        db.AddInParameter(dbCommand, Nombre, DbType.String, If(Valor, ""))
    End Sub

    ''' <summary>
    ''' Returns the headers of one warehouse whose fecha falls between the start day at midnight and
    ''' the end day at 23:59, scoped by the "idempresa" setting; the LEFT JOIN keeps headers whose
    ''' codigo_estado has no match in m_estados, with estado then null.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Codigo_Almacen As String, Fecha_Incio As DateTime, Fecha_Fin As DateTime) As DataTable
        Dim Sql As String = "SELECT a.idinventario,a.idalmacen,a.fecha,a.glosa,a.codigo_estado,b.estado FROM ALMACENES_INVENTARIO_cabecera a " & _
                            "LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado WHERE a.idempresa=@idempresa AND a.idalmacen=@idalmacen " & _
                            "AND a.fecha BETWEEN @fecha_inicio AND @fecha_fin "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Agregar_Parametro(db, dbCommand, "@idempresa", ConfigurationManager.AppSettings("idempresa"))
        Agregar_Parametro(db, dbCommand, "@idalmacen", Codigo_Almacen)
        Agregar_Parametro(db, dbCommand, "@fecha_inicio", MiFecha(Fecha_Incio.Date))
        ' The end bound moves to 23:59 of Fecha_Fin's day, so an end passed at 10:15 still takes
        ' in rows stamped later that afternoon; both bounds go through MiFecha before being sent.
        Agregar_Parametro(db, dbCommand, "@fecha_fin", MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        Try
            ' CommandTimeout is in seconds, and this large value keeps long queries from being cut
            ' off by the provider default.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is carried over; the original exception type and stack trace are
            ' not passed to the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one count with the product name; joining on both product and company
    ''' code keeps another company's product with the same code out, and lines with no matching
    ''' product still appear with a null producto.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Codigo_Inventario As Integer, Codigo_Almacen As String) As DataTable
        Dim Sql As String = "SELECT a.secuencia,a.codigo_producto,a.cantidad,b.producto FROM detalle_inventario a " & _
                            "LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa " & _
                            "WHERE a.codigo_empresa=@codigo_empresa AND a.codigo_inventario=@codigo_inventario " & _
                            "AND a.codigo_almacen=@codigo_almacen"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_inventario", Codigo_Inventario)
        Agregar_Parametro(db, dbCommand, "@codigo_almacen", Codigo_Almacen)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates a count inside one transaction: picks the next number for the warehouse, inserts the
    ''' header in state '01', then inserts all lines in one batch. Returns True after commit, or
    ''' False after rollback when a row count differs from what was sent; errors roll back and are
    ''' rethrown.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.Inventario_BE) As Boolean
        ' UPDLOCK with HOLDLOCK keeps the lock on the read range until the transaction ends, so a
        ' second Nuevo for the same company and warehouse waits here instead of reading the same
        ' highest number and inserting a duplicate.
        Dim Sql As String = "SELECT TOP 1 codigo_inventario FROM cabecera_inventario WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa=@codigo_empresa AND codigo_almacen=@codigo_almacen ORDER BY codigo_inventario DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
        Dim iCorrelativo As Integer = 0
        Dim Codigo_Inventario As Integer = 0
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                ' The read, the header insert and the line batch all run on this transaction, so a
                ' failure at any step leaves neither header nor lines behind.
                Dim Tra As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    dbCommand.CommandTimeout = 100000000
                    Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand, Tra)
                        ' Example: if the highest existing number is 41 the new count gets 42, and
                        ' with no counts yet for this warehouse it gets 1; TOP 1 means the loop
                        ' reads a single row.
                        If dr.HasRows Then
                            Do While dr.Read
                                Codigo_Inventario = dr("codigo_inventario") + 1
                            Loop
                        Else
                            Codigo_Inventario = 1
                        End If
                        ' Closing the reader here frees the connection for the insert that follows
                        ' on the same transaction.
                        dr.Close()
                    End Using
                    dbCommand.Dispose()
                    Sql = ""
                    Sql = "INSERT INTO cabecera_inventario (codigo_empresa,codigo_inventario,codigo_almacen,fecha,glosa,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                            "VALUES (@codigo_empresa,@codigo_inventario,@codigo_almacen,@fecha," & _
                            "@glosa,'01',@fecha_creacion,@usuario_creacion,@maquina_creacion)"
                    dbCommand = db.GetSqlStringCommand(Sql)
                    Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                    Agregar_Parametro(db, dbCommand, "@codigo_inventario", Codigo_Inventario)
                    Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
                    ' Only the date part of BE.Fecha is stored; the creation audit columns take
                    ' the current time, the usuario_id setting and Maquina().
                    Agregar_Parametro(db, dbCommand, "@fecha", MiFecha(BE.Fecha.Date))
                    Agregar_Parametro(db, dbCommand, "@glosa", BE.Glosa)
                    Agregar_Parametro(db, dbCommand, "@fecha_creacion", MiFecha(Now))
                    Agregar_Parametro(db, dbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                    Agregar_Parametro(db, dbCommand, "@maquina_creacion", Maquina())
                    Dim Detalles_Sql As String = ""
                    dbCommand.CommandTimeout = 100000000
                    ' Lines are written only when the header insert reports exactly one row; any
                    ' other count falls through to the rollback.
                    If db.ExecuteNonQuery(dbCommand, Tra) = 1 Then
                        For Each detalle As Inventario_BE.DetalleBE In BE.Detalles
                            iCorrelativo = iCorrelativo + 1
                            ' Each line gets its own suffixed parameter names, so three lines use
                            ' @secuencia1..3, @codigo_producto1..3 and @cantidad1..3, while
                            ' company, inventory, warehouse and audit parameters are shared by
                            ' every statement. The counter only builds names; the stored secuencia
                            ' comes from detalle.Secuencia.
                            Detalles_Sql = Detalles_Sql & "INSERT INTO detalle_inventario (codigo_empresa,codigo_inventario,codigo_almacen,secuencia,codigo_producto,cantidad,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion)" & _
                                "VALUES (@codigo_empresa,@codigo_inventario,@codigo_almacen,@secuencia" & iCorrelativo & ",@codigo_producto" & iCorrelativo & ",@cantidad" & iCorrelativo & ",'01',@fecha_creacion,@usuario_creacion,@maquina_creacion); "
                        Next
                        ' With no lines the header alone is committed and the count counts as
                        ' saved.
                        If Detalles_Sql = "" Then
                            Tra.Commit()
                            Return True
                        Else
                            dbCommand = db.GetSqlStringCommand(Detalles_Sql)
                            Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                            Agregar_Parametro(db, dbCommand, "@codigo_inventario", Codigo_Inventario)
                            Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
                            Agregar_Parametro(db, dbCommand, "@fecha_creacion", MiFecha(Now))
                            Agregar_Parametro(db, dbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                            Agregar_Parametro(db, dbCommand, "@maquina_creacion", Maquina())
                            Dim iParametro As Integer = 0
                            ' This pass must walk BE.Detalles in the same order as the first so
                            ' that suffix n binds the values of the statement built with suffix n.
                            For Each detalle As Inventario_BE.DetalleBE In BE.Detalles
                                iParametro = iParametro + 1
                                Agregar_Parametro(db, dbCommand, "@secuencia" & iParametro, detalle.Secuencia)
                                Agregar_Parametro(db, dbCommand, "@codigo_producto" & iParametro, detalle.Codigo_Producto)
                                Agregar_Parametro(db, dbCommand, "@cantidad" & iParametro, detalle.Cantidad)
                            Next
                            dbCommand.CommandTimeout = 100000000
                            ' For this batch of plain inserts ExecuteNonQuery returns the rows
                            ' affected across all statements, so three lines must report 3; any
                            ' other total skips the commit and rolls back below.
                            If db.ExecuteNonQuery(dbCommand, Tra) = iCorrelativo Then
                                Tra.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the header insert did not affect one row or the line total did
                    ' not match; nothing from this call is kept.
                    Tra.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back before the rethrow releases the lock taken by the first read
                    ' and discards any partial inserts.
                    Tra.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures opening the connection or beginning the transaction; an
            ' exception from the inner handler is wrapped again with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one header without its lines; when no row matches, it returns a fresh Inventario_BE
    ''' with Codigo_Inventario 0, so callers test for 0 rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(Codigo_Inventario As Integer, Codigo_Almacen As String) As Inventario_BE
        Dim Sql As String = "SELECT codigo_inventario,codigo_almacen,fecha,glosa FROM cabecera_inventario WHERE codigo_empresa=@codigo_empresa AND codigo_inventario=@codigo_inventario AND codigo_almacen=@codigo_almacen"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_inventario", Codigo_Inventario)
        Agregar_Parametro(db, dbCommand, "@codigo_almacen", Codigo_Almacen)
        Dim BE As New Inventario_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        ' Null columns become 0, an empty string or the default Date value; IIf
                        ' evaluates both branches, which does no harm here because reading a
                        ' DBNull column returns DBNull.Value instead of throwing.
                        BE.Codigo_Inventario = IIf(IsDBNull(dr("codigo_inventario")) = True, 0, dr("codigo_inventario"))
                        BE.Codigo_Almacen = IIf(IsDBNull(dr("codigo_almacen")) = True, "", dr("codigo_almacen"))
                        BE.Fecha = IIf(IsDBNull(dr("fecha")) = True, Nothing, dr("fecha"))
                        BE.Glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                    Loop
                    Return BE
                Else
                    ' A missing header is marked only by Codigo_Inventario 0; the other fields
                    ' keep whatever defaults Inventario_BE gives them.
                    BE.Codigo_Inventario = 0
                    Return BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites a count in one transaction: updates the header's date, glosa and update audit
    ''' columns, deletes all its lines and inserts BE.Detalles again. Returns False with nothing
    ''' changed when no header matches BE's company, inventory and warehouse.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.Inventario_BE) As Boolean
        Dim Sql As String = "UPDATE cabecera_inventario SET fecha=@fecha,glosa=@glosa,fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza " & _
                            "WHERE codigo_empresa=@codigo_empresa AND codigo_inventario=@codigo_inventario AND codigo_almacen=@codigo_almacen"
        Dim Detalles_Sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
        Agregar_Parametro(db, dbCommand, "@fecha", MiFecha(BE.Fecha.Date))
        Agregar_Parametro(db, dbCommand, "@glosa", BE.Glosa)
        Agregar_Parametro(db, dbCommand, "@fecha_actualiza", MiFecha(Now))
        Agregar_Parametro(db, dbCommand, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
        Agregar_Parametro(db, dbCommand, "@maquina_actualiza", Maquina())
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_inventario", BE.Codigo_Inventario)
        Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
        Dim iCorrelativo As Integer = 0
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim Tra As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    Detalles_Sql = ""
                    dbCommand.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbCommand, Tra) = 1 Then
                        ' Deleting first and re-inserting means lines dropped from BE.Detalles
                        ' disappear, and each re-inserted line gets state '01' and fresh creation
                        ' audit values; the delete's row count is not checked because a count may
                        ' have had no lines.
                        Sql = "DELETE FROM detalle_inventario WHERE codigo_empresa=@codigo_empresa AND codigo_inventario=@codigo_inventario AND codigo_almacen=@codigo_almacen"
                        dbCommand = db.GetSqlStringCommand(Sql)
                        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                        Agregar_Parametro(db, dbCommand, "@codigo_inventario", BE.Codigo_Inventario)
                        Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
                        dbCommand.CommandTimeout = 100000000
                        db.ExecuteNonQuery(dbCommand, Tra)
                        Detalles_Sql = ""
                        dbCommand.Dispose()
                        For Each detalle As Inventario_BE.DetalleBE In BE.Detalles
                            iCorrelativo = iCorrelativo + 1
                            Detalles_Sql = Detalles_Sql & "INSERT INTO detalle_inventario (codigo_empresa,codigo_inventario,codigo_almacen,secuencia,codigo_producto,cantidad,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion)" & _
                                "VALUES (@codigo_empresa,@codigo_inventario,@codigo_almacen,@secuencia" & iCorrelativo & ",@codigo_producto" & iCorrelativo & ",@cantidad" & iCorrelativo & ",'01',@fecha_creacion,@usuario_creacion,@maquina_creacion); "
                        Next
                        ' An empty BE.Detalles commits the header update with all lines removed.
                        If Detalles_Sql = "" Then
                            Tra.Commit()
                            Return True
                        Else
                            dbCommand = db.GetSqlStringCommand(Detalles_Sql)
                            Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                            Agregar_Parametro(db, dbCommand, "@codigo_inventario", BE.Codigo_Inventario)
                            Agregar_Parametro(db, dbCommand, "@codigo_almacen", BE.Codigo_Almacen)
                            Agregar_Parametro(db, dbCommand, "@fecha_creacion", MiFecha(Now))
                            Agregar_Parametro(db, dbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                            Agregar_Parametro(db, dbCommand, "@maquina_creacion", Maquina())
                            Dim iParametro As Integer = 0
                            ' Same order as the loop that built the statements, so each suffix
                            ' binds its own line's values.
                            For Each detalle As Inventario_BE.DetalleBE In BE.Detalles
                                iParametro = iParametro + 1
                                Agregar_Parametro(db, dbCommand, "@secuencia" & iParametro, detalle.Secuencia)
                                Agregar_Parametro(db, dbCommand, "@codigo_producto" & iParametro, detalle.Codigo_Producto)
                                Agregar_Parametro(db, dbCommand, "@cantidad" & iParametro, detalle.Cantidad)
                            Next
                            dbCommand.CommandTimeout = 100000000
                            ' The same whole-batch row count check as in Nuevo; a mismatch also
                            ' rolls back the header update and the delete.
                            If db.ExecuteNonQuery(dbCommand, Tra) = iCorrelativo Then
                                Tra.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tra.Rollback()
                    Return False
                Catch ex As Exception
                    Tra.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Voids a count: first each kardex guide linked to it through Kardex_POS_DAO.Anula, then the
    ''' header and its lines set to state '05'. No transaction is opened here, so each statement and
    ''' each Anula call stands on its own.
    ''' </summary>
    Public Shared Function Anular(Codigo_Almacen As String, Codigo_Inventario As Integer) As Boolean
        Dim Sql As String = "UPDATE cabecera_inventario SET codigo_estado='05',fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza " & _
                            "WHERE codigo_empresa=@codigo_empresa AND codigo_almacen=@codigo_almacen AND codigo_inventario=@codigo_inventario"
        Dim Sql2 As String = "UPDATE detalle_inventario SET codigo_estado='05',fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza " & _
                            "WHERE codigo_empresa=@codigo_empresa AND codigo_almacen=@codigo_almacen AND codigo_inventario=@codigo_inventario"
        Dim Sql_Verifica_Kardex As String = "select codigo_guia_almacen from cabecera_kardex WHERE codigo_empresa=@codigo_empresa and Codigo_Almacen=@codigo_almacen and codigo_inventario=@codigo_inventario"
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql)
            ' Both update commands take their audit time when built, before the kardex guides are
            ' processed.
            Agregar_Parametro(db, dbCommand, "@fecha_actualiza", MiFecha(Now))
            Agregar_Parametro(db, dbCommand, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
            Agregar_Parametro(db, dbCommand, "@maquina_actualiza", Maquina())
            Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(db, dbCommand, "@codigo_almacen", Codigo_Almacen)
            Agregar_Parametro(db, dbCommand, "@codigo_inventario", Codigo_Inventario)
            Dim dbCommand2 As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql2)
            Agregar_Parametro(db, dbCommand2, "@fecha_actualiza", MiFecha(Now))
            Agregar_Parametro(db, dbCommand2, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
            Agregar_Parametro(db, dbCommand2, "@maquina_actualiza", Maquina())
            Agregar_Parametro(db, dbCommand2, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(db, dbCommand2, "@codigo_almacen", Codigo_Almacen)
            Agregar_Parametro(db, dbCommand2, "@codigo_inventario", Codigo_Inventario)
            Dim dbCommand3 As System.Data.Common.DbCommand = db.GetSqlStringCommand(Sql_Verifica_Kardex)
            Agregar_Parametro(db, dbCommand3, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(db, dbCommand3, "@codigo_almacen", Codigo_Almacen)
            Agregar_Parametro(db, dbCommand3, "@codigo_inventario", Codigo_Inventario)
            Dim DtConsulta As System.Data.DataTable
            DtConsulta = db.ExecuteDataSet(dbCommand3).Tables(0)

            ' A guide that Anula refuses stops the loop and returns False before the header is
            ' touched; guides handled earlier in the loop are not revisited here.
            If DtConsulta.Rows.Count > 0 Then
                For Each Fila As DataRow In DtConsulta.Rows
                    If Kardex_POS_DAO.Anula(Codigo_Almacen, Fila("codigo_guia_almacen")) = False Then
                        Return False
                    End If
                Next
            End If
            ' Success needs the header update to match exactly one row. The line update may touch
            ' no rows, so a count saved with no lines is still voided and returns True.
            If db.ExecuteNonQuery(dbCommand) = 1 Then
                db.ExecuteNonQuery(dbCommand2)
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
