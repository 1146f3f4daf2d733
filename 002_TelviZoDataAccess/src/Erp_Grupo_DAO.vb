Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System
''' <summary>
''' Reads and writes groups in erp_grupos and their user memberships in erp_grupo_usuario on SQL
''' Server through Enterprise Library's SqlDatabase. The read methods return DataTables or a filled
''' Erp_Grupo_BE. Every write method first records an audit entry through Auditoria_DAO: it reuses
''' the audit id already on the entity or row when that id is nonzero, and creates a new one
''' otherwise. Nuevo, the single-entity Actualiza and Elimina open their own connection and
''' transaction and commit or roll back themselves. The list overload of Actualiza and Extorna run
''' inside a transaction passed in by the caller and leave commit or rollback to the caller. Each
''' method rethrows any failure as a plain Exception that carries only the original message.
''' </summary>
Public Class Erp_Grupo_DAO
    ''' <summary>
    ''' Returns one row per group-and-member pair, so a group with three members appears three
    ''' times. Because of the LEFT JOINs, a group with no members still yields one row, with null
    ''' nombre and cargo.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(ByVal Filtro As String) As DataTable
        ' A null idestado is read as '1', so groups with no state stay in the list. A member-less
        ' row survives the user check because its null code becomes '', which differs from '05'. A
        ' null idauditoria comes back as 0.
        Dim Sql As String = "SELECT a.idgrupo,a.grupo,a.idestado,c.nombre,c.cargo,ISNULL(a.idauditoria,0) AS idauditoria FROM erp_grupos a with (nolock) LEFT JOIN erp_grupo_usuario b with (nolock) ON a.idgrupo=b.idgrupo LEFT JOIN sys_usuarios c with (nolock) ON b.codigo_usuario=c.codigo_usuario WHERE isnull(a.idestado,'1')<>'5' AND isnull(c.codigo_usuario,'')<>'05' "

        ' Filtro is appended as raw SQL after AND, so it must be a complete predicate that uses
        ' the aliases a, b and c. In VB, Nothing compares equal to "", so Nothing also adds no
        ' condition. The base query ends with a space so that the appended AND stays separated.
        If Filtro <> "" Then
            Sql += "AND " + Filtro
        End If

        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand = DB.GetSqlStringCommand(Sql)
        Dim TB As New DataTable
        Dim newcolumn As DataColumn = New DataColumn()
        Try
            DbComando.CommandTimeout = 100000000
            TB = DB.ExecuteDataSet(DbComando).Tables(0)

            ' Adds an Int32-typed copy of idestado named codigo_estado. The DataRow converts each
            ' value on assignment, so idestado must hold something convertible to an integer.
            newcolumn = New DataColumn()
            newcolumn.DataType = System.Type.GetType("System.Int32")
            newcolumn.ColumnName = "codigo_estado"
            TB.Columns.Add(newcolumn)
            TB.AcceptChanges()
            For Each row As DataRow In TB.Rows
                row("codigo_estado") = row("idestado")
            Next
            ' Resets every row to Unchanged after the copy loop, so the returned table reports no
            ' pending edits.
            TB.AcceptChanges()
            Return TB
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the member codes of one group. The WHERE test on b.codigo_usuario compares NULL for
    ''' members with no matching sys_usuarios row, which SQL treats as unknown, so those members are
    ''' dropped. Listar_Todos_Cabecera keeps them through ISNULL.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdGrupo As Int32) As DataTable
        Dim Sql As String = "SELECT a.codigo_usuario FROM erp_grupo_usuario a with (nolock) LEFT JOIN sys_usuarios b with (nolock) ON a.codigo_usuario=b.codigo_usuario " +
                            "WHERE a.idgrupo='" & IdGrupo & "' AND b.codigo_usuario<>'05'"

        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand = DB.GetSqlStringCommand(Sql)
        Try
            DbComando.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DbComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the group header and all its members in one transaction. It returns True only when
    ''' the header insert affects one row and the member batch affects exactly as many rows as there
    ''' are Detalles. Any other outcome rolls back and returns False, and an exception rolls back
    ''' and is rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Erp_Grupo_BE) As Boolean
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand
        Dim Contador_Detalle As Int32 = 0
        Dim Id As Int32 = 0
        Try
            Using connection As DbConnection = DB.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' A zero IdAuditoria means the entity has no audit record yet. One is created
                    ' inside the same transaction, and its id is stored back on BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("erp_grupos", transaction)
                    End If

                    ' A non-positive audit id, or a failed movement insert, skips all writes and
                    ' falls through to the rollback below.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Grupo, transaction) Then
                            ' The next id is the current maximum plus one. For example, a highest
                            ' idgrupo of 41 gives 42, and an empty table gives 1. UPDLOCK with
                            ' HOLDLOCK keeps the read locked until this transaction ends, so a
                            ' concurrent Nuevo blocks here instead of computing the same id.
                            Dim Sql As String = "SELECT TOP 1 idgrupo FROM erp_grupos WITH (UPDLOCK, HOLDLOCK) ORDER BY idgrupo DESC"
                            DbComando = DB.GetSqlStringCommand(Sql)
                            DbComando.CommandTimeout = 100000000

                            Using oReader As DbDataReader = DB.ExecuteReader(DbComando, transaction)
                                If oReader.HasRows() Then
                                    While oReader.Read()
                                        Id = oReader("idgrupo") + 1
                                    End While
                                Else
                                    Id = 1
                                End If
                                oReader.Close()
                            End Using
                            DbComando.Dispose()

                            Sql = ""
                            ' The numeric values are placed in the text as quoted literals, while
                            ' the name and observation go in as parameters. A Nothing name or
                            ' observation is stored as an empty string.
                            Sql = "INSERT INTO erp_grupos (idgrupo,grupo,obs,idestado,idauditoria) VALUES ('" & Id & "',@grupo,@obs,'" & BE.IdEstado & "','" & BE.IdAuditoria & "') "
                            DbComando = DB.GetSqlStringCommand(Sql)
                            DbComando.CommandTimeout = 100000000
                            DB.AddInParameter(DbComando, "@grupo", DbType.String, If(BE.Grupo, ""))
                            DB.AddInParameter(DbComando, "@obs", DbType.String, If(BE.Obs, ""))
                            If DB.ExecuteNonQuery(DbComando, transaction) = 1 Then
                                Dim Sql_Detalle As String = ""
                                ' Builds one batch with one INSERT per member, each with its own
                                ' numbered parameter. For example, three Detalles give @usuario1
                                ' to @usuario3 and a Contador_Detalle of 3. If Detalles is
                                ' Nothing, the loop throws and the catch rolls everything back.
                                For Each Det As Erp_Grupo_BE.DetalleBE In BE.Detalles
                                    Contador_Detalle = Contador_Detalle + 1
                                    Sql_Detalle += "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES ('" & Id & "',@usuario" & Contador_Detalle & "); "
                                Next
                                ' A group with no members is committed with just its header.
                                If Sql_Detalle = "" Then
                                    transaction.Commit()
                                    Return True
                                End If

                                DbComando = DB.GetSqlStringCommand(Sql_Detalle)
                                DbComando.CommandTimeout = 100000000
                                Dim Indice As Int32 = 0
                                ' This loop walks the same Detalles in the same order, so each
                                ' Indice matches the parameter number written into the SQL above.
                                For Each Det As Erp_Grupo_BE.DetalleBE In BE.Detalles
                                    Indice = Indice + 1
                                    DB.AddInParameter(DbComando, "@usuario" & Indice, DbType.String, If(Det.Codigo_Usuario, ""))
                                Next
                                ' For a multi-statement batch, SQL Server returns the total rows
                                ' affected across all statements. Each INSERT adds one row, so
                                ' three members must return exactly 3, or the whole group is
                                ' rolled back.
                                If DB.ExecuteNonQuery(DbComando, transaction) = Contador_Detalle Then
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
    ''' Loads one group by id. When no row matches, it returns a new entity with IdGrupo 0, which
    ''' callers can test for "not found".
    ''' </summary>
    Public Shared Function Obtener(ByVal IdGrupo As Int32) As Erp_Grupo_BE
        Dim Sql As String = "SELECT idgrupo,grupo,obs,idestado,idauditoria FROM erp_grupos WHERE idgrupo='" & IdGrupo & "'"
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand = DB.GetSqlStringCommand(Sql)
        Dim BE As New Erp_Grupo_BE
        Try
            DbComando.CommandTimeout = 100000000
            Using oReader As DbDataReader = DB.ExecuteReader(DbComando)
                If oReader.HasRows() Then
                    While oReader.Read()
                        ' Null columns become defaults: 0 for the ids, an empty string for the
                        ' texts, and 1 for the state, matching how Listar_Todos_Cabecera treats a
                        ' null idestado.
                        BE.IdGrupo = IIf(IsDBNull(oReader("idgrupo")), 0, oReader("idgrupo"))
                        BE.Grupo = IIf(IsDBNull(oReader("grupo")), "", oReader("grupo"))
                        BE.Obs = IIf(IsDBNull(oReader("obs")), "", oReader("obs"))
                        BE.IdEstado = IIf(IsDBNull(oReader("idestado")), 1, oReader("idestado"))
                        BE.IdAuditoria = IIf(IsDBNull(oReader("idauditoria")), 0, oReader("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            BE.IdGrupo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the header, then replaces the whole membership list: it deletes every member row of
    ''' the group and re-inserts BE.Detalles, all in one transaction. The audit movement is recorded
    ''' with code 2 and the group name.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Erp_Grupo_BE) As Boolean
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand
        Dim Contador_Detalle As Int32 = 0
        Try
            Using connection As DbConnection = DB.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("erp_grupos", transaction)
                    End If

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Grupo, transaction) Then
                            Dim Sql As String = "UPDATE erp_grupos SET grupo=@grupo,obs=@obs,idestado='" & BE.IdEstado & "',idauditoria='" & BE.IdAuditoria & "' WHERE idgrupo='" & BE.IdGrupo & "'"
                            DbComando = DB.GetSqlStringCommand(Sql)
                            DbComando.CommandTimeout = 100000000
                            DB.AddInParameter(DbComando, "@grupo", DbType.String, If(BE.Grupo, ""))
                            DB.AddInParameter(DbComando, "@obs", DbType.String, If(BE.Obs, ""))
                            ' An IdGrupo with no matching row updates 0 rows, which leads to
                            ' rollback and False.
                            If DB.ExecuteNonQuery(DbComando, transaction) = 1 Then
                                Dim Sql_Detalle As String = ""
                                'ELIMINAR USUARIOS DE ESTE GRUPO
                                Sql_Detalle = "DELETE FROM erp_grupo_usuario WHERE idgrupo='" & BE.IdGrupo & "'"
                                DbComando = DB.GetSqlStringCommand(Sql_Detalle)
                                DbComando.CommandTimeout = 100000000
                                ' The delete's row count is not checked, so a group that had no
                                ' members passes through.
                                DB.ExecuteNonQuery(DbComando, transaction)

                                'ACTUALIZAR DETALLES LUEGO DE ELIMINACION TOTAL
                                Sql_Detalle = ""
                                DbComando.Dispose()
                                For Each Det As Erp_Grupo_BE.DetalleBE In BE.Detalles
                                    Contador_Detalle = Contador_Detalle + 1
                                    Sql_Detalle += "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES ('" & BE.IdGrupo & "',@usuario" & Contador_Detalle & "); "
                                Next
                                ' An empty Detalles list commits the group with no members left.
                                If Sql_Detalle = "" Then
                                    transaction.Commit()
                                    Return True
                                End If

                                DbComando = DB.GetSqlStringCommand(Sql_Detalle)
                                DbComando.CommandTimeout = 100000000
                                Dim Indice As Int32 = 0
                                For Each Det As Erp_Grupo_BE.DetalleBE In BE.Detalles
                                    Indice = Indice + 1
                                    DB.AddInParameter(DbComando, "@usuario" & Indice, DbType.String, If(Det.Codigo_Usuario, ""))
                                Next
                                ' Only the INSERT batch is counted here. For example, two Detalles
                                ' must return exactly 2.
                                If DB.ExecuteNonQuery(DbComando, transaction) = Contador_Detalle Then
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

    Public Shared Function Actualiza(ByVal BE As List(Of Erp_Grupo_BE), ByVal Codigo_Usuario As String, transaction As DbTransaction) As Boolean
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand
        Dim Contador_Detalle As Int32 = 0
        Try
            Dim Sql_Detalle As String = ""
            If Not IsNothing(BE) Then
                For Each EBE As Erp_Grupo_BE In BE
                    If EBE.IdAuditoria = 0 Then
                        EBE.IdAuditoria = Auditoria_DAO.Nuevo("erp_grupos", transaction)
                    End If

                    If EBE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(EBE.IdAuditoria, 2, "AGREGANDO UN USUARIO", transaction) Then
                            Contador_Detalle = Contador_Detalle + 1
                            Sql_Detalle += "UPDATE erp_grupos SET idauditoria='" & EBE.IdAuditoria & "' WHERE idgrupo='" & EBE.IdGrupo & "'; INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES ('" & EBE.IdGrupo & "',@usuario); "
                        Else
                            ' Returning False here skips the batch, but audit rows already written
                            ' in this call stay in the caller's transaction. Whether they are kept
                            ' depends on the caller's commit or rollback.
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Next
            End If

            If Sql_Detalle <> "" Then
                DbComando = DB.GetSqlStringCommand(Sql_Detalle)
                DbComando.CommandTimeout = 100000000
                DB.AddInParameter(DbComando, "@usuario", DbType.String, If(Codigo_Usuario, ""))
                ' ExecuteNonQuery with a transaction runs on that transaction's connection. Each
                ' group contributes an UPDATE and an INSERT, so three existing groups return 6.
                ' The test only requires at least one affected row per group, which here means at
                ' least 3.
                If DB.ExecuteNonQuery(DbComando, transaction) >= Contador_Detalle Then
                    Return True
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
    ''' Removes a group and its memberships in its own transaction. The batch deletes members first,
    ''' so no membership row is left pointing to a removed group.
    ''' </summary>
    Public Shared Function Elimina(ByVal IdGrupo As Int32) As Boolean
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand
        Try
            Using connection As DbConnection = DB.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Dim Sql As String = "DELETE FROM erp_grupo_usuario WHERE idgrupo='" & IdGrupo & "'; DELETE FROM erp_grupos WHERE idgrupo='" & IdGrupo & "'; "
                    DbComando = DB.GetSqlStringCommand(Sql)
                    DbComando.CommandTimeout = 100000000
                    ' The count covers both deletes. A group with no members returns 1 and passes.
                    ' An unknown id returns 0, which rolls back and returns False.
                    If DB.ExecuteNonQuery(DbComando, transaction) >= 1 Then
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

    ''' <summary>
    ''' For each row of TB, removes Codigo_Usuario from the group named by that row's idgrupo,
    ''' inside the caller's transaction. The audit movement is recorded with code 11. TB must carry
    ''' idauditoria and idgrupo columns, as Listar_Todos_Cabecera's result does.
    ''' </summary>
    Public Shared Function Extorna(ByVal TB As DataTable, ByVal Codigo_Usuario As String, ByVal transaction As DbTransaction) As Boolean
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand
        Dim Contador_Detalle As Int32 = 0
        Try
            Dim Sql_Detalle As String = ""
            If TB.Rows.Count > 0 Then
                For Each FILA As DataRow In TB.Rows
                    ' A zero audit id is replaced by a newly created one, and that new id is
                    ' written back into the caller's DataTable row.
                    If FILA.Item("idauditoria") = 0 Then
                        FILA.Item("idauditoria") = Auditoria_DAO.Nuevo("erp_grupos", transaction)
                    End If

                    If FILA.Item("idauditoria") > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(FILA.Item("idauditoria"), 11, "EXTORNACION DE UN USUARIO", transaction) Then
                            Contador_Detalle = Contador_Detalle + 1
                            Sql_Detalle += "UPDATE erp_grupos SET " +
                                              "idauditoria='" & FILA.Item("idauditoria") & "' " +
                                              "WHERE idgrupo='" & FILA.Item("idgrupo") & "'; " +
                                            "DELETE FROM erp_grupo_usuario " +
                                              "WHERE idgrupo='" & FILA.Item("idgrupo") & "' AND " +
                                                    "codigo_usuario=@usuario; "
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Next
            End If

            If Sql_Detalle <> "" Then
                DbComando = DB.GetSqlStringCommand(Sql_Detalle)
                DbComando.CommandTimeout = 100000000
                DB.AddInParameter(DbComando, "@usuario", DbType.String, If(Codigo_Usuario, ""))
                ' Each row contributes an UPDATE and a DELETE. For example, two rows return 4 when
                ' the user belonged to both groups. If the user was not a member, the DELETE
                ' affects 0 rows but the UPDATEs still make the test pass.
                If DB.ExecuteNonQuery(DbComando, transaction) >= Contador_Detalle Then
                    Return True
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
    ''' Returns the id and name of groups whose idestado is '1'. Since no As clause is declared,
    ''' callers receive Object and must cast it to DataTable.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim Sql As String = "SELECT idgrupo,grupo FROM erp_grupos WHERE idestado='1'"
        Dim DB As New SqlDatabase(General.Conexion())
        Dim DbComando As DbCommand = DB.GetSqlStringCommand(Sql)
        Try
            DbComando.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(DbComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
