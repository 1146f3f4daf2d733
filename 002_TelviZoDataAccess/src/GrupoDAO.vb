' Reads and writes user groups in erp_grupos and their member lists in erp_grupo_usuario through
' the Enterprise Library SqlDatabase built from General.Conexion. Every method is Shared and
' builds its own database object, so no state is kept between calls. Nuevo and Actualiza run the
' group row and its member rows in one transaction and report failure through their return value.
' The other methods either return a value or wrap any failure in a plain Exception that carries
' only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Utilitarios

Public Class GrupoDAO

    ''' <summary>
    ''' Returns one row per group and member pair, because of the LEFT JOINs. A group with no
    ''' members still appears once, with null nombre and cargo. Groups whose idestado equals '05'
    ''' are left out.
    ''' </summary>
    Public Shared Function ListaTodos() As DataTable
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "SELECT G.idgrupo,G.grupo,G.obs,G.idestado,U.nombre,U.cargo FROM erp_grupos G with (nolock) LEFT JOIN erp_grupo_usuario L with (nolock) ON G.idgrupo=L.idgrupo LEFT JOIN sys_usuarios U with (nolock) ON U.codigo_usuario=L.codigo_usuario WHERE G.idestado<>'05'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Dim dtReturn As New DataTable

        Dim colEstado As DataColumn

        Try
            dtReturn = db.ExecuteDataSet(cmd).Tables(0)
            'Se debe agregar una columna para los nombres de los estados

            colEstado = New DataColumn
            ' Adds a computed "estado" column that holds a readable name for idestado, since the
            ' query only returns the code.
            colEstado.DataType = Type.GetType("System.String")
            colEstado.ColumnName = "estado"
            dtReturn.Columns.Add(colEstado)

            Dim Estado As Definiciones.eEstado
            Dim dr As DataRow
            For Each dr In dtReturn.Rows
                ' The stored code is cast to the eEstado enum. ToString gives the member name, or
                ' the plain number if no member has that value. Underscores are then turned into
                ' spaces, so a member named A_B would show as "A B".
                Estado = dr.Item("idestado")
                dr.Item("estado") = Estado.ToString.Replace("_", " ")
            Next
            ' Marks the filled-in estado values as unchanged, so the rows don't show up as
            ' modified to callers.
            dtReturn.AcceptChanges()

            Return dtReturn

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function



    ''' <summary>
    ''' Returns True only when the group row and its full member list were all written. Any failure
    ''' rolls back the whole transaction and returns False instead of throwing.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As GrupoBE) As Boolean
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String

        sSql = "UPDATE erp_grupos SET grupo=@grupo,obs=@obs WHERE idgrupo='" & BE.IDGrupo & "'"

        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@grupo", DbType.String, If(BE.Grupo, ""))
        db.AddInParameter(cmd, "@obs", DbType.String, If(BE.Obs, ""))
        Dim cmd2 As DbCommand
        Dim cmd3 As DbCommand
        Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Dim tx As DbTransaction = conn.BeginTransaction()
            Try

                ' If the UPDATE doesn't hit exactly one row, for example when the id doesn't
                ' exist, nothing is written and False is returned.
                If db.ExecuteNonQuery(cmd, tx) <> 1 Then
                    tx.Rollback()
                    Return False
                Else
                    ' Membership is replaced, not merged. All existing members are deleted, then
                    ' the current list is inserted again. The delete and the inserts share the
                    ' transaction, so a failed insert leaves the old members in place.
                    sSql = "DELETE FROM erp_grupo_usuario WHERE idgrupo='" & BE.IDGrupo & "'"
                    cmd2 = db.GetSqlStringCommand(sSql)
                    db.ExecuteNonQuery(cmd2, tx)

                    'Actualiza los usuarios si es que los hubiera
                    sSql = ""
                    If BE.Usuarios.Count > 0 Then
                        Dim n As Integer = 0
                        For Each usuario As String In BE.Usuarios
                            ' Builds one batch with one INSERT per user, each with its own
                            ' parameter. Three users give @usuario0, @usuario1 and @usuario2.
                            sSql = sSql & "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (" & BE.IDGrupo & ",@usuario" & n & ");"
                            n += 1
                        Next

                        cmd3 = db.GetSqlStringCommand(sSql)
                        n = 0
                        For Each usuario As String In BE.Usuarios
                            ' Parameters are added in the same order as the loop above, so index n
                            ' matches the placeholder of the same number.
                            db.AddInParameter(cmd3, "@usuario" & n, DbType.String, If(usuario, ""))
                            n += 1
                        Next
                        ' For a batch, ExecuteNonQuery returns the total rows affected, so three
                        ' users must give 3. Any other total undoes the whole update.
                        If db.ExecuteNonQuery(cmd3, tx) <> BE.Usuarios.Count Then
                            tx.Rollback()
                            Return False
                        End If
                    End If

                    tx.Commit()
                    Return True

                End If

            Catch ex As Exception
                tx.Rollback()
                Return False
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Returns the new group id, or 0 if anything failed, with the transaction rolled back.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As GrupoBE) As Integer

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        ' Reads the highest existing idgrupo. Within the transaction, UPDLOCK and HOLDLOCK keep
        ' the lock until commit, so two concurrent calls can't both read the same maximum.
        Dim sSql As String = "SELECT TOP 1 idgrupo FROM erp_grupos WITH (UPDLOCK, HOLDLOCK) ORDER BY idgrupo DESC"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Dim cmd2 As DbCommand

        Dim Id As Integer

        Using conn As DbConnection = db.CreateConnection()
            conn.Open()
            Dim tx As DbTransaction = conn.BeginTransaction()
            Try
                Using dr As DbDataReader = db.ExecuteReader(cmd, tx)
                    If dr.HasRows Then
                        dr.Read()
                        ' The next id is the highest plus one. If the highest is 7, the new group
                        ' gets 8. An empty table starts at 1.
                        Id = dr.Item("idgrupo") + 1
                    Else
                        Id = 1
                    End If
                End Using

                ' New groups are always inserted with idestado 1.
                sSql = "INSERT INTO erp_grupos (idgrupo,grupo,obs,idestado) VALUES (" & Id & ",@grupo,@obs,1)"
                cmd = db.GetSqlStringCommand(sSql)
                db.AddInParameter(cmd, "@grupo", DbType.String, If(BE.Grupo, ""))
                db.AddInParameter(cmd, "@obs", DbType.String, If(BE.Obs, ""))

                If db.ExecuteNonQuery(cmd, tx) <> 1 Then
                    tx.Rollback()
                    Return 0
                Else
                    'Actualizar los Usuarios del grupo
                    sSql = ""
                    If BE.Usuarios.Count > 0 Then
                        Dim n As Integer = 0
                        For Each usuario As String In BE.Usuarios
                            sSql = sSql & "INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (" & Id & ",@usuario" & n & ");"
                            n += 1
                        Next

                        cmd2 = db.GetSqlStringCommand(sSql)
                        n = 0
                        For Each usuario As String In BE.Usuarios
                            db.AddInParameter(cmd2, "@usuario" & n, DbType.String, If(usuario, ""))
                            n += 1
                        Next
                        ' Same batch check as in Actualiza. A shortfall undoes the group insert
                        ' too, so no group is left without its members.
                        If db.ExecuteNonQuery(cmd2, tx) <> BE.Usuarios.Count Then
                            tx.Rollback()
                            Return 0
                        End If
                    End If

                    tx.Commit()
                    Return Id

                End If

            Catch ex As Exception
                tx.Rollback()
                Return 0

            End Try

        End Using


    End Function

    ''' <summary>
    ''' Returns a one-column table of codigo_usuario values for the group. The table is empty when
    ''' the group has no members.
    ''' </summary>
    Public Shared Function ListaUsuarios(ByVal IDGrupo As Integer) As DataTable
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "SELECT codigo_usuario FROM erp_grupo_usuario with (nolock) WHERE idgrupo=" & IDGrupo
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)

        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' If no group row matches, an empty GrupoBE comes back. Its IDGrupo, Grupo and Usuarios are
    ''' not filled, so callers must check for that.
    ''' </summary>
    Public Shared Function Leer(ByVal IDGrupo As Integer) As GrupoBE

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "SELECT * FROM erp_grupos WHERE idgrupo='" & IDGrupo & "' "
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Dim BE As New GrupoBE
        Dim listaUsu As New List(Of String)

        Try
            Using drG As DbDataReader = db.ExecuteReader(cmd)
                If drG.HasRows Then
                    drG.Read()
                    ' Database nulls become Nothing, so missing text or state doesn't surface as
                    ' DBNull.
                    BE.Grupo = IIf(IsDBNull(drG.Item("grupo")), Nothing, drG.Item("grupo"))
                    BE.IDEstado = IIf(IsDBNull(drG.Item("idestado")), Nothing, drG.Item("idestado"))
                    BE.IDGrupo = IDGrupo
                    BE.Obs = IIf(IsDBNull(drG.Item("obs")), Nothing, drG.Item("obs"))
                    'Obtener los usuarios del grupo
                    sSql = "SELECT codigo_usuario FROM erp_grupo_usuario with (nolock) WHERE idgrupo=" & IDGrupo
                    cmd = db.GetSqlStringCommand(sSql)

                    ' The member query runs while drG is still open. It uses a separate
                    ' ExecuteReader call on the database object.
                    Using drU As DbDataReader = db.ExecuteReader(cmd)
                        If drU.HasRows Then
                            While drU.Read
                                listaUsu.Add(drU.Item("codigo_usuario"))
                            End While
                        End If
                    End Using
                    ' Usuarios is assigned even when there are no members, as an empty list,
                    ' whenever the group exists.
                    BE.Usuarios = listaUsu

                End If

            End Using

            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets idestado to 2. Returns True only when exactly one row changed, so an unknown id gives
    ''' False.
    ''' </summary>
    Public Shared Function Bloquear(ByVal IDGrupo As Integer) As Boolean
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "UPDATE erp_grupos SET idestado=" & 2 & " WHERE idgrupo=" & IDGrupo
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)

        Try
            Return db.ExecuteNonQuery(cmd) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets idestado to 1, with the same one-row rule as Bloquear.
    ''' </summary>
    Public Shared Function DesBloquear(ByVal IDGrupo As Integer) As Boolean
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "UPDATE erp_grupos SET idestado=" & 1 & " WHERE idgrupo='" & IDGrupo & "'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)

        Try
            Return db.ExecuteNonQuery(cmd) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the group by setting idestado to 5, keeping the row itself. The membership delete
    ''' runs only if that update hit one row. The two commands run separately, not in a transaction,
    ''' and the delete's row count isn't checked.
    ''' </summary>
    Public Shared Function Eliminar(ByVal IDGrupo As Integer) As Boolean
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "UPDATE erp_grupos SET idestado=" & 5 & " WHERE idgrupo=" & IDGrupo
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)


        Try
            If db.ExecuteNonQuery(cmd) = 1 Then
                'Eliminar los Usuarios del grupo

                sSql = "DELETE FROM erp_grupo_usuario WHERE idgrupo=" & IDGrupo
                cmd = db.GetSqlStringCommand(sSql)
                db.ExecuteNonQuery(cmd)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns only idgrupo and grupo, with one row per group and no member join. It uses the same
    ''' '05' filter as ListaTodos.
    ''' </summary>
    Public Shared Function ListaCB() As DataTable
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim sSql As String = "SELECT idgrupo,grupo FROM erp_grupos WHERE idestado<>'05'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)

        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
