' Moves purchase orders in compras_orden_cabecera through approval, cancellation, receipt and
' budget steps, and records store distribution rows. Most methods open their own connection and
' transaction. When the caller passes 0 as the audit id, they create one through
' Auditoria_DAO.Nuevo, then log a movement with Auditoria_DAO.Nuevo_Movimientos. Only after that
' do they run the UPDATE, committing when the affected row count matches what is expected. Atiende
' instead joins a transaction owned by its caller and never commits or rolls back, while
' envioAprobacionPPTO runs outside any transaction and writes no audit. Errors are rethrown as new
' Exception objects holding only the original message, except in envioAprobacion, which swallows
' them.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Partial Public Class Compra_Orden_DAO
    ''' <summary>
    ''' Approves one order inside its own transaction: it ensures an audit id, logs movement 7
    ''' carrying the observation, then updates the header. It commits and returns True only when the
    ''' UPDATE touches exactly one row; a failed audit step or an unknown order rolls back and
    ''' returns False.
    ''' </summary>
    Public Shared Function Aprueba(ByVal IdOrden As Integer, ByVal IdAuditoria As Integer, ByVal Obs_Aprobado As String) As Boolean
        Dim dbSqlCommand As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = ""
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                Try
                    ' A caller-supplied audit id of 0 means the order has none yet, so a new one
                    ' is created in the same transaction and stored on the header by the UPDATE
                    ' below.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", transaction)
                    End If
                    ' The id is accepted only when positive; otherwise nothing is written and the
                    ' rollback after these checks runs.
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, Obs_Aprobado, transaction) Then
                            sSQL = "UPDATE compras_orden_cabecera" + _
                                   " SET idauditoria='" & IdAuditoria & "',codigo_estado='25',flag_aprobado='S',obs_aprobado=@obs_aprobado" & _
                                   " WHERE idorden='" & IdOrden & "'"
                            dbSqlCommand = db.GetSqlStringCommand(sSQL)
                            ' A Nothing observation is sent as an empty string so the parameter
                            ' always carries a value.
                            db.AddInParameter(dbSqlCommand, "@obs_aprobado", DbType.String, If(Obs_Aprobado, ""))
                            dbSqlCommand.CommandTimeout = 100000000
                            ' One row is expected because idorden picks a single header; 0 rows
                            ' (for example an idorden that does not exist) falls through to the
                            ' rollback.
                            If db.ExecuteNonQuery(dbSqlCommand, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached whenever any check above fails, so the audit rows created earlier in
                    ' this transaction are discarded together with everything else.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    ' The rollback runs before rethrowing; the new exception keeps only the
                    ' message, not the original exception type or stack trace.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Cancels an order. After the audit steps it sets the header to codigo_estado '05' with
    ''' flag_aprobado 'N' and passes the order's details to Compra_Solicitud_DAO.Des_Atiende. It
    ''' then clears the request links on the detail rows. Everything commits together, or rolls back
    ''' when the header update misses or Des_Atiende returns False.
    ''' </summary>
    Public Shared Function Anula(ByVal IdOrden As Integer, ByVal IdAuditoria As Integer, ByVal Documento As String) As Boolean
        Dim dbSqlCommand, dbSqlCommand2 As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL, sSQL2 As String
        Dim dtDetalle As New DataTable
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("compras_orden_cabecera", transaction)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACIÓN DE UNA ORDEN DE COMPRA/SERVICIO", transaction) Then
                            ' The details are loaded before any update, through a call that takes
                            ' no transaction, and this table is what Des_Atiende receives along
                            ' with Documento.
                            dtDetalle = Compra_Orden_DAO.Listar_Todos_Detalles(IdOrden)
                            sSQL = "UPDATE compras_orden_cabecera SET idauditoria='" & IdAuditoria & "',codigo_estado='05', flag_aprobado='N' WHERE idorden='" & IdOrden & "'"
                            dbSqlCommand = db.GetSqlStringCommand(sSQL)
                            dbSqlCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbSqlCommand, transaction) = 1 Then
                                If Compra_Solicitud_DAO.Des_Atiende(dtDetalle, Documento, transaction) Then
                                    ' The detail rows lose idsolicitud, idproforma and
                                    ' numero_solicitud only after Des_Atiende has run, and
                                    ' dtDetalle still holds the values read before this update.
                                    sSQL2 = "UPDATE compras_orden_detalle SET codigo_estado='05', idsolicitud=0, idproforma=null, numero_solicitud=null WHERE idorden='" & IdOrden & "'"
                                    dbSqlCommand2 = db.GetSqlStringCommand(sSQL2)
                                    dbSqlCommand2.CommandTimeout = 100000000
                                    ' The affected row count is not checked here, so an order with
                                    ' no detail rows still commits.
                                    db.ExecuteNonQuery(dbSqlCommand2, transaction)
                                    transaction.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds received quantities to an order's detail lines for the entry document named in Obs,
    ''' working inside the caller's transaction. It never commits or rolls back, so a False result
    ''' or an exception leaves that decision to the caller.
    ''' </summary>
    Public Shared Function Atiende(ByVal Obs As String, ByVal BE As BusinessEntities.Compra_Orden_BE, ByVal transaction As DbTransaction) As Boolean
        Dim dbSqlCommand, dbSqlCommand2 As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL, sSQL2 As String
        Dim n As Integer = 0
        Dim productos As New List(Of String)

        Try
            ' A Nothing entity means there is nothing to record, and the method returns True.
            If Not IsNothing(BE) Then
                sSQL2 = ""
                ' One UPDATE per detail is appended to a single batch; n numbers the product
                ' placeholders in step with the productos list, so the second detail uses
                ' @producto2, later bound to productos(1).
                For Each DE As Compra_Orden_BE.DetalleBE In BE.Detalles
                    n = n + 1
                    productos.Add(If(DE.Codigo_Producto, ""))
                    sSQL2 = sSQL2 + _
                        "UPDATE compras_orden_detalle SET cantidad_atendida=cantidad_atendida+'" & DE.Cantidad_Atendida & "'" & _
                        " WHERE idorden='" & BE.IdOrden & "'" & _
                        " AND codigo_producto=@producto" & n & "; "
                Next
                ' An order with no details returns True before any audit record is created or any
                ' row is touched.
                If sSQL2 = "" Then
                    Return True
                End If
                ' As in the other methods, a 0 id leads to a new audit record, created here in the
                ' caller's transaction.
                If BE.IdAuditoria = 0 Then
                    BE.IdAuditoria = Auditoria_DAO.Nuevo("compras_orden_cabecera", transaction)
                End If
                If BE.IdAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 14, "ATENCION DE LA ORDEN DE COMPRA EN EL PARTE DE ENTRADA Nº " + Obs, transaction) Then
                        sSQL = "UPDATE compras_orden_cabecera SET idauditoria='" & BE.IdAuditoria & "' WHERE idorden='" & BE.IdOrden & "'"
                        dbSqlCommand = db.GetSqlStringCommand(sSQL)
                        dbSqlCommand.CommandTimeout = 100000000
                        ' This header update only stores the audit id; the quantities are changed
                        ' by the batch that follows.
                        If db.ExecuteNonQuery(dbSqlCommand, transaction) = 1 Then
                            dbSqlCommand2 = db.GetSqlStringCommand(sSQL2)
                            For i As Integer = 1 To productos.Count
                                db.AddInParameter(dbSqlCommand2, "@producto" & i, DbType.String, productos(i - 1))
                            Next
                            dbSqlCommand2.CommandTimeout = 100000000
                            ' The batch's total row count must equal the number of details. For 3
                            ' details each matching one row the result is 3; a product matching no
                            ' row or several rows changes the total and yields False.
                            If db.ExecuteNonQuery(dbSqlCommand2, transaction) = n Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Else
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends an order for single approval. It logs audit movement 7, then sets codigo_estado '29'
    ''' and usuario_aprobacion to codigo_usuario, committing only when exactly one row changes.
    ''' </summary>
    Public Shared Function envioAprobacion(ByVal idOrden As Integer, ByVal codigo_usuario As String, ByVal idauditoria As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        'CreateConnection()	Creates a System.Data.Common.DbConnection object.
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction
            Dim SQL As String
            Dim O As Boolean

            Dim dbCommand As DbCommand
            Try
                If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", transaction)
                If idauditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "ENVÍO PARA APROBACIÓN SIMPLE", transaction) Then
                        Try
                            SQL = "update compras_orden_cabecera set codigo_estado = '29', usuario_aprobacion=@codigo_usuario where idorden=" + idOrden.ToString
                            dbCommand = db.GetSqlStringCommand(SQL)
                            db.AddInParameter(dbCommand, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
                            dbCommand.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                transaction.Commit()
                                O = True
                            End If
                        Catch ex As Exception
                            ' This rethrow is caught by the outer handler just below, which
                            ' ignores it.
                            Throw New Exception(ex.Message)
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Every failure, thrown or not, ends here with O still False and nothing committed, so
            ' the caller cannot tell an error from an order that was not found.
            Return O
        End Using

    End Function
    ''' <summary>
    ''' Sends an order for budget approval with one UPDATE, run outside any transaction and without
    ''' an audit movement. It sets the same codigo_estado '29' as envioAprobacion but records the
    ''' user in usuario_aprobador_ppto, and returns True when exactly one row changed.
    ''' </summary>
    Public Shared Function envioAprobacionPPTO(ByVal idOrden As Integer, ByVal codigo_usuario As String) As Boolean
        Dim O As Boolean = False
        Try
            Dim dbCommand As DbCommand

            Dim db As New SqlDatabase(General.Conexion)
            Dim SQL As String = "update compras_orden_cabecera set codigo_estado = '29', usuario_aprobador_ppto=@codigo_usuario where idorden=" + idOrden.ToString
            dbCommand = db.GetSqlStringCommand(SQL)
            db.AddInParameter(dbCommand, "@codigo_usuario", DbType.String, If(codigo_usuario, ""))
            dbCommand.CommandTimeout = 100000000
            ' Called without a transaction, the Enterprise Library Database opens and closes its
            ' own connection for this single command.
            If db.ExecuteNonQuery(dbCommand) = 1 Then
                O = True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return O
    End Function

    ''' <summary>
    ''' Opens a multi-user approval tray for a document: a header in bandeja_aprobacion_cabecera and
    ''' one bandeja_aprobacion_detalle row per row of usuarios. For codigo_documento "013" it also
    ''' links the order header to the tray. usuarios must provide codigo_usuario, requerido and
    ''' nivel columns. Paths that neither return nor throw reach the end of the function and yield
    ''' VB's default False without committing.
    ''' </summary>
    Public Shared Function envioAprobacionMultiple(ByVal codigo_documento As String, ByVal iddocumento As Integer, ByVal idaprobacion As Integer, ByVal idauditoria As Integer, ByVal usuarios As DataTable) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim SQL As String
        'CreateConnection()	Creates a System.Data.Common.DbConnection object.
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", transaction)
                If idauditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "ENVÍO PARA APROBACIÓN MULTIPLE", transaction) Then
                        ' UPDLOCK with HOLDLOCK keeps the lock on the highest tray id until this
                        ' transaction ends, so two concurrent calls cannot read the same maximum
                        ' and insert the same next id.
                        SQL = "SELECT TOP 1 idbandeja FROM bandeja_aprobacion_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idbandeja DESC"
                        Dim cmdBandeja As SqlClient.SqlCommand = db.GetSqlStringCommand(SQL)
                        cmdBandeja.CommandTimeout = 100000000
                        Dim idbandeja As Integer
                        Dim y As Integer
                        Using dr As DbDataReader = db.ExecuteReader(cmdBandeja, transaction)
                            ' TOP 1 returns at most one row, so the loop sets the next id once: a
                            ' highest id of 41 gives 42, and an empty table starts at 1.
                            If dr.HasRows Then
                                While dr.Read
                                    idbandeja = dr.Item("idbandeja") + 1
                                End While
                            Else
                                idbandeja = 1
                            End If
                            dr.Close()
                        End Using
                        cmdBandeja.Dispose()
                        SQL = ""

                        ' idempresa comes from the application settings and fecha_registro from
                        ' the first 8 characters of Definiciones.MiFecha(Now); every new tray
                        ' starts with codigo_estado '01'.
                        SQL += " INSERT INTO [bandeja_aprobacion_cabecera]" & _
                        "        ([idbandeja]" & _
                        "         ,[idempresa]" & _
                        "         ,[codigo_documento]" & _
                        "         ,[idaprobacion]" & _
                        "         ,[iddocumento]" & _
                        "         ,[codigo_estado]" & _
                        "         ,[fecha_registro])" & _
                        "   VALUES " & _
                        "('" + idbandeja.ToString + "','" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "',@codigo_documento ,'" + idaprobacion.ToString + "','" + iddocumento.ToString + "','01','" + Left(Definiciones.MiFecha(Now), 8) + "')"


                        Dim insert As SqlClient.SqlCommand = db.GetSqlStringCommand(SQL)
                        db.AddInParameter(insert, "@codigo_documento", DbType.String, If(codigo_documento, ""))
                        insert.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(insert, transaction) = 1 Then
                            SQL = ""
                            Dim codigosUsuario As New List(Of String)
                            Dim requeridos As New List(Of String)
                            Dim niveles As New List(Of String)
                            ' Values go into three parallel lists while the batch text is built,
                            ' so the suffix y on each placeholder matches index y - 1 in the lists
                            ' bound below.
                            For Each row As DataRow In usuarios.Rows
                                y += 1
                                codigosUsuario.Add(Convert.ToString(row("codigo_usuario")))
                                ' A DBNull requerido is stored as 'N'; codigo_usuario and nivel
                                ' pass through Convert.ToString, which turns DBNull into an empty
                                ' string.
                                requeridos.Add(Convert.ToString(IIf(IsDBNull(row("requerido")), "N", row("requerido"))))
                                niveles.Add(Convert.ToString(row("nivel")))
                                SQL += "insert into bandeja_aprobacion_detalle (idbandeja,codigo_usuario,flag_aprobado,requerido,nivel) " & _
                                "values('" & idbandeja & "',@codigo_usuario" & y & ",'N',@requerido" & y & ",@nivel" & y & ");"
                            Next

                            Dim inserdetalle As SqlClient.SqlCommand = db.GetSqlStringCommand(SQL)
                            For i As Integer = 1 To codigosUsuario.Count
                                db.AddInParameter(inserdetalle, "@codigo_usuario" & i, DbType.String, codigosUsuario(i - 1))
                                db.AddInParameter(inserdetalle, "@requerido" & i, DbType.String, requeridos(i - 1))
                                db.AddInParameter(inserdetalle, "@nivel" & i, DbType.String, niveles(i - 1))
                            Next
                            inserdetalle.CommandTimeout = 100000000
                            ' Each insert adds one row, so success means the total equals y, the
                            ' number of approvers: 3 users must report 3 rows.
                            If db.ExecuteNonQuery(inserdetalle, transaction) = y Then
                                ' Only purchase orders get a back-link on their header; any other
                                ' document code commits the tray as it stands.
                                Select Case codigo_documento
                                    Case "013"
                                        ' The order is matched by both id and the configured
                                        ' idempresa, so an order of another company updates 0 rows
                                        ' and the method ends returning False without a commit.
                                        SQL = "update compras_orden_cabecera set idbandeja='" & idbandeja & "' where idorden='" & iddocumento & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"
                                    Case Else
                                        transaction.Commit()
                                        Return True
                                End Select
                                insert.Dispose()
                                insert = db.GetSqlStringCommand(SQL)
                                insert.CommandTimeout = 100000000
                                If db.ExecuteNonQuery(insert, transaction) = 1 Then
                                    transaction.Commit()

                                    Return True
                                End If
                            Else
                                ' Only a mismatch in the detail count rolls back explicitly; the
                                ' other failed checks just fall through to the end.
                                transaction.Rollback()

                                Return False
                            End If


                        End If
                    End If
                End If
            Catch ex As Exception
                transaction.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Approves an order directly, setting codigo_estado '25' and flag_aprobado 'S' like Aprueba,
    ''' but without an observation and with audit movement 2. It returns True only after a one-row
    ''' update is committed; on any other outcome the transaction is left uncommitted when the
    ''' connection is disposed.
    ''' </summary>
    Public Shared Function aprobarOC(ByVal idOrden As Integer, ByVal idAuditoria As Integer) As Boolean
        Dim sSQL As String = "update compras_orden_cabecera set codigo_estado = '25',flag_aprobado='S' where idorden=" + idOrden.ToString
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim bRetorno As Boolean = False
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                If idAuditoria = 0 Then
                    idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA - APROBACION DE OC", transaction)
                End If
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "APROBACION DE OC", transaction) Then
                        dbCommand.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                            bRetorno = True
                            transaction.Commit()
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Budget counterpart of aprobarOC. It sets codigo_estado '33' and flag_ppto 'S', uses its own
    ''' audit descriptions, and follows the same rule of committing only after a one-row update.
    ''' </summary>
    Public Shared Function aprobarOCPPTO(ByVal idOrden As Integer, ByVal idAuditoria As Integer) As Boolean
        Dim sSQL As String = "update compras_orden_cabecera set codigo_estado = '33',flag_ppto='S' where idorden=" + idOrden.ToString
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        Dim bRetorno As Boolean = False
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                If idAuditoria = 0 Then
                    idAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA - APROBACION DE PPTO OC", transaction)
                End If
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "APROBACION PPTO DE OC", transaction) Then
                        dbCommand.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                            bRetorno = True
                            transaction.Commit()
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Replaces the order's glosa, limited to the configured idempresa, after logging audit
    ''' movement 2; it commits only when exactly one row changes.
    ''' </summary>
    Public Shared Function actualizaGlosa(ByVal idOrden As Integer, ByVal idAuditoria As Integer, ByVal glosa As String) As Boolean
        Dim sSQL As String = "update compras_orden_cabecera set glosa =@glosa where idorden=" + idOrden.ToString + " and idempresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSQL)
        ' A Nothing glosa is stored as an empty string.
        db.AddInParameter(dbCommand, "@glosa", DbType.String, If(glosa, ""))
        Dim bRetorno As Boolean = False
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                ' Unlike the other methods, an id of 0 does not create a new audit record. The
                ' method returns False and leaves glosa unchanged, so callers must pass an
                ' existing audit id.
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "ACTUALIZA GLOSA y CIERRA OC", transaction) Then
                        dbCommand.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                            bRetorno = True
                            transaction.Commit()
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Inserts one store distribution row for an order in its own transaction and commits it; no
    ''' audit record is written.
    ''' </summary>
    Public Shared Function Nuevo_Dist_Tienda(ByVal BE As BusinessEntities.Compra_Orden_Dist_Tienda_BE) As Boolean
        Dim dbSqlCommand As DbCommand
        Dim db As SqlDatabase
        Dim sSQL As String = ""
        db = New SqlDatabase(General.Conexion)
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction
                Try

                    ' Optional columns become SQL NULL: idlocal_destino when 0, and box or
                    ' documento_referencia when empty. VB string comparison treats Nothing as
                    ' equal to "", so a Nothing box or reference also becomes NULL.
                    sSQL = "insert into compras_orden_distribucion_tienda (idorden, sku, cantidad, idalmacen_origen, idalmacen_destino,idlocal_destino,box,documento_referencia) values('" & _
                                    BE.idOrden & "'," & _
                                    "@sku,'" & _
                                    BE.cantidad & "','" & _
                                    BE.idAlmacen_Origen & "','" & _
                                    BE.idAlmacen_Destino & "'," & _
                                    IIf(BE.idlocal_destino = 0, "NULL", "'" & BE.idlocal_destino & "'") & "," & _
                                    IIf(BE.box = "", "NULL", "@box") & "," & _
                                    IIf(BE.documento_referencia = "", "NULL", "@documento_referencia") & ")"

                    dbSqlCommand = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(dbSqlCommand, "@sku", DbType.String, If(BE.sku, ""))
                    ' These tests mirror the IIf choices in the text above, so each optional
                    ' parameter is added exactly when its placeholder appears in the statement.
                    If BE.box <> "" Then
                        db.AddInParameter(dbSqlCommand, "@box", DbType.String, BE.box)
                    End If
                    If BE.documento_referencia <> "" Then
                        db.AddInParameter(dbSqlCommand, "@documento_referencia", DbType.String, BE.documento_referencia)
                    End If
                    dbSqlCommand.CommandTimeout = 100000000

                    ' Any non-negative row count is taken as success, so every insert that does
                    ' not throw is committed; failures arrive as exceptions and are rolled back in
                    ' the handler below.
                    If db.ExecuteNonQuery(dbSqlCommand, transaction) >= 0 Then
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
