' Reads and writes the points-program settings in puntos_parametros, and the branch list in
' puntos_sucursales, for the company whose id comes from the idempresa app setting. nuevo,
' actualizar and Anula each open one connection and transaction. They record an audit entry
' through Auditoria_DAO before touching the table, and they commit only when the main statement
' affects the expected number of rows. The read methods build a SqlDatabase per call and either
' map the first result table onto a ParametrosPuntos_BE through Util.llenaEntidad or return the
' raw DataTable. agregarTexto and agregarValor turn Nothing into an empty string before binding.
' Every public method rewraps failures in a new Exception that carries only the original message,
' so callers lose the original exception type and stack trace.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>
''' Holds no fields. Each method creates its own SqlDatabase from General.Conexion(), so calls share
''' no state beyond the database and the idempresa app setting.
''' </summary>
Public Class ParametrosPuntos_DAO
    ''' <summary>
    ''' Returns one active settings row for the configured company. Rows that Anula has marked '02'
    ''' are skipped because of the codigo_estado='01' filter. TOP 1 has no ORDER BY, so if several
    ''' active rows exist, the server picks which one is returned.
    ''' </summary>
    Public Function traerParametros() As BusinessEntities.ParametrosPuntos_BE
        Dim beParametrosPuntos_BE As New ParametrosPuntos_BE
        Dim dtParametrosPuntos As New DataTable
        Dim sqlQuery As String
        sqlQuery = "select top 1 porcentaje_puntos,idauditoria,flag_mensaje_bienvenida,bienvenida_remitente,bienvenida_asunto,bienvenida_mensaje,smtp_servidor_saliente, smtp_puerto,smtp_usuario,smtp_clave,smtp_flag_autenticacion_ssl,smtp_email_prueba,tipo_cambio,factor_importacion  ,nombre_tarjeta from puntos_parametros where codigo_estado='01' and idempresa=@idempresa "
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            sqlCommand.CommandTimeout = 100000000
            ' If the idempresa setting is missing, AppSettings returns Nothing and agregarTexto
            ' binds an empty string, so the query matches no company.
            agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            dtParametrosPuntos = db.ExecuteDataSet(sqlCommand).Tables(0)
            ' The entity is filled from whatever rows the table holds. With zero rows, the result
            ' depends on Util.llenaEntidad, which may leave the freshly constructed entity
            ' unchanged.
            beParametrosPuntos_BE = Util.llenaEntidad(beParametrosPuntos_BE, dtParametrosPuntos)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return beParametrosPuntos_BE
    End Function

    ''' <summary>
    ''' Binds a string input parameter through the Enterprise Library API. A Nothing value becomes
    ''' "" instead of DBNull, so nullable text columns receive empty strings rather than NULL.
    ''' </summary>
    Private Sub agregarTexto(ByVal db As SqlDatabase, ByVal sqlCommand As DbCommand, ByVal nombre As String, ByVal valor As String)
        db.AddInParameter(sqlCommand, nombre, DbType.String, If(valor, ""))
    End Sub

    ''' <summary>
    ''' Binds a value with its SQL type inferred by AddWithValue from the runtime type. The
    ''' DirectCast assumes the command is a SqlClient.SqlCommand, which holds for commands built by
    ''' SqlDatabase; any other command type would throw InvalidCastException. A Nothing value is
    ''' sent as "".
    ''' </summary>
    Private Sub agregarValor(ByVal sqlCommand As DbCommand, ByVal nombre As String, ByVal valor As Object)
        DirectCast(sqlCommand, SqlClient.SqlCommand).Parameters.AddWithValue(nombre, If(valor, ""))
    End Sub

    'Agregar
    Public Function nuevo(ByVal BE As ParametrosPuntos_BE) As Boolean
        ' Inserts a new settings row and, if given, the company's branch rows, all within one
        ' transaction. It returns True only after a commit.
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Dim intId As Integer
        Dim sqlQuery As String = ""
        Try
            ' The Using block disposes the connection on every exit path, including returns and
            ' rethrows.
            Using DbConexion As DbConnection = db.CreateConnection
                DbConexion.Open()
                Dim dbTx As DbTransaction = DbConexion.BeginTransaction
                Try
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        ' Auditoria_DAO.Nuevo runs inside dbTx, so a later rollback also discards
                        ' the audit header.
                        BE.idauditoria = Auditoria_DAO.Nuevo("puntos_parametros", dbTx)
                    End If
                    ' If the audit id is not positive, or the movement below reports False, no
                    ' branch commits or rolls back. The method leaves the Using block and returns
                    ' False at the end, and the transaction ends uncommitted when the connection
                    ' is disposed.
                    If BE.idauditoria > 0 Then
                        Dim flagResultado As Boolean
                        'Aud
                        flagResultado = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", dbTx)
                        If flagResultado = True Then
                            ' Computes the next id as the current maximum plus one. For example,
                            ' if max(idparametro) is 7, intId becomes 8. On an empty table, isnull
                            ' turns NULL into 0, giving 1.
                            sqlQuery = "SELECT isnull(max(idparametro),0)+1 FROM puntos_parametros  "
                            sqlCommand = db.GetSqlStringCommand(sqlQuery)
                            sqlCommand.CommandTimeout = 100000000
                            ' This ExecuteScalar call receives no dbTx, so Enterprise Library runs
                            ' it on its own connection, outside the open transaction.
                            intId = db.ExecuteScalar(sqlCommand)
                            sqlCommand.Dispose()

                            ' intId and the audit id are concatenated into the text as quoted
                            ' literals. Every other value, including idempresa, is bound as a
                            ' parameter. codigo_estado is always written as '01', so the new row
                            ' is visible to traerParametros.
                            sqlQuery = "insert into puntos_parametros (idparametro,porcentaje_puntos,idauditoria,flag_mensaje_bienvenida,bienvenida_remitente,bienvenida_asunto,bienvenida_mensaje,smtp_servidor_saliente,smtp_puerto,smtp_usuario,smtp_clave,smtp_flag_autenticacion_ssl,smtp_email_prueba,nombre_tarjeta,idempresa,codigo_estado,tipo_cambio,factor_importacion) values( '" & intId & "',@porcentaje_puntos, '" & BE.idauditoria & "', @flag_mensaje_bienvenida, @bienvenida_remitente, @bienvenida_asunto, @bienvenida_mensaje, @smtp_servidor_saliente, @smtp_puerto, @smtp_usuario, @smtp_clave, @smtp_flag_autenticacion_ssl, @smtp_email_prueba, @nombre_tarjeta,@idempresa,'01', @tipo_cambio,@factor_importacion);"
                            sqlCommand = db.GetSqlStringCommand(sqlQuery)
                            sqlCommand.CommandTimeout = 100000000
                            agregarValor(sqlCommand, "@porcentaje_puntos", BE.porcentaje_puntos)
                            agregarValor(sqlCommand, "@smtp_puerto", BE.smtp_puerto)
                            agregarValor(sqlCommand, "@tipo_cambio", BE.tipo_Cambio)
                            agregarValor(sqlCommand, "@factor_importacion", BE.factor_importacion)
                            agregarTexto(db, sqlCommand, "@flag_mensaje_bienvenida", BE.flag_mensaje_bienvenida)
                            agregarTexto(db, sqlCommand, "@bienvenida_remitente", BE.bienvenida_remitente)
                            agregarTexto(db, sqlCommand, "@bienvenida_asunto", BE.bienvenida_asunto)
                            agregarTexto(db, sqlCommand, "@bienvenida_mensaje", BE.bienvenida_mensaje)
                            agregarTexto(db, sqlCommand, "@smtp_servidor_saliente", BE.smtp_servidor_saliente)
                            agregarTexto(db, sqlCommand, "@smtp_usuario", BE.smtp_usuario)
                            agregarTexto(db, sqlCommand, "@smtp_clave", BE.smtp_clave)
                            agregarTexto(db, sqlCommand, "@smtp_flag_autenticacion_ssl", BE.smtp_flag_autenticacion_ssl)
                            agregarTexto(db, sqlCommand, "@smtp_email_prueba", BE.smtp_email_prueba)
                            agregarTexto(db, sqlCommand, "@nombre_tarjeta", BE.nombre_tarjeta)
                            agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            ' The insert must affect exactly one row. Any other count rolls back,
                            ' including the audit entries written earlier in dbTx, and returns
                            ' False.
                            flagResultado = (db.ExecuteNonQuery(sqlCommand, dbTx) = 1)
                            If flagResultado = True Then
                                ' BE.sucursales must not be Nothing, or .Count throws. The
                                ' exception is caught below, the transaction is rolled back, and
                                ' the method rethrows. An empty list skips the branch inserts and
                                ' still commits.
                                If BE.sucursales.Count > 0 Then
                                    sqlQuery = ""
                                    sqlCommand.Dispose()
                                    Dim indice As Integer = 0
                                    ' Builds one batch with one insert per branch, each with its
                                    ' own numbered parameter. For three branches, this produces
                                    ' @idsucursal0, @idsucursal1 and @idsucursal2, all sharing a
                                    ' single @idempresa.
                                    For Each oDetalle In BE.sucursales
                                        sqlQuery &= "insert into puntos_sucursales(idempresa,idsucursal) values(@idempresa,@idsucursal" & indice & ");"
                                        indice += 1
                                    Next
                                    sqlCommand = db.GetSqlStringCommand(sqlQuery)
                                    sqlCommand.CommandTimeout = 100000000
                                    agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                                    indice = 0
                                    ' The second loop must walk the list in the same order as the
                                    ' first so that each numbered parameter matches its insert.
                                    For Each oDetalle In BE.sucursales
                                        agregarValor(sqlCommand, "@idsucursal" & indice, oDetalle.idsucursal)
                                        indice += 1
                                    Next
                                    ' The row count of the branch batch is not checked. Only an
                                    ' exception from it would cause a rollback.
                                    db.ExecuteNonQuery(sqlCommand, dbTx)
                                End If
                                dbTx.Commit()
                                Return True
                            Else
                                dbTx.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    dbTx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return False
    End Function

    'Actualizar
    Public Function actualizar(ByVal BE As ParametrosPuntos_BE) As Boolean
        Dim sqlQuery As String = ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Try
            Using DbConexion As DbConnection = db.CreateConnection
                DbConexion.Open()
                Dim dbTx As DbTransaction = DbConexion.BeginTransaction
                Try
                    ' An existing audit id on the entity is reused, and a new audit header is
                    ' created only when it is 0. Either way, a movement is added with code 2,
                    ' where nuevo uses 1.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("puntos_parametros", dbTx)
                    End If
                    If BE.idauditoria > 0 Then
                        Dim flagResultado As Boolean
                        'Aud
                        flagResultado = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", dbTx)
                        If flagResultado = True Then
                            sqlQuery = "UPDATE puntos_parametros " & _
                                                      "SET porcentaje_puntos=@porcentaje_puntos," & _
                                                      "idauditoria='" & BE.idauditoria & "'," & _
                                                      "flag_mensaje_bienvenida=@flag_mensaje_bienvenida," & _
                                                      "bienvenida_remitente=@bienvenida_remitente," & _
                                                      "bienvenida_asunto=@bienvenida_asunto," & _
                                                      "bienvenida_mensaje=@bienvenida_mensaje," & _
                                                      "smtp_servidor_saliente=@smtp_servidor_saliente," & _
                                                      "smtp_puerto=@smtp_puerto," & _
                                                      "smtp_usuario=@smtp_usuario," & _
                                                      "smtp_clave=@smtp_clave," & _
                                                      "smtp_flag_autenticacion_ssl=@smtp_flag_autenticacion_ssl," & _
                                                      "smtp_email_prueba=@smtp_email_prueba," & _
                                                      "nombre_tarjeta=@nombre_tarjeta " & _
                                                      ",codigo_estado=@codigo_estado " & _
                                                      ",tipo_cambio=@tipo_cambio " & _
                                                      ",factor_importacion=@factor_importacion " & _
                                                      "WHERE idempresa=@idempresa"
                            sqlCommand = db.GetSqlStringCommand(sqlQuery)
                            sqlCommand.CommandTimeout = 100000000
                            agregarValor(sqlCommand, "@porcentaje_puntos", BE.porcentaje_puntos)
                            agregarValor(sqlCommand, "@smtp_puerto", BE.smtp_puerto)
                            agregarValor(sqlCommand, "@tipo_cambio", BE.tipo_Cambio)
                            agregarValor(sqlCommand, "@factor_importacion", BE.factor_importacion)
                            agregarTexto(db, sqlCommand, "@flag_mensaje_bienvenida", BE.flag_mensaje_bienvenida)
                            agregarTexto(db, sqlCommand, "@bienvenida_remitente", BE.bienvenida_remitente)
                            agregarTexto(db, sqlCommand, "@bienvenida_asunto", BE.bienvenida_asunto)
                            agregarTexto(db, sqlCommand, "@bienvenida_mensaje", BE.bienvenida_mensaje)
                            agregarTexto(db, sqlCommand, "@smtp_servidor_saliente", BE.smtp_servidor_saliente)
                            agregarTexto(db, sqlCommand, "@smtp_usuario", BE.smtp_usuario)
                            agregarTexto(db, sqlCommand, "@smtp_clave", BE.smtp_clave)
                            agregarTexto(db, sqlCommand, "@smtp_flag_autenticacion_ssl", BE.smtp_flag_autenticacion_ssl)
                            agregarTexto(db, sqlCommand, "@smtp_email_prueba", BE.smtp_email_prueba)
                            agregarTexto(db, sqlCommand, "@nombre_tarjeta", BE.nombre_tarjeta)
                            ' codigo_estado is taken from the entity here, unlike in nuevo. A
                            ' Nothing value is stored as "", which traerParametros then no longer
                            ' matches.
                            agregarTexto(db, sqlCommand, "@codigo_estado", BE.codigo_estado)
                            agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            flagResultado = (db.ExecuteNonQuery(sqlCommand, dbTx) = 1)
                            If flagResultado = True Then
                                ' The delete and re-insert happen only when the list is non-empty.
                                ' An empty list leaves the stored branches unchanged instead of
                                ' clearing them.
                                If BE.sucursales.Count > 0 Then
                                    sqlCommand.Dispose()
                                    ' Deleting first inside the same transaction makes the list a
                                    ' full replacement. If any insert fails, the rollback restores
                                    ' the previous branches.
                                    sqlQuery = "delete from puntos_sucursales where idempresa=@idempresa;"
                                    Dim indice As Integer = 0
                                    For Each oDetalle In BE.sucursales
                                        sqlQuery &= "insert into puntos_sucursales(idempresa,idsucursal) values(@idempresa,@idsucursal" & indice & ");"
                                        indice += 1
                                    Next
                                    sqlCommand = db.GetSqlStringCommand(sqlQuery)
                                    sqlCommand.CommandTimeout = 100000000
                                    agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                                    indice = 0
                                    For Each oDetalle In BE.sucursales
                                        agregarValor(sqlCommand, "@idsucursal" & indice, oDetalle.idsucursal)
                                        indice += 1
                                    Next
                                    ' As in nuevo, the affected-row count of the branch batch is
                                    ' ignored.
                                    db.ExecuteNonQuery(sqlCommand, dbTx)
                                End If
                                dbTx.Commit()
                                Return True
                            Else
                                dbTx.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    dbTx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Physically deletes one settings row by idparametro, with no audit entry and no change to
    ''' puntos_sucursales.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Try
            Using DbConexion As DbConnection = db.CreateConnection
                DbConexion.Open()
                Dim dbTx As DbTransaction = DbConexion.BeginTransaction
                Try
                    Dim sqlQuery As String = "DELETE FROM puntos_parametros WHERE idparametro=@1"
                    sqlCommand = db.GetSqlStringCommand(sqlQuery)
                    sqlCommand.CommandTimeout = 100000000
                    sqlCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    sqlCommand.Parameters("@1").Value = id
                    ' Exactly one deleted row commits and returns True. An id that matches nothing
                    ' affects 0 rows, which rolls back and returns False.
                    If db.ExecuteNonQuery(sqlCommand, dbTx) = 1 Then
                        dbTx.Commit()
                        Return True
                    Else
                        dbTx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbTx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Soft-deletes a settings row by setting codigo_estado to '02', which hides it from
    ''' traerParametros while keeping it in the table. An IdAuditoria of 0 creates a new audit
    ''' header. Any other value is reused, with movement code 5.
    ''' </summary>
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Dim sqlQuery As String
        Dim dtEstados As New DataTable
        Try
            Using DbConexion As DbConnection = db.CreateConnection
                DbConexion.Open()
                Dim dbTx As DbTransaction = DbConexion.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("puntos_parametros", dbTx)
                    End If
                    If IdAuditoria > 0 Then
                        Dim flagResultado As Boolean
                        'Aud
                        flagResultado = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", dbTx)
                        If flagResultado = True Then
                            ' Id and IdAuditoria are integers concatenated as quoted literals. SQL
                            ' Server converts them back to numbers when comparing and storing.
                            sqlQuery = "UPDATE puntos_parametros SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idparametro='" & Id & "'"
                            sqlCommand = db.GetSqlStringCommand(sqlQuery)
                            sqlCommand.CommandTimeout = 100000000
                            ' Unlike the other writers, this accepts any positive count, so more
                            ' than one row sharing the id would all be annulled and committed.
                            flagResultado = db.ExecuteNonQuery(sqlCommand, dbTx) >= 1
                            If flagResultado = True Then
                                dbTx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit step fails or no row matched. There is no explicit
                    ' rollback here, so the transaction is left uncommitted when the connection is
                    ' disposed.
                    Return False
                Catch ex As Exception
                    dbTx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The id argument is compared with idempresa, not idparametro, so the rows returned belong to
    ''' a company and may include annulled ones, since codigo_estado is not filtered.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As BusinessEntities.ParametrosPuntos_BE
        Dim beParametrosPuntos_BE As New ParametrosPuntos_BE
        Dim dtParametrosPuntos As New DataTable
        Dim sqlQuery As String
        sqlQuery = "select porcentaje_puntos,idauditoria,flag_mensaje_bienvenida,bienvenida_remitente,bienvenida_asunto,bienvenida_mensaje,smtp_servidor_saliente,smtp_puerto,smtp_usuario,smtp_clave,smtp_flag_autenticacion_ssl,smtp_email_prueba,nombre_tarjeta,idempresa,idparametro ,codigo_estado,tipo_cambio,factor_importacion from puntos_parametros  where idempresa=@1"
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        Try
            sqlCommand.CommandTimeout = 100000000
            sqlCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            sqlCommand.Parameters("@1").Value = id
            dtParametrosPuntos = db.ExecuteDataSet(sqlCommand).Tables(0)
            ' The select also returns idempresa, idparametro and codigo_estado, which
            ' traerParametros omits. Only what Util.llenaEntidad maps ends up on the entity.
            beParametrosPuntos_BE = Util.llenaEntidad(beParametrosPuntos_BE, dtParametrosPuntos)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return beParametrosPuntos_BE
    End Function

    ''' <summary>
    ''' Returns the full table with no WHERE clause, covering every company and state. idparametro,
    ''' idempresa and codigo_estado are absent from the columns, so callers cannot tell rows apart
    ''' from this result alone.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Dim sql As String = "SELECT porcentaje_puntos,idauditoria,flag_mensaje_bienvenida,bienvenida_remitente,bienvenida_asunto,bienvenida_mensaje,smtp_servidor_saliente,smtp_puerto,smtp_usuario,smtp_clave,smtp_flag_autenticacion_ssl,smtp_email_prueba,nombre_tarjeta,tipo_cambio,factor_importacion FROM puntos_parametros"
        sqlCommand = db.GetSqlStringCommand(sql)
        Try
            sqlCommand.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(sqlCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the branch ids stored for the configured company, that is, the rows written by nuevo
    ''' and replaced by actualizar. A missing idempresa setting binds "" and yields an empty table.
    ''' </summary>
    Public Function traerSucursales() As DataTable
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As DbCommand
        Dim sql As String = "SELECT idsucursal FROM puntos_sucursales where idempresa=@idempresa"
        sqlCommand = db.GetSqlStringCommand(sql)
        Try
            sqlCommand.CommandTimeout = 100000000
            agregarTexto(db, sqlCommand, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            dt = db.ExecuteDataSet(sqlCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function


End Class
