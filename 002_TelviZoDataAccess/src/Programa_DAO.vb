' Reads and writes programs in m_programas and their numbered courses in m_programas_cursos
' through Enterprise Library's SqlDatabase, and each call builds its own database object from
' General.Conexion(). The listing and lookup functions each run one query and return a DataTable
' or a filled Programa_BE. Nuevo and Actualiza each work inside one transaction on one connection.
' They write the header row first, then put every detail statement into a single batch command
' with numbered parameters, and commit only when the affected-row counts match what was sent.
' Every failure is rethrown as a plain Exception that carries only the original message, so the
' original type, inner exception and stack trace do not reach the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Programa_DAO
    ''' <summary>
    ''' Turns a value into a string parameter value: Nothing or DBNull gives "", and anything else
    ''' goes through CStr, so the number 5 becomes "5".
    ''' </summary>
    Private Shared Function Texto_Param(ByVal valor As Object) As String
        If IsNothing(valor) OrElse IsDBNull(valor) Then Return ""
        Return CStr(valor)
    End Function
    ''' <summary>
    ''' Returns every program header with no filter and no ORDER BY, taken as the first table of the
    ''' result set.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        Dim sSQL As String = "SELECT codigo_programa,programa,codigo_estado" _
                       & " FROM m_programas"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the courses of one program. The integer is written into the SQL text inside quotes,
    ''' so codigo_programa is compared with a literal such as '7'.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Programa As Integer) As DataTable
        Dim sSQL As String = "SELECT codigo_curso,curso,abreviado" _
                       & " FROM m_programas_cursos WHERE codigo_programa='" & Codigo_Programa & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a header and its courses in one transaction. It returns True only when the header
    ''' insert affects one row and the course batch affects one row per course; otherwise it rolls
    ''' back and returns False. Exceptions roll back and are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Programa_BE, ByVal TBDet As DataTable) As Boolean
        ' UPDLOCK with HOLDLOCK keeps the lock on the read range until the transaction ends, so a
        ' concurrent Nuevo waits here instead of reading the same highest code and computing the
        ' same new code.
        Dim sSQL As String = "SELECT TOP 1 codigo_programa FROM m_programas WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_programa DESC"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Dim totdet As Integer = 0
        Dim sSQL_Det As String
        Dim Par_Det As New Dictionary(Of String, String)
        Dim Nro_Nuevo_Codigo As Integer = 0
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim T As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    cmd.CommandTimeout = 100000000
                    ' The query runs on transaction T so its locks belong to it. TOP 1 gives at
                    ' most one row, and the new code is that value plus 1: a highest code of 41
                    ' gives 42, and an empty table gives 1.
                    Using dtTmp As System.Data.Common.DbDataReader = db.ExecuteReader(cmd, T)
                        If dtTmp.HasRows Then
                            Do While dtTmp.Read
                                Nro_Nuevo_Codigo = dtTmp.Item("codigo_programa") + 1
                            Loop
                        Else
                            Nro_Nuevo_Codigo = 1
                        End If
                        ' The reader must be closed before the next command runs on the same
                        ' connection.
                        dtTmp.Close()
                    End Using
                    cmd.Dispose()
                    sSQL = ""
                    ' The computed code goes into the statement text, while the header's name and
                    ' state are passed as parameters.
                    sSQL = "INSERT INTO m_programas (codigo_programa,programa,codigo_estado) VALUES (" _
                           & "'" & Nro_Nuevo_Codigo & "'," _
                           & "@programa," _
                           & "@codigo_estado)"
                    cmd = db.GetSqlStringCommand(sSQL)
                    db.AddInParameter(cmd, "@programa", DbType.String, Texto_Param(BE.Programa))
                    db.AddInParameter(cmd, "@codigo_estado", DbType.String, Texto_Param(BE.Codigo_Estado))
                    sSQL_Det = ""
                    cmd.CommandTimeout = 100000000
                    ' The method continues only when the header insert reports exactly one row;
                    ' any other count falls through to the rollback below.
                    If db.ExecuteNonQuery(cmd, T) = 1 Then
                        ' A Nothing table means the program has no courses, so sSQL_Det stays ""
                        ' and the header is committed alone.
                        If IsNothing(TBDet) Then
                        Else
                            Dim drw As DataRow
                            For Each drw In TBDet.Rows
                                ' Courses are numbered 1, 2, 3 in TBDet row order. The same
                                ' counter supplies codigo_curso and the parameter suffix, so the
                                ' third row inserts codigo_curso '3' with @curso3 and @abreviado3,
                                ' and the Par_Det keys never collide.
                                totdet = totdet + 1
                                sSQL_Det = sSQL_Det + _
                                    "INSERT INTO m_programas_cursos (" _
                                    & "codigo_programa,codigo_curso," _
                                    & "curso,abreviado)" _
                                    & "VALUES ('" & Nro_Nuevo_Codigo & "','" & totdet & "'," _
                                    & "@curso" & totdet & ",@abreviado" & totdet & "); "
                                Par_Det.Add("@curso" & totdet, Texto_Param(drw("curso")))
                                Par_Det.Add("@abreviado" & totdet, Texto_Param(drw("abreviado")))
                            Next
                        End If
                        ' An empty batch, from a Nothing table or one with no rows, commits the
                        ' header by itself.
                        If sSQL_Det = "" Then
                            T.Commit()
                            Return True
                        Else
                            Dim cmd_Det As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL_Det)
                            For Each par As KeyValuePair(Of String, String) In Par_Det
                                db.AddInParameter(cmd_Det, par.Key, DbType.String, par.Value)
                            Next
                            cmd_Det.CommandTimeout = 100000000
                            ' For the whole batch the command reports the sum of the rows affected
                            ' by its statements, so two courses must give 2 before the commit.
                            If db.ExecuteNonQuery(cmd_Det, T) = totdet Then
                                T.Commit()
                                Return True
                            End If
                        End If
                        'fin
                    End If
                    ' Reached when the header count is not 1 or the course count differs from
                    ' totdet, and the header insert is undone with the rest.
                    T.Rollback()
                    Return False
                Catch ex As Exception
                    ' The rollback runs before the rethrow so that a header written before the
                    ' failure is not kept.
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one program into a new Programa_BE, replacing DBNull columns with 0, "" and "01". When
    ''' no row matches, the returned object has Codigo_Programa 0.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Programa As Integer) As Programa_BE
        Dim sSQL As String = "SELECT codigo_programa,programa,codigo_estado" _
                       & " FROM m_programas" _
                       & " WHERE codigo_programa='" & Codigo_Programa & "'"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Dim BE As New Programa_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' If several rows matched, the values of the last row read stay in BE.
                    Do While dr.Read
                        BE.Codigo_Programa = IIf(IsDBNull(dr("codigo_programa")) = True, 0, dr("codigo_programa"))
                        BE.Programa = IIf(IsDBNull(dr("programa")) = True, "", dr("programa"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                    Loop
                    Return BE
                End If
            End Using
            ' Only the no-row path reaches here, because a matched row returns inside the Using
            ' block.
            BE.Codigo_Programa = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates the header by its code and applies TBDet's pending row changes to the courses in one
    ''' transaction. It returns True only when the header update affects one row and the batch
    ''' affects one row per changed detail row; otherwise it rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Programa_BE, ByVal TBDet As DataTable) As Boolean
        Dim sSQL As String = "UPDATE m_programas" _
                             & " SET programa=@programa," _
                             & "codigo_estado=@codigo_estado" _
                             & " WHERE " _
                             & "codigo_programa='" & BE.Codigo_Programa & "'"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(cmd, "@programa", DbType.String, Texto_Param(BE.Programa))
        db.AddInParameter(cmd, "@codigo_estado", DbType.String, Texto_Param(BE.Codigo_Estado))
        Dim totdet As Integer = 0
        Dim sSQL_Det As String = ""
        Dim Par_Det As New Dictionary(Of String, String)
        Dim totalIADU As Integer = 0
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim T As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    sSQL_Det = ""
                    cmd.CommandTimeout = 100000000
                    ' When no header has this code, the update reports 0, no course change is
                    ' applied, and the method returns False.
                    If db.ExecuteNonQuery(cmd, T) = 1 Then
                        If IsNothing(TBDet) Then
                        Else
                            ' New courses continue after the program's highest existing code: if
                            ' that code is 5, the first added row gets 6. If the program has no
                            ' courses yet, numbering starts at 1.
                            sSQL_Det = "SELECT TOP 1 codigo_curso FROM m_programas_cursos" _
                                       & " WHERE codigo_programa= '" & BE.Codigo_Programa & "'" _
                                       & " ORDER BY codigo_curso DESC"
                            Dim cmd0 As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL_Det)
                            cmd0.CommandTimeout = 100000000
                            ' The read runs on transaction T, so it sees the state the header
                            ' update left within this transaction.
                            Using dtTmp As System.Data.Common.DbDataReader = db.ExecuteReader(cmd0, T)
                                If dtTmp.HasRows Then
                                    Do While dtTmp.Read
                                        totdet = dtTmp.Item("codigo_curso") + 1
                                    Loop
                                Else
                                    totdet = 1
                                End If
                                dtTmp.Close()
                            End Using
                            cmd0.Dispose()
                            sSQL_Det = ""
                            Dim drw As DataRow
                            For Each drw In TBDet.Rows
                                ' This counts every added, modified or deleted row of TBDet, and suffixes
                                ' the parameter names so each statement's names are unique.
                                If drw.RowState = DataRowState.Unchanged Then Continue For
                                totalIADU = totalIADU + 1
                                Select Case drw.RowState
                                    Case DataRowState.Added
                                        sSQL_Det = sSQL_Det + _
                                            "INSERT INTO m_programas_cursos (" _
                                            & "codigo_programa,codigo_curso," _
                                            & "curso,abreviado)" _
                                            & "VALUES ('" & BE.Codigo_Programa & "','" & totdet & "'," _
                                            & "@curso" & totalIADU & ",@abreviado" & totalIADU & "); "
                                        Par_Det.Add("@curso" & totalIADU, Texto_Param(drw("curso")))
                                        Par_Det.Add("@abreviado" & totalIADU, Texto_Param(drw("abreviado")))
                                        ' totdet grows only after an insert, so deleted and
                                        ' modified rows use no course numbers. With a highest code
                                        ' of 5 and rows Added, Modified, Added, the inserts get
                                        ' codes 6 and 7 while the suffixes are 1, 2 and 3.
                                        totdet = totdet + 1
                                    Case DataRowState.Deleted
                                        ' The current values of a deleted DataRow cannot be read.
                                        ' RejectChanges restores the row so codigo_curso can be
                                        ' read, and Delete then marks it deleted again in TBDet.
                                        drw.RejectChanges()
                                        sSQL_Det = sSQL_Det + _
                                            "DELETE FROM m_programas_cursos " _
                                            & "WHERE codigo_programa='" & BE.Codigo_Programa & "'" _
                                            & " AND codigo_curso=@codigo_curso" & totalIADU & "; "
                                        Par_Det.Add("@codigo_curso" & totalIADU, Texto_Param(drw("codigo_curso")))
                                        ' After RejectChanges the row is Unchanged, so Delete only
                                        ' marks it Deleted and does not remove it; the For Each
                                        ' over TBDet.Rows goes on, and the table still holds its
                                        ' pending deletion when the method returns.
                                        drw.Delete()
                                    ' A modified row writes its current curso and abreviado to the
                                    ' course that matches the program and the row's current
                                    ' codigo_curso.
                                    Case DataRowState.Modified
                                        sSQL_Det = sSQL_Det + _
                                           "UPDATE m_programas_cursos SET " _
                                            & "curso=@curso" & totalIADU & "," _
                                            & "abreviado=@abreviado" & totalIADU & " " _
                                            & "WHERE codigo_programa='" & BE.Codigo_Programa & "'" _
                                            & " AND codigo_curso=@codigo_curso" & totalIADU & "; "
                                        Par_Det.Add("@curso" & totalIADU, Texto_Param(drw("curso")))
                                        Par_Det.Add("@abreviado" & totalIADU, Texto_Param(drw("abreviado")))
                                        Par_Det.Add("@codigo_curso" & totalIADU, Texto_Param(drw("codigo_curso")))
                                End Select
                            Next
                        End If
                        'ejecuta detalle
                        If sSQL_Det = "" Then
                            ' Nothing TBDet, or a table whose rows are all Unchanged, leaves the
                            ' batch empty, so only the header update is committed.
                            T.Commit()
                            Return True
                        Else
                            Dim cmd_Det As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL_Det)
                            For Each par As KeyValuePair(Of String, String) In Par_Det
                                db.AddInParameter(cmd_Det, par.Key, DbType.String, par.Value)
                            Next
                            cmd_Det.CommandTimeout = 100000000
                            ' Commits only when the batch affected exactly one row for each changed
                            ' row in TBDet. Otherwise the whole update is rolled back and False is
                            ' returned.
                            If db.ExecuteNonQuery(cmd_Det, T) = totalIADU Then
                                T.Commit()
                                Return True
                            End If
                        End If
                        'fin
                    End If
                    ' This rollback also undoes the header update when a batch count does not
                    ' match, for example when a DELETE finds no matching course and reports 0 for
                    ' that statement.
                    T.Rollback()
                    Return False
                Catch ex As Exception
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and name of programs whose codigo_estado is '01', ordered by name. With no
    ''' declared return type, the function returns Object, and that Object holds the DataTable.
    ''' </summary>
    Public Shared Function Lista_CB_Cabecera()
        Dim sSQL As String = "SELECT codigo_programa,programa" _
                       & " FROM m_programas" _
                       & " WHERE codigo_estado='01'" _
                       & " ORDER BY programa"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns only the code and name of one program's courses, ordered by name, as an Object that
    ''' holds the DataTable.
    ''' </summary>
    Public Shared Function Lista_CB_Detalles(ByVal Codigo_Programa As Integer)
        Dim sSQL As String = "SELECT codigo_curso,curso" _
                       & " FROM m_programas_cursos" _
                       & " WHERE codigo_programa='" & Codigo_Programa & "'" _
                       & " ORDER BY curso"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
