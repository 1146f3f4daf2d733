Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' A stateless set of Shared routines for archivo_ubicacion_area that follows the same shape as the
''' almacen class. Each call opens its own SqlDatabase on General.Conexion, and any error is
''' rethrown as a new Exception holding just the message.
''' </summary>
Public Class Archivo_Ubicacion_Area_DAO

#Region "Listar todos"

    ''' <summary>
    ''' Lists id, name and abbreviation. A non-empty filtro must be a full SQL predicate, because it
    ''' is joined with "and" onto "where 1=1". For example, "idubicacion_area &gt; 3" keeps ids 4
    ''' and up. Nothing or "" means no filter.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "SELECT idubicacion_area, ubicacion_area, abreviado FROM archivo_ubicacion_area where 1=1 "

        If filtro <> "" Then sql += " and  " & filtro
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Dim dts As DataSet = db.ExecuteDataSet(cmd)
            ' Only one SELECT runs, so the rows are in the first table, which is empty rather than
            ' missing when nothing matches.
            Return dts.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "contar pagina"

    ''' <summary>
    ''' Returns how many rows have this id, so an unused id gives 0. The id travels as a typed Int32
    ''' parameter.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idubicacion_area As Integer) As Integer
        Dim db As DataBase
        Dim cmd As DbCommand
        Dim sql As String = "SELECT COUNT(idubicacion_area) FROM archivo_ubicacion_area WHERE idubicacion_area=@idubicacion_area"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idubicacion_area", DbType.Int32, idubicacion_area)
        Try
            cmd.CommandTimeout = 100000000
            ' COUNT produces exactly one value even for no matches, and it is implicitly converted
            ' from Object to Integer.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Nuevo"

    ''' <summary>
    ''' Picks the next id as the current maximum plus one and inserts within the same transaction.
    ''' The result is True only for exactly one inserted row, and Nothing strings are saved as "".
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Archivo_Ubicacion_Area_BE) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim iddocumento As Integer = 0
        Dim secuencia As Integer

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    ' The updlock and holdlock hints hold the lock until commit, so a parallel
                    ' insert waits instead of reading the same maximum. On an empty table this
                    ' gives 1, and with a maximum of 12 it gives 13.
                    sql = "select isnull(max(idubicacion_area),0)+1 from archivo_ubicacion_area with (updlock, holdlock) "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' Passing tr ties this read to the transaction that later performs the insert.
                    ' Without it, the command could not run on the connection holding the open
                    ' transaction.
                    secuencia = db.ExecuteScalar(cmd, tr)
                    cmd.Dispose()

                    sql = "INSERT INTO archivo_ubicacion_area ( idubicacion_area, ubicacion_area, abreviado) VALUES (" & secuencia & ",@ubicacion_area,@abreviado)"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@ubicacion_area", DbType.String, If(BE.Ubicacion_Area, ""))
                    db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                    cmd.CommandTimeout = 100000000
                    Dim fila As Integer = db.ExecuteNonQuery(cmd, tr)

                    ' Any count other than one leads to a rollback and a False result, not an
                    ' exception.
                    If fila = 1 Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Rolling back first frees the locks taken by the max query; the connection is
                    ' closed when the Using block ends.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Obtener"

    ''' <summary>
    ''' Always returns an entity. When the id is not found, it is a new instance with its
    ''' constructor's values, so callers must check its fields to detect absence.
    ''' </summary>
    Public Shared Function Obtener(ByVal idubicacion_area As Integer) As Archivo_Ubicacion_Area_BE
        Dim db As Database
        Dim cmd As DbCommand
        Dim sql As String = "SELECT idubicacion_area, ubicacion_area, abreviado  FROM archivo_ubicacion_area WHERE idubicacion_area='" & idubicacion_area & "' "
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Dim BE As New Archivo_Ubicacion_Area_BE
        Try
            cmd.CommandTimeout = 100000000
            Using read As DbDataReader = db.ExecuteReader(cmd)
                If read.HasRows Then
                    ' Every matching row overwrites the same entity, leaving the last one read.
                    ' DBNull becomes 0 for the id and "" for the text fields.
                    While read.Read
                        BE.IdUbicacion_Area = IIf(IsDBNull(read("idubicacion_area")), 0, read("idubicacion_area"))
                        BE.Ubicacion_Area = IIf(IsDBNull(read("ubicacion_area")), "", read("ubicacion_area"))
                        BE.Abreviado = IIf(IsDBNull(read("abreviado")), "", read("abreviado"))
                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Actualiza"

    ''' <summary>
    ''' Updates the name and abbreviation for BE.IdUbicacion_Area. A result other than one affected
    ''' row rolls back and returns False, for example 0 when the id does not exist.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Archivo_Ubicacion_Area_BE) As Boolean
        Dim db As DataBase
        Dim cmd As DbCommand
        Dim sql As String = ""

        db = New sqlDataBase(General.Conexion)

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    sql = "UPDATE archivo_ubicacion_area SET ubicacion_area=@ubicacion_area, abreviado=@abreviado WHERE idubicacion_area='" & BE.IdUbicacion_Area & "'"

                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@ubicacion_area", DbType.String, If(BE.Ubicacion_Area, ""))
                    db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                    cmd.CommandTimeout = 100000000
                    Dim fila As Integer = db.ExecuteNonQuery(cmd, tr)
                    If fila = 1 Then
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

#End Region

#Region "Eliminar"

    ''' <summary>
    ''' Removes the row with this id in a transaction. It returns True for exactly one deleted row
    ''' and False when the id was not there.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idubicacion_area As Integer) As Boolean
        Dim db As Database
        db = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim iddocumento As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try
                    sql = "delete archivo_ubicacion_area where idubicacion_area in ('" & idubicacion_area & "')"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    Dim fila As Integer = db.ExecuteNonQuery(cmd, tr)
                    If fila = 1 Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tr.Rollback()
                    ' Rethrowing with a bare Throw preserves the SqlException type and Number that
                    ' the outer filter checks.
                    Throw
                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
