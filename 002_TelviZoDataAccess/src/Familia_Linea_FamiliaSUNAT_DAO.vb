' Reads and maintains rows of the m_familia_lineas table, where a line is keyed by a category code
' plus a line code. Read methods can target the central connection from the "conexion_central" app
' setting or the default General.Conexion; every write uses General.Conexion. Nuevo and Actualiza
' first obtain an audit id and log a movement through Auditoria_DAO. They then write the row, and
' Actualiza also pushes the buyer to sub-lines through Familia_Linea_DAO, all inside one
' transaction. That transaction commits only when every step succeeds. Database errors are
' rethrown as a new Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common
Public Class Familia_Linea_FamiliaSUNAT_DAO

    ''' <summary>
    ''' Returns lines joined to their category name, with a null idauditoria reported as 0. An empty
    ''' or Nothing category means no category filter, because VB compares Nothing to "" as equal.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Flag_SC As Boolean) As DataTable

        ' IIf evaluates both arguments, so the app setting is read even when Flag_SC is False;
        ' only the selected value is used.
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim sql As String = "SELECT a.codigo_categoria,a.codigo_linea,a.linea,b.categoria,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado  " &
                            " FROM m_familia_lineas a " &
                            " LEFT JOIN m_familia_categorias b ON a.codigo_categoria=b.codigo_categoria" &
                            " WHERE a.codigo_categoria IS NOT NULL "

        ' The base WHERE ends with a space, so this appended AND clause stays valid SQL.
        If Codigo_Categoria <> "" Then
            sql = sql & "AND a.codigo_categoria=@codigo_categoria "
        End If

        ' Appends whatever line-code condition Definiciones.Concatenar builds from the array,
        ' using table alias "a" and column codigo_linea.
        sql = sql & Definiciones.Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        ' This must test the same condition as the filter above, because a declared parameter and
        ' its reference in the SQL have to appear together.
        If Codigo_Categoria <> "" Then
            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, Codigo_Categoria)
        End If

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs Familia_Linea_DAO.actualizaCompradorSubLineas inside its own transaction, for callers
    ''' that hold no transaction. Actualiza instead makes the same call inside the transaction it
    ''' already has.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(ByVal codigo_categoria As String, ByVal codigo_linea As String, ByVal comprador As String) As Boolean
        Dim Resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)

        Try

            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    ' In a single-line If, the colon-joined statements belong to their branch. A
                    ' True result commits and returns True, and a False result rolls back and
                    ' returns False.
                    If Familia_Linea_DAO.actualizaCompradorSubLineas(db, codigo_categoria, codigo_linea, comprador, tr) Then tr.Commit() : Resultado = True Else Resultado = False : tr.Rollback()
                Catch ex As Exception
                    Resultado = False
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Resultado

    End Function



    ''' <summary>
    ''' Counts lines in a category, or checks whether one line code exists when Codigo_Linea is
    ''' given. For example, category "01" with line "003" returns 1 if that row exists and 0 if it
    ''' does not.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String) As Integer
        Dim sql As String = "SELECT COUNT(codigo_linea) FROM m_familia_lineas WHERE codigo_categoria=@codigo_categoria "
        If Codigo_Linea <> "" Then
            sql = sql & "AND codigo_linea=@codigo_linea"
        End If

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        If Codigo_Linea <> "" Then
            db.AddInParameter(cmd, "@codigo_linea", DbType.String, Codigo_Linea)
        End If

        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object that is converted implicitly to Integer. COUNT
            ' always yields a number, so even an empty match gives 0.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new line and returns its code, or "" when the audit step or the insert does not
    ''' succeed. When Cod_Def is True, the caller's BE.Codigo_Linea is used as given; otherwise the
    ''' next numeric code in the category is generated.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_Linea_BE, ByVal Cod_Def As Boolean) As String
        Dim Codigo_Linea As String
        Dim sql As String = ""
        Dim Cod_Maximo As Double

        Dim db As New SqlDatabase(General.Conexion)
        Codigo_Linea = ""
        Try

            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand
                Try

                    ' A new audit id is written back into the caller's BE. Because it is created
                    ' with tr, a later rollback also undoes the audit row.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_LINEAS", tr)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Nuevo logs movement type 1 and Actualiza logs type 2. No row is written
                        ' unless this logging returns True.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Linea, tr) Then
                            If Cod_Def Then
                                Codigo_Linea = BE.Codigo_Linea

                            Else
                                ' UPDLOCK with HOLDLOCK keeps the read range locked until the
                                ' transaction ends. A concurrent Nuevo on the same category
                                ' therefore waits and cannot read the same maximum code.
                                sql = "SELECT TOP 1 CAST(codigo_linea AS INT) AS codigo_linea FROM m_familia_lineas WITH (UPDLOCK, HOLDLOCK) WHERE codigo_categoria=@codigo_categoria ORDER BY CAST(codigo_linea AS INT) DESC"
                                cmd = db.GetSqlStringCommand(sql)
                                db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                                cmd.CommandTimeout = 100000000
                                Using dr As DbDataReader = db.ExecuteReader(cmd, tr)

                                    If dr.HasRows Then
                                        While dr.Read
                                            ' Example: a highest code of "007" casts to 7 and
                                            ' becomes 8, which is formatted as "008". A maximum of
                                            ' 999 gives "1000", because the "000" format only pads
                                            ' and never truncates.
                                            Cod_Maximo = Val(dr("codigo_linea")) + 1
                                            Codigo_Linea = Cod_Maximo.ToString("000")
                                        End While

                                    Else
                                        ' When the category has no lines yet, numbering starts at
                                        ' "001".
                                        Codigo_Linea = "001"
                                    End If
                                End Using
                                cmd.Dispose()


                            End If

                            ' Every new row gets flag_new set to 'S'. Null text fields in BE are
                            ' stored as empty strings.
                            sql = "INSERT INTO m_familia_lineas (codigo_categoria,codigo_linea,linea,codigo_estado,flag_new,abreviado,idauditoria) " & _
                            "VALUES (@codigo_categoria,@codigo_linea,@linea,@codigo_estado,'S',@abreviado,@idauditoria)"
                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
                            db.AddInParameter(cmd, "@linea", DbType.String, If(BE.Linea, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000

                            ' Commit happens only when exactly one row was inserted. Any other
                            ' count falls through to the rollback below.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return Codigo_Linea
                            End If
                        End If
                    End If

                    ' This is reached when no audit id is obtained (IdAuditoria not above 0), when
                    ' logging the movement fails, or when the insert does not affect exactly one
                    ' row.
                    tr.Rollback()
                    Return ""

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one line into a new entity. If no row matches, the entity comes back with Codigo_Linea
    ''' set to "", which callers can test to detect that nothing was found.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Flag_SC As Boolean) As Familia_Linea_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim sql As String = "SELECT codigo_categoria,codigo_linea,linea,abreviado,codigo_estado,idauditoria  FROM m_familia_lineas a WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        Dim BE As Familia_Linea_BE = New Familia_Linea_BE

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)

                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Categoria = IIf(IsDBNull(dr("codigo_categoria")), "", dr("codigo_categoria"))
                        BE.Codigo_Linea = IIf(IsDBNull(dr("codigo_linea")), "", dr("codigo_linea"))
                        BE.Linea = IIf(IsDBNull(dr("linea")), "", dr("linea"))
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        ' A null status defaults to "01", the same value that Lista_CB uses for a
                        ' null codigo_estado.
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))

                    End While
                    Return BE

                End If
            End Using

            BE.Codigo_Linea = ""
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates a line's text fields and audit id, then propagates BE.Usuario_comprador to sub-lines
    ''' in the same transaction. It returns True only when both steps succeed.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_Linea_BE) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Dim cmd As DbCommand
                Dim Resultado As Boolean

                Try

                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_LINEAS", tr)
                    End If

                    If BE.IdAuditoria > 0 Then

                        Resultado = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Linea, tr)
                        If Resultado Then

                            sql = "UPDATE m_familia_lineas SET linea=@linea,abreviado=@abreviado,codigo_estado=@codigo_estado" & _
                                  ",idauditoria=@idauditoria WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"

                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@linea", DbType.String, If(BE.Linea, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            cmd.CommandTimeout = 100000000

                            ' The update must hit exactly one row, meaning the category and line
                            ' key exists. If it does not, the buyer step is skipped and the
                            ' transaction rolls back.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                If Familia_Linea_DAO.actualizaCompradorSubLineas(db, BE.Codigo_Categoria, BE.Codigo_Linea, BE.Usuario_comprador, tr) Then
                                    tr.Commit()
                                    Return True
                                End If
                            End If

                        End If
                    End If

                    ' This is reached when there is no audit id, when logging fails, when the
                    ' update count is not 1, or when the buyer propagation returns False. The
                    ' audit entries created so far are undone as well.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns the DataTable as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Codigo_Categoria As String, ByVal Flag_SC As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim sql As String

        ' Returns lines whose status is '01' or null, sorted by name, for one category. A null
        ' abbreviation comes back as an empty string.
        sql = "SELECT codigo_linea,linea,ISNULL(abreviado,'') AS abreviado FROM m_familia_lineas WHERE ISNULL(codigo_estado,'01')='01' AND codigo_categoria=@codigo_categoria ORDER BY linea"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Deletes directly, with no transaction or audit entry, unlike Nuevo and Actualiza.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            sql = "DELETE FROM m_familia_lineas WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
            cmd.CommandTimeout = 100000000

            ' A key that matches no row returns False rather than raising an error.
            If db.ExecuteNonQuery(cmd) = 1 Then Return True Else Return False

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
