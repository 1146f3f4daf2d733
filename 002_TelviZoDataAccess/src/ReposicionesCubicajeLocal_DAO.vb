Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration

Public Class ReposicionesCubicajeLocal_DAO

    ''' <summary>
    ''' Lists cubicaje quantities per local, brand and line, together with their names. Only locals
    ''' of the company in the idempresa app setting are included. Because the company test is on the
    ''' left-joined local table, rows whose local has no match are dropped.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim sqlstring As String = "" & _
        "select a.idlocal_cubicaje, a.idlocal, b.local, a.idmarca, c.marca, " & _
        "a.idlinea, d.linea, a.cantidad from reposiciones_cubicaje_local a " & _
        "left join reposiciones_local b on a.idlocal = b.idlocal " & _
        "left join m_marcas c on a.idmarca = c.codigo_marca " & _
        "left join familia_lineas d on a.idlinea = d.idlinea " & _
        "where b.idempresa=@idempresa "

        ' The filter is raw SQL joined with AND after the company condition, so it may use aliases
        ' a, b, c and d.
        If Filtro <> "" Then
            sqlstring = sqlstring & "AND " & Filtro
        End If

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd = db.GetSqlStringCommand(sqlstring)
        ' The company id is passed as a parameter read from AppSettings. When the key is absent,
        ' the parameter falls back to an empty string instead of null.
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one cubicaje row with a key computed inside the same transaction. It returns True
    ''' only when exactly one row was written. Any exception rolls the transaction back and is
    ''' rethrown with its message.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As ReposicionesCubicajeLocal_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim flag As Integer
        Dim Sqlstr As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection

                cn.Open()
                Dim ts As DbTransaction = cn.BeginTransaction
                Try

                    ' updlock and holdlock keep the range locked until commit, so two concurrent
                    ' calls cannot read the same maximum. For an empty table, isnull yields 0 and
                    ' the key is 1; with a current maximum of 41, the next key is 42.
                    Sqlstr = "select isnull(max(idlocal_cubicaje),0)+1 from reposiciones_cubicaje_local with (updlock, holdlock) "

                    Dim cmd = db.GetSqlStringCommand(Sqlstr)
                    cmd.CommandTimeout = 100000000

                    ' The scalar runs on the open transaction, so the lock taken here still covers
                    ' the INSERT that follows.
                    flag = db.ExecuteScalar(cmd, ts)
                    cmd.Dispose()

                    ' Every value, including the numeric ones, is written as a quoted literal and
                    ' left to SQL Server to convert to the column types.
                    Sqlstr = "INSERT INTO reposiciones_cubicaje_local " _
                        & "(idlocal_cubicaje,idlocal,idmarca,idlinea,cantidad) VALUES (" _
                        & "'" & flag & "'," _
                        & "'" & BE.IdLocal & "','" _
                        & "" & BE.IdMarca & "','" _
                        & "" & BE.IdLinea & "','" _
                        & "" & BE.Cantidad & "')"

                    cmd = db.GetSqlStringCommand(Sqlstr)
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, ts) = 1 Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by its cubicaje id for the configured company. If no row matches, the returned
    ''' entity keeps its initial values; if several rows came back, the last one read would win.
    ''' </summary>
    Public Shared Function Obtener(ByVal idcubicaje_local As Integer) As ReposicionesCubicajeLocal_BE

        Dim db As New SqlDatabase(General.Conexion)
        Dim sqlstr As String = "select a.idlocal_cubicaje, a.idlocal, b.local, a.idmarca, c.marca, " & _
                                "a.idlinea, d.linea, a.cantidad from reposiciones_cubicaje_local a " & _
                                "left join reposiciones_local b on a.idlocal = b.idlocal " & _
                                "left join m_marcas c on a.idmarca = c.codigo_marca " & _
                                "left join familia_lineas d on a.idlinea = d.idlinea " & _
                                "where a.idlocal_cubicaje = '" & idcubicaje_local & "' and " & _
                                "b.idempresa=@idempresa "
        Dim cmd = db.GetSqlStringCommand(sqlstr)
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Dim BE As New ReposicionesCubicajeLocal_BE
        Try
            cmd.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read
                        ' The key is copied from the argument rather than from the reader. DBNull
                        ' columns become 0 for ids and quantity and an empty string for names.
                        BE.IdLocal_Cubicaje = idcubicaje_local
                        BE.IdLocal = IIf(IsDBNull(dr("idlocal")) = True, 0, dr("idlocal"))
                        BE.IdMarca = IIf(IsDBNull(dr("idmarca")) = True, 0, dr("idmarca"))
                        BE.IdLinea = IIf(IsDBNull(dr("idlinea")) = True, 0, dr("idlinea"))
                        BE.Cantidad = IIf(IsDBNull(dr("cantidad")) = True, 0, dr("cantidad"))
                        BE.Local = IIf(IsDBNull(dr("local")) = True, "", dr("local"))
                        BE.Marca = IIf(IsDBNull(dr("marca")) = True, "", dr("marca"))
                        BE.Linea = IIf(IsDBNull(dr("linea")) = True, "", dr("linea"))
                    End While
                End If
            End Using
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites local, brand, line and quantity of the row whose key is BE.IdLocal_Cubicaje. An
    ''' id that matches no row affects zero rows, so the transaction is rolled back and False is
    ''' returned.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ReposicionesCubicajeLocal_BE) As Boolean
        Dim Sqlstr As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection

                cn.Open()
                Dim ts As DbTransaction = cn.BeginTransaction
                Try

                    Sqlstr = "UPDATE reposiciones_cubicaje_local " _
                        & "SET " _
                        & "idlocal='" & BE.IdLocal & "'," _
                        & "idmarca='" & BE.IdMarca & "'," _
                        & "idlinea='" & BE.IdLinea & "'," _
                        & "cantidad='" & BE.Cantidad & "' WHERE idlocal_cubicaje='" & BE.IdLocal_Cubicaje & "'"

                    Dim cmd = db.GetSqlStringCommand(Sqlstr)
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, ts) = 1 Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Failures to open the connection and inner failures that were already rolled back
            ' both arrive here. They leave as a plain Exception carrying the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
