Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Each shared method creates its own SqlDatabase from General.Conexion, so calls hold no
''' connection state between them and can be made in any order.
''' </summary>
Public Class Conceptos_Gastos_DAO
#Region "Consultas_SELECT"
    ''' <summary>
    ''' Returns the concepts as a DataTable. The filtro text is appended after "and", so it must be
    ''' a complete SQL condition with no leading AND: "concepto like 'A%'" produces "... where 1=1
    ''' and  concepto like 'A%'". An empty filtro returns every row.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim strSQL As String
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        ' The constant 1=1 gives the optional filter a WHERE clause to join with "and", so no
        ' check is needed for whether a WHERE already exists.
        strSQL = "SELECT idconcepto, concepto FROM mantenimiento_incidentes_gastos_conceptos where 1=1 "
        If filtro <> "" Then
            strSQL += " and  " & filtro
        End If

        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the DataSet is returned, because the query produces a single
            ' result set.
            Listar_Todos = bd.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' The error is rethrown as a plain Exception that carries only the message, so the
            ' original exception type and stack trace do not reach the caller.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts the rows with the given id. A result of 0 means no such concept exists.
    ''' </summary>
    Public Shared Function Contar_Registro(idconcepto As Integer) As Integer
        Dim strSQL As String
        strSQL = "SELECT COUNT(idconcepto) FROM mantenimiento_incidentes_gastos_conceptos WHERE idconcepto = @idconcepto "
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
        bd.AddInParameter(cmd, "@idconcepto", DbType.Int32, idconcepto)
        Try
            cmd.CommandTimeout = 100000000
            ' COUNT always returns one row, even when nothing matches. ExecuteScalar therefore
            ' yields a number, and CInt gives 0 in that case.
            Contar_Registro = CInt(bd.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "METODOS DE ACTUALIZACION"
    ''' <summary>
    ''' Inserts one concept inside its own transaction. It returns True only when exactly one row
    ''' was inserted; otherwise it rolls back and returns False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Conceptos_Gastos_BE) As Boolean

        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim strSQL As String = ""
        Dim result As Integer = 0

        Try
            ' The Using block closes the connection when the method exits, whether it returns
            ' normally or throws.
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    strSQL = "INSERT INTO mantenimiento_incidentes_gastos_conceptos (concepto) VALUES (@concepto)"

                    Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
                    ' A Nothing concept is stored as an empty string rather than as NULL.
                    bd.AddInParameter(cmd, "@concepto", DbType.String, If(BE.Concepto, ""))
                    cmd.CommandTimeout = 100000000
                    ' Passing tx makes the insert run on the transaction's connection, so the row
                    ' persists only after Commit.
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Nuevo = True
                    Else
                        tx.Rollback()
                        Nuevo = False
                    End If
                Catch exTr As Exception
                    ' Rolling back before rethrowing ensures a failed insert leaves nothing
                    ' behind. The outer Catch then wraps the message a second time.
                    tx.Rollback()
                    Throw New System.Exception(exTr.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one concept by id. When no row matches, the result is a new Conceptos_Gastos_BE with
    ''' its default values, not Nothing, so a missing id cannot be detected with a null check.
    ''' </summary>
    Public Shared Function Obtener(ByVal idConcepto As Integer) As Conceptos_Gastos_BE
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand
        Dim reader As DbDataReader
        Dim strSQL As String

        ' The integer id is written into the SQL as a quoted literal: an id of 7 gives WHERE
        ' idConcepto='7', which SQL Server converts back to a number for the comparison.
        strSQL = "SELECT idConcepto, Concepto  FROM mantenimiento_incidentes_gastos_conceptos WHERE idConcepto='" & idConcepto & "' "

        cmd = bd.GetSqlStringCommand(strSQL)
        Dim BE As New Conceptos_Gastos_BE
        Try
            cmd.CommandTimeout = 100000000
            reader = bd.ExecuteReader(cmd)
            Using reader
                If reader.HasRows Then
                    ' If several rows are returned, the entity ends up holding the values of the
                    ' last row read.
                    While reader.Read
                        ' DBNull values become 0 or an empty string, so the entity never holds
                        ' DBNull.
                        BE.IdConcepto = IIf(IsDBNull(reader("idConcepto")), 0, reader("idConcepto"))
                        BE.Concepto = IIf(IsDBNull(reader("Concepto")), "", reader("Concepto"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the concept text of the row identified by BE.IdConcepto. If the id matches no row,
    ''' zero rows are affected, the method returns False, and nothing is written.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Conceptos_Gastos_BE) As Boolean
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand
        Dim strSQL As String = ""

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try

                    strSQL = "UPDATE mantenimiento_incidentes_gastos_conceptos SET Concepto=@concepto WHERE idConcepto='" & BE.IdConcepto & "'"

                    cmd = bd.GetSqlStringCommand(strSQL)
                    ' A Nothing concept is written as an empty string, the same as in Nuevo.
                    bd.AddInParameter(cmd, "@concepto", DbType.String, If(BE.Concepto, ""))
                    cmd.CommandTimeout = 100000000
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Actualiza = True
                    Else
                        tx.Rollback()
                        Actualiza = False
                    End If
                Catch exTr As Exception
                    tx.Rollback()
                    Throw New System.Exception(exTr.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id inside a transaction. It returns True only when exactly one row was removed,
    ''' and False when the id did not exist.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idConcepto As Integer) As Boolean

        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim strSQL As String = ""
        Dim result As Integer = 0

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    strSQL = "delete mantenimiento_incidentes_gastos_conceptos where idConcepto = '" & idConcepto & "'"

                    Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Eliminar = True
                    Else
                        tx.Rollback()
                        Eliminar = False
                    End If
                Catch exTr As Exception
                    tx.Rollback()
                    Throw New System.Exception(exTr.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Every failure reaching this handler is reported with the record-in-use message,
            ' whatever the actual cause, including connection errors.
            Throw New System.Exception("No se puede eliminar este registro, esta siendo usado")
        End Try

    End Function

#End Region

End Class
