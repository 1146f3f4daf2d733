Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Every method builds its own SqlDatabase from General.Conexion, so the class keeps no state
''' between calls. The three write methods open a connection, run one statement inside a
''' transaction, and commit only when exactly one row is affected.
''' </summary>
Public Class Zonas_DAO

    ''' <summary>
    ''' Returns zone rows from inventarios_zonas. A non-empty filtro is appended verbatim after
    ''' "and", so it must be a complete SQL condition such as "idzona = 3". An empty filtro leaves
    ''' only the "1=1" clause, which returns every row.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim Db As SqlDatabase
        Db = New SqlDatabase(General.Conexion)

        Dim dbCommandWrapper As DbCommand
        Dim strSql As String
        strSql = "SELECT idzona, zona FROM inventarios_zonas WITH (NOLOCK) where 1=1 "

        ' The "where 1=1" base lets the optional condition be added with a plain " and ", without
        ' checking whether a WHERE clause already exists.
        If filtro <> "" Then
            strSql = strSql & " and  " & filtro
        End If

        dbCommandWrapper = Db.GetSqlStringCommand(strSql)
        Try
            dbCommandWrapper.CommandTimeout = 100000000
            ' Only the first table of the DataSet is returned, because the query produces a single
            ' result set.
            Return Db.ExecuteDataSet(dbCommandWrapper).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text, not
            ' the original exception type.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as Listar_Todos but reads PLANIFICACION_ZONA. Its filtro has the
    ''' same whole-condition contract.
    ''' </summary>
    Public Shared Function Listar_Planificacion_Zona(ByVal filtro As String) As DataTable
        Dim Db As SqlDatabase
        Db = New SqlDatabase(General.Conexion)

        Dim dbCommandWrapper As DbCommand
        Dim strSql As String
        strSql = "select idzona, zona  from PLANIFICACION_ZONA  WITH (nolock) where 1=1 "

        If filtro <> "" Then
            strSql = strSql & " and  " & filtro
        End If

        dbCommandWrapper = Db.GetSqlStringCommand(strSql)
        Try
            dbCommandWrapper.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(dbCommandWrapper).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows whose idzona equals the argument. The result is 0 when nothing matches, so
    ''' it can serve as an existence check.
    ''' </summary>
    Public Shared Function Contar_Registro(idZona As Integer) As Integer
        Dim Db As SqlDatabase
        Dim dbCommandWrapper As DbCommand

        Dim strSql As String = "SELECT COUNT(idzona) FROM inventarios_zonas WITH (NOLOCK) WHERE idzona = @idzona "
        Db = New SqlDatabase(General.Conexion)

        dbCommandWrapper = Db.GetSqlStringCommand(strSql)
        Db.AddInParameter(dbCommandWrapper, "@idzona", DbType.Int32, idZona)
        Try
            dbCommandWrapper.CommandTimeout = 100000000
            ' COUNT always yields exactly one row, so ExecuteScalar returns a number here and CInt
            ' never receives Nothing.
            Return CInt(Db.ExecuteScalar(dbCommandWrapper))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a zone using only its name. It returns True only when the insert affects exactly one
    ''' row; otherwise it rolls back and returns False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Zonas_BE) As Boolean
        Dim Db = New SqlDatabase(General.Conexion)
        Dim strSql As String = ""
        Dim cant As Integer = 0
        Try
            Using cn = Db.CreateConnection
                cn.Open()
                Dim tx = cn.BeginTransaction
                Try
                    strSql = "INSERT INTO inventarios_zonas (zona) VALUES (@zona)"
                    Dim dbCommandWrapper = Db.GetSqlStringCommand(strSql)
                    Db.AddInParameter(dbCommandWrapper, "@zona", DbType.String, BE.Zona)
                    dbCommandWrapper.CommandTimeout = 100000000
                    ' Passing tx makes the command run on the transaction's connection. Comparing
                    ' the affected-row count with 1 turns it into the success flag.
                    Dim resultado As Boolean = (Db.ExecuteNonQuery(dbCommandWrapper, tx) = 1)
                    If resultado Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback runs before the rethrow, so a failed statement leaves nothing
                    ' pending when the Using block disposes the connection.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a Zonas_BE for the given id. When no row matches, the freshly created object is
    ''' returned unfilled, so callers get default property values rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal idZona As Integer) As Zonas_BE
        Dim Db = New SqlDatabase(General.Conexion)
        Dim strSql As String = "SELECT idzona, zona  " & _
                        "FROM inventarios_zonas WITH (NOLOCK) " & _
                        "WHERE idzona='" & idZona & "' "
        Dim C = Db.GetSqlStringCommand(strSql)
        Dim BE As New Zonas_BE
        Dim dr As DbDataReader
        Try
            C.CommandTimeout = 100000000
            dr = Db.ExecuteReader(C)
            Using dr
                If dr.HasRows Then
                    ' If more than one row matched, the loop leaves BE holding the values of the
                    ' last row read.
                    While dr.Read
                        ' DBNull columns map to 0 and to an empty string. IIf evaluates both
                        ' branches, which only reads the column twice here.
                        BE.IdZona = IIf(IsDBNull(dr("idzona")), 0, dr("idzona"))
                        BE.Zona = IIf(IsDBNull(dr("Zona")), "", dr("Zona"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Renames the zone identified by BE.IdZona. When the affected count is not exactly one, for
    ''' example 0 because the id does not exist, it rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Zonas_BE) As Boolean
        Dim Cm As DbCommand
        Dim Sql As String = ""
        Dim Db = New SqlDatabase(General.Conexion)
        Try
            Using cn = Db.CreateConnection
                cn.Open()
                Dim tx = cn.BeginTransaction
                Try
                    Sql = "UPDATE inventarios_zonas SET zona=@zona " & _
                                        "WHERE idzona='" & BE.IdZona & "'"

                    Cm = Db.GetSqlStringCommand(Sql)
                    Db.AddInParameter(Cm, "@zona", DbType.String, BE.Zona)
                    Cm.CommandTimeout = 100000000
                    Dim resultado As Boolean = (Db.ExecuteNonQuery(Cm, tx) = 1)
                    If resultado Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one zone by id. Any affected count other than 1 leads to a rollback and a return
    ''' value of False.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idZona As Integer) As Boolean
        Dim Db = New SqlDatabase(General.Conexion)
        Dim strSql As String = ""
        Dim cant As Integer = 0
        Try
            Using cn = Db.CreateConnection
                cn.Open()
                Dim tx = cn.BeginTransaction
                Try
                    strSql = "delete from inventarios_zonas " & _
                        " where idzona = '" & idZona & "'"
                    Dim dbCommandWrapper = Db.GetSqlStringCommand(strSql)
                    dbCommandWrapper.CommandTimeout = 100000000
                    Dim resultado As Boolean = (Db.ExecuteNonQuery(dbCommandWrapper, tx) = 1)
                    If resultado Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    ' A bare Throw keeps the original exception, so the outer handler's When
                    ' filter can still read SqlException.Number.
                    Throw
                End Try
            End Using
        Catch ex As SqlClient.SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
