' Maintains rows of CONSIGNACION_PARAMETRO_PERSONA together with their child rows in
' CONSIGNACION_PARAMETRO_PERSONA_MARCA and CONSIGNACION_PARAMETRO_PERSONA_CATEGORIA. Each write
' method opens its own connection and transaction. nuevo and actualizar first record an audit
' entry and movement through Auditoria_DAO in that transaction, then write the header with a SQL
' batch, then bulk-copy the caller's brand and category DataTables, and commit only at the end.
' eliminar deletes the header and children in one batch, while Anula only sets the header's
' codigo_estado to '02'. traerMarca and traerCategoria return tables with a sixth display column,
' which the writers drop before copying.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class ConsignacionParametros_DAO
    ''' <summary>
    ''' Returns True only when the audit steps, the header insert and both bulk copies succeed and
    ''' the transaction commits. The caller's TBMarca and TBCategoria are modified in place: their
    ''' idconsignacion_parametro values are overwritten and a column may be removed. If the audit id
    ''' comes back as 0 or less, or the movement call returns False, the function returns the
    ''' Boolean default False without committing, and closing the connection at the end of the Using
    ''' block discards the open transaction.
    ''' </summary>
    Function nuevo(ByVal BE As TelviZo.BusinessEntities.ConsignacionParametros_BE, ByVal TBMarca As DataTable, ByVal TBCategoria As DataTable) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Dim Command As DbCommand
        Dim sTsql As String
        Dim resultado As Integer
        sTsql = ""

        Try

            Using Connection As DbConnection = db.CreateConnection

                Connection.Open()
                Dim Transaccion As DbTransaction = Connection.BeginTransaction
                Try

                    ' Resetting to 0 makes the next check always true, so each insert obtains a
                    ' fresh audit id from Auditoria_DAO.Nuevo whatever value the caller set.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("CONSIGNACION_PARAMETRO_PERSONA", Transaccion)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", Transaccion) Then
                            ' The next id is computed inside the transaction. UPDLOCK with
                            ' HOLDLOCK keeps the range locked until commit, so a concurrent nuevo
                            ' waits instead of reading the same maximum. With a maximum of 41 the
                            ' result is 42, and an empty table yields 1 through isnull.
                            sTsql = "SELECT isnull(max(idconsignacion_parametro),0)+1 FROM CONSIGNACION_PARAMETRO_PERSONA WITH (UPDLOCK, HOLDLOCK) "
                            Command = db.GetSqlStringCommand(sTsql)
                            Command.CommandTimeout = 100000000
                            resultado = db.ExecuteScalar(Command, Transaccion)
                            Command.Dispose()

                            ' The new header takes the id computed above, and the child rows below
                            ' reuse the same value. Only flag_marca and codigo_estado are sent as
                            ' parameters, with Nothing replaced by an empty string.
                            sTsql = "insert into CONSIGNACION_PARAMETRO_PERSONA (idconsignacion_parametro, idpersona, porc_asegurado, flag_marca, fecha_inicio, fecha_fin, codigo_estado, idauditoria, IDTIPO_CONSIGNACION) values( '" & resultado & "', '"
                            sTsql = sTsql & BE.idpersona & "', '" & BE.porc_asegurado & "', @flag_marca, '" & BusinessEntities.Definiciones.MiFecha(BE.fecha_inicio.Date) & "','" & BusinessEntities.Definiciones.MiFecha(BE.fecha_fin.Date) & "', @codigo_estado,'" & BE.idauditoria & "','" & BE.IDTIPO_CONSIGNACION & "');"

                            Command = db.GetSqlStringCommand(sTsql)
                            Command.CommandTimeout = 100000000
                            Command.Parameters.Add(New SqlParameter("@flag_marca", If(BE.flag_marca, "")))
                            Command.Parameters.Add(New SqlParameter("@codigo_estado", If(BE.codigo_estado, "")))
                            ' An insert of a single VALUES row affects exactly one row, so any
                            ' other count rolls back and returns False.
                            If db.ExecuteNonQuery(Command, Transaccion) = 1 Then

                                ' Each brand row is stamped with the new header id before copying,
                                ' so rows built before the header existed still link to it.
                                For Each m As DataRow In TBMarca.Rows
                                    m("idconsignacion_parametro") = resultado
                                Next
                                ' A table shaped like traerMarca's result has marca at ordinal 5,
                                ' after idconsignacion_parametro, secuencia, codigo_marca,
                                ' porc_asegurado and flag_marca. Removing that join-only column
                                ' leaves the columns that SqlBulkCopy maps by ordinal, since no
                                ' column mappings are set. The check uses the name, but the
                                ' removal uses the position.
                                If TBMarca.Columns.Contains("marca") Then
                                    TBMarca.Columns.RemoveAt(5)
                                End If
                                ' AcceptChanges removes rows marked Deleted from the table, so the
                                ' bulk copy writes only the rows still present.
                                TBMarca.AcceptChanges()
                                ' The bulk copy joins the same connection and transaction, so a
                                ' failure here, or in the category copy, rolls back the header and
                                ' audit writes in the Catch block.
                                Using copiar As New SqlClient.SqlBulkCopy(Connection, Data.SqlClient.SqlBulkCopyOptions.Default, Transaccion)
                                    copiar.BatchSize = 1000
                                    copiar.BulkCopyTimeout = 999999999
                                    copiar.DestinationTableName = "CONSIGNACION_PARAMETRO_PERSONA_MARCA"
                                    copiar.WriteToServer(TBMarca)
                                End Using
                                ' Category rows get the same header id, and the column at ordinal
                                ' 5 is CATEGORIA in traerCategoria's shape.
                                For Each c As DataRow In TBCategoria.Rows
                                    c("idconsignacion_parametro") = resultado
                                Next
                                If TBCategoria.Columns.Contains("categoria") Then
                                    TBCategoria.Columns.RemoveAt(5)
                                End If
                                TBCategoria.AcceptChanges()

                                Using copiar As New SqlClient.SqlBulkCopy(Connection, Data.SqlClient.SqlBulkCopyOptions.Default, Transaccion)
                                    copiar.BatchSize = 1000
                                    copiar.BulkCopyTimeout = 999999999
                                    copiar.DestinationTableName = "CONSIGNACION_PARAMETRO_PERSONA_CATEGORIA"
                                    copiar.WriteToServer(TBCategoria)
                                End Using

                                Transaccion.Commit()
                                nuevo = True
                            Else
                                nuevo = False
                                Transaccion.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    nuevo = False
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing header and replaces all of its brand and category rows within one
    ''' transaction. Unlike nuevo, it reuses BE.idauditoria when it is non-zero and creates an audit
    ''' entry only when it is 0. The caller's DataTables are modified in place exactly as in nuevo.
    ''' </summary>
    Function actualizar(ByVal BE As TelviZo.BusinessEntities.ConsignacionParametros_BE, ByVal TBMarca As DataTable, ByVal TBCategoria As DataTable) As Boolean
        Dim Command As DbCommand
        Dim sTsql As String = ""
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Try

            Using Connection As DbConnection = db.CreateConnection

                Connection.Open()
                Dim Transaccion As DbTransaction = Connection.BeginTransaction
                Try
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("CONSIGNACION_PARAMETRO_PERSONA", Transaccion)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", Transaccion) Then
                            ' The UPDATE and both child DELETEs run as one batch, so the old
                            ' children are cleared before the new ones are bulk-copied. The header
                            ' keeps its idconsignacion_parametro.
                            sTsql = "UPDATE CONSIGNACION_PARAMETRO_PERSONA SET  idpersona='" & BE.idpersona & "',flag_marca=@flag_marca,porc_asegurado='" & BE.porc_asegurado & "',"
                            sTsql = sTsql & "Fecha_inicio='" & BusinessEntities.Definiciones.MiFecha(BE.fecha_inicio.Date) & "',fecha_fin='" & BusinessEntities.Definiciones.MiFecha(BE.fecha_fin.Date) & "',"
                            sTsql = sTsql & "codigo_estado=@codigo_estado,idauditoria='" & BE.idauditoria & "', IDTIPO_CONSIGNACION='" & BE.IDTIPO_CONSIGNACION & "' "
                            sTsql = sTsql & " WHERE idconsignacion_parametro='" & BE.idconsignacion_parametro & "';"

                            sTsql = sTsql & "delete from CONSIGNACION_PARAMETRO_PERSONA_CATEGORIA where idconsignacion_parametro='" & BE.idconsignacion_parametro & "'; "
                            sTsql = sTsql & "delete from CONSIGNACION_PARAMETRO_PERSONA_MARCA where idconsignacion_parametro='" & BE.idconsignacion_parametro & "'; "


                            Command = db.GetSqlStringCommand(sTsql)
                            Command.CommandTimeout = 100000000
                            Command.Parameters.Add(New SqlParameter("@flag_marca", If(BE.flag_marca, "")))
                            Command.Parameters.Add(New SqlParameter("@codigo_estado", If(BE.codigo_estado, "")))
                            ' ExecuteNonQuery sums the rows affected by all statements in the
                            ' batch. For example, an updated header with three old category rows
                            ' and two old brand rows gives 6. Only a total of 0 rolls back.
                            If db.ExecuteNonQuery(Command, Transaccion) >= 1 Then

                                ' Rows are stamped with the existing header id, so they attach to
                                ' the record that was just updated.
                                For Each m As DataRow In TBMarca.Rows
                                    m("idconsignacion_parametro") = BE.idconsignacion_parametro
                                Next
                                ' Same ordinal-5 display column removal as in nuevo, so the
                                ' remaining columns line up with
                                ' CONSIGNACION_PARAMETRO_PERSONA_MARCA.
                                If TBMarca.Columns.Contains("marca") Then
                                    TBMarca.Columns.RemoveAt(5)
                                End If
                                TBMarca.AcceptChanges()
                                Using copiar As New SqlClient.SqlBulkCopy(Connection, Data.SqlClient.SqlBulkCopyOptions.Default, Transaccion)
                                    copiar.BatchSize = 1000
                                    copiar.BulkCopyTimeout = 999999999
                                    copiar.DestinationTableName = "CONSIGNACION_PARAMETRO_PERSONA_MARCA"
                                    copiar.WriteToServer(TBMarca)
                                End Using
                                For Each c As DataRow In TBCategoria.Rows
                                    c("idconsignacion_parametro") = BE.idconsignacion_parametro
                                Next
                                If TBCategoria.Columns.Contains("categoria") Then
                                    TBCategoria.Columns.RemoveAt(5)
                                End If
                                TBCategoria.AcceptChanges()

                                ' Category rows are inserted only after the brand copy succeeds.
                                ' Both copies share the transaction, so the deleted children come
                                ' back if either copy fails.
                                Using copiar As New SqlClient.SqlBulkCopy(Connection, Data.SqlClient.SqlBulkCopyOptions.Default, Transaccion)
                                    copiar.BatchSize = 1000
                                    copiar.BulkCopyTimeout = 999999999
                                    copiar.DestinationTableName = "CONSIGNACION_PARAMETRO_PERSONA_CATEGORIA"
                                    copiar.WriteToServer(TBCategoria)
                                End Using
                                Transaccion.Commit()
                                actualizar = True
                            Else
                                Transaccion.Rollback()
                                actualizar = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Transaccion.Rollback()
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim Command As DbCommand
        Dim sTsql As String
        Try
            Using Connection As DbConnection = db.CreateConnection
                Dim resultado As Boolean
                Connection.Open()
                Dim Transaccion As DbTransaction = Connection.BeginTransaction
                Try
                    Dim nFilas As Integer
                    ' All three DELETE statements reuse the same @1 parameter, so one value drives
                    ' the whole batch.
                    sTsql = "DELETE FROM CONSIGNACION_PARAMETRO_PERSONA WHERE idconsignacion_parametro=@1;"
                    sTsql += " DELETE FROM CONSIGNACION_PARAMETRO_PERSONA_CATEGORIA WHERE idconsignacion_parametro=@1;"
                    sTsql += " DELETE FROM CONSIGNACION_PARAMETRO_PERSONA_MARCA WHERE idconsignacion_parametro=@1;"

                    Command = db.GetSqlStringCommand(sTsql)
                    Command.CommandTimeout = 100000000
                    Command.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    Command.Parameters("@1").Value = id
                    nFilas = db.ExecuteNonQuery(Command, Transaccion)

                    ' The delete commits when at least one row was removed in total. A
                    ' header with two brand rows gives 3 and commits. A header with no child rows
                    ' gives 1 and also commits.
                    resultado = nFilas >= 1

                    If resultado Then
                        Transaccion.Commit()
                        eliminar = True
                    Else
                        Transaccion.Rollback()
                        eliminar = False
                    End If
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks a header as codigo_estado '02' and stamps it with the audit id, leaving its brand and
    ''' category rows untouched. A missing IdAuditoria of 0 is replaced by a new audit entry.
    ''' Nuevo_Movimientos is called before the update, so the movement row and the status change
    ''' commit or vanish together.
    ''' </summary>
    Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim proceso As DbCommand
        Dim sTsql As String
        Dim conex As System.Data.DataTable = New DataTable
        Try

            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim Transaccion As DbTransaction = connection.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CONSIGNACION_PARAMETRO_PERSONA", Transaccion)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", Transaccion) Then

                            sTsql = "UPDATE CONSIGNACION_PARAMETRO_PERSONA SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idconsignacion_parametro='" & Id & "'"
                            proceso = db.GetSqlStringCommand(sTsql)
                            proceso.CommandTimeout = 100000000
                            ' The transaction commits only when the UPDATE matched the header.
                            If db.ExecuteNonQuery(proceso, Transaccion) >= 1 Then
                                Transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit steps fail or no header row matched. Nothing is
                    ' committed, so closing the connection in the Using block discards the audit
                    ' rows written so far.
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads one header by id with NOLOCK and passes the result table and a new entity to
    ''' Util.llenaEntidad, returning whatever that call gives back. The query uses a typed integer
    ''' parameter and no transaction.
    ''' </summary>
    Function traerPorID(ByVal id As Integer) As BusinessEntities.ConsignacionParametros_BE

        Dim Be As New BusinessEntities.ConsignacionParametros_BE
        Dim proceso As DbCommand
        Dim db As Sql.SqlDatabase

        Dim Tb As New DataTable
        Dim sTsql As String
        sTsql = "Select idconsignacion_parametro, idpersona, porc_asegurado, flag_marca, fecha_inicio, fecha_fin, codigo_estado, idauditoria,IDTIPO_CONSIGNACION from CONSIGNACION_PARAMETRO_PERSONA  WITH(NOLOCK) where idconsignacion_parametro=@1"
        db = New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        proceso = db.GetSqlStringCommand(sTsql)
        Try

            proceso.CommandTimeout = 100000000
            proceso.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            proceso.Parameters("@1").Value = id

            ' ExecuteDataSet opens and closes its own connection, so no Using block is needed
            ' here.
            Tb = db.ExecuteDataSet(proceso).Tables(0)
            Be = Util.llenaEntidad(Be, Tb)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Be

    End Function

    ''' <summary>
    ''' Lists headers joined to M_PERSONAS, so a header whose idpersona has no match in that table
    ''' is left out. IDTIPO_CONSIGNACION is returned as a label: 0 gives 'CONSIGNADO', 1 gives
    ''' 'CONSIGNATARIO' and any other value, including NULL, gives 'SIN ASIGNAR'.
    ''' </summary>
    Function traerTodos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim Command As DbCommand
        Dim sTsql As String = "Select a.idconsignacion_parametro, a.idpersona, b.PERSONA, porc_asegurado, flag_marca, fecha_inicio, fecha_fin, a.codigo_estado, a.idauditoria,case when a.IDTIPO_CONSIGNACION = 0 then 'CONSIGNADO' when a.IDTIPO_CONSIGNACION = 1 then 'CONSIGNATARIO' else 'SIN ASIGNAR' end as IDTIPO_CONSIGNACION  from CONSIGNACION_PARAMETRO_PERSONA a WITH(NOLOCK)  inner join M_PERSONAS b  WITH(NOLOCK) on a.IDPERSONA = b.IDPERSONA "
        ' A Date compared with Nothing is compared with its default value. The filter is therefore
        ' added only when both dates are set, and passing the default Date for either one returns
        ' every row.
        If desde <> Nothing And hasta <> Nothing Then
            ' Only the first eight characters of MiFecha's output are used. Both bounds are
            ' strict: a record starting exactly on desde or ending exactly on hasta is excluded.
            sTsql &= " where  fecha_inicio >'" & BusinessEntities.Definiciones.MiFecha(desde).Substring(0, 8) & "' and fecha_fin <'" & BusinessEntities.Definiciones.MiFecha(hasta).Substring(0, 8) & "'"
        End If
        Command = db.GetSqlStringCommand(sTsql)
        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the brand rows of one header in the six-column shape that nuevo and actualizar
    ''' accept back, with marca last at ordinal 5. A NULL flag_marca is returned as '0'. The inner
    ''' join omits brand rows whose codigo_marca is missing from M_MARCAS.
    ''' </summary>
    Function traerMarca(ByVal idconsignacion_parametro As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim Command As DbCommand
        Dim sTsql As String = " SELECT a.idconsignacion_parametro, a.secuencia, a.codigo_marca, a.porc_asegurado, isnull(a.flag_marca,'0') as flag_marca , b.marca  FROM CONSIGNACION_PARAMETRO_PERSONA_MARCA a  WITH(NOLOCK)  INNER JOIN M_MARCAS b  WITH(NOLOCK) ON a.codigo_marca  = b.codigo_marca  WHERE a.idconsignacion_parametro = " & idconsignacion_parametro

        Command = db.GetSqlStringCommand(sTsql)
        Try
            Command.CommandTimeout = 100000000
            Return db.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the category rows of one header with CATEGORIA at ordinal 5, the column the writers
    ''' strip before bulk copy. The inner join with familia_categorias omits rows whose idcategoria
    ''' has no match. The id is an Integer, so the concatenated WHERE value is always numeric.
    ''' </summary>
    Function traerCategoria(ByVal idconsignacion_parametro As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim Command As DbCommand
        Dim sTsql As String = " SELECT a.idconsignacion_parametro, a.secuencia, a.codigo_marca, a.idcategoria, a.porc_asegurado, b.CATEGORIA  FROM consignacion_parametro_persona_categoria a  WITH(NOLOCK)  INNER JOIN familia_categorias b  WITH(NOLOCK) ON a.idcategoria  = b.idcategoria  WHERE a.idconsignacion_parametro = " & idconsignacion_parametro

        Command = db.GetSqlStringCommand(sTsql)
        Try
            Command.CommandTimeout = 100000000

            Return db.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
