' Reads and writes subline rows of m_familia_sublineas, each keyed by category code, line code and
' subline code, through Enterprise Library's SqlDatabase. Listar_Todos and Obtener read from the
' connection string in the "conexion_central" appSetting when Flag_SC is True; every other method
' always uses Conexion. Nuevo and Actualiza write an audit header and movement through
' Auditoria_DAO inside the same transaction as the row change, so the audit entry and the row
' change commit or roll back together. Elimina deletes directly, without a transaction or an audit
' movement. Each method builds its own Database and command, so no call order is required;
' failures reach callers as a plain Exception carrying only the original message.
Imports TelviZo
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Public Class Familia_SubLinea_DAO

    Public Shared Function Listar_Todos(ByVal Codigo_Categoria As String, _
                                        ByVal Codigo_Linea As String, _
                                        ByVal Flag_SC As Boolean) As DataTable

        Dim _Database As Database = New SqlDatabase(IIf(Flag_SC, _
                                                System.Configuration.ConfigurationManager.AppSettings("conexion_central"), _
                                                Conexion))

        ' The LEFT JOINs keep sublines whose category or line row is missing; categoria and linea
        ' then come back as DBNull. The line join needs both codes, because a line code is only
        ' unique within its category.
        Dim SQLQuery As String = "SELECT a.codigo_categoria," & _
                                 "a.codigo_linea," & _
                                 "a.codigo_sublinea," & _
                                 "a.sublinea," & _
                                 "a.codigo_estado," & _
                                 "ISNULL(a.idauditoria,0) AS idauditoria," & _
                                 "a.abreviado," & _
                                 "b.categoria," & _
                                 "c.linea   " & _
                                 "FROM m_familia_sublineas a " & _
                                 "LEFT JOIN m_familia_categorias b ON a.codigo_categoria=b.codigo_categoria " & _
                                 "LEFT JOIN m_familia_lineas c ON a.codigo_categoria=c.codigo_categoria AND a.codigo_linea=c.codigo_linea "

        ' In VB, Nothing compares equal to "", so a null code counts as empty. The filter applies
        ' only when both codes are given; if only one is supplied, every subline of every category
        ' is returned.
        If Codigo_Categoria <> "" And Codigo_Linea <> "" Then
            SQLQuery += "WHERE a.codigo_categoria=@codigo_categoria AND a.codigo_linea=@codigo_linea"
        End If

        Dim cmd As DbCommand = _Database.GetSqlStringCommand(SQLQuery)
        ' Both parameters are added even when no WHERE clause was appended; the query then does
        ' not reference them.
        _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))

        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = _Database.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            ' Only the message is kept, so callers lose the original exception type and stack
            ' trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Contar_Registro(ByVal Codigo_Categoria As String, _
                                           ByVal Codigo_Linea As String, _
                                           ByVal Codigo_SubLinea As String) As Integer

        Dim SQLQuery As String = "SELECT COUNT(codigo_sublinea) FROM m_familia_sublineas " & _
                                 "WHERE codigo_categoria=@codigo_categoria AND " & _
                                 "codigo_linea=@codigo_linea "

        ' With an empty subline code, the result is the number of sublines in the category and
        ' line, for example 5. With a subline code, it works as an existence check that returns 0
        ' or 1 for that key.
        If Codigo_SubLinea <> "" Then
            SQLQuery += "AND codigo_sublinea=@codigo_sublinea"
        End If

        Dim _Database As Database = New SqlDatabase(Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(SQLQuery)
        _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        _Database.AddInParameter(cmd, "@codigo_sublinea", DbType.String, If(Codigo_SubLinea, ""))

        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteScalar returns Object, which is converted to Integer implicitly. COUNT
            ' returns 0 rather than NULL when no row matches.
            Return _Database.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Familia_SubLinea_BE, ByVal Cod_Def As Boolean) As String
        Dim cmd As DbCommand
        Dim _Database As Database = New SqlDatabase(Conexion)
        Dim SQLQuery As String = ""
        Dim CodigoSubLinea As String = ""
        Dim aux As Double
        ' Captured before any header is created, this flag records whether this call owns the
        ' header. Only then do the failure paths reset IdAuditoria to 0. A header id the caller
        ' supplied is left unchanged.
        Dim AuditoriaCreada As Boolean = (BE.IdAuditoria = 0)
        Try
            Using _Connection As DbConnection = _Database.CreateConnection()
                _Connection.Open()
                Dim _Transaction As DbTransaction = _Connection.BeginTransaction
                Try
                    ' An IdAuditoria of 0 means no audit header exists yet. Creating it inside
                    ' this transaction means a failed insert also removes the header. The new id
                    ' is written back into BE, and reset to 0 when the transaction rolls back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_SUBLINEAS", _Transaction)
                    End If
                    ' If Auditoria_DAO.Nuevo gave 0 or less, or the caller passed a negative id,
                    ' nothing is written and the method reaches the rollback that returns "".
                    If BE.IdAuditoria > 0 Then
                        ' The movement is logged with 1 here and with 2 in Actualiza. A False
                        ' result skips the insert and rolls back.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.SubLinea, _Transaction) Then
                            ' When Cod_Def is True, the caller's subline code is used as given.
                            ' This method does not check it against existing rows.
                            If Cod_Def Then
                                CodigoSubLinea = BE.Codigo_SubLinea
                            Else
                                ' UPDLOCK with HOLDLOCK keeps a range lock until the transaction
                                ' ends. A second Nuevo for the same category and line therefore
                                ' waits on this read, and two calls cannot compute the same next
                                ' code. The CAST makes ordering numeric, so "010" sorts above
                                ' "009"; a non-numeric code here raises a conversion error, which
                                ' leads to the rollback in the Catch.
                                SQLQuery = "SELECT TOP 1 CAST(codigo_sublinea AS INT) AS codigo_sublinea FROM m_familia_sublineas WITH (UPDLOCK, HOLDLOCK) WHERE codigo_categoria=@codigo_categoria AND " & _
                                           "codigo_linea=@codigo_linea " & _
                                           "ORDER BY CAST(codigo_sublinea AS INT) DESC"
                                cmd = _Database.GetSqlStringCommand(SQLQuery)
                                _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                                _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                                cmd.CommandTimeout = 100000000

                                Using reader As DbDataReader = _Database.ExecuteReader(cmd, _Transaction)
                                    If reader.HasRows Then
                                        While reader.Read
                                            ' TOP 1 returns at most one row, so this loop runs at
                                            ' most once. If the highest code is "007", the new
                                            ' value is 7 + 1 = 8 and the new code is "008". The
                                            ' format "000" pads to at least three digits, so 999 +
                                            ' 1 gives "1000".
                                            aux = Val(reader.Item("codigo_sublinea")) + 1
                                            CodigoSubLinea = aux.ToString("000")
                                        End While
                                    Else
                                        ' With no sublines yet under this category and line,
                                        ' numbering starts at "001".
                                        CodigoSubLinea = "001"
                                    End If
                                End Using
                                cmd.Dispose()
                            End If
                            SQLQuery = "INSERT INTO m_familia_sublineas (codigo_categoria,codigo_linea,codigo_sublinea,sublinea,codigo_estado,abreviado,idauditoria) VALUES (@codigo_categoria,@codigo_linea,@codigo_sublinea,@sublinea,@codigo_estado,@abreviado,@idauditoria)"
                            cmd = _Database.GetSqlStringCommand(SQLQuery)
                            _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            _Database.AddInParameter(cmd, "@codigo_sublinea", DbType.String, If(CodigoSubLinea, ""))
                            _Database.AddInParameter(cmd, "@sublinea", DbType.String, If(BE.SubLinea, ""))
                            _Database.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            _Database.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            _Database.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            ' The transaction is committed only when exactly one row was inserted.
                            ' The returned code is the one that was actually stored, whether
                            ' supplied by the caller or generated.
                            If (_Database.ExecuteNonQuery(cmd, _Transaction) = 1) Then
                                _Transaction.Commit()
                                Return CodigoSubLinea
                            End If
                        End If
                    End If
                    ' This point is reached whenever a step fails without throwing: a bad header
                    ' id, a failed movement, or an insert count other than 1. The caller then
                    ' receives "".
                    _Transaction.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    Return ""
                Catch ex As Exception
                    ' The id is reset before rolling back so that BE never keeps a header id that
                    ' the rollback has removed.
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    _Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also catches failures to open the connection or begin the
            ' transaction, which happen before the inner handler applies. Exceptions coming from
            ' the inner handler are wrapped again here, still carrying only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener(ByVal Codigo_Categoria As String, _
                                   ByVal Codigo_Linea As String, _
                                   ByVal Codigo_SubLinea As String, _
                                   ByVal Flag_SC As Boolean) As BusinessEntities.Familia_SubLinea_BE
        Dim _Database As Database = New SqlDatabase(IIf(Flag_SC, _
                                                System.Configuration.ConfigurationManager.AppSettings("conexion_central"), _
                                                Conexion))
        Dim SqlQuery As String = "SELECT codigo_categoria,codigo_linea,codigo_sublinea,sublinea,abreviado,codigo_estado,idauditoria FROM m_familia_sublineas a " & _
                                 "WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea AND codigo_sublinea=@codigo_sublinea"
        Dim Command As DbCommand = _Database.GetSqlStringCommand(SqlQuery)
        _Database.AddInParameter(Command, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        _Database.AddInParameter(Command, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        _Database.AddInParameter(Command, "@codigo_sublinea", DbType.String, If(Codigo_SubLinea, ""))
        Dim BE As New BusinessEntities.Familia_SubLinea_BE
        Try
            Command.CommandTimeout = 100000000

            Using reader As DbDataReader = _Database.ExecuteReader(Command)
                If reader.HasRows Then
                    While reader.Read
                        ' IIf evaluates both arms, so reader.Item is read even when the value is
                        ' DBNull. Only the chosen value is assigned, and it is converted
                        ' implicitly to the property's type.
                        BE.Codigo_Categoria = IIf(IsDBNull(reader.Item("codigo_categoria")), "", reader.Item("codigo_categoria"))
                        BE.Codigo_Linea = IIf(IsDBNull(reader.Item("codigo_linea")), "", reader.Item("codigo_linea"))
                        BE.Codigo_SubLinea = IIf(IsDBNull(reader.Item("codigo_sublinea")), "", reader.Item("codigo_sublinea"))
                        BE.SubLinea = IIf(IsDBNull(reader.Item("sublinea")), "", reader.Item("sublinea"))
                        BE.Abreviado = IIf(IsDBNull(reader.Item("abreviado")), "", reader.Item("abreviado"))
                        ' A null status defaults to "01", the same value Lista_CB uses in
                        ' ISNULL(codigo_estado,'01') to treat such rows as selectable.
                        BE.Codigo_Estado = IIf(IsDBNull(reader.Item("codigo_estado")), "01", reader.Item("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(reader.Item("idauditoria")), 0, reader.Item("idauditoria"))
                    End While
                    Return BE
                End If
            End Using

            ' When no row matches, the caller gets a fresh entity whose Codigo_SubLinea is "",
            ' which is how a lookup miss can be told apart from a found row.
            BE.Codigo_SubLinea = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Familia_SubLinea_BE) As Boolean
        Dim cmd As DbCommand
        Dim SQLQuery As String = ""
        ' This works as in Nuevo: the flag marks whether this call creates the audit header, so
        ' only that header id is cleared when the update fails.
        Dim AuditoriaCreada As Boolean = (BE.IdAuditoria = 0)
        Dim _Database As Database = New SqlDatabase(Conexion)
        Try
            Using _Connection As DbConnection = _Database.CreateConnection()
                _Connection.Open()
                Dim _Transaction As DbTransaction = _Connection.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_SUBLINEAS", _Transaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' The movement code here is 2, where Nuevo uses 1. If the movement write
                        ' fails, the update is skipped.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.SubLinea, _Transaction) Then
                            ' The key columns appear only in the WHERE clause, so this method
                            ' cannot move a subline to another category, line or code.
                            SQLQuery = "UPDATE m_familia_sublineas SET " & _
                               "sublinea=@sublinea," & _
                               "abreviado=@abreviado," & _
                               "codigo_estado=@codigo_estado," & _
                               "idauditoria=@idauditoria" & _
                               " WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea AND codigo_sublinea=@codigo_sublinea"
                            cmd = _Database.GetSqlStringCommand(SQLQuery)
                            _Database.AddInParameter(cmd, "@sublinea", DbType.String, If(BE.SubLinea, ""))
                            _Database.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            _Database.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            _Database.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            _Database.AddInParameter(cmd, "@codigo_sublinea", DbType.String, If(BE.Codigo_SubLinea, ""))
                            cmd.CommandTimeout = 100000000
                            ' The method returns True only when exactly one row matched the key.
                            ' With zero rows, for example when the subline was deleted, it rolls
                            ' back the audit entries written above and returns False.
                            If (_Database.ExecuteNonQuery(cmd, _Transaction) = 1) Then
                                _Transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' This is reached when the header id is not positive, the movement write
                    ' fails, or the update count is not 1.
                    _Transaction.Rollback()
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    Return False
                Catch ex As Exception
                    If AuditoriaCreada Then BE.IdAuditoria = 0
                    _Transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With no As clause the return type is Object; the value returned is the first DataTable of
    ''' the result.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String)
        ' Only sublines with status "01" or a null status are listed, sorted by name, and a null
        ' abreviado comes back as an empty string.
        Dim SQLQuery As String = "SELECT codigo_sublinea,sublinea,ISNULL(abreviado,'') AS abreviado FROM m_familia_sublineas WHERE ISNULL(codigo_estado,'01')='01' AND codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea ORDER BY sublinea"
        Dim _Database As Database = New SqlDatabase(Conexion)
        Dim cmd As DbCommand = _Database.GetSqlStringCommand(SQLQuery)
        _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))

        Try
            cmd.CommandTimeout = 100000000

            Dim ds As DataSet = _Database.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This delete runs without a transaction and writes no audit movement, unlike Nuevo and
    ''' Actualiza.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Categoria As String, _
                                   ByVal Codigo_Linea As String, _
                                   ByVal Codigo_SubLinea As String) As Boolean
        Dim SQLQuery As String = ""
        Dim _Database As Database = New SqlDatabase(Conexion)
        Try
            SQLQuery = "DELETE FROM m_familia_sublineas WHERE " & _
                       "codigo_categoria=@codigo_categoria AND " & _
                       "codigo_linea=@codigo_linea AND " & _
                       "codigo_sublinea=@codigo_sublinea"
            Dim cmd As DbCommand = _Database.GetSqlStringCommand(SQLQuery)
            _Database.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
            _Database.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
            _Database.AddInParameter(cmd, "@codigo_sublinea", DbType.String, If(Codigo_SubLinea, ""))
            cmd.CommandTimeout = 100000000
            ' The method returns True only when exactly one row was deleted; False means no row
            ' matched the three codes.
            Return (_Database.ExecuteNonQuery(cmd) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
