Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Configuration
Public Class ReposicionesLocalColor_DAO


    ''' <summary>
    ''' Builds a select that joins each color row to its local and to the characteristic item that
    ''' names its color. It keeps only rows whose local belongs to the company in the idempresa app
    ''' setting. Although both joins are left joins, the WHERE test on b.idempresa drops any row
    ''' that has no matching local.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim sql As String = "select a.idlocal_color, a.idlocal, b.local, a.idcolor, c.item as color, a.cantidad from reposiciones_local_color a left join reposiciones_local b on a.idlocal = b.idlocal left join caracteristicas_items c on a.idcolor = c.iditem where b.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' An empty Filtro adds nothing. Any other value is appended after "AND " as raw SQL, so it
        ' must be a complete condition such as "a.idlocal = 5".
        If Filtro <> "" Then
            sql = sql & "AND " & Filtro
        End If

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used. On failure a plain Exception
            ' carrying only the original message is thrown, so callers cannot catch by the
            ' original exception type.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Assigns the next id and inserts the row within one transaction. It returns True only when
    ''' exactly one row was inserted and committed; otherwise it rolls back and returns False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As ReposicionesLocalColor_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim idMovimiento As Integer
        Dim sql As String = ""
        Dim result As Boolean

        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim ttx As DbTransaction = cnx.BeginTransaction
                Try
                    ' The updlock and holdlock hints keep the rows read by max() locked until the
                    ' transaction ends, so a concurrent Nuevo waits rather than reading the same
                    ' maximum. An empty table yields isnull(null,0)+1 = 1, and existing ids 1, 2
                    ' and 7 yield 8.
                    sql = "select isnull(max(idlocal_color),0)+1 from reposiciones_local_color with (updlock, holdlock) "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' Passing ttx runs the query on the transaction's connection, which is what
                    ' keeps those locks held until Commit or Rollback.
                    idMovimiento = CInt(db.ExecuteScalar(cmd, ttx))
                    cmd.Dispose()
                    sql = "INSERT INTO reposiciones_local_color (idlocal_color,idlocal,idcolor,cantidad) VALUES ('" & CStr(idMovimiento) & "','" & CStr(BE.IdLocal) & "','" & CStr(BE.IdColor) & "','" & CStr(BE.Cantidad) & "')"

                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    result = db.ExecuteNonQuery(cmd, ttx) = 1
                    If result Then
                        ttx.Commit()
                        Return True
                    Else
                        ttx.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Every failure inside the transaction rolls it back before rethrowing. The
                    ' outer Catch then wraps the exception again, still keeping only its message.
                    ttx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by id, restricted to the configured company. When nothing matches, the
    ''' freshly created, unfilled entity is returned instead of Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal idlocal_color As Integer) As ReposicionesLocalColor_BE
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "select a.idlocal_color, a.idlocal, b.local, a.idcolor, c.item, a.cantidad from reposiciones_local_color a left join reposiciones_local b on a.idlocal = b.idlocal left join caracteristicas_items c on a.idcolor = c.iditem where a.idlocal_color = '" & idlocal_color & "' and b.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New ReposicionesLocalColor_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read
                        BE.IdLocal_Color = idlocal_color
                        ' Null columns fall back to 0 or "". IIf evaluates both branches, which
                        ' does not throw here because dr.Item returns DBNull for a null column. If
                        ' several rows come back, each pass overwrites the fields, so the last row
                        ' read wins.
                        BE.IdLocal = IIf(IsDBNull(dr.Item("idlocal")) = True, 0, dr.Item("idlocal"))
                        BE.Local = IIf(IsDBNull(dr.Item("local")) = True, "", dr.Item("local"))
                        BE.IdColor = IIf(IsDBNull(dr.Item("idcolor")) = True, 0, dr.Item("idcolor"))
                        BE.Cantidad = IIf(IsDBNull(dr.Item("cantidad")) = True, 0, dr.Item("cantidad"))
                    Loop
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites idlocal, idcolor and cantidad on the row whose id is BE.IdLocal_Color. Unlike the
    ''' reads, it does not check idempresa.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ReposicionesLocalColor_BE) As Boolean
        Dim db As Database
        Dim sql As String = ""
        Dim result As Boolean
        Dim cmd As DbCommand

        db = New SqlDatabase(General.Conexion)
        Try
            Using cnx As DbConnection = db.CreateConnection()
                cnx.Open()
                Dim ttx As DbTransaction = cnx.BeginTransaction
                Try
                    'Actualizo las cabeceras
                    sql = "UPDATE reposiciones_local_color SET idlocal='" & CStr(BE.IdLocal) & "',idcolor='" & CStr(BE.IdColor) & "',cantidad='" & CStr(BE.Cantidad) & "'WHERE idlocal_color ='" & CStr(BE.IdLocal_Color) & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000

                    ' Exactly one affected row counts as success. An id that does not exist
                    ' changes 0 rows, so the transaction is rolled back and False is returned.
                    result = db.ExecuteNonQuery(cmd, ttx) = 1


                    If result Then
                        ttx.Commit()
                        Return True
                    Else
                        ttx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ttx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
