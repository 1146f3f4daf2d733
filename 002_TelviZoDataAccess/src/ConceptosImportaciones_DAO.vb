' Maintains import concepts in importaciones_conceptos and pairs each write with an audit record
' from Auditoria_DAO inside the same transaction. Each write follows one order: get or create an
' audit id, log a movement with Nuevo_Movimientos, then run the insert or update. It commits only
' when exactly one row changed. Reads use nolock and return either the whole table or one row,
' passed to Util.llenaEntidad to fill an entity.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class ConceptosImportaciones_DAO
    Public Function nuevo(ByVal BE As ConceptosImportaciones_BE) As Boolean
        Dim Sql As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim lastPk As Integer
        Sql = ""
        Dim resul As Boolean
        Dim trans As DbTransaction
        Try
            Using cn = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    ' The id is reset before the check, so each insert creates a new audit record
                    ' rather than reusing one the caller passed in.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("IMPORTACIONES_CONCEPTOS", trans)
                    ' If no audit id is obtained, or logging the movement fails, nothing is
                    ' committed and resul keeps its default of False.
                    If BE.idauditoria > 0 Then
                        Dim resulAud As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", trans)
                        If resulAud = True Then
                            ' isnull turns an empty table's MAX into 0, so the first key is 1;
                            ' with a maximum of 12 the new key is 13. The updlock/holdlock hints
                            ' hold the range until Commit, so concurrent inserts cannot read the
                            ' same maximum.
                            Sql = "SELECT isnull(max(idimportacion_concepto),0) FROM importaciones_conceptos with (updlock, holdlock)"
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            lastPk = db.ExecuteScalar(cmd, trans) + 1
                            cmd.Dispose()
                            Sql = ""
                            ' The new key and audit id are concatenated into the SQL, while the
                            ' user-entered text goes through parameters, with null stored as ''.
                            Sql = "insert into importaciones_conceptos (idimportacion_concepto,concepto,abreviado" & _
                                  ",idauditoria,codigo_estado)" & _
                                  " values(" & _
                                  "'" & lastPk & "'" & _
                                  ",@concepto" & _
                                  ",@abreviado" & _
                                  ",'" & BE.idauditoria & "'" & _
                                  ",@codigo_estado);"
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@concepto", DbType.String, If(BE.concepto, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            cmd.CommandTimeout = 100000000
                            ' resulAud is reused here to hold whether exactly one row was
                            ' inserted.
                            resulAud = db.ExecuteNonQuery(cmd, trans) = 1
                            If resulAud = True Then
                                trans.Commit()
                                resul = True
                            Else
                                resul = False
                                trans.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The rollback also undoes the audit record and movement written earlier in
                    ' this transaction.
                    resul = False
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resul
    End Function

    Public Function actualizar(ByVal BE As ConceptosImportaciones_BE) As Boolean
        Dim Sql As String = ""
        Dim resul As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim trans As DbTransaction
        Try
            Using cn = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    ' A nonzero BE.idauditoria is reused; only a zero id makes a new audit record,
                    ' whose id is stored back into BE.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("importaciones_conceptos", trans)
                    If BE.idauditoria > 0 Then
                        ' Movement code 2 is logged against the audit id before the update, inside
                        ' the same transaction.
                        Dim resulAud As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", trans)
                        If resulAud = True Then
                            Sql = "update importaciones_conceptos set concepto=@concepto" & _
                                  ",abreviado=@abreviado" & _
                                  ",codigo_estado=@codigo_estado" & _
                                  ",idauditoria='" & BE.idauditoria & "'" & _
                                  " where idimportacion_concepto='" & BE.idimportacion_concepto & "' "
                            cmd = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(cmd, "@concepto", DbType.String, If(BE.concepto, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            cmd.CommandTimeout = 100000000
                            ' If the key matches no row, the count is 0 and the audit work is
                            ' rolled back along with it.
                            resulAud = db.ExecuteNonQuery(cmd, trans) = 1
                            If resulAud = True Then
                                trans.Commit()
                                resul = True
                            Else
                                trans.Rollback()
                                resul = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    resul = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resul
    End Function

    ''' <summary>
    ''' Returns every import concept ordered by key, and desde and hasta do not filter the rows.
    ''' With nolock the read does not wait for locks held by other transactions.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "select idimportacion_concepto,concepto,abreviado,codigo_estado,idauditoria from importaciones_conceptos with (nolock) order by idimportacion_concepto asc"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim ds As DataSet
        Try
            cmd.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function traerPoriD(ByVal id As Integer) As ConceptosImportaciones_BE
        Dim db As New SqlDatabase(General.Conexion)
        ' isnull supplies '', '01' and 0 for missing values before the table is passed to
        ' Util.llenaEntidad to fill obe.
        Dim sql As String = "select idimportacion_concepto,concepto=isnull(concepto,''),abreviado=isnull(abreviado,''),codigo_estado=isnull(codigo_estado,'01'),idauditoria=isnull(idauditoria,0) from importaciones_conceptos with(nolock) where idimportacion_concepto=" & id
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim ds As DataSet
        Dim obe As New ConceptosImportaciones_BE
        Try
            cmd.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(cmd)
            Util.llenaEntidad(obe, ds.Tables(0))
            Return obe
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Soft-deletes a concept by setting codigo_estado to '02'. idauditoria is passed ByVal, so an
    ''' audit id created here is not visible to the caller.
    ''' </summary>
    Public Function anular(ByVal id As Integer, idauditoria As Integer) As Boolean
        Dim Sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim trans As DbTransaction
        Try
            Using cn = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("importaciones_conceptos", trans)
                    If idauditoria > 0 Then
                        ' Movement code 5 is logged before the status change, so both are
                        ' committed or rolled back together.
                        Dim resulAud As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", trans)
                        If resulAud = True Then
                            Sql = "update importaciones_conceptos set codigo_estado='02',idauditoria='" & idauditoria & "' where idimportacion_concepto=" & id
                            cmd = db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            resulAud = db.ExecuteNonQuery(cmd, trans) = 1
                            If resulAud = True Then
                                trans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when no audit id was obtained, the movement failed, or the update
                    ' did not hit exactly one row. Each of these rolls back and returns False.
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
