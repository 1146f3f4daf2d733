Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Math
''' <summary>
''' Reads and writes Reposiciones_Canal rows, returning them as a DataTable or as
''' Reposiciones_Canal_BE. Each method builds its own SqlDatabase from General.Conexion, so calls
''' share no connection or state. The three write methods run one statement in a transaction and
''' commit only when exactly one row changed; otherwise they roll back and return False. Errors
''' reach callers as a plain Exception holding only the original message, apart from the constraint
''' case in Eliminar.
''' </summary>
Public Class Reposiciones_Canal_DAO
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim dbSPOS As New SqlDatabase(General.Conexion)
        Dim SQL As String = "SELECT idcanal, canal FROM Reposiciones_Canal where 1=1 "
        ' The "where 1=1" lets filtro be appended after " and " as it is, so filtro "canal like
        ' 'A%'" gives "... where 1=1  and  canal like 'A%'". An empty filtro, or Nothing, which
        ' Visual Basic compares equal to "", returns every channel.
        If filtro <> "" Then
            SQL = SQL + " and  " + filtro
        End If
        Dim dbc As DbCommand = dbSPOS.GetSqlStringCommand(SQL)

        Try
            ' The timeout is in seconds and set so high that commands here effectively never time
            ' out.
            dbc.CommandTimeout = 100000000
            Return dbSPOS.ExecuteDataSet(dbc).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns 0 when the id is absent, so callers can use it as an existence check.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idcanal As Integer) As Integer
        Dim SQL As String = "SELECT COUNT(idcanal) FROM Reposiciones_Canal WHERE idcanal=@idcanal"

        Dim dbSPOS As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = dbSPOS.GetSqlStringCommand(SQL)
        dbSPOS.AddInParameter(dbc, "@idcanal", DbType.Int32, idcanal)
        Try
            dbc.CommandTimeout = 100000000
            Return dbSPOS.ExecuteScalar(dbc)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Nuevo(ByVal BE As Reposiciones_Canal_BE) As Boolean
        Dim dbSPOS As New SqlDatabase(General.Conexion)
        Dim SQL As String = ""
        Dim rowsAffected As Integer = 0
        Dim dbc As DbCommand
        Try
            Using dbCon As DbConnection = dbSPOS.CreateConnection()
                dbCon.Open()
                ' The Using block closes the connection on every exit, including the Return
                ' statements inside it.
                Dim dbTran As DbTransaction = dbCon.BeginTransaction()

                Try

                    SQL = "INSERT INTO Reposiciones_Canal (canal) " & _
                    "VALUES (@canal)"

                    dbc = dbSPOS.GetSqlStringCommand(SQL)
                    ' A Nothing Canal is stored as an empty string, not NULL.
                    dbSPOS.AddInParameter(dbc, "@canal", DbType.String, If(BE.Canal, ""))
                    dbc.CommandTimeout = 100000000
                    rowsAffected = dbSPOS.ExecuteNonQuery(dbc, dbTran)

                    ' Any count other than one is rolled back, so True means exactly one row was
                    ' inserted.
                    If rowsAffected = 1 Then
                        dbTran.Commit()
                        Return True
                    Else
                        dbTran.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    dbTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener(ByVal idCanal As Integer) As Reposiciones_Canal_BE

        Dim dbSPOS As New SqlDatabase(General.Conexion)
        ' The id is concatenated as a quoted literal, which SQL Server converts back to a number
        ' to compare with idcanal.
        Dim SQL As String = "SELECT idcanal, canal  " & _
        "FROM Reposiciones_Canal WHERE idcanal='" & CStr(idCanal) & "' "

        Dim dbc As DbCommand = dbSPOS.GetSqlStringCommand(SQL)
        Dim BE As New Reposiciones_Canal_BE

        Try
            dbc.CommandTimeout = 100000000
            Using ReaderBODEGA As DbDataReader = dbSPOS.ExecuteReader(dbc)

                ' If several rows match, BE keeps the last one, and NULL columns become 0 and "".
                ' If none match, the new BE comes back untouched, so it looks the same as a found
                ' row holding the entity's defaults.
                If ReaderBODEGA.HasRows Then
                    While ReaderBODEGA.Read()
                        BE.IdCanal = IIf(IsDBNull(ReaderBODEGA.Item("idcanal")), 0, ReaderBODEGA.Item("idcanal"))
                        BE.Canal = IIf(IsDBNull(ReaderBODEGA.Item("canal")), "", ReaderBODEGA.Item("canal"))
                    End While
                    Return BE
                End If
            End Using

            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(ByVal BE As Reposiciones_Canal_BE) As Boolean
        Dim dbSPOS As New SqlDatabase(General.Conexion)
        Dim SQL As String = ""
        Dim dbc As DbCommand
        Try
            Using dbCon As DbConnection = dbSPOS.CreateConnection()
                dbCon.Open()
                Dim dbTran As DbTransaction = dbCon.BeginTransaction()

                Try

                    SQL = "UPDATE Reposiciones_Canal SET canal=@canal WHERE idcanal='" & CStr(BE.IdCanal) & "'"
                    dbc = dbSPOS.GetSqlStringCommand(SQL)
                    dbSPOS.AddInParameter(dbc, "@canal", DbType.String, If(BE.Canal, ""))
                    dbc.CommandTimeout = 100000000
                    Dim rowsAffected As Integer = dbSPOS.ExecuteNonQuery(dbc, dbTran)
                    ' An id matching no row affects zero rows, so the update rolls back and
                    ' returns False instead of raising.
                    If rowsAffected = 1 Then
                        dbTran.Commit()
                        Return True
                    Else
                        dbTran.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    dbTran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Eliminar(ByVal idCanal As Integer) As Boolean

        Dim dbSPOS As New SqlDatabase(General.Conexion)
        Dim SQL As String = ""
        Dim dbc As DbCommand

        Dim rowsAffected As Integer = 0
        Try
            Using dbCon As DbConnection = dbSPOS.CreateConnection()
                dbCon.Open()
                Dim dbTran As DbTransaction = dbCon.BeginTransaction()

                Try
                    ' Only this one id is listed, so a missing id deletes nothing and returns
                    ' False.
                    SQL = "delete Reposiciones_Canal where idcanal in ('" & CStr(idCanal) & "')"
                    dbc = dbSPOS.GetSqlStringCommand(SQL)
                    dbc.CommandTimeout = 100000000
                    rowsAffected = dbSPOS.ExecuteNonQuery(dbc, dbTran)

                    If rowsAffected = 1 Then
                        dbTran.Commit()
                        Return True
                    Else
                        dbTran.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    dbTran.Rollback()
                    ' The bare Throw keeps the original SqlException, so the filtered handler
                    ' below can still read its Number.
                    Throw

                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
