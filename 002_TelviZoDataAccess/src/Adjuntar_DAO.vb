' Stores and reads groups of attached files in SQL Server, as one header row in adjuntar_tabla
' keyed by idadjuntar and one row per file in adjuntar_archivo holding the bytes, name and
' sequence. Nuevo, Actualiza and Elimina run inside a transaction the caller supplies, and Nuevo
' and Actualiza record audit entries through Auditoria_DAO before writing the header and then the
' detail rows. The two read methods run without a transaction. A result of 0 from the writers
' means an input was missing or a step did not affect the expected number of rows.
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Public Class Adjuntar_DAO

    ''' <summary>
    ''' Returns the stored files of one group as a DataTable, one row per file in no guaranteed
    ''' order. The table is empty when the id has no files.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(IdAdjuntar As Integer) As DataTable
        Dim cmd As DbCommand
        Dim SQLdb As SqlDatabase
        Dim sql As String

        sql = "SELECT idadjuntar,secuencia,archivo,nombre_archivo FROM adjuntar_archivo WHERE idadjuntar='" & IdAdjuntar & "' "

        SQLdb = New SqlDatabase(General.Conexion)
        cmd = SQLdb.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return SQLdb.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the new idadjuntar, or 0. A null BE or a null Detalles leaves through Exit Function,
    ''' which returns the Integer default of 0.
    ''' </summary>
    Public Shared Function Nuevo(BE As Adjuntar_BE, Tabla As String, transaction As DbTransaction) As Integer
        Dim cmdDet As DbCommand = Nothing
        Dim cmd2 As DbCommand
        Dim contador_det As Integer = 0
        Dim SQLdb As New SqlDatabase(General.Conexion)
        Dim IdAdjuntar As Integer = 0
        Dim sql, sqlDet As String

        Try
            If IsNothing(BE) Then Exit Function
            If IsNothing(BE.Detalles) Then Exit Function

            ' Creates an audit header only when BE has none. Any result that is not positive skips
            ' every write and ends at Return 0.
            If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("ADJUNTAR_TABLA", transaction)
            If BE.IdAuditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, General.Accion.Nuevo, Tabla, transaction) Then

                    ' UPDLOCK with HOLDLOCK keeps the read locked until the transaction ends, so a
                    ' concurrent Nuevo waits instead of reading the same maximum. For example, a
                    ' highest id of 41 gives 42, and an empty table gives 1.
                    sql = "SELECT TOP 1 idadjuntar FROM adjuntar_tabla WITH (UPDLOCK, HOLDLOCK) ORDER BY idadjuntar DESC"
                    cmd2 = SQLdb.GetSqlStringCommand(sql)
                    cmd2.CommandTimeout = 100000000
                    Using dr As DbDataReader = SQLdb.ExecuteReader(cmd2, transaction)
                        If dr.HasRows Then
                            ' TOP 1 yields at most one row, so this loop body runs at most once.
                            While dr.Read
                                IdAdjuntar = dr("idadjuntar") + 1
                            End While
                        Else
                            IdAdjuntar = 1
                        End If
                    End Using
                    sql = ""
                    cmd2.Dispose()

                    ' The header is written first so that the detail rows have an idadjuntar to
                    ' reference. A null Tabla is stored as an empty string.
                    sql = "INSERT INTO adjuntar_tabla (idadjuntar,tabla,idauditoria) VALUES " &
                    "('" & IdAdjuntar & "',@tabla,'" & BE.IdAuditoria & "')"

                    cmd2 = SQLdb.GetSqlStringCommand(sql)
                    cmd2.CommandTimeout = 100000000
                    cmd2.Parameters.Add(New SqlParameter("@tabla", SqlDbType.VarChar))
                    cmd2.Parameters("@tabla").Value = If(Tabla, "")
                    If SQLdb.ExecuteNonQuery(cmd2, transaction) = 1 Then

                        sqlDet = ""
                        ' contador_det disposes the previous detail command before a new one is
                        ' built. On the first pass cmdDet is still Nothing, so nothing is
                        ' disposed.
                        For Each det As Adjuntar_BE.DetalleBE In BE.Detalles
                            contador_det = contador_det + 1
                            If contador_det > 1 Then
                                sqlDet = ""
                                cmdDet.Dispose()
                            End If

                            sqlDet = "INSERT INTO adjuntar_archivo (idadjuntar,secuencia,archivo,nombre_archivo) VALUES " &
                            "('" & IdAdjuntar & "','" & det.Secuencia & "',@archivo,@nombre_archivo); "

                            cmdDet = SQLdb.GetSqlStringCommand(sqlDet)
                            cmdDet.CommandTimeout = 100000000

                            cmdDet.Parameters.Add(New SqlParameter("@archivo", SqlDbType.Image))
                            ' A missing file is stored as database NULL. Secuencia comes from the
                            ' caller unchanged, and nothing here checks it for duplicates.
                            cmdDet.Parameters("@archivo").Value = IIf(IsNothing(det.Archivo), DBNull.Value, det.Archivo)
                            cmdDet.Parameters.Add(New SqlParameter("@nombre_archivo", SqlDbType.VarChar))
                            cmdDet.Parameters("@nombre_archivo").Value = If(det.Nombre_Archivo, "")

                            ' Any detail insert that does not affect exactly one row stops the
                            ' loop with 0. Rows inserted earlier stay in the transaction, and the
                            ' caller decides whether to commit or roll back.
                            If SQLdb.ExecuteNonQuery(cmdDet, transaction) <> 1 Then Return 0
                        Next

                        ' An empty Detalles list still creates the header and returns its id.
                        Return IdAdjuntar
                    End If
                End If
            End If

            Return 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads only the header fields, and Detalles is not filled here. When no row matches,
    ''' IdAdjuntar is 0, which is how callers can tell that the group is missing.
    ''' </summary>
    Public Shared Function Obtener(IdAdjuntar As Integer) As Adjuntar_BE
        Dim cmd As DbCommand
        Dim SQLdb As SqlDatabase
        Dim sql As String

        sql = "SELECT idadjuntar,tabla,idauditoria " &
            "FROM adjuntar_tabla " &
            "WHERE idadjuntar='" & IdAdjuntar & "'"

        SQLdb = New SqlDatabase(General.Conexion)
        cmd = SQLdb.GetSqlStringCommand(sql)

        Dim BE As New Adjuntar_BE
        Try

            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = SQLdb.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' If several rows matched, the values of the last row read are kept.
                    While dr.Read
                        BE.IdAdjuntar = IIf(IsDBNull(dr("idadjuntar")), 0, dr("idadjuntar"))
                        BE.Tabla = IIf(IsDBNull(dr("tabla")), "", dr("tabla"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            BE.IdAdjuntar = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Needs BE.IdAdjuntar to name an existing header. The method updates that header's audit link
    ''' and then replaces all of its files.
    ''' </summary>
    Public Shared Function Actualiza(BE As Adjuntar_BE, transaction As DbTransaction) As Integer
        Dim cmdDet, cmdLoc As DbCommand
        Dim sql, sqlDet As String
        Dim SQLdb As New SqlDatabase(General.Conexion)
        Dim contador_det As Integer = 0
        Try
            If IsNothing(BE) Then Exit Function
            If IsNothing(BE.Detalles) Then Exit Function

            If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("ADJUNTAR_TABLA", transaction)
            If BE.IdAuditoria > 0 Then
                ' The audit movement is recorded under the table name held in BE, and a failure to
                ' record it stops the update with 0.
                If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, General.Accion.Modificacion, BE.Tabla, transaction) = False Then Return 0

                sql = "UPDATE adjuntar_tabla SET " &
                    "idauditoria='" & BE.IdAuditoria & "' " &
                    "WHERE idadjuntar='" & BE.IdAdjuntar & "'"

                cmdLoc = SQLdb.GetSqlStringCommand(sql)
                cmdLoc.CommandTimeout = 100000000
                ' An id with no header row affects zero rows, so the method skips to Return 0 and
                ' leaves the files untouched.
                If SQLdb.ExecuteNonQuery(cmdLoc, transaction) = 1 Then

                    ' Deletes every existing file of the group before the files in BE.Detalles are
                    ' inserted again. The delete count is ignored, so a group with no files still
                    ' goes ahead. An empty Detalles list leaves the group with no files.
                    sqlDet = "DELETE FROM adjuntar_archivo WHERE idadjuntar='" & BE.IdAdjuntar & "' "
                    cmdDet = SQLdb.GetSqlStringCommand(sqlDet)
                    cmdDet.CommandTimeout = 100000000
                    SQLdb.ExecuteNonQuery(cmdDet, transaction)


                    sqlDet = ""
                    For Each det As Adjuntar_BE.DetalleBE In BE.Detalles
                        contador_det = contador_det + 1
                        If contador_det > 1 Then
                            sqlDet = ""
                            cmdDet.Dispose()
                        End If

                        sqlDet = "INSERT INTO adjuntar_archivo (idadjuntar,secuencia,archivo,nombre_archivo) VALUES " &
                        "('" & BE.IdAdjuntar & "','" & det.Secuencia & "',@archivo,@nombre_archivo); "

                        cmdDet = SQLdb.GetSqlStringCommand(sqlDet)
                        cmdDet.CommandTimeout = 100000000

                        cmdDet.Parameters.Add(New SqlParameter("@archivo", SqlDbType.Image))
                        cmdDet.Parameters("@archivo").Value = IIf(IsNothing(det.Archivo), DBNull.Value, det.Archivo)
                        cmdDet.Parameters.Add(New SqlParameter("@nombre_archivo", SqlDbType.VarChar))
                        cmdDet.Parameters("@nombre_archivo").Value = If(det.Nombre_Archivo, "")

                        ' Same abort rule as Nuevo: the first insert that does not affect exactly
                        ' one row returns 0.
                        If SQLdb.ExecuteNonQuery(cmdDet, transaction) <> 1 Then Return 0
                    Next

                    Return BE.IdAdjuntar
                End If
            End If

            Return 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' An id of 0 counts as nothing to delete and returns True without touching the database.
    ''' </summary>
    Public Shared Function Elimina(IdAdjuntar As Integer, transaction As DbTransaction) As Boolean
        Dim cmd As DbCommand
        Dim SQLdb As New SqlDatabase(General.Conexion)
        Try
            If IdAdjuntar = 0 Then Return True
            ' Both deletes run as one batch, removing the files before the header.
            Dim sql As String = "DELETE FROM adjuntar_archivo WHERE idadjuntar='" & IdAdjuntar & "'; DELETE FROM adjuntar_tabla WHERE idadjuntar='" & IdAdjuntar & "'; "
            cmd = SQLdb.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            ' The count covers both statements. For example, three files plus the header give 4
            ' and return True, while an id that does not exist gives 0 and returns False.
            If SQLdb.ExecuteNonQuery(cmd, transaction) >= 1 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
