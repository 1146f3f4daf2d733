Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Mantenimiento_BE
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
''' <summary>
''' Each method builds its own SqlDatabase from General.Conexion, so calls share no state. The write
''' methods (Nuevo, Actualiza, Eliminar) each open a connection and run a single statement inside a
''' local transaction on it.
''' </summary>
Public Class Division_DAO
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim sql As String

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim dataTable As DataTable

        ' The constant 1=1 lets an optional condition be appended with a leading AND; for example,
        ' filtro "DIVISION LIKE 'A%'" yields "... where 1=1 and DIVISION LIKE 'A%'".
        sql = "SELECT IDDIVISION, DIVISION FROM M_PERSONAS_TRABAJADOR_DIVISION where 1=1 "
        ' VB string comparison treats Nothing as "", so both an empty filtro and Nothing return
        ' every row.
        If filtro <> "" Then
            sql = sql & " and  " & filtro
        End If
        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            ' ExecuteDataSet opens and closes its own connection, and only the first result table
            ' is returned.
            dataTable = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dataTable
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Contar_Registro() As Integer
        ' COUNT over the id column skips rows whose id is NULL, and the scalar result is converted
        ' to Integer.
        Dim strSQL As String = "SELECT COUNT(IDDIVISION) FROM M_PERSONAS_TRABAJADOR_DIVISION "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return CType(db.ExecuteScalar(dbCommand), Integer)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Nuevo(ByVal BE As DivisionBE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim registros As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    strSQL = "INSERT INTO M_PERSONAS_TRABAJADOR_DIVISION (DIVISION) VALUES (@DIVISION)"
                    Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
                    ' A Nothing Division is stored as an empty string, not as NULL.
                    db.AddInParameter(dbCommand, "@DIVISION", DbType.String, If(BE.Division, ""))
                    dbCommand.CommandTimeout = 100000000
                    ' Success means exactly one affected row. Any other count rolls back and
                    ' returns False instead of throwing.
                    Dim retorno As Boolean = db.ExecuteNonQuery(dbCommand, tx) = 1
                    If retorno = True Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback runs before rethrowing, so nothing stays pending when Using
                    ' disposes the connection.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Obtener(ByVal idDivision As Integer) As DivisionBE
        ' The id is embedded as a quoted literal, so an id of 5 gives WHERE IDDIVISION='5'. SQL
        ' Server converts that text to the column's type during the comparison.
        Dim strSQL As String = "SELECT IDDIVISION, DIVISION  FROM M_PERSONAS_TRABAJADOR_DIVISION WHERE IDDIVISION='" & idDivision & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim BE As New DivisionBE
        Dim dr As DbDataReader
        Try
            dbCommand.CommandTimeout = 100000000
            dr = db.ExecuteReader(dbCommand)
            Using dr
                ' If no row matches, the new DivisionBE is returned with no fields set by this
                ' method. If several rows matched, the last row read would win.
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object, so the value is
                        ' converted on assignment. A NULL id becomes 0 and a NULL name becomes "".
                        BE.IdDivision = IIf(IsDBNull(dr("IDDIVISION")), 0, dr("IDDIVISION"))
                        BE.Division = IIf(IsDBNull(dr("DIVISION")), "", dr("DIVISION"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Actualiza(ByVal BE As DivisionBE) As Boolean
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' Only the name is passed as a parameter, while the id goes into the WHERE
                    ' clause as a quoted literal. An id with no matching row updates 0 rows, so
                    ' the method rolls back and returns False.
                    strSQL = "UPDATE M_PERSONAS_TRABAJADOR_DIVISION SET DIVISION=@DIVISION WHERE IDDIVISION='" & BE.IdDivision & "'"
                    Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
                    db.AddInParameter(dbCommand, "@DIVISION", DbType.String, If(BE.Division, ""))
                    dbCommand.CommandTimeout = 100000000
                    Dim retorno As Boolean = db.ExecuteNonQuery(dbCommand, tx) = 1
                    If retorno = True Then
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
    Public Shared Function Eliminar(ByVal idDivision As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim registros As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' Deleting an id that does not exist affects 0 rows, which leads to a rollback
                    ' and a False result.
                    strSQL = "delete M_PERSONAS_TRABAJADOR_DIVISION where IDDIVISION='" & idDivision & "'"
                    Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
                    dbCommand.CommandTimeout = 100000000
                    Dim retorno As Boolean = db.ExecuteNonQuery(dbCommand, tx) = 1
                    If retorno = True Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    ' A bare Throw keeps the original SqlException so the outer Catch filter can
                    ' read its Number. Wrapping the exception here would hide error 547.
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
