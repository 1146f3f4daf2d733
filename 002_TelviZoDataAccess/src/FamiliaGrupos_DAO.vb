' Reads and writes rows of the familia_grupos table, where each group is identified by a four-part
' key of category, line, subline and group ids. The lookup methods build their SQL by appending
' one filter per id greater than zero, so passing 0 for an id means it is not filtered. Nuevo and
' Actualiza run inside a single transaction: they first ensure an audit header exists through
' Auditoria_DAO, then log a movement, and only then touch the table, rolling back if any step
' fails. Each method builds its own SqlDatabase from General.Conexion, so calls share no state and
' need no set order.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.SqlCe
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration

Imports TelviZo.BusinessEntities

Public Class FamiliaGrupos_DAO

    ''' <summary>
    ''' Returns one Familia_Grupo_BE filled from the rows the filtered query yields. Each row read
    ''' overwrites the same object, so only the last matching row survives. When nothing matches,
    ''' the method returns a new object with Idgrupo set to 0 as the not-found marker. For example,
    ''' idcategoria=3 with the other ids at 0 produces "... where 1=1 and a.idcategoria=3" and can
    ''' match many rows.
    ''' </summary>
    Public Function traerGrupoPorID(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer, ByVal idgrupo As Integer) As Familia_Grupo_BE
        Dim resultado As New DataTable
        Dim lista As Familia_Grupo_BE
        Dim strquery As String = ""

        Dim db As New SqlDatabase(General.Conexion)


        ' The "1=1" lets every optional filter start with " and", whichever filters end up
        ' appended.
        strquery = "select a.idlinea,a.idcategoria,a.idsublinea,a.idgrupo,grupo,a.abreviado,a.usuario_comprador,secuencia_grupo ,idauditoria,codigo_estado from familia_grupos a where  1=1 "
        If idcategoria > 0 Then
            strquery &= " and a.idcategoria=" & idcategoria
        End If
        If idlinea > 0 Then
            strquery &= " and a.idlinea=" & idlinea
        End If
        If idsublinea > 0 Then
            strquery &= " and a.idsublinea=" & idsublinea
        End If
        If idgrupo > 0 Then
            strquery &= " and a.idgrupo=" & idgrupo
        End If


        Dim cmd As DbCommand = db.GetSqlStringCommand(strquery)
        lista = New Familia_Grupo_BE

        Try
            ' CommandTimeout is in seconds, so this value lets the query run for as long as it
            ' needs. The other methods use the same value.
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' Null columns fall back to "" for text and id fields, "01" for
                        ' codigo_estado and 0 for idauditoria and secuencia_grupo.
                        lista.Idcategoria = IIf(IsDBNull(dr("idcategoria")), "", dr("idcategoria"))
                        lista.Idlinea = IIf(IsDBNull(dr("idlinea")), "", dr("idlinea"))
                        lista.IdsubLinea = IIf(IsDBNull(dr("idsublinea")), "", dr("idsublinea"))
                        lista.Idgrupo = IIf(IsDBNull(dr("idgrupo")), "", dr("idgrupo"))
                        lista.Grupo = IIf(IsDBNull(dr("grupo")), "", dr("grupo"))
                        lista.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        ' A null state becomes "01", the same value that Lista_CB treats as the
                        ' selectable state.
                        lista.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        lista.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        lista.Usuario_comprador = IIf(IsDBNull(dr("usuario_comprador")), "", dr("usuario_comprador"))
                        lista.Secuencia_grupo = IIf(IsDBNull(dr("secuencia_grupo")), 0, dr("secuencia_grupo"))

                    End While
                    ' Returning from inside the Using still closes the reader before control
                    ' leaves.
                    Return lista
                End If

            End Using
            ' Reached only when the reader had no rows. The caller gets default properties and
            ' Idgrupo 0.
            lista.Idgrupo = 0
            Return lista
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text.
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns a DataTable of groups together with the names and sequences of their category, line
    ''' and subline. The LEFT JOINs keep groups whose parent rows are absent, with nulls in those
    ''' columns. Groups whose grupo is null or empty are always excluded. The id filters follow the
    ''' same rule as traerGrupoPorID: only ids above zero are applied.
    ''' </summary>
    Public Function traerGrupos(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer, ByVal idgrupo As Integer) As DataTable
        Dim resultado As New DataTable
        Dim strquery As String = ""

        Dim db As New SqlDatabase(General.Conexion)

        Try
            strquery = "select a.idlinea,a.idcategoria,a.idsublinea,a.idgrupo,grupo,a.abreviado,a.usuario_comprador,secuencia_grupo" _
                & " ,categoria,linea,sublinea,secuencia_categoria,secuencia_linea,secuencia_sublinea,isnull(a.idauditoria,0) as idauditoria,a.codigo_estado" _
                & " from familia_grupos a" _
                & " LEFT JOIN familia_categorias b ON a.idcategoria=b.idcategoria" _
                & " LEFT JOIN familia_lineas c ON a.idcategoria=c.idcategoria AND a.idlinea=c.idlinea" _
                & " left join familia_sublineas d on a.idcategoria=d.idcategoria and a.idlinea=d.idlinea and a.idsublinea=d.idsublinea" _
                & " where isnull(grupo,'')<>''  "

            If idcategoria > 0 Then
                strquery &= " and a.idcategoria=" & idcategoria
            End If
            If idlinea > 0 Then
                strquery &= " and a.idlinea=" & idlinea
            End If
            If idsublinea > 0 Then
                strquery &= " and a.idsublinea=" & idsublinea
            End If
            If idgrupo > 0 Then
                strquery &= " and a.idgrupo=" & idgrupo
            End If


            ' idauditoria is already wrapped in isnull in the SELECT, so it comes back as 0 rather
            ' than null.
            Dim cmd As DbCommand = db.GetSqlStringCommand(strquery)
            cmd.CommandTimeout = 100000000
            ' The single SELECT yields one result set. A query with no matches returns an empty
            ' table, not an error.
            resultado = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado
    End Function


    ''' <summary>
    ''' Builds exactly the same query as traerGrupos and returns the same column set. A change to
    ''' one query has to be copied to the other for them to keep giving equal results.
    ''' </summary>
    Public Function traerGrupo(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer, ByVal idgrupo As Integer) As DataTable
        Dim resultado As New DataTable
        Dim strquery As String = ""

        Dim db As New SqlDatabase(General.Conexion)

        Try
            strquery = "select a.idlinea,a.idcategoria,a.idsublinea,a.idgrupo,grupo,a.abreviado,a.usuario_comprador,secuencia_grupo" _
                & " ,categoria,linea,sublinea,secuencia_categoria,secuencia_linea,secuencia_sublinea,isnull(a.idauditoria,0) as idauditoria,a.codigo_estado" _
                & " from familia_grupos a" _
                & " LEFT JOIN familia_categorias b ON a.idcategoria=b.idcategoria" _
                & " LEFT JOIN familia_lineas c ON a.idcategoria=c.idcategoria AND a.idlinea=c.idlinea" _
                & " left join familia_sublineas d on a.idcategoria=d.idcategoria and a.idlinea=d.idlinea and a.idsublinea=d.idsublinea" _
                & " where isnull(grupo,'')<>''  "

            If idcategoria > 0 Then
                strquery &= " and a.idcategoria=" & idcategoria
            End If
            If idlinea > 0 Then
                strquery &= " and a.idlinea=" & idlinea
            End If
            If idsublinea > 0 Then
                strquery &= " and a.idsublinea=" & idsublinea
            End If
            If idgrupo > 0 Then
                strquery &= " and a.idgrupo=" & idgrupo
            End If


            Dim cmd As DbCommand = db.GetSqlStringCommand(strquery)
            cmd.CommandTimeout = 100000000
            ' As in traerGrupos, an empty match yields an empty table.
            resultado = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Inserts a group and returns its new idgrupo, or 0 when audit creation, movement logging or
    ''' the insert does not succeed. The new id is the table-wide maximum idgrupo plus one, not a
    ''' per-subline count. If the highest idgrupo is 41, the row gets 42, and an empty table gives
    ''' 1. Any id in BE.Idgrupo is ignored.
    ''' </summary>
    Public Function Nuevo(ByVal BE As Familia_Grupo_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim Respuesta As Integer
        Dim SQL As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using tx As DbTransaction = cn.BeginTransaction
                    Try
                        ' The audit header is created only when the entity has none. The new id is
                        ' written back into BE, so the caller's object keeps it even if the
                        ' transaction is later rolled back.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_grupos", tx)
                        End If
                        If BE.IdAuditoria > 0 Then

                            ' Logs movement 1 with the group name in the same transaction. A False
                            ' result skips the insert and falls through to the rollback.
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Grupo, tx) = True Then

                                ' UPDLOCK with HOLDLOCK keeps the read locked until the
                                ' transaction ends. A concurrent Nuevo therefore waits instead of
                                ' reading the same maximum and computing a duplicate id.
                                SQL = "SELECT TOP 1 idgrupo FROM familia_grupos WITH (UPDLOCK, HOLDLOCK) ORDER BY idgrupo DESC"

                                Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
                                cmd.CommandTimeout = 100000000
                                ' The reader is passed the transaction because commands on a
                                ' connection with an open transaction must be enlisted in it.
                                Using dr As DbDataReader = db.ExecuteReader(cmd, tx)
                                    If dr.HasRows Then
                                        While dr.Read
                                            ' TOP 1 means this loop runs at most once. Val turns
                                            ' the column value into a number before the increment.
                                            Respuesta = Val(dr("idgrupo")) + 1
                                        End While
                                    Else
                                        Respuesta = 1
                                    End If

                                End Using
                                ' The reader is already closed by its Using block. This matters
                                ' because the insert below runs on the same connection.
                                cmd.Dispose()
                                SQL = "INSERT INTO familia_grupos (idcategoria,idlinea,idsublinea,idgrupo,grupo,codigo_estado,abreviado,idauditoria,usuario_comprador,secuencia_grupo) VALUES (" _
                                    & "@idcategoria,@idlinea,@idsublinea," _
                                    & "@idgrupo,@grupo,@codigo_estado,@abreviado," _
                                    & "@idauditoria,@usuario_comprador,@secuencia_grupo);"


                                Dim cmd2 As DbCommand = db.GetSqlStringCommand(SQL)
                                cmd2.CommandTimeout = 100000000
                                ' Every value is sent as a string, with nulls replaced by "", and
                                ' SQL Server converts each one to its column type. The numeric
                                ' fields are turned to text with CStr.
                                db.AddInParameter(cmd2, "@idcategoria", DbType.String, If(BE.Idcategoria, ""))
                                db.AddInParameter(cmd2, "@idlinea", DbType.String, If(BE.Idlinea, ""))
                                db.AddInParameter(cmd2, "@idsublinea", DbType.String, If(BE.IdsubLinea, ""))
                                db.AddInParameter(cmd2, "@idgrupo", DbType.String, CStr(Respuesta))
                                db.AddInParameter(cmd2, "@grupo", DbType.String, If(BE.Grupo, ""))
                                db.AddInParameter(cmd2, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                                db.AddInParameter(cmd2, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                                db.AddInParameter(cmd2, "@idauditoria", DbType.String, CStr(BE.IdAuditoria))
                                db.AddInParameter(cmd2, "@usuario_comprador", DbType.String, If(BE.Usuario_comprador, ""))
                                db.AddInParameter(cmd2, "@secuencia_grupo", DbType.String, CStr(BE.Secuencia_grupo))
                                ' The commit happens only when the insert reports at least one
                                ' affected row. Returning inside the Using blocks still disposes
                                ' the transaction and the connection.
                                If db.ExecuteNonQuery(cmd2, tx) >= 1 Then
                                    tx.Commit()
                                    Return Respuesta
                                End If

                            End If

                        End If

                        ' Reached when the audit id is still 0, the movement was not logged, or
                        ' the insert affected no rows. Nothing written in this transaction is
                        ' kept.
                        tx.Rollback()
                        Return 0

                    Catch ex As Exception
                        ' Undoes the audit rows and the insert before rethrowing. The outer Catch
                        ' then wraps the message once more.
                        tx.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the editable columns of the group matching all four key parts and returns True only
    ''' when exactly one row changed. The key columns themselves cannot be changed by this
    ''' statement. Audit handling mirrors Nuevo but logs movement 2.
    ''' </summary>
    Public Function Actualiza(ByVal BE As Familia_Grupo_BE) As Boolean
        Dim db As SqlDatabase
        Dim Respuesta As Boolean
        Dim SQL As String = ""

        db = New SqlDatabase(General.Conexion)

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using tx As DbTransaction = cn.BeginTransaction
                    Try
                        ' As in Nuevo, a fresh audit id is written back into BE before the outcome
                        ' is known.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_grupos", tx)
                        End If
                        If BE.IdAuditoria > 0 Then

                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Grupo, tx) = True Then

                                SQL = "UPDATE familia_grupos SET grupo=@grupo,abreviado=@abreviado,codigo_estado=@codigo_estado" _
                                        & ",usuario_comprador=@usuario_comprador,idauditoria=@idauditoria, secuencia_grupo=@secuencia_grupo" _
                                        & " WHERE idcategoria=@idcategoria and idlinea=@idlinea AND idsublinea=@idsublinea" _
                                        & " AND idgrupo=@idgrupo"
                                Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
                                cmd.CommandTimeout = 100000000
                                db.AddInParameter(cmd, "@grupo", DbType.String, If(BE.Grupo, ""))
                                db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                                db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                                db.AddInParameter(cmd, "@usuario_comprador", DbType.String, If(BE.Usuario_comprador, ""))
                                db.AddInParameter(cmd, "@idauditoria", DbType.String, CStr(BE.IdAuditoria))
                                db.AddInParameter(cmd, "@secuencia_grupo", DbType.String, CStr(BE.Secuencia_grupo))
                                db.AddInParameter(cmd, "@idcategoria", DbType.String, If(BE.Idcategoria, ""))
                                db.AddInParameter(cmd, "@idlinea", DbType.String, If(BE.Idlinea, ""))
                                db.AddInParameter(cmd, "@idsublinea", DbType.String, If(BE.IdsubLinea, ""))
                                db.AddInParameter(cmd, "@idgrupo", DbType.String, If(BE.Idgrupo, ""))
                                ' Requiring exactly 1 means that no match, or a key that somehow
                                ' matches several rows, rolls everything back and returns False.
                                If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                    tx.Commit()
                                    Return True
                                End If

                            End If

                        End If

                        tx.Rollback()
                        Return False

                    Catch ex As Exception
                        ' Rolls back the audit rows written earlier in this call before
                        ' rethrowing.
                        tx.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the id, name, abbreviation and sequence of the groups in one subline whose state is
    ''' "01" or null, sorted by name. Unlike the lookups, all three ids are always applied, so
    ''' passing 0 matches only rows stored with 0. No return type is declared, so the DataTable
    ''' comes back typed as Object.
    ''' </summary>
    Public Function Lista_CB(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer)
        Dim SQL As String

        ' The ids are embedded as quoted literals and compared against the key columns in SQL
        ' Server.
        SQL = "SELECT idgrupo,grupo,ISNULL(abreviado,'') AS abreviado,secuencia_grupo FROM familia_grupos WHERE ISNULL(codigo_estado,'01')='01' AND idcategoria='" _
            & idcategoria & "' AND idlinea='" & idlinea & "' AND idsublinea='" & idsublinea & "' ORDER BY grupo "

        Dim db As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = db.GetSqlStringCommand(SQL)

        Try
            Cmd.CommandTimeout = 100000000
            ' Returns the first and only result set. A subline with no active groups yields an
            ' empty table.
            Return db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the group with the given four-part key outside any transaction and without writing
    ''' an audit movement. It returns True when at least one row was removed and False when none
    ''' matched.
    ''' </summary>
    Public Function Elimina(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer, ByVal idgrupo As Integer) As Boolean
        Dim db As SqlDatabase
        Dim strquery As String = ""


        db = New SqlDatabase(General.Conexion)

        Try
            ' Each integer id is concatenated into a quoted literal. For example, the key 1,2,3,4
            ' produces "... idcategoria='1' AND idlinea='2' AND idsublinea='3' AND idgrupo='4'".
            strquery = "DELETE FROM familia_grupos WHERE idcategoria='" & idcategoria & "' AND idlinea='" & idlinea _
                & "' AND idsublinea='" & idsublinea & "' AND idgrupo='" & idgrupo & "'"

            Dim cmd As DbCommand = db.GetSqlStringCommand(strquery)
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) >= 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one group under the given category, line and subline already has
    ''' secuencia_grupo equal to secuencia. The four values are bound as Int parameters rather than
    ''' concatenated.
    ''' </summary>
    Public Function buscaSecuencia(ByVal idcategoria As Integer, ByVal idlinea As Integer, ByVal idsublinea As Integer, ByVal secuencia As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim Respuesta As Boolean
        Dim SQL As String = ""


        SQL = "select count(secuencia_grupo) from familia_grupos where idcategoria=@1 and idlinea=@2 and idsublinea=@3 and secuencia_grupo=@4"

        cmd = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idcategoria
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idlinea
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            cmd.Parameters("@3").Value = idsublinea
            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
            cmd.Parameters("@4").Value = secuencia

            ' COUNT always returns exactly one row, so ExecuteScalar gives a number here even when
            ' nothing matches. Zero maps to False.
            If db.ExecuteScalar(cmd) > 0 Then
                Respuesta = True
            Else
                Respuesta = False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Respuesta
    End Function


End Class
