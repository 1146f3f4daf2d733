Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration

''' <summary>
''' Reads and writes rows of m_familia_lineas, each addressed by the pair codigo_categoria and
''' codigo_linea, building a new SqlDatabase for every call. Listar_Todos, Obtener and Lista_CB read
''' from either the appSettings "conexion_central" connection or General.Conexion(), chosen by
''' Flag_SC, while writes use General.Conexion(). Nuevo and Actualiza open one connection and
''' transaction, reuse or create an audit id through Auditoria_DAO, record a movement (1 for insert,
''' 2 for update) and then write the row. They commit only when every step succeeds, and otherwise
''' roll back and restore BE.IdAuditoria. Actualiza also runs the transactional
''' actualizaCompradorSubLineas overload, so the buyer change on m_familia_sublineas commits or
''' rolls back with the line update.
''' </summary>
Public Class Familia_Linea_DAO
    Public Shared Function Listar_Todos(ByVal Codigo_Categoria As String,ByVal Codigo_Linea() As String, ByVal Flag_SC As Boolean) As DataTable
        Dim Cadena As String
        ' IIf evaluates both arguments, so General.Conexion() is called even when Flag_SC is True
        ' and the central connection string is the one used.
        Dim db As Database = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim cmd As DbCommand
        ' The always-true-for-kept-rows condition lets every later filter begin with AND. The LEFT
        ' JOIN keeps lines whose category has no m_familia_categorias row, giving them a NULL
        ' categoria.
        Cadena = "SELECT a.codigo_categoria,a.codigo_linea,a.linea,b.categoria,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado   FROM m_familia_lineas a " &
                 "LEFT JOIN m_familia_categorias b ON a.codigo_categoria=b.codigo_categoria " &
                 "WHERE a.codigo_categoria IS NOT NULL "
        ' In VB, Nothing compares equal to "", so both a null and an empty category skip the
        ' filter and list lines of all categories.
        If Not Codigo_Categoria = "" Then
            Cadena = Cadena & "AND a.codigo_categoria=@codigo_categoria "
        End If
        ' The fragment from Definiciones.Concatenar, built for alias a and column codigo_linea, is
        ' appended as returned. The trailing space keeps it apart from anything added after it.
        Cadena = Cadena & Definiciones.Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "
        cmd = db.GetSqlStringCommand(Cadena)
        ' The parameter is added under the same test as the SQL text, so the placeholder and its
        ' value always appear together.
        If Not Codigo_Categoria = "" Then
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
    ''' Opens its own connection and transaction and delegates to the overload below, committing
    ''' when it returns True. Because that overload accepts any row count of zero or more, the
    ''' rollback branch here runs only if it returns False.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(ByVal codigo_categoria As String, ByVal codigo_linea As String, ByVal comprador As String) As Boolean

        Dim exito As Boolean = False

        Dim db As New SqlDatabase(General.Conexion())
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' Overload resolution by argument count picks the five-parameter Friend
                    ' version, which runs inside tx.
                    Dim rpta As Boolean = actualizaCompradorSubLineas(db, codigo_categoria, codigo_linea, comprador, tx)

                    If rpta = True Then
                        tx.Commit()
                        exito = True
                    Else
                        exito = False
                        tx.Rollback()
                    End If
                Catch ex As Exception
                    exito = False
                    ' Rolling back before rethrowing means the Using block closes the connection
                    ' with no transaction left open.
                    tx.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return exito
    End Function

    ''' <summary>
    ''' The same update on the caller's transaction, which commits or rolls it back.
    ''' </summary>
    Friend Shared Function actualizaCompradorSubLineas(ByVal db As SqlDatabase, ByVal codigo_categoria As String, ByVal codigo_linea As String, ByVal comprador As String, ByVal tx As DbTransaction) As Boolean
        ' Sets the buyer on every sub-line of the category and line pair at once.
        Dim cmd As DbCommand = db.GetSqlStringCommand("update m_familia_sublineas set usuario_comprador = @comprador where codigo_categoria = @codigo_categoria and codigo_linea = @codigo_linea")
        ' Null arguments become empty strings, so the column receives '' rather than NULL.
        db.AddInParameter(cmd, "@comprador", DbType.String, If(comprador, ""))
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(codigo_categoria, ""))
        db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(codigo_linea, ""))
        cmd.CommandTimeout = 100000000
        ' A match of zero rows still returns True. For example, a line with no sub-lines yields 0
        ' >= 0, which lets Actualiza commit.
        Return db.ExecuteNonQuery(cmd, tx) >= 0
    End Function
    ''' <summary>
    ''' With an empty Codigo_Linea it counts all lines of the category. With both codes it counts
    ''' rows for that pair, where 0 means the pair is absent.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String) As Integer
        Dim Cadena As String
        Cadena = "SELECT COUNT(codigo_linea) FROM m_familia_lineas WHERE codigo_categoria=@codigo_categoria "
        If Not Codigo_Linea = "" Then
            Cadena = Cadena & "AND codigo_linea=@codigo_linea"
        End If
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(Cadena)
        ' A null category becomes '', which matches only rows stored with an empty category code.
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        If Not Codigo_Linea = "" Then
            db.AddInParameter(cmd, "@codigo_linea", DbType.String, Codigo_Linea)
        End If
        Try
            cmd.CommandTimeout = 100000000
            ' COUNT always returns one row, so ExecuteScalar yields a number even when nothing
            ' matches.
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' With Cod_Def True the caller's BE.Codigo_Linea is inserted as given. Otherwise the next
    ''' numeric code in the category is generated. Returns the inserted code, or "" when a step
    ''' fails without an exception.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_Linea_BE, ByVal Cod_Def As Boolean) As String
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand
        Dim Cadena As String = ""
        Dim Codigo As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                ' The audit header created below exists only inside tx, so after a rollback the
                ' entity must get back the id it came in with.
                Dim IdAuditoriaPrevio = BE.IdAuditoria

                Try
                    'Auditoria

                    If BE.IdAuditoria = 0 Then
                        ' An id of 0 means the entity has no audit header yet, so one is created
                        ' inside the same transaction.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_LINEAS", tx)
                    End If

                    ' A non-positive id from Auditoria_DAO.Nuevo skips the insert and falls
                    ' through to the rollback.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Linea, tx) Then

                            If Cod_Def Then
                                Codigo = BE.Codigo_Linea
                            Else
                                Dim aux As Double
                                ' UPDLOCK with HOLDLOCK keeps the read range locked until commit,
                                ' so a concurrent Nuevo on the same category waits instead of
                                ' reading the same maximum. Casting to INT sorts numerically, so
                                ' "010" ranks above "009". A non-numeric code makes the cast fail
                                ' and sends control to the catch.
                                Cadena = "SELECT TOP 1 CAST(codigo_linea AS INT) AS codigo_linea FROM m_familia_lineas WITH (UPDLOCK, HOLDLOCK) WHERE codigo_categoria=@codigo_categoria ORDER BY CAST(codigo_linea AS INT) DESC"
                                cmd = db.GetSqlStringCommand(Cadena)
                                db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                                cmd.CommandTimeout = 100000000
                                Using dr As DbDataReader = db.ExecuteReader(cmd, tx)
                                    If dr.HasRows Then
                                        While dr.Read
                                            ' TOP 1 makes this loop run once. For example, a
                                            ' maximum of 7 gives 8 and "008", while 999 gives
                                            ' 1000, formatted "1000", because "000" sets only a
                                            ' minimum width.
                                            aux = Val(dr("codigo_linea")) + 1
                                            Codigo = aux.ToString("000")
                                        End While
                                    Else
                                        ' A category with no lines yet starts at "001".
                                        Codigo = "001"
                                    End If
                                End Using
                                cmd.Dispose()
                            End If

                            Cadena = "INSERT INTO m_familia_lineas (codigo_categoria,codigo_linea,linea,codigo_estado,flag_new,abreviado,idauditoria) VALUES (@codigo_categoria,@codigo_linea,@linea,@codigo_estado,'S',@abreviado,@idauditoria)"
                            cmd = db.GetSqlStringCommand(Cadena)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo, ""))
                            db.AddInParameter(cmd, "@linea", DbType.String, If(BE.Linea, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            ' Commits only when exactly one row was inserted; any other count
                            ' falls to the rollback below.
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                tx.Commit()
                                Return Codigo
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement is not recorded or
                    ' the insert count is not 1. This discards any audit rows created in this
                    ' transaction.
                    tx.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Return ""
                Catch ex As Exception
                    tx.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' When no row matches, the result is an empty entity whose Codigo_Linea is "", which callers
    ''' can test for.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String, ByVal Flag_SC As Boolean) As Familia_Linea_BE
        Dim db As Database = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim Cadena As String = "SELECT codigo_categoria,codigo_linea,linea,abreviado,codigo_estado,idauditoria " &
                               " FROM m_familia_lineas a WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"
        Dim cmd As DbCommand
        Dim BE As New Familia_Linea_BE

        cmd = db.GetSqlStringCommand(Cadena)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches, which is harmless here because reading a
                        ' NULL column returns DBNull rather than failing. Missing values default
                        ' to "", except codigo_estado, which defaults to "01", and idauditoria,
                        ' which defaults to 0.
                        BE.Codigo_Categoria = IIf(IsDBNull(dr("codigo_categoria")), "", dr("codigo_categoria"))
                        BE.Codigo_Linea = IIf(IsDBNull(dr("codigo_linea")), "", dr("codigo_linea"))
                        BE.Linea = IIf(IsDBNull(dr("linea")), "", dr("linea"))
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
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
    ''' Updates name, abbreviation, status and audit id, then copies BE.Usuario_comprador to all
    ''' sub-lines, all in one transaction. Returns True only after commit.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_Linea_BE) As Boolean
        Dim Cadena As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        Try

            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Dim IdAuditoriaPrevio = BE.IdAuditoria
                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_LINEAS", tx)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 marks an update, where Nuevo uses 1.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Linea, tx) Then
                            Cadena = "UPDATE m_familia_lineas SET linea=@linea,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria=@idauditoria" &
                                     " WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"
                            cmd = db.GetSqlStringCommand(Cadena)
                            db.AddInParameter(cmd, "@linea", DbType.String, If(BE.Linea, ""))
                            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(BE.Codigo_Categoria, ""))
                            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(BE.Codigo_Linea, ""))
                            cmd.CommandTimeout = 100000000
                            ' The key must match exactly one row. Updating a pair that does not
                            ' exist affects 0 rows and rolls back, including a just-created audit
                            ' header.
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                ' Passing tx ties the buyer change to the line update. Because the
                                ' overload accepts zero matched sub-lines, that case does not
                                ' block the commit.
                                If actualizaCompradorSubLineas(db, BE.Codigo_Categoria, BE.Codigo_Linea, BE.Usuario_comprador, tx) Then
                                    tx.Commit()
                                    Return True
                                End If

                            End If
                        End If
                    End If
                    tx.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    BE.IdAuditoria = IdAuditoriaPrevio
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Lists only active lines, treating a NULL status as "01", ordered by name. With no declared
    ''' return type, the DataTable comes back typed as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Codigo_Categoria As String, ByVal Flag_SC As Boolean)
        Dim db As Database = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim Cadena As String = "SELECT codigo_linea,linea,ISNULL(abreviado,'') AS abreviado FROM m_familia_lineas WHERE ISNULL(codigo_estado,'01')='01' AND codigo_categoria=@codigo_categoria ORDER BY linea"
        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(Cadena)
        db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes with no transaction and no audit entry. Returns True only when exactly one row was
    ''' removed, so a missing pair gives False.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Categoria As String, ByVal Codigo_Linea As String) As Boolean
        Dim Cadena As String = ""

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        Try
            Cadena = "DELETE FROM m_familia_lineas WHERE codigo_categoria=@codigo_categoria AND Codigo_Linea=@codigo_linea"
            cmd = db.GetSqlStringCommand(Cadena)
            db.AddInParameter(cmd, "@codigo_categoria", DbType.String, If(Codigo_Categoria, ""))
            db.AddInParameter(cmd, "@codigo_linea", DbType.String, If(Codigo_Linea, ""))
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
End Class
