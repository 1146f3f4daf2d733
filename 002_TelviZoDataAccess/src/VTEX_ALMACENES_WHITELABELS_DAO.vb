' Looks up rows of VTEX_ALMACENES_WHITELABELS. One function returns whole rows for a
' comma-separated list of IDALMACEN values, and the other returns a single integer column chosen
' by the caller for a given NOMBRE_WL_VTEX and an optional CODIGO_MARCA. Both read with NOLOCK and
' wrap database errors in a new Exception that keeps only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class VTEX_ALMACENES_WHITELABELS_DAO

    Public Shared Function Listar_Almacenes_WhiteLabels(ByVal IDALMACEN As String) As DataTable
        'Inicializando variables
        Dim cmd As DbCommand
        Dim DB As SqlDatabase
        Dim strSQL As String
        ' A null list becomes one empty id. Each piece gets its own placeholder, so the input 'A',
        ' 'B' yields IN (@id0,@id1) with the values A and B, once spaces and single quotes are
        ' trimmed.
        Dim ids() As String = If(IDALMACEN, "").Split(","c)
        Dim nombres As New List(Of String)
        For i As Integer = 0 To ids.Length - 1
            nombres.Add("@id" & i)
        Next
        strSQL = "select * from VTEX_ALMACENES_WHITELABELS with (nolock) where IDALMACEN in (" & String.Join(",", nombres) & ") "

        DB = New SqlDatabase(General.Conexion)
        cmd = DB.GetSqlStringCommand(strSQL)
        For i As Integer = 0 To ids.Length - 1
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@id" & i, SqlDbType.VarChar))
            cmd.Parameters("@id" & i).Value = ids(i).Trim().Trim("'"c)
        Next

        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Listar_ID_Almacenes_WhiteLabels(ByVal CAMPO As String, ByVal WhiteLabels As String, Optional ByVal codigo_marca As String = "") As Integer
        Dim cmd As DbCommand
        Dim DB As SqlDatabase
        Dim id As Integer
        Dim strSQL As String


        strSQL = "select [" & CAMPO.Replace("]", "]]") & "] from VTEX_ALMACENES_WHITELABELS with (nolock) where NOMBRE_WL_VTEX in (@wl) "

        If (codigo_marca <> "") Then strSQL = strSQL + " AND CODIGO_MARCA=@marca"

        DB = New SqlDatabase(General.Conexion)
        cmd = DB.GetSqlStringCommand(strSQL)
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@wl", SqlDbType.VarChar))
        cmd.Parameters("@wl").Value = If(WhiteLabels, "")
        If (codigo_marca <> "") Then
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@marca", SqlDbType.VarChar))
            cmd.Parameters("@marca").Value = codigo_marca
        End If
        Dim dr As DbDataReader

        id = 0

        Try
            dr = DB.ExecuteReader(cmd)


            Using (dr)
                If dr.HasRows Then
                    While dr.Read
                        id = dr(CAMPO & "")
                    End While
                End If

                dr.Close()
            End Using

            cmd.Dispose()

            Return id


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
