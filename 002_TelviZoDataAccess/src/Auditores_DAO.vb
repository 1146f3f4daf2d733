' Reads and writes auditor rows in m_auditores through Enterprise Library's SqlDatabase, with one
' shared function per operation and no state kept between calls. Reads can target either the local
' connection or the central one named in app settings, chosen by Flag_SC, while Contar_Registro,
' Nuevo, Actualiza and Lista_CB use only the local connection. Nuevo and Actualiza run in one
' transaction: they ensure an audit header through Auditoria_DAO, record an audit movement, then
' write the row. They commit only when exactly one row changed. Each caught error is rethrown as a
' plain Exception carrying only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Auditores_DAO
    ''' <summary>
    ''' Returns every auditor ordered by name. A NULL idauditoria comes back as 0, the same value
    ''' Nuevo and Actualiza treat as "no audit header yet".
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_SC As Boolean) As DataTable
        ' IIf evaluates both arguments, so the central connection setting is read even when
        ' Flag_SC is False.
        Dim db As New SqlDatabase(IIf(Flag_SC = True, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim strSQL As String = "SELECT codigo_auditor,auditor,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM m_auditores order by auditor asc"
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The single SELECT produces one result set, so Tables(0) holds all rows.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Gives the number of rows holding this code, so a result above 0 means the code is already
    ''' taken.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_auditor As Integer) As Integer
        Dim strSQL As String = "SELECT COUNT(Codigo_auditor) FROM m_auditores WHERE codigo_auditor='" & Codigo_auditor & "' "
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object, and VB's implicit conversion turns the COUNT value
            ' into the Integer result.
            Return db.ExecuteScalar(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With Cod_Def True the caller's codigo_auditor is inserted as given; otherwise the next code
    ''' after the current highest is used. Returns False without throwing when the audit header, the
    ''' movement or the single-row insert does not succeed, and rolls the transaction back in each
    ''' case.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Auditores_BE, ByVal Cod_Def As Boolean) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim strSQL As String = "" : Dim Codigo As Integer = 0
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction
                Try
                    ' Auditoria_DAO.Nuevo runs on the same transaction, so a later rollback also
                    ' removes the header. The new id is still written into the caller's BE object
                    ' either way.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_AUDITORES", tx)
                    If BE.idauditoria > 0 Then
                        ' Movement type 1 goes with inserts here, and type 2 goes with updates in
                        ' Actualiza.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, BE.auditor, tx) = True Then
                            If Cod_Def = True Then
                                Codigo = BE.codigo_auditor
                            Else
                                ' UPDLOCK and HOLDLOCK keep the read locked until commit or
                                ' rollback, so a concurrent Nuevo waits rather than reading the
                                ' same maximum. For example, a highest code of 17 yields 18.
                                strSQL = "SELECT TOP 1 codigo_auditor FROM m_auditores WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_auditor DESC"
                                dbCommand = db.GetSqlStringCommand(strSQL)
                                dbCommand.CommandTimeout = 100000000
                                Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, tx)
                                    If dr.HasRows = True Then
                                        Do While dr.Read
                                            ' TOP 1 returns at most one row, so this assignment
                                            ' runs once.
                                            Codigo = dr.Item("codigo_auditor") + 1
                                        Loop
                                    Else
                                        ' An empty table starts numbering at 1.
                                        Codigo = 1
                                    End If
                                End Using
                                dbCommand.Dispose()
                                strSQL = ""
                            End If
                            ' The idempresa setting is concatenated without quotes, so it must
                            ' hold a numeric value for the statement to parse. The text fields go
                            ' as parameters, and Nothing is sent as an empty string.
                            strSQL = "INSERT INTO m_auditores (codigo_auditor,auditor,abreviado,codigo_estado,idauditoria,idempresa) VALUES ('" & Codigo & "',@auditor,@abreviado,@codigo_estado,'" & BE.idauditoria & "'," & System.Configuration.ConfigurationManager.AppSettings("idempresa") & ")"
                            dbCommand = db.GetSqlStringCommand(strSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@auditor", DbType.String, If(BE.auditor, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            ' Any affected-row count other than 1 falls through to the rollback
                            ' below.
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back before rethrowing also undoes the audit header and movement
                    ' written earlier in this transaction. Disposing cn then closes the
                    ' connection.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' When a row matches, each NULL column is replaced with 0, an empty string or the estado "01".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_auditor As Integer, ByVal Flag_SC As Boolean) As BusinessEntities.Auditores_BE
        Dim db As New SqlDatabase(IIf(Flag_SC = True, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim strSQL As String = "SELECT codigo_auditor,auditor,abreviado,codigo_estado,idauditoria FROM m_auditores WHERE codigo_auditor='" & Codigo_auditor & "' "
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Dim BE As New BusinessEntities.Auditores_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using reader As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    Do While reader.Read
                        BE.codigo_auditor = IIf(IsDBNull(reader("codigo_auditor")), 0, reader("codigo_auditor"))
                        BE.auditor = IIf(IsDBNull(reader("auditor")), "", reader("auditor"))
                        BE.abreviado = IIf(IsDBNull(reader("abreviado")), "", reader("abreviado"))
                        BE.codigo_estado = IIf(IsDBNull(reader("codigo_estado")), "01", reader("codigo_estado"))
                        BE.idauditoria = IIf(IsDBNull(reader("idauditoria")), 0, reader("idauditoria"))
                    Loop
                    Return BE
                End If
            End Using
            ' A missing row is signalled by codigo_auditor 0 on a fresh entity rather than by
            ' Nothing, so callers test that field.
            BE.codigo_auditor = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same transactional sequence as Nuevo, with movement type 2 and an UPDATE keyed on
    ''' codigo_auditor. An unknown code affects zero rows and so returns False after rollback. A row
    ''' that had no audit header gets the newly created one stored by this update.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Auditores_BE) As Boolean
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction
                Try
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_AUDITORES", tx)
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, BE.auditor, tx) = True Then
                            strSQL = "UPDATE m_auditores SET auditor=@auditor,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria='" & BE.idauditoria & "' WHERE codigo_auditor='" & BE.codigo_auditor & "'"
                            dbCommand = db.GetSqlStringCommand(strSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@auditor", DbType.String, If(BE.auditor, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Lista_CB() As DataTable
        ' Only auditors with codigo_estado '01' are returned, unordered. NOLOCK reads without
        ' waiting on other transactions' locks, so the result can include uncommitted changes.
        Dim strSQL As String = "select codigo_auditor,auditor from m_auditores with (nolock) where codigo_estado='01'"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
