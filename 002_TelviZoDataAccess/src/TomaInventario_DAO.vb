' Stores and reads inventory counts in SQL Server: a header per count with detail lines for
' product, quantity and zone. Every method opens a new SqlDatabase on General.Conexion and builds
' SQL text with the company id from the "idempresa" app setting written into it, while the
' warehouse code and the free-text glosa are passed as parameters. Nuevo and Actualiza write the
' header and its lines in one transaction and commit only when the affected-row counts match what
' was sent. Anular first voids the linked kardex entries through Kardex_POS_DAO, then sets the
' header state. Any error is thrown again as a plain Exception that carries only the original
' message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

''' <summary>
''' Holds no state; each shared method creates its own database object and command, so calls do not
''' depend on one another.
''' </summary>
Public Class TomaInventario_DAO
    ''' <summary>
    ''' Returns headers for one warehouse in the configured company, dated within a range, with the
    ''' state name joined in. The end bound is Fecha_Fin's day at 23:59. For example, a Fecha_Fin of
    ''' 15:30 is cut to midnight by .Date, then 23 hours and 59 minutes are added.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Codigo_Almacen As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable

        Dim sqlQuery As String = "SELECT a.codigo_inventario,a.codigo_almacen,a.fecha,a.glosa,a.codigo_estado,b.estado" & _
                                 " FROM cabecera_inventario a with (nolock)" & _
                                 " LEFT JOIN m_estados b with (nolock) ON a.codigo_estado=b.codigo_estado" & _
                                 " WHERE a.codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND a.codigo_almacen=@codigo_almacen AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "


        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        ' A Nothing warehouse code is sent as an empty string, so it matches only rows whose
        ' codigo_almacen is empty.
        db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
        Try
            ' CommandTimeout is in seconds, so this value lets the query run for as long as it
            ' needs.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers get a plain Exception that holds only the message text, not the original
            ' exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one count, matched on idinventario only, with product and zone names.
    ''' The LEFT JOINs keep lines whose product or zone row is missing, and those name columns come
    ''' back as DBNull.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Inventario As Integer, ByVal Codigo_Almacen As String) As DataTable

        Dim sqlQuery As String = "SELECT a.secuencia,a.codigo_producto,a.cantidad,b.producto, a.idzona, c.zona" & _
                                 " FROM ALMACENES_INVENTARIO_DETALLE a with (nolock)" & _
                                 " LEFT JOIN productos b with (nolock) ON a.codigo_producto=b.codigo_producto" & _
                                 " LEFT JOIN inventarios_zonas c with (nolock) ON c.idzona=a.idzona" & _
                                 " WHERE a.idinventario='" & Codigo_Inventario & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates a count header and its lines under a new id. It returns True after a commit and
    ''' False when a row-count check fails or the audit step does not go ahead. Exceptions roll back
    ''' and are thrown again.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.TomaInventario_BE) As Boolean
        ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction ends, so a
        ' second concurrent Nuevo waits here instead of reading the same highest id.
        Dim sqlQuery As String = "SELECT TOP 1 idinventario FROM ALMACENES_INVENTARIO_CABECERA WITH (UPDLOCK, HOLDLOCK) ORDER BY idinventario DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Dim dbCommand2 As DbCommand
        Dim nDetalles As Integer = 0
        Dim idVenta As Integer = 0
        Try
            Using dbConnection As DbConnection = db.CreateConnection
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction
                Try
                    dbCommand.CommandTimeout = 100000000
                    Using dataReader As DbDataReader = db.ExecuteReader(dbCommand, dbTransaction)
                        If dataReader.HasRows Then
                            Do While dataReader.Read
                                ' TOP 1 with ORDER BY DESC yields at most one row. If the highest
                                ' id is 41, the new id is 42. An empty table gives 1.
                                idVenta = dataReader.Item("idinventario") + 1
                            Loop
                        Else
                            idVenta = 1
                        End If
                        ' The reader must be closed before the next command runs on this same
                        ' connection and transaction.
                        dataReader.Close()
                    End Using
                    dbCommand.Dispose()
                    sqlQuery = ""
                    ' An audit id already set by the caller is reused. Otherwise one is created
                    ' inside the same transaction, so a rollback removes it too.
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("ALMACENES_INVENTARIO_CABECERA", dbTransaction)
                    End If
                    ' If no audit id is obtained, or the movement is not recorded, the code falls
                    ' to the end of the function. That returns False, the Boolean default, with
                    ' nothing committed before the connection is disposed.
                    If BE.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "NUEVA TOMA DE INVENTARIO", dbTransaction) = True Then
                            ' A new header always starts in state '01', and its date is cut to the
                            ' day.
                            sqlQuery = "INSERT INTO ALMACENES_INVENTARIO_CABECERA (idempresa,idinventario,idalmacen,fecha,glosa,codigo_estado,idauditoria)" & _
                                       " VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "','" & idVenta & "',@codigo_almacen,'" & Definiciones.MiFecha(BE.Fecha.Date) & "',@glosa,'01'," & BE.Idauditoria & ")"

                            dbCommand = db.GetSqlStringCommand(sqlQuery)
                            db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                            db.AddInParameter(dbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))

                            Dim sqlQuery2 As String = ""
                            dbCommand.CommandTimeout = 100000000
                            ' The header insert must affect exactly one row before any line is
                            ' written.
                            If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                                For Each det As BusinessEntities.TomaInventario_BE.DetalleBE In BE.Detalles
                                    nDetalles += 1
                                    ' All lines go into one batch of INSERT statements. Single
                                    ' quotes in the product code are doubled. Sequence, quantity
                                    ' and zone are written in as text.
                                    sqlQuery2 += "INSERT INTO ALMACENES_INVENTARIO_DETALLE (idinventario,secuencia,codigo_producto,cantidad,idzona)" & _
                                                 "VALUES ('" & idVenta & "','" & det.Secuencia & "','" & Replace(det.Codigo_Producto, "'", "''") & "','" & det.Cantidad & "','" & det.IdZona & "'); "
                                Next
                                ' A count with no lines is committed with its header alone.
                                If sqlQuery2 = "" Then
                                    dbTransaction.Commit()
                                    Return True
                                End If
                                dbCommand2 = db.GetSqlStringCommand(sqlQuery2)
                                dbCommand2.CommandTimeout = 100000000
                                ' ExecuteNonQuery returns the total for the whole batch. Three
                                ' lines must report 3 rows, and any other total leads to the
                                ' rollback below.
                                If db.ExecuteNonQuery(dbCommand2, dbTransaction) = nDetalles Then
                                    dbTransaction.Commit()
                                    Return True
                                End If
                            End If
                            dbTransaction.Rollback()
                            ' The audit record was rolled back with everything else, so the id is
                            ' cleared. A later call then creates a fresh one instead of reusing
                            ' one that no longer exists.
                            BE.Idauditoria = 0
                            Return False
                        End If
                        BE.Idauditoria = 0
                    End If
                Catch ex As Exception
                    dbTransaction.Rollback()
                    BE.Idauditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header by id, warehouse and company. The Detalles collection is not filled here.
    ''' When no row matches, the entity comes back with Codigo_Inventario 0, which callers can test
    ''' as "not found".
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Inventario As Integer, ByVal Codigo_Almacen As String) As BusinessEntities.TomaInventario_BE
        Dim sqlQuery As String = "SELECT idinventario,idalmacen,fecha,glosa" & _
                                 " FROM ALMACENES_INVENTARIO_CABECERA" & _
                                 " WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND idinventario='" & Codigo_Inventario & "' AND idalmacen=@codigo_almacen"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
        Dim MinvBE As New BusinessEntities.TomaInventario_BE

        Try
            dbCommand.CommandTimeout = 100000000
            Using reader As DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    Do While reader.Read
                        ' IIf evaluates both branches, which works here because reader.Item
                        ' returns DBNull without throwing. DBNull values become 0, "" or Nothing
                        ' instead.
                        MinvBE.Codigo_Inventario = IIf(IsDBNull(reader.Item("idinventario")), 0, reader.Item("idinventario"))
                        MinvBE.Codigo_Almacen = IIf(IsDBNull(reader.Item("idalmacen")), "", reader.Item("idalmacen"))
                        ' Nothing assigned to the Date field leaves it at its default value when
                        ' the column is null.
                        MinvBE.Fecha = IIf(IsDBNull(reader.Item("fecha")), Nothing, reader.Item("fecha"))
                        MinvBE.Glosa = IIf(IsDBNull(reader.Item("glosa")), "", reader.Item("glosa"))
                    Loop
                    Return MinvBE
                End If
            End Using
            MinvBE.Codigo_Inventario = 0
            Return MinvBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates a header's date and glosa, then replaces all of its lines: it deletes the existing
    ''' ones and inserts BE.Detalles again, all in one transaction. It returns False after a
    ''' rollback when the header match or the line count fails.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.TomaInventario_BE) As Boolean
        Dim sqlQuery As String = "UPDATE ALMACENES_INVENTARIO_CABECERA SET fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "',glosa=@glosa WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND idinventario='" & BE.Codigo_Inventario & "' AND idalmacen=@codigo_almacen"
        Dim sqlQuery2 As String = ""
        Dim dbCommand2 As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        db.AddInParameter(dbCommand, "@glosa", DbType.String, If(BE.Glosa, ""))
        db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
        Dim detalle As Integer = 0
        Try
            Using dbConnection As DbConnection = db.CreateConnection
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction
                Try
                    sqlQuery2 = ""
                    dbCommand.CommandTimeout = 100000000
                    ' Exactly one header must match company, id and warehouse. Otherwise nothing
                    ' is changed and the call returns False.
                    If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                        sqlQuery2 = "DELETE FROM ALMACENES_INVENTARIO_DETALLE WHERE idinventario='" & BE.Codigo_Inventario & "' "
                        dbCommand2 = db.GetSqlStringCommand(sqlQuery2)
                        dbCommand2.CommandTimeout = 100000000
                        ' The delete count is not checked, because a count with no existing lines
                        ' is valid.
                        db.ExecuteNonQuery(dbCommand2, dbTransaction)
                        sqlQuery2 = ""
                        dbCommand2.Dispose()
                        For Each item As BusinessEntities.TomaInventario_BE.DetalleBE In BE.Detalles
                            detalle += 1
                            ' The lines are rebuilt with the same quoting as in Nuevo, under the
                            ' existing Codigo_Inventario.
                            sqlQuery2 += "INSERT INTO ALMACENES_INVENTARIO_DETALLE (idinventario,secuencia,codigo_producto,cantidad,idzona)" & _
                                         "VALUES ('" & BE.Codigo_Inventario & "','" & item.Secuencia & "','" & Replace(item.Codigo_Producto, "'", "''") & "','" & item.Cantidad & "','" & item.IdZona & "'); "
                        Next

                        ' An empty Detalles list leaves the header updated and all its lines
                        ' removed.
                        If sqlQuery2 = "" Then
                            dbTransaction.Commit()
                            Return True
                        End If
                        dbCommand2 = db.GetSqlStringCommand(sqlQuery2)
                        dbCommand2.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(dbCommand2, dbTransaction) = detalle Then
                            dbTransaction.Commit()
                            Return True
                        End If
                    End If
                    dbTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Voids a count. It first voids each kardex entry linked to this count, then sets the header
    ''' state. Each Kardex_POS_DAO.Anula call runs on its own, outside any transaction here. A False
    ''' part-way returns at once and leaves the header unchanged.
    ''' </summary>
    Public Shared Function Anular(ByVal Codigo_Almacen As String, ByVal Codigo_Inventario As Integer) As Boolean
        ' '05' is the state this method writes for a voided count.
        Dim sqlQuery As String = "UPDATE ALMACENES_INVENTARIO_CABECERA SET codigo_estado='05' WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND idalmacen=@codigo_almacen AND idinventario='" & Codigo_Inventario & "'"
        Dim sqlQuery4 As String = "select idkardex from cabecera_kardex WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idalmacen=@codigo_almacen and idinventario='" & Codigo_Inventario & "'"

        Dim db As New SqlDatabase(General.Conexion)

        Try
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
            db.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
            Dim d As DbCommand = db.GetSqlStringCommand(sqlQuery4)
            db.AddInParameter(d, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
            Dim tabla As DataTable = db.ExecuteDataSet(d).Tables(0)
            If tabla.Rows.Count > 0 Then
                For Each item As DataRow In tabla.Rows
                    If Kardex_POS_DAO.Anula(Codigo_Almacen, CInt(item.Item("idkardex"))) = False Then
                        Return False
                    End If
                Next

            End If
            ' The count is reported as voided only when exactly one header row is updated.
            If db.ExecuteNonQuery(dbCommand) = 1 Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Produces an empty table named TOMA_INVENTARIO whose columns and types come from the server,
    ''' for a caller to fill for printing. The query selects one row of placeholder values only to
    ''' obtain that schema.
    ''' </summary>
    Public Shared Function ImpresionTomaInventario() As DataSet
        Dim sqlQuery As String = "SELECT GETDATE() AS fecha ,CAST('' AS VARCHAR) AS glosa,CAST('' AS VARCHAR) AS almacen,cast('' as varchar) as codigo_producto ,cast('' as varchar) as descripcion ,cast(0 as decimal) as sistema ,cast(0 as decimal) as inventario ,cast(0 as decimal) as ajuste_ingreso ,cast(0 as decimal) as ajuste_salida "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Dim DsTablas As New DataSet
        Try
            dbCommand.CommandTimeout = 100000000
            DsTablas = db.ExecuteDataSet(dbCommand)
            ' The placeholder row is removed and AcceptChanges is called, so the returned table
            ' has no rows and no pending changes.
            DsTablas.Tables(0).Rows.Clear()
            DsTablas.Tables(0).AcceptChanges()
            DsTablas.Tables(0).TableName = "TOMA_INVENTARIO"
            Return DsTablas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
