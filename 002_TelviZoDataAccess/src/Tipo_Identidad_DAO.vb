' Reads and writes the m_tipoidentidad table through Enterprise Library, with each shared function
' building its own SqlDatabase from BusinessEntities.General.Conexion. Nuevo and Actualiza open a
' connection and a transaction, get an audit header from Auditoria_DAO.Nuevo if the entity has
' none, and log a movement with Auditoria_DAO.Nuevo_Movimientos. Only then do they write the row.
' They commit only when exactly one row is affected; otherwise they roll back and return False or
' rethrow. Errors from every function reach callers as a plain Exception that carries only the
' original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Sql
Imports System.Data.Common

''' <summary>
''' Holds no fields, so calls share no state apart from the rows in the database.
''' </summary>
Public Class Tipo_Identidad_DAO
    Public Shared Function Listar_Todos() As DataTable
        ' ISNULL turns a missing audit id into 0, the same value Nuevo and Actualiza read as "no
        ' header yet".
        Dim sqlStr As String = "SELECT tipo_identidad,identidad,abreviado,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM m_tipoidentidad"
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlStr)
        Try
            ' DbCommand.CommandTimeout is counted in seconds.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is kept, so the original exception type and stack trace are lost to
            ' the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Tipo_Identidad_BE) As Boolean
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlStr As String = ""
        Dim Tipo_Identidad As String = ""
        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                Dim ConnTx As DbTransaction = Conn.BeginTransaction
                ' Records whether this call is the one creating the header, so the rollback paths
                ' clear only a header made here and leave a caller-supplied id alone.
                Dim AuditoriaCreada As Boolean = (BE.IdAuditoria = 0)
                Try
                    ' An IdAuditoria of 0 means there is no audit header yet, so one is created
                    ' inside this transaction. If the transaction later rolls back, BE is set
                    ' back to 0.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_TIPOIDENTIDAD", ConnTx)
                    ' Any value of 0 or less from Auditoria_DAO.Nuevo skips the insert and falls
                    ' through to the rollback below.
                    If BE.IdAuditoria > 0 Then

                        ' Movement type 1 is passed here, while Actualiza passes 2.
                        Dim Aud_Det As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Identidad, ConnTx)
                        If Aud_Det = True Then

                            Dim Codigo As Double
                            ' UPDLOCK with HOLDLOCK keeps the lock until the transaction ends, so
                            ' two concurrent inserts cannot read the same maximum. Casting to INT
                            ' sorts the text codes numerically, so "10" ranks above "09".
                            sqlStr = "SELECT TOP 1 CAST(tipo_identidad AS INT) AS tipo_identidad FROM m_tipoidentidad WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(tipo_identidad AS INT) DESC"
                            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlStr)
                            dbCommand.CommandTimeout = 100000000

                            Using MaximoIdReader As DbDataReader = db.ExecuteReader(dbCommand, ConnTx)

                                If MaximoIdReader.HasRows Then
                                    While MaximoIdReader.Read()
                                        ' TOP 1 means the loop runs at most once. For example, a
                                        ' stored maximum of 9 gives 10, formatted as "10". A
                                        ' maximum of 99 gives "100", because "00" only pads to a
                                        ' minimum of two digits.
                                        Codigo = Val(MaximoIdReader("tipo_identidad")) + 1
                                        Tipo_Identidad = Codigo.ToString("00")
                                    End While
                                Else
                                    ' An empty table starts the numbering at "01".
                                    Tipo_Identidad = "01"
                                End If
                            End Using
                            sqlStr = ""
                            dbCommand.Dispose()

                            sqlStr = "INSERT INTO m_tipoidentidad (" + _
                            "tipo_identidad,identidad,abreviado,codigo_estado,flag_validacion,idauditoria) " + _
                            "VALUES (@tipo_identidad,@identidad,@abreviado,@codigo_estado,@flag_validacion,@idauditoria)"

                            dbCommand = db.GetSqlStringCommand(sqlStr)
                            ' Null properties are sent as empty strings rather than as database
                            ' nulls.
                            db.AddInParameter(dbCommand, "@tipo_identidad", DbType.String, If(Tipo_Identidad, ""))
                            db.AddInParameter(dbCommand, "@identidad", DbType.String, If(BE.Identidad, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(dbCommand, "@flag_validacion", DbType.String, If(BE.Flag_Validacion, ""))
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            dbCommand.CommandTimeout = 100000000

                            ' Any row count other than 1 skips the commit and goes on to the
                            ' rollback.
                            If db.ExecuteNonQuery(dbCommand, ConnTx) = 1 Then
                                ConnTx.Commit()
                                Return True
                            End If

                        End If
                    End If

                    ' Reached when the audit header, the movement or the insert did not succeed.
                    ' The rollback also undoes any audit rows written on ConnTx.
                    ConnTx.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    Return False

                Catch ex As Exception
                    ConnTx.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    ' After this rethrow, the outer catch wraps the exception once more, and the
                    ' Using block disposes the connection.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Never returns Nothing: when no row matches, the entity comes back with Tipo_Identidad set to
    ''' "", which callers can test.
    ''' </summary>
    Public Shared Function Obtener(ByVal Tipo_Identidad As String) As BusinessEntities.Tipo_Identidad_BE
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlStr As String = "SELECT tipo_identidad,identidad,abreviado,codigo_estado,flag_validacion,idauditoria FROM m_tipoidentidad WHERE tipo_identidad=@tipo_identidad "

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlStr)
        ' A Nothing code becomes "", so the query only matches a row whose code is empty.
        db.AddInParameter(dbCommand, "@tipo_identidad", DbType.String, If(Tipo_Identidad, ""))

        Dim BE As New BusinessEntities.Tipo_Identidad_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using oReader As DbDataReader = db.ExecuteReader(dbCommand)
                If oReader.HasRows Then
                    ' If more than one row shared the code, the values of the last row read would
                    ' win.
                    While oReader.Read()
                        BE.Tipo_Identidad = IIf(IsDBNull(oReader("tipo_identidad")) = True, "", oReader("tipo_identidad"))
                        BE.Identidad = IIf(IsDBNull(oReader("identidad")) = True, "", oReader("identidad"))
                        BE.Abreviado = IIf(IsDBNull(oReader("abreviado")) = True, "", oReader("abreviado"))
                        ' A null status defaults to "01", the same default Lista_CB applies in its
                        ' filter.
                        BE.Codigo_Estado = IIf(IsDBNull(oReader("codigo_estado")) = True, "01", oReader("codigo_estado"))
                        BE.Flag_Validacion = IIf(IsDBNull(oReader("flag_validacion")) = True, "", oReader("flag_validacion"))
                        ' IIf evaluates both branches, which works here because reading a null
                        ' column returns DBNull instead of throwing.
                        BE.IdAuditoria = IIf(IsDBNull(oReader("idauditoria")) = True, 0, oReader("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            ' Not-found path: the blank code signals to callers that nothing was read.
            BE.Tipo_Identidad = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same transaction and audit pattern as Nuevo with movement type 2. It changes every
    ''' column except tipo_identidad, which selects the row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Tipo_Identidad_BE) As Boolean
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sqlStr As String = ""

        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                Dim ConnTx As DbTransaction = Conn.BeginTransaction
                Dim AuditoriaCreada As Boolean = (BE.IdAuditoria = 0)
                Try

                    ' For a row that has no audit header yet, the new header id is written into
                    ' the row by the UPDATE below.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_TIPOIDENTIDAD", ConnTx)
                    If BE.IdAuditoria > 0 Then

                        Dim Aud_Det As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Identidad, ConnTx)
                        If Aud_Det = True Then

                            sqlStr = "UPDATE m_tipoidentidad SET identidad=@identidad," + _
                            "abreviado=@abreviado,codigo_estado=@codigo_estado,flag_validacion=@flag_validacion," + _
                            "idauditoria=@idauditoria WHERE tipo_identidad=@tipo_identidad"

                            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlStr)
                            db.AddInParameter(dbCommand, "@identidad", DbType.String, If(BE.Identidad, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(dbCommand, "@flag_validacion", DbType.String, If(BE.Flag_Validacion, ""))
                            db.AddInParameter(dbCommand, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dbCommand, "@tipo_identidad", DbType.String, If(BE.Tipo_Identidad, ""))
                            dbCommand.CommandTimeout = 100000000

                            ' A code that matches no row gives 0 here, so the audit header and
                            ' movement are rolled back and the function returns False.
                            If db.ExecuteNonQuery(dbCommand, ConnTx) = 1 Then
                                ConnTx.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ConnTx.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    Return False

                Catch ex As Exception
                    ConnTx.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Lista_CB() As DataTable
        ' NOLOCK reads without taking shared locks, so uncommitted rows may appear. Rows whose
        ' codigo_estado is '01' or null are returned, ordered by identidad.
        Dim sqlStr As String = "SELECT tipo_identidad,identidad FROM m_tipoidentidad WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' ORDER BY identidad"
        Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlStr)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' As in the other functions, only the message survives the rethrow.
            Throw New Exception(ex.Message)

        End Try
    End Function
End Class
