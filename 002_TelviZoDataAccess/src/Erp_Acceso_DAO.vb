' Reads and maintains access grants kept in erp_acceso (a header tied to a group) and
' erp_acceso_det (module, program code and access type per line), through Enterprise Library's
' SqlDatabase. Both listing functions run a query, add display columns whose text comes from the
' eModulo and eTipoAcceso enum names, and drop rows whose module is absent from
' General_DAO.Lista_CB_Modulos. Nuevo, Actualiza and Elimina each open their own connection and
' transaction. Nuevo and Actualiza first make sure an audit record exists and log a movement
' through Auditoria_DAO, then write header and detail rows, committing only when every
' affected-row count matches. Detail values travel as numbered parameters created by
' AgregarParametro.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General
Public Class Erp_Acceso_DAO

    ''' <summary>
    ''' Returns one row per distinct combination of access, module, program and group, with the
    ''' module shown as readable text. The LEFT JOINs keep a header that has no details, leaving
    ''' idmodulo, programa and grupo as DBNull.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        ' The GROUP BY collapses the detail lines of an access that share a module and program
        ' into a single row. ISNULL turns a missing audit id into 0.
        Dim Cadena As String = "SELECT a.idacceso,b.idmodulo,c.programa,d.grupo,ISNULL(a.idauditoria,0) AS idauditoria FROM erp_acceso a LEFT JOIN erp_acceso_det b ON a.idacceso=b.idacceso LEFT JOIN erp_programas c ON b.codigo=c.codigo LEFT JOIN erp_grupos d ON a.idgrupo=d.idgrupo GROUP BY a.idacceso,b.idmodulo,c.programa,d.grupo,a.idauditoria"
        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand = DataBase.GetSqlStringCommand(Cadena)
        Dim dtReturn As New DataTable
        Dim dtAux As New DataTable
        Dim dcFila As New DataColumn
        Dim drFila As DataRow
        Dim eModulo As eModulo

        Try
            oCommand.CommandTimeout = 100000000
            dtReturn = DataBase.ExecuteDataSet(oCommand).Tables(0)
            dtAux = General_DAO.Lista_CB_Modulos

            dcFila = New DataColumn
            dcFila.DataType = System.Type.GetType("System.String")
            dcFila.ColumnName = "modulo"
            dtReturn.Columns.Add(dcFila)
            ' Marks the freshly filled rows Unchanged, so the Delete calls in the loop only flag
            ' rows as Deleted instead of removing them from the collection that For Each is
            ' walking.
            dtReturn.AcceptChanges()

            For Each drFila In dtReturn.Rows
                ' A DBNull module is treated as 0. Converting the enum to text gives the member
                ' name, or just the number when no member has that value; a member named A_B is
                ' shown as "A B".
                eModulo = IIf(IsDBNull(drFila("idmodulo")), 0, drFila("idmodulo"))
                drFila("modulo") = eModulo.ToString.Replace("_", " ")
                ' Keeps only modules present in the module list. The id is embedded as a quoted
                ' literal in the DataTable.Select filter, and a null id is searched for as '0'.
                If dtAux.Select("idmodulo='" & IIf(IsDBNull(drFila("idmodulo")), 0, drFila("idmodulo")) & "'").Length = 0 Then
                    drFila.Delete()
                End If
            Next

            ' Physically removes the rows flagged by Delete, so callers only see rows whose module
            ' is in the list.
            dtReturn.AcceptChanges()

            Return dtReturn

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a checklist over the full program list, setting "ok" to True for each program line
    ''' that already belongs to the given access. Each row also gets readable module and access-type
    ''' text.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdAcceso As Integer) As DataTable

        Dim Cadena As String = "SELECT idmodulo,codigo,tipoacceso FROM erp_acceso_det WHERE idacceso='" & IdAcceso & "'"
        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand = DataBase.GetSqlStringCommand(Cadena)
        Dim dcFila As New DataColumn
        Dim dtReturn, dtAux, dtGeneral As DataTable
        Dim drFila As DataRow
        Dim eModulo As eModulo
        Dim eTipoAcceso As eTipoAcceso
        Try
            oCommand.CommandTimeout = 100000000

            ' dtGeneral holds the detail lines stored for this access. It is only searched in the
            ' loop and is never returned.
            dtGeneral = DataBase.ExecuteDataSet(oCommand).Tables(0)
            ' The rows returned come from the program list, not from the access itself, so every
            ' program appears whether or not it was granted.
            dtReturn = Erp_Programa_DAO.Listar_Todos_Cabecera
            dtAux = General_DAO.Lista_CB_Modulos

            dcFila = New DataColumn
            dcFila.DataType = System.Type.GetType("System.String")
            dcFila.ColumnName = "modulo"
            dtReturn.Columns.Add(dcFila)

            dcFila = New DataColumn
            dcFila.DataType = System.Type.GetType("System.String")
            dcFila.ColumnName = "acceso"
            dtReturn.Columns.Add(dcFila)

            dcFila = New DataColumn
            dcFila.DataType = System.Type.GetType("System.Boolean")
            dcFila.ColumnName = "ok"
            dtReturn.Columns.Add(dcFila)

            ' Commits the schema change and puts the rows in the Unchanged state, so the later
            ' Delete calls flag rows rather than removing them during enumeration.
            dtReturn.AcceptChanges()

            For Each drFila In dtReturn.Rows
                eModulo = IIf(IsDBNull(drFila("idmodulo")), 0, drFila("idmodulo"))
                drFila("modulo") = eModulo.ToString.Replace("_", " ")

                ' The access type is read from the "idacceso" column of the program list. A DBNull
                ' value becomes 0 before it is converted to enum text.
                eTipoAcceso = IIf(IsDBNull(drFila("idacceso")), 0, drFila("idacceso"))
                drFila("acceso") = eTipoAcceso.ToString.Replace("_", " ")

                ' A row is ticked only when module, program code and access type all match one
                ' stored detail line. For example, module 2, code 15 and type 1 gives True only if
                ' dtGeneral holds exactly that triple.
                If dtGeneral.Select("idmodulo='" & IIf(IsDBNull(drFila("idmodulo")), 0, drFila("idmodulo")) & "' AND codigo='" & IIf(IsDBNull(drFila("codigo")), 0, drFila("codigo")) & "' AND tipoacceso='" & IIf(IsDBNull(drFila("idacceso")), 0, drFila("idacceso")) & "'").Length > 0 Then
                    drFila("ok") = True
                Else
                    drFila("ok") = False
                End If

                ' Programs whose module is not in the module list are flagged for removal. The
                ' AcceptChanges after the loop then drops them.
                If dtAux.Select("idmodulo='" & IIf(IsDBNull(drFila("idmodulo")), 0, drFila("idmodulo")) & "'").Length = 0 Then
                    drFila.Delete()
                End If

            Next

            dtReturn.AcceptChanges()

            Return dtReturn
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new access header with its detail lines in one transaction. Returns True only when
    ''' the audit step succeeds, the header insert affects one row and the detail batch affects as
    ''' many rows as there are details. Otherwise it rolls back and returns False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Erp_Acceso_BE) As Boolean

        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand
        Dim cont As Integer = 0
        Dim codigo As Integer = 0

        Try
            Using cn As Common.DbConnection = DataBase.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try

                    ' A zero audit id means "create one". The new id is written back onto BE, so
                    ' the caller's object keeps it even when the transaction later rolls back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("erp_acceso", tr)
                    End If

                    If BE.IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, General.eTipoCambio.Nuevo, "ACCESOS", tr) Then
                            ' The UPDLOCK and HOLDLOCK hints keep the range being read locked
                            ' until this transaction ends. Another concurrent Nuevo therefore
                            ' waits instead of reading the same highest id.
                            Dim Cadena As String = "SELECT TOP 1 idacceso FROM erp_acceso WITH (UPDLOCK, HOLDLOCK) ORDER BY idacceso DESC"
                            oCommand = DataBase.GetSqlStringCommand(Cadena)
                            oCommand.CommandTimeout = 100000000

                            Using dr As Common.DbDataReader = DataBase.ExecuteReader(oCommand, tr)
                                If dr.HasRows Then
                                    While dr.Read
                                        ' TOP 1 yields a single row, so the loop runs once. If the
                                        ' highest id is 41 the new access gets 42, and an empty
                                        ' table gives 1.
                                        codigo = dr("idacceso") + 1
                                    End While
                                Else
                                    codigo = 1
                                End If
                                dr.Close()
                            End Using
                            oCommand.Dispose()

                            Cadena = ""
                            Cadena = "INSERT INTO erp_acceso (idacceso,idgrupo,codigo_usuario,idauditoria,tipo)" & _
                                     " VALUES ('" & codigo & "','" & BE.IdGrupo & "',@codigo_usuario,'" & BE.IdAuditoria & "','G') "
                            oCommand = DataBase.GetSqlStringCommand(Cadena)
                            oCommand.CommandTimeout = 100000000
                            DataBase.AddInParameter(oCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                            If DataBase.ExecuteNonQuery(oCommand, tr) = 1 Then

                                Dim CadenaDetalle As String = ""
                                ' One INSERT per detail goes into a single batch, with parameter
                                ' names suffixed by a running counter. For three details this
                                ' gives @idmodulo1 through @tipoacceso3.
                                For Each detalle As Erp_Acceso_BE.DetalleBE In BE.Detalles
                                    cont = cont + 1
                                    CadenaDetalle = CadenaDetalle & "INSERT INTO erp_acceso_det (idacceso,idmodulo,codigo,tipoacceso)" & _
                                                    "VALUES ('" & codigo & "',@idmodulo" & cont & ",@codigo" & cont & ",@tipoacceso" & cont & "); "
                                Next

                                ' With no details, only the header is committed.
                                If cont = 0 Then
                                    tr.Commit()
                                    Return True
                                End If

                                Dim oCommand2 As Common.DbCommand = DataBase.GetSqlStringCommand(CadenaDetalle)
                                oCommand2.CommandTimeout = 100000000

                                Dim indice As Integer = 0
                                ' This loop must visit BE.Detalles in the same order as the loop
                                ' that built the SQL, so each numbered parameter lines up with its
                                ' statement.
                                For Each detalle As Erp_Acceso_BE.DetalleBE In BE.Detalles
                                    indice = indice + 1
                                    AgregarParametro(oCommand2, "@idmodulo" & indice, detalle.IdModulo)
                                    AgregarParametro(oCommand2, "@codigo" & indice, detalle.Codigo)
                                    AgregarParametro(oCommand2, "@tipoacceso" & indice, detalle.TipoAcceso)
                                Next

                                ' For a batch of several INSERTs, ExecuteNonQuery returns the sum
                                ' of affected rows. Three details must report 3, and any other
                                ' total falls through to the rollback.
                                If DataBase.ExecuteNonQuery(oCommand2, tr) = cont Then
                                    tr.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a check fails: no audit id, the movement is not logged, the
                    ' header count is not 1, or the detail count differs.
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    ' Callers receive a plain Exception that carries only the original message.
                    ' The original exception type and stack trace are not kept.
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one access header. When no row matches, it returns a new entity with IdAcceso set to
    ''' 0, so callers test that field rather than checking for Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdAcceso As Integer) As Erp_Acceso_BE

        Dim Cadena As String = "SELECT idacceso,idgrupo,codigo_usuario,idauditoria FROM erp_acceso WHERE idacceso='" & IdAcceso & "'"
        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand = DataBase.GetSqlStringCommand(Cadena)
        Dim entidad As New Erp_Acceso_BE

        Try
            oCommand.CommandTimeout = 100000000

            Using dr As Common.DbDataReader = DataBase.ExecuteReader(oCommand)
                If dr.HasRows Then
                    ' Each DBNull column becomes 0 or an empty string. If several rows matched,
                    ' the values of the last row read would be kept.
                    While dr.Read
                        entidad.IdAcceso = IIf(IsDBNull(dr("idacceso")), 0, dr("idacceso"))
                        entidad.IdGrupo = IIf(IsDBNull(dr("idgrupo")), 0, dr("idgrupo"))
                        entidad.Codigo_Usuario = IIf(IsDBNull(dr("codigo_usuario")), "", dr("codigo_usuario"))
                        entidad.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))

                    End While
                    Return entidad
                End If
            End Using

            entidad.IdAcceso = 0
            Return entidad

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the header fields and the whole detail set of an existing access in one
    ''' transaction, following the same audit and row-count checks as Nuevo.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Erp_Acceso_BE) As Boolean

        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand
        Dim cont As Integer = 0
        Dim Cadena As String

        Try
            Using cn As Common.DbConnection = DataBase.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("erp_acceso", tr)
                    End If

                    If BE.IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, General.eTipoCambio.Actualiza, "ACCESOS", tr) Then

                            Cadena = "UPDATE erp_acceso SET idgrupo='" & BE.IdGrupo & "',codigo_usuario=@codigo_usuario,idauditoria='" & BE.IdAuditoria & "'" & _
                                    " WHERE idacceso='" & BE.IdAcceso & "'"
                            oCommand = DataBase.GetSqlStringCommand(Cadena)
                            oCommand.CommandTimeout = 100000000
                            DataBase.AddInParameter(oCommand, "@codigo_usuario", DbType.String, If(BE.Codigo_Usuario, ""))

                            ' The update must affect exactly one row, so a nonexistent IdAcceso
                            ' leads to rollback and False.
                            If DataBase.ExecuteNonQuery(oCommand, tr) = 1 Then

                                Cadena = ""
                                Cadena = "DELETE FROM erp_acceso_det WHERE idacceso='" & BE.IdAcceso & "'"
                                oCommand = DataBase.GetSqlStringCommand(Cadena)
                                oCommand.CommandTimeout = 100000000
                                ' The row count of this delete is not checked, so an access with
                                ' no stored details goes through. The old details are removed
                                ' before the new set is inserted.
                                DataBase.ExecuteNonQuery(oCommand, tr)

                                Cadena = ""
                                oCommand.Dispose()

                                For Each detalle As Erp_Acceso_BE.DetalleBE In BE.Detalles
                                    cont = cont + 1
                                    Cadena = Cadena & "INSERT INTO erp_acceso_det (idacceso,idmodulo,codigo,tipoacceso)" & _
                                                    "VALUES ('" & BE.IdAcceso & "',@idmodulo" & cont & ",@codigo" & cont & ",@tipoacceso" & cont & "); "
                                Next

                                ' An empty BE.Detalles commits the header update with the access
                                ' left without details.
                                If cont = 0 Then
                                    tr.Commit()
                                    Return True
                                End If

                                oCommand = DataBase.GetSqlStringCommand(Cadena)
                                oCommand.CommandTimeout = 100000000

                                Dim indice As Integer = 0
                                For Each detalle As Erp_Acceso_BE.DetalleBE In BE.Detalles
                                    indice = indice + 1
                                    AgregarParametro(oCommand, "@idmodulo" & indice, detalle.IdModulo)
                                    AgregarParametro(oCommand, "@codigo" & indice, detalle.Codigo)
                                    AgregarParametro(oCommand, "@tipoacceso" & indice, detalle.TipoAcceso)
                                Next

                                ' Each re-inserted detail must count as one affected row. Any
                                ' shortfall rolls back the delete as well.
                                If DataBase.ExecuteNonQuery(oCommand, tr) = cont Then
                                    tr.Commit()
                                    Return True
                                End If

                            End If

                        End If
                    End If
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

    ''' <summary>
    ''' Deletes the detail lines and the header in one batch inside a transaction.
    ''' </summary>
    Public Shared Function Elimina(ByVal IdAcceso As Integer) As Boolean

        Dim DataBase As New SqlDatabase(Conexion())
        Dim oCommand As Common.DbCommand

        Try
            Using cn As Common.DbConnection = DataBase.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try

                    Dim Cadena As String = "DELETE FROM erp_acceso_det WHERE idacceso='" & IdAcceso & "'; DELETE FROM erp_acceso WHERE idacceso='" & IdAcceso & "'; "
                    oCommand = DataBase.GetSqlStringCommand(Cadena)
                    oCommand.CommandTimeout = 100000000

                    ' The count is summed across both DELETEs, so an access with 3 details returns
                    ' 4. A count of 0 means the id matched nothing, so the transaction is rolled
                    ' back and False is returned.
                    If DataBase.ExecuteNonQuery(oCommand, tr) >= 1 Then
                        tr.Commit()
                        Return True
                    End If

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

    ''' <summary>
    ''' Creates a parameter without an explicit DbType, so the provider infers the type from the
    ''' value. A Nothing value is sent as an empty string rather than as DBNull.
    ''' </summary>
    Private Shared Sub AgregarParametro(ByVal oCommand As Common.DbCommand, ByVal Nombre As String, ByVal Valor As Object)
        Dim oParametro As Common.DbParameter = oCommand.CreateParameter()
        oParametro.ParameterName = Nombre
        oParametro.Value = If(Valor, CObj(""))
        oCommand.Parameters.Add(oParametro)
    End Sub
End Class
