' Reads and writes rows of the m_familia_sublineas table, which are keyed by category code, line
' code and subline code. Each read builds its own SqlDatabase and a parameterised SQL string;
' Listar_Todos and Obtener can target the connection string under the "conexion_central" app
' setting instead of General.Conexion. Nuevo and Actualiza open one transaction and write in a
' fixed order: an audit header if the entity has none, then an audit movement, then the row
' itself. They commit only when exactly one row changes. Elimina deletes without a transaction or
' audit. Every method rethrows failures as a new Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Public Class Familia_SubLinea_ClaseSUNAT_DAO


    ''' <summary>
    ''' Returns the sublines joined to their category and line names. The LEFT JOINs keep a subline
    ''' even when its category or line row is missing; in that case categoria and linea come back as
    ''' NULL. A null idauditoria is returned as 0.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Flag_SC As Boolean) As DataTable
        ' IIf evaluates both arguments, so both connection sources are read whichever one is
        ' chosen. Flag_SC = True selects the central connection.
        Dim con As New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion()))
        Dim insSQL As String = "SELECT a.codigo_categoria,a.codigo_linea,a.codigo_sublinea,a.sublinea,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado,b.categoria,c.linea " & _
          "  FROM m_familia_sublineas a LEFT JOIN m_familia_categorias b ON a.codigo_categoria=b.codigo_categoria LEFT JOIN m_familia_lineas c ON a.codigo_categoria=c.codigo_categoria AND a.codigo_linea=c.codigo_linea "
        ' The filter applies only when both codes are non-empty. If either is empty, every subline
        ' is returned. A Nothing string compares equal to "" here, so it also disables the filter.
        If Codigo_Categoria <> "" And Codigo_Linea <> "" Then
            insSQL &= "WHERE a.codigo_categoria=@codigo_categoria AND a.codigo_linea=@codigo_linea"
        End If
        Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
        ' This test must stay identical to the one above, so parameters are added only when the
        ' WHERE placeholders exist.
        If Codigo_Categoria <> "" And Codigo_Linea <> "" Then
            con.AddInParameter(com, "@codigo_categoria", DbType.String, Codigo_Categoria)
            con.AddInParameter(com, "@codigo_linea", DbType.String, Codigo_Linea)
        End If
        Try
            ' CommandTimeout is in seconds, so this value effectively removes the timeout.
            com.CommandTimeout = 100000000
            Dim ds As DataSet = con.ExecuteDataSet(com)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts sublines under a category and line. With an empty subline code it counts all of them;
    ''' with a code it counts matches for that exact key, which makes it usable as an existence
    ''' check. The scalar result is converted implicitly to Integer.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_SubLinea As String) As Integer
        Dim insSQL As String = "SELECT COUNT(codigo_sublinea) FROM m_familia_sublineas WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea "
        If Codigo_SubLinea <> "" Then
            insSQL &= "AND codigo_sublinea=@codigo_sublinea"
        End If

        Dim con As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
        ' If(x, "") turns a Nothing argument into an empty string, so the parameter is never null.
        con.AddInParameter(com, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        con.AddInParameter(com, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        If Codigo_SubLinea <> "" Then
            con.AddInParameter(com, "@codigo_sublinea", DbType.String, Codigo_SubLinea)
        End If
        Try
            com.CommandTimeout = 100000000
            Return con.ExecuteScalar(com)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a subline and returns its code, or "" when the audit or insert step does not
    ''' succeed. With Cod_Def = True the caller's Codigo_SubLinea is used as given. Otherwise the
    ''' next number within the category and line is generated.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_SubLinea_BE, ByVal Cod_Def As Boolean) As String
        Dim con As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim insSQL As String = ""
        Dim codigo As String = ""
        Try
            Using mCnLocal As DbConnection = con.CreateConnection
                mCnLocal.Open()
                Dim mTxLocal As DbTransaction = mCnLocal.BeginTransaction
                Try
                    ' BE.IdAuditoria is assigned on the passed entity itself. The caller therefore
                    ' keeps the new id even if the transaction is later rolled back.
                    If BE.IdAuditoria = 0 Then
                        'insertando auditoria de creacion
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_SUBLINEAS", mTxLocal)
                    End If
                    ' A non-positive audit id skips all writes and falls through to the rollback.
                    If BE.IdAuditoria > 0 Then
                        'insertando auditoria del movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.SubLinea, mTxLocal) Then
                            'obteniendo codigo
                            If Cod_Def Then
                                codigo = BE.Codigo_SubLinea
                            Else
                                ' UPDLOCK with HOLDLOCK keeps the read range locked until commit,
                                ' so a concurrent Nuevo for the same category and line waits
                                ' instead of computing the same next code. Casting to INT sorts
                                ' numerically, so "010" ranks above "009". A non-numeric existing
                                ' code makes the cast fail, which raises an exception and rolls
                                ' back.
                                insSQL = "SELECT TOP 1 CAST(codigo_sublinea AS INT) AS codigo_sublinea FROM m_familia_sublineas WITH (UPDLOCK, HOLDLOCK) WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea ORDER BY CAST(codigo_sublinea AS INT) DESC"
                                Dim com1 As DbCommand = con.GetSqlStringCommand(insSQL)
                                con.AddInParameter(com1, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                                con.AddInParameter(com1, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                                com1.CommandTimeout = 100000000
                                Using dr As DbDataReader = con.ExecuteReader(com1, mTxLocal)
                                    If dr.HasRows Then
                                        While dr.Read()
                                            ' TOP 1 means this loop runs once. For example, a
                                            ' highest code of 7 gives "008". The "000" format only
                                            ' pads to a minimum of three digits, so 999 becomes
                                            ' "1000".
                                            codigo = (Val(dr("codigo_sublinea")) + 1).ToString("000")
                                        End While
                                    Else
                                        ' No sublines exist yet under this category and line, so
                                        ' numbering starts at "001".
                                        codigo = "001"
                                    End If
                                End Using
                                com1.Dispose()
                            End If
                            'insertando nueva familia sublinea de producto
                            insSQL = "INSERT INTO m_familia_sublineas (codigo_categoria,codigo_linea,codigo_sublinea,sublinea,codigo_estado,abreviado,idauditoria) VALUES (@codigo_categoria,@codigo_linea,@codigo_sublinea,@sublinea,@codigo_estado,@abreviado,@idauditoria)"
                            Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
                            con.AddInParameter(com, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            con.AddInParameter(com, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            con.AddInParameter(com, "@codigo_sublinea", DbType.String, If(codigo, ""))
                            con.AddInParameter(com, "@sublinea", DbType.String, If(BE.SubLinea, ""))
                            con.AddInParameter(com, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            con.AddInParameter(com, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            con.AddInParameter(com, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            com.CommandTimeout = 100000000
                            ' Commit happens only when exactly one row is inserted. Any other
                            ' count falls through to the rollback below, which also discards the
                            ' audit rows.
                            If con.ExecuteNonQuery(com, mTxLocal) = 1 Then
                                mTxLocal.Commit()
                                Return codigo
                            End If
                        End If
                    End If
                    ' Reached when audit creation, the audit movement or the insert did not
                    ' succeed. The audit rows written so far are undone.
                    mTxLocal.Rollback()
                    Return ""
                Catch ex As Exception
                    ' The transaction is rolled back before rethrowing. The outer Catch wraps the
                    ' exception a second time, again keeping only the message.
                    mTxLocal.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one subline by its full key. When no row matches, it returns an empty entity whose
    ''' Codigo_SubLinea is "", so callers test that field rather than checking for Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_SubLinea As String, ByVal Flag_SC As Boolean) As Familia_SubLinea_BE
        Dim con As New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion()))
        Dim insSQL As String = "SELECT codigo_categoria,codigo_linea,codigo_sublinea,sublinea,abreviado,codigo_estado,idauditoria FROM m_familia_sublineas a WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea AND codigo_sublinea=@codigo_sublinea"
        Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
        con.AddInParameter(com, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        con.AddInParameter(com, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        con.AddInParameter(com, "@codigo_sublinea", DbType.String, If(Codigo_SubLinea, ""))
        Dim be As New Familia_SubLinea_BE
        Try
            com.CommandTimeout = 100000000
            Using dr As DbDataReader = con.ExecuteReader(com)
                ' Only one row is expected for a full key. If several were returned, the last one
                ' read would fill the entity.
                If dr.HasRows Then
                    While dr.Read()
                        be.Codigo_Categoria = IIf(IsDBNull(dr("codigo_categoria")), "", dr("codigo_categoria"))
                        be.Codigo_Linea = IIf(IsDBNull(dr("codigo_linea")), "", dr("codigo_linea"))
                        be.Codigo_SubLinea = IIf(IsDBNull(dr("codigo_sublinea")), "", dr("codigo_sublinea"))
                        be.SubLinea = IIf(IsDBNull(dr("sublinea")), "", dr("sublinea"))
                        be.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        ' A null state defaults to "01", the same value Lista_CB treats as active.
                        ' Text columns default to "" and idauditoria defaults to 0.
                        be.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                    End While
                    Return be
                End If
            End Using
            ' Marks the not-found case explicitly so it can be told apart from a loaded row.
            be.Codigo_SubLinea = ""
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the name, abbreviation, state and audit id of an existing subline, using the same
    ''' transaction and audit order as Nuevo but with movement type 2. The key columns are only
    ''' matched, never changed. Returns False, after rolling back the audit rows, when no single row
    ''' matches the key.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_SubLinea_BE) As Boolean
        Dim insSQL As String = ""
        Dim con As New SqlDatabase(BusinessEntities.General.Conexion())
        Try
            Using mCnLocal As DbConnection = con.CreateConnection
                mCnLocal.Open()
                Dim mTxLocal As DbTransaction = mCnLocal.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        'insertando auditoria de creacion
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_SUBLINEAS", mTxLocal)
                    End If
                    If BE.IdAuditoria > 0 Then
                        'insertando auditoria del movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.SubLinea, mTxLocal) Then
                            'actualizando familia sublinea
                            insSQL = "UPDATE m_familia_sublineas SET sublinea=@sublinea,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria=@idauditoria WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea AND codigo_sublinea=@codigo_sublinea"
                            Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
                            con.AddInParameter(com, "@sublinea", DbType.String, If(BE.SubLinea, ""))
                            con.AddInParameter(com, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            con.AddInParameter(com, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            con.AddInParameter(com, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            con.AddInParameter(com, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            con.AddInParameter(com, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            con.AddInParameter(com, "@codigo_sublinea", DbType.String, If(BE.Codigo_SubLinea, ""))
                            com.CommandTimeout = 100000000
                            ' Zero affected rows means the key no longer exists. The audit
                            ' movement is then discarded together with the update.
                            If con.ExecuteNonQuery(com, mTxLocal) = 1 Then
                                mTxLocal.Commit()
                                Return True
                            End If
                        End If
                    End If
                    mTxLocal.Rollback()
                    Return False
                Catch ex As Exception
                    mTxLocal.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Feeds a selection list: sublines of one category and line whose state is '01' or null,
    ''' ordered by name, with a null abbreviation returned as ''. No return type is declared, so the
    ''' DataTable comes back typed as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String)
        Dim insSQL As String = "SELECT codigo_sublinea,sublinea,ISNULL(abreviado,'') AS abreviado FROM m_familia_sublineas WHERE ISNULL(codigo_estado,'01')='01' AND codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea ORDER BY sublinea"
        Dim con As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
        con.AddInParameter(com, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        con.AddInParameter(com, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        Try
            com.CommandTimeout = 100000000
            Dim ds As DataSet = con.ExecuteDataSet(com)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one subline by its full key, outside any transaction and without an audit movement.
    ''' Returns True only when exactly one row was removed.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Codigo_SubLinea As String) As Boolean
        Dim insSQL As String = ""
        Dim con As New SqlDatabase(BusinessEntities.General.Conexion())
        Try
            insSQL = "DELETE FROM m_familia_sublineas WHERE codigo_categoria=@codigo_categoria AND codigo_linea=@codigo_linea AND codigo_sublinea=@codigo_sublinea"
            Dim com As DbCommand = con.GetSqlStringCommand(insSQL)
            con.AddInParameter(com, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
            con.AddInParameter(com, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
            con.AddInParameter(com, "@codigo_sublinea", DbType.String, If(Codigo_SubLinea, ""))
            com.CommandTimeout = 100000000
            Return (con.ExecuteNonQuery(com) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
