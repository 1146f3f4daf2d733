' Reads and writes program records in erp_programas and their access links in erp_programa_acceso
' through Enterprise Library's SqlDatabase, using the connection string in General.Conexion. Each
' method creates its own database object, so calls share no state. Listar_Todos_Cabecera and
' Obtener_IdPrograma only read. Nuevo and Actualiza write the header row and then its access rows
' inside one transaction, commit only when each row count matches what was expected, and roll back
' otherwise. Any failure is rethrown as a plain Exception that carries only the original message.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Public Class Erp_Programa_DAO
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        ' The LEFT JOIN keeps programs that have no access rows, and such a program comes back
        ' once with idacceso as DBNull. A program with three accesses yields three rows that
        ' repeat idmodulo, codigo and programa.
        Dim SQLCadena As String = "SELECT a.idmodulo,a.codigo,a.programa,b.idacceso FROM erp_programas a LEFT JOIN erp_programa_acceso b ON a.idprograma=b.idprograma "
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand
        command = db.GetSqlStringCommand(SQLCadena)
        Try
            command.CommandTimeout = 100000000
            ' The query yields a single result set, so only the first table of the DataSet is
            ' returned.
            Dim dt = db.ExecuteDataSet(command).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the idprograma that matches both code and module, or 0 when no row matches or the
    ''' value is DBNull. The enum arguments are concatenated into the SQL text as their numeric
    ''' values. If several rows match, each loop pass overwrites the result, so the last row read
    ''' wins.
    ''' </summary>
    Public Shared Function Obtener_IdPrograma(Codigo As General.ePrograma, IdModulo As General.eModulo) As Integer
        Dim SQLCadena As String = "SELECT idprograma FROM erp_programas WHERE codigo='" & Codigo & "' AND idmodulo='" & IdModulo & "'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand
        command = db.GetSqlStringCommand(SQLCadena)

        Try
            Using dr As DbDataReader = db.ExecuteReader(command)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object, which is converted to
                        ' Integer when assigned to the function name.
                        Obtener_IdPrograma = IIf(IsDBNull(dr.Item("idprograma")), 0, dr.Item("idprograma"))
                    End While
                Else
                    Return 0
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a program under a newly generated id, plus one access row per detail, in one
    ''' transaction. Returns True on commit and False after a rollback caused by an unexpected row
    ''' count.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.Erp_Programa_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim idprograma As Integer = 0
        Dim i As Integer = 0
        Dim SQLCadena, SQLDetalle As String
        ' Holds the access ids as strings, in the same order as the numbered @idaccesoN
        ' placeholders, so that index n binds to @idacceso(n+1).
        Dim Accesos As New List(Of String)

        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                Using tx As DbTransaction = conection.BeginTransaction
                    Try
                        ' UPDLOCK with HOLDLOCK keeps the lock until the transaction ends. Another
                        ' transaction taking the same locks waits here instead of reading the same
                        ' highest id before this insert commits.
                        SQLCadena = "SELECT TOP 1 idprograma FROM erp_programas WITH (UPDLOCK, HOLDLOCK) ORDER BY idprograma DESC"
                        cmd = db.GetSqlStringCommand(SQLCadena)
                        cmd.CommandTimeout = 100000000
                        Using reader As DbDataReader = db.ExecuteReader(cmd, tx)
                            If reader.HasRows Then
                                While reader.Read
                                    ' The next id is the highest existing id plus one, so a
                                    ' highest id of 41 gives 42. An empty table takes the Else
                                    ' branch and gives 1.
                                    idprograma = reader.Item("idprograma") + 1
                                End While
                            Else
                                idprograma = 1
                            End If
                            reader.Close()
                        End Using
                        cmd.Dispose()

                        SQLCadena = ""
                        SQLCadena = "INSERT INTO erp_programas (idprograma,codigo,idmodulo,programa) VALUES (@idprograma,@codigo,@idmodulo,@programa)"
                        cmd = db.GetSqlStringCommand(SQLCadena)
                        ' Every value is sent as text, and "" & turns a Nothing field into an
                        ' empty string.
                        db.AddInParameter(cmd, "@idprograma", DbType.String, "" & idprograma)
                        db.AddInParameter(cmd, "@codigo", DbType.String, "" & BE.Codigo)
                        db.AddInParameter(cmd, "@idmodulo", DbType.String, "" & BE.IdModulo)
                        db.AddInParameter(cmd, "@programa", DbType.String, If(BE.Programa, ""))
                        cmd.CommandTimeout = 100000000
                        ' Work continues only when exactly one header row was inserted. Otherwise
                        ' control falls through to the rollback below.
                        If db.ExecuteNonQuery(cmd, tx) = 1 Then
                            SQLDetalle = ""
                            If IsNothing(BE.Detalles) = False Then
                                For Each Det As BusinessEntities.Erp_Programa_BE.DetalleBE In BE.Detalles
                                    i += 1
                                    ' All detail inserts are joined into one command text, each
                                    ' with its own numbered placeholder and sharing @idprograma.
                                    ' For example, two details give "...@idacceso1);
                                    ' ...@idacceso2); ".
                                    SQLDetalle &= "INSERT INTO erp_programa_acceso (idprograma,idacceso) VALUES (@idprograma,@idacceso" & i & "); "
                                    Accesos.Add("" & Det.IdAcceso)
                                Next
                            End If
                            ' When Detalles is Nothing or empty, only the header row is committed.
                            If SQLDetalle = "" Then
                                tx.Commit()
                                Return True
                            Else
                                Dim cmdD As DbCommand
                                cmdD = db.GetSqlStringCommand(SQLDetalle)
                                db.AddInParameter(cmdD, "@idprograma", DbType.String, "" & idprograma)
                                For n As Integer = 0 To Accesos.Count - 1
                                    db.AddInParameter(cmdD, "@idacceso" & (n + 1), DbType.String, Accesos(n))
                                Next
                                cmdD.CommandTimeout = 100000000
                                ' The batch's affected-row count must equal i, the number of
                                ' details; three details need 3.
                                If db.ExecuteNonQuery(cmdD, tx) = i Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If
                        End If

                        ' Reached when either row-count check fails.
                        tx.Rollback()
                        Return False

                    Catch ex As Exception
                        ' An exception raised inside the transaction rolls it back before being
                        ' rethrown.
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
    ''' Updates the header row by IdPrograma and then replaces its whole access set: it deletes
    ''' every existing access row and reinserts them from Detalles, all within one transaction.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.Erp_Programa_BE) As Boolean
        Dim SQLCadena As String = "UPDATE erp_programas SET codigo=@codigo,idmodulo=@idmodulo,programa=@programa WHERE idprograma=@idprograma"
        Dim SQLDetalle As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        ' The command is built before any connection exists and is attached to the connection and
        ' transaction when ExecuteNonQuery(cmd, tx) runs.
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQLCadena)
        db.AddInParameter(cmd, "@codigo", DbType.String, "" & BE.Codigo)
        db.AddInParameter(cmd, "@idmodulo", DbType.String, "" & BE.IdModulo)
        db.AddInParameter(cmd, "@programa", DbType.String, If(BE.Programa, ""))
        db.AddInParameter(cmd, "@idprograma", DbType.String, "" & BE.IdPrograma)
        Dim i As Integer = 0
        Dim Accesos As New List(Of String)
        Try

            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Using tx As DbTransaction = cn.BeginTransaction
                    Try

                        SQLDetalle = ""
                        cmd.CommandTimeout = 100000000

                        ' If no row has that IdPrograma, the update affects 0 rows. The method
                        ' then rolls back and returns False without touching any access rows.
                        If db.ExecuteNonQuery(cmd, tx) = 1 Then
                            SQLDetalle = "DELETE FROM erp_programa_acceso WHERE idprograma=@idprograma"
                            Dim cmdD As DbCommand
                            cmdD = db.GetSqlStringCommand(SQLDetalle)
                            db.AddInParameter(cmdD, "@idprograma", DbType.String, "" & BE.IdPrograma)
                            cmdD.CommandTimeout = 100000000
                            ' The delete count is not checked, because the program may have had no
                            ' access rows.
                            db.ExecuteNonQuery(cmdD, tx)
                            SQLDetalle = ""
                            cmdD.Dispose()

                            If IsNothing(BE.Detalles) = False Then
                                For Each Det As BusinessEntities.Erp_Programa_BE.DetalleBE In BE.Detalles
                                    i += 1
                                    SQLDetalle &= "INSERT INTO erp_programa_acceso (idprograma,idacceso) VALUES (@idprograma,@idacceso" & i & "); "
                                    Accesos.Add("" & Det.IdAcceso)
                                Next
                            End If
                            ' An empty or missing Detalles leaves the program with no access rows
                            ' once committed.
                            If SQLDetalle = "" Then
                                tx.Commit()
                                Return True
                            Else
                                cmdD = db.GetSqlStringCommand(SQLDetalle)
                                db.AddInParameter(cmdD, "@idprograma", DbType.String, "" & BE.IdPrograma)
                                For n As Integer = 0 To Accesos.Count - 1
                                    db.AddInParameter(cmdD, "@idacceso" & (n + 1), DbType.String, Accesos(n))
                                Next
                                cmdD.CommandTimeout = 100000000
                                ' As in Nuevo, the batch must affect exactly one row per detail
                                ' before the transaction commits.
                                If db.ExecuteNonQuery(cmdD, tx) = i Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If

                        End If

                        ' Reached when the update matched no row or the detail batch count
                        ' differed.
                        tx.Rollback()
                        Return False

                    Catch ex As Exception
                        tx.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
