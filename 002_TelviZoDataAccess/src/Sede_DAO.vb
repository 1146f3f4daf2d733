Imports TelviZo.BusinessEntities

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Every shared function here builds its own SqlDatabase from Conexion and works on two tables: the
''' header table m_sedes, and the detail table m_sede_ubicacion, whose rows are keyed by codigo_sede
''' plus codigo_ubicacion. Nuevo and Actualiza write both tables inside one transaction on a
''' connection they open themselves.
''' </summary>
Public Class Sede_DAO
    ''' <summary>
    ''' Returns every header row, whatever its codigo_estado, as the first table of the dataset.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera() As DataTable
        Dim sSQL As String = "SELECT codigo_sede,sede,codigo_estado FROM m_sedes"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            com.CommandTimeout = 100000000
            Return db.ExecuteDataSet(com).Tables(0)
        Catch ex As Exception
            ' The exception is rethrown as a plain Exception carrying only the message, so callers
            ' never see the original exception type or its inner details.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The "where 1=1" base lets filtro be appended after " and " without checking for an existing
    ''' condition. filtro is inserted verbatim as SQL text, so it must be a valid predicate on this
    ''' table. An empty filtro returns all rows; for example, "IDSEDE = 3" gives "... where 1=1  and
    ''' IDSEDE = 3".
    ''' </summary>
    Public Shared Function Listar_Trabajador_Sede(filtro As String) As DataTable
        Dim sSQL As String = "select IDSEDE, SEDE, ABREVIADO FROM m_personas_trabajador_sede where 1=1 "
        If filtro <> "" Then
            sSQL = sSQL & " and " & filtro
        End If
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            com.CommandTimeout = 100000000
            Return db.ExecuteDataSet(com).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists all locations of one sede, both active and inactive, with Codigo_Sede written into the
    ''' query as a quoted literal.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Sede As Integer) As DataTable
        Dim sSQL As String = "SELECT codigo_ubicacion,ubicacion,abreviado,codigo_estado FROM m_sede_ubicacion " & _
                             "WHERE codigo_sede='" & Codigo_Sede & "'"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            com.CommandTimeout = 100000000
            Return db.ExecuteDataSet(com).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a sede and its locations in one transaction and returns True only if the header
    ''' insert hit one row and the detail batch hit one row per TBDet row. On any count mismatch it
    ''' rolls back and returns False; on an error it rolls back and throws.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Sede_BE, ByVal TBDet As DataTable) As Boolean
        'Obtiene el nuevo código de sedes
        Dim sSql As String = "SELECT TOP 1 codigo_sede FROM m_sedes WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_sede DESC"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSql)
        Dim nDet As Integer = 0
        Dim nCab As Integer = 0

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    com.CommandTimeout = 100000000
                    ' The reader runs inside tran, so the UPDLOCK/HOLDLOCK hints hold their locks
                    ' on the read range until commit or rollback. This keeps two concurrent calls
                    ' from taking the same code. For example, a highest codigo_sede of 7 gives
                    ' nCab 8, and an empty table gives 1.
                    Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(com, tran)
                        If dr.HasRows Then
                            Do While dr.Read
                                nCab = dr("Codigo_Sede") + 1
                            Loop
                        Else
                            nCab = 1
                        End If
                        ' The reader is closed before the next command runs on the same
                        ' connection, because the connection cannot run another command while a
                        ' reader is still open on it.
                        dr.Close()
                    End Using
                    com.Dispose()

                    sSql = ""
                    ' nCab goes into the SQL as a literal, while the text fields are passed as
                    ' parameters, with Nothing turned into an empty string.
                    sSql = "INSERT INTO m_sedes (codigo_sede,sede,codigo_estado) VALUES ('" & _
                        nCab & "',@sede,@codigo_estado)"

                    com = db.GetSqlStringCommand(sSql)
                    db.AddInParameter(com, "@sede", DbType.String, If(BE.Sede, ""))
                    db.AddInParameter(com, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    Dim sSQLdetalle As String = ""
                    Dim parametros As New Dictionary(Of String, String)
                    com.CommandTimeout = 100000000
                    ' The details are only written when the header insert affected exactly one
                    ' row; any other count falls through to the rollback.
                    If db.ExecuteNonQuery(com, tran) = 1 Then
                        If IsNothing(TBDet) Then
                        Else
                            ' Each row gets its 1-based position as codigo_ubicacion, and its
                            ' parameter names carry that same number so they stay unique in one
                            ' batch. For example, two rows produce codes 1 and 2 and the
                            ' parameters @ubicacion1 and @ubicacion2.
                            For Each dr As DataRow In TBDet.Rows
                                nDet += 1
                                sSQLdetalle = sSQLdetalle & _
                                                "INSERT INTO m_sede_ubicacion (" & _
                                                            "codigo_sede,codigo_ubicacion," & _
                                                            "ubicacion,abreviado,codigo_estado)" & _
                                            "VALUES ('" & nCab & "','" & nDet & "'," & _
                                                            "@ubicacion" & nDet & ",@abreviado" & nDet & ",@codigo_estado" & nDet & "); "
                                parametros.Add("@ubicacion" & nDet, dr("ubicacion").ToString())
                                parametros.Add("@abreviado" & nDet, dr("abreviado").ToString())
                                parametros.Add("@codigo_estado" & nDet, dr("codigo_estado").ToString())
                            Next
                        End If
                        ' When TBDet is Nothing or has no rows, no detail SQL is built and only
                        ' the header is committed.
                        If sSQLdetalle = "" Then
                            tran.Commit()
                            Return True
                        Else
                            com = db.GetSqlStringCommand(sSQLdetalle)
                            For Each p As KeyValuePair(Of String, String) In parametros
                                db.AddInParameter(com, p.Key, DbType.String, p.Value)
                            Next
                            com.CommandTimeout = 100000000
                            ' ExecuteNonQuery on the batch returns the total rows affected by all
                            ' its INSERTs, so it must equal nDet, one per row. Three rows must
                            ' report 3.
                            If db.ExecuteNonQuery(com, tran) = nDet Then
                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' This point is reached when the header count was not 1 or the detail count
                    ' did not match nDet.
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    ' The rollback happens before the rethrow, so nothing is left partly written.
                    ' The Using block then closes the connection.
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one header into a Sede_BE, replacing null columns with 0, "" and "01". When no row
    ''' matches, it returns a new Sede_BE with Codigo_Sede 0, so callers can test for 0 to detect
    ''' not found.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Sede As Int32) As Sede_BE
        Dim sSQL As String = "SELECT codigo_sede,sede,codigo_estado FROM m_sedes WHERE codigo_sede='" & Codigo_Sede & "'"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Dim oFILA As New Sede_BE
        Try
            com.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(com)
                If dr.HasRows Then
                    Do While dr.Read
                        oFILA.Codigo_Sede = IIf(IsDBNull(dr("codigo_sede")), 0, dr("codigo_sede"))
                        oFILA.Sede = IIf(IsDBNull(dr("sede")), "", dr("sede"))
                        oFILA.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    Loop
                    Return oFILA
                End If
            End Using
            oFILA.Codigo_Sede = 0
            Return oFILA
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the header, then applies only the pending row states of TBDet (Added, Deleted,
    ''' Modified) as one parameterized batch in the same transaction. Rows left Unchanged are
    ''' ignored, so the caller must not call AcceptChanges on TBDet before passing it in.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Sede_BE, ByVal TBDet As DataTable) As Boolean
        Dim sSQL As String = "UPDATE m_sedes SET sede=@sede,codigo_estado=@codigo_estado " & _
                             "WHERE codigo_sede='" & BE.Codigo_Sede & "'"

        Dim sSQLdetalle As String = ""
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        db.AddInParameter(com, "@sede", DbType.String, If(BE.Sede, ""))
        db.AddInParameter(com, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Dim parametros As New Dictionary(Of String, String)

        Dim nDet As Integer = 0
        Dim nCab As Integer = 0

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tran As System.Data.Common.DbTransaction = cn.BeginTransaction
                Try
                    sSQLdetalle = ""
                    com.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(com, tran) = 1 Then
                        If IsNothing(TBDet) Then
                        Else
                            ' New locations continue from the highest codigo_ubicacion already
                            ' stored for this sede. With an existing maximum of 4, two Added rows
                            ' receive 5 and 6; with no locations, they start at 1.
                            sSQLdetalle = "SELECT TOP 1 codigo_ubicacion FROM m_sede_ubicacion WHERE codigo_sede= '" & BE.Codigo_Sede & "' ORDER BY codigo_ubicacion DESC"
                            Dim comx As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQLdetalle)
                            comx.CommandTimeout = 100000000
                            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(comx, tran)
                                If dr.HasRows Then
                                    Do While dr.Read
                                        nCab = dr("codigo_ubicacion") + 1
                                    Loop
                                Else
                                    nCab = 1
                                End If
                                dr.Close()
                            End Using
                            comx.Dispose()

                            sSQLdetalle = ""
                            For Each dr As DataRow In TBDet.Rows
                                ' Unchanged rows are skipped before nDet is incremented, so nDet
                                ' counts only the statements actually added to the batch.
                                If dr.RowState = DataRowState.Unchanged Then Continue For
                                ' nDet serves both as the parameter-name suffix and as the number
                                ' of affected rows expected, one per statement of any kind.
                                nDet += 1
                                Select Case dr.RowState
                                    Case DataRowState.Added
                                        sSQLdetalle = sSQLdetalle & _
                                                "INSERT INTO m_sede_ubicacion (" & _
                                                            "codigo_sede,codigo_ubicacion," & _
                                                            "ubicacion,abreviado,codigo_estado)" & _
                                            "VALUES ('" & BE.Codigo_Sede & "','" & nCab & "'," & _
                                                            "@ubicacion" & nDet & ",@abreviado" & nDet & ",@codigo_estado" & nDet & "); "
                                        parametros.Add("@ubicacion" & nDet, dr("ubicacion").ToString())
                                        parametros.Add("@abreviado" & nDet, dr("abreviado").ToString())
                                        parametros.Add("@codigo_estado" & nDet, dr("codigo_estado").ToString())
                                        ' nCab advances only for inserts, so deletes and updates
                                        ' in between do not leave gaps in the new codes.
                                        nCab += 1
                                    Case DataRowState.Deleted
                                        ' Field values of a row in the Deleted state cannot be
                                        ' read through the default version. RejectChanges restores
                                        ' the row so codigo_ubicacion can be read, and Delete then
                                        ' marks it deleted again, leaving TBDet in the state the
                                        ' caller passed.
                                        dr.RejectChanges()
                                        sSQLdetalle = sSQLdetalle & _
                                            "DELETE FROM m_sede_ubicacion " & _
                                            "WHERE codigo_sede='" & BE.Codigo_Sede & "' AND codigo_ubicacion=@codigo_ubicacion" & nDet & "; "
                                        parametros.Add("@codigo_ubicacion" & nDet, dr("codigo_ubicacion").ToString())
                                        dr.Delete()
                                    ' A modified row is matched by its current codigo_ubicacion
                                    ' value, and its three text columns are overwritten.
                                    Case DataRowState.Modified
                                        sSQLdetalle = sSQLdetalle & _
                                                "UPDATE m_sede_ubicacion SET " & _
                                                            "ubicacion=@ubicacion" & nDet & "," & _
                                                            "abreviado=@abreviado" & nDet & "," & _
                                                            "codigo_estado=@codigo_estado" & nDet & " " & _
                                            "WHERE codigo_sede='" & BE.Codigo_Sede & "' AND codigo_ubicacion=@codigo_ubicacion" & nDet & "; "
                                        parametros.Add("@ubicacion" & nDet, dr("ubicacion").ToString())
                                        parametros.Add("@abreviado" & nDet, dr("abreviado").ToString())
                                        parametros.Add("@codigo_estado" & nDet, dr("codigo_estado").ToString())
                                        parametros.Add("@codigo_ubicacion" & nDet, dr("codigo_ubicacion").ToString())
                                End Select
                            Next
                        End If

                        ' When no detail row changed, only the header update is committed.
                        If sSQLdetalle = "" Then
                            tran.Commit()
                            Return True
                        Else
                            com = db.GetSqlStringCommand(sSQLdetalle)
                            For Each p As KeyValuePair(Of String, String) In parametros
                                db.AddInParameter(com, p.Key, DbType.String, p.Value)
                            Next
                            com.CommandTimeout = 100000000
                            ' Every DELETE or UPDATE must match exactly one existing row. For
                            ' example, one insert, one delete and one update must report 3; a
                            ' delete of a code already gone lowers the total and causes a
                            ' rollback.
                            If db.ExecuteNonQuery(com, tran) = nDet Then
                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If

                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns only active sedes (codigo_estado '01') ordered by name. The function has no declared
    ''' return type, so callers receive the DataTable as Object.
    ''' </summary>
    Public Shared Function Lista_CB_Cabecera()
        Dim sSQL As String = "SELECT codigo_sede,sede FROM m_sedes WHERE codigo_estado='01' ORDER BY sede"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            com.CommandTimeout = 100000000
            Return db.ExecuteDataSet(com).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the active locations of one sede, ordered by name, and like Lista_CB_Cabecera it
    ''' hands the DataTable back as Object.
    ''' </summary>
    Public Shared Function Lista_CB_Detalles(ByVal Codigo_Sede As Int32)
        Dim sSQL As String = "SELECT codigo_ubicacion,ubicacion FROM m_sede_ubicacion " & _
                             "WHERE codigo_sede='" & Codigo_Sede & "' AND codigo_estado='01' ORDER BY ubicacion"
        Dim db As New SqlDatabase(Conexion)
        Dim com As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            com.CommandTimeout = 100000000
            Return db.ExecuteDataSet(com).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
