Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Mantenimiento_BE


Public Class Area_DAO

    ''' <summary>
    ''' filtro is appended verbatim as one more SQL condition, and "where 1=1" lets it be joined
    ''' with "and". For example, filtro "AREA like 'V%'" gives "... where 1=1 and AREA like 'V%'".
    ''' VB compares Nothing as equal to "", so both an empty and a Nothing filtro return every area.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim db = New SqlDatabase(General.Conexion)
        Dim query As String = "SELECT IDAREA, AREA FROM M_PERSONAS_TRABAJADOR_AREA where 1=1 "
        If filtro <> "" Then
            query &= " and  " & filtro
        End If
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(query)
        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' COUNT(IDAREA) counts only rows with a non-null IDAREA, and CInt turns the scalar from
    ''' ExecuteScalar into the Integer result.
    ''' </summary>
    Public Shared Function Contar_Registro() As Integer
        Dim query As String = "SELECT COUNT(IDAREA) FROM M_PERSONAS_TRABAJADOR_AREA "

        Dim db = New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            dbCmd.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(dbCmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one area and commits only when exactly one row was affected, otherwise it rolls back
    ''' and returns False. A Nothing Area is stored as an empty string. Errors are wrapped at both
    ''' levels, so callers see a plain Exception carrying only the message.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As AreaBE) As Boolean
        Dim db = New SqlDatabase(General.Conexion)
        Dim query As String = ""
        Dim dbCmd As DbCommand
        Dim Id As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    query = "INSERT INTO M_PERSONAS_TRABAJADOR_AREA (AREA) VALUES (@AREA)"
                    dbCmd = db.GetSqlStringCommand(query)
                    db.AddInParameter(dbCmd, "@AREA", DbType.String, If(BE.Area, ""))
                    dbCmd.CommandTimeout = 100000000
                    Dim ok As Boolean = (db.ExecuteNonQuery(dbCmd, tr) = 1)
                    If ok Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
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
    ''' When no row matches, this returns a freshly created AreaBE rather than Nothing. Callers have
    ''' to inspect its fields to tell a missing area from a found one.
    ''' </summary>
    Public Shared Function Obtener(ByVal idArea As Integer) As AreaBE
        Dim db = New SqlDatabase(General.Conexion)
        Dim query As String = "SELECT IDAREA, AREA " & _
                            " FROM M_PERSONAS_TRABAJADOR_AREA" & _
                            " WHERE IDAREA='" & idArea & "' "

        Dim dbCmd As DbCommand = db.GetSqlStringCommand(query)
        Dim oC As New AreaBE
        Try
            dbCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCmd)
                If dr.HasRows Then
                    ' If more than one row matched, the loop leaves the values of the last row
                    ' read in oC.
                    While dr.Read
                        ' IIf evaluates both of its branches. DBNull becomes 0 for the id and an
                        ' empty string for the name before assignment.
                        oC.IdArea = IIf(IsDBNull(dr.Item("IDAREA")), 0, dr.Item("IDAREA"))
                        oC.Area = IIf(IsDBNull(dr.Item("AREA")), "", dr.Item("AREA"))
                    End While
                    Return oC
                End If
            End Using
            Return oC
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Renames the area whose id is BE.IdArea. When zero rows are affected, for example because the
    ''' id no longer exists, it rolls back and returns False instead of throwing.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As AreaBE) As Boolean
        Dim db = New SqlDatabase(General.Conexion)
        Dim query As String = ""
        Dim dbCmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    query = "UPDATE M_PERSONAS_TRABAJADOR_AREA SET " & _
                                "AREA=@AREA " & _
                                "WHERE IDAREA='" & BE.IdArea & "'"

                    dbCmd = db.GetSqlStringCommand(query)
                    db.AddInParameter(dbCmd, "@AREA", DbType.String, If(BE.Area, ""))
                    dbCmd.CommandTimeout = 100000000
                    Dim ok As Boolean = (db.ExecuteNonQuery(dbCmd, tr) = 1)
                    If ok Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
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
    ''' Deletes one area by id and returns False when no row had that id, because exactly one
    ''' deleted row is required to commit.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idArea As Integer) As Boolean

        Dim db = New SqlDatabase(General.Conexion)
        Dim query As String = ""
        Dim dbCmd As DbCommand
        Dim Id As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    query = "delete M_PERSONAS_TRABAJADOR_AREA where IDAREA = '" & idArea & "'"
                    dbCmd = db.GetSqlStringCommand(query)
                    dbCmd.CommandTimeout = 100000000
                    Dim ok As Boolean = (db.ExecuteNonQuery(dbCmd, tr) = 1)
                    If ok Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tr.Rollback()
                    ' A bare Throw keeps the original SqlException so the outer filter can read
                    ' its Number. Wrapping it here, as the other methods do, would mean the
                    ' filtered catch never matched.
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
