Imports TelviZo.BusinessEntities.Definiciones
Imports SPM = TelviZo.BusinessEntities

Public Class AlmacenSaldos_Asincrono_DAO

    ''' <summary>
    ''' Adds to STOCK_FECHA for one product in one warehouse on the "ASINCRONO" connection. CANTIDAD
    ''' is placed directly after STOCK_FECHA, so it must carry its own sign or operator. For
    ''' example, "-3" yields STOCK_FECHA= STOCK_FECHA -3.
    ''' </summary>
    Public Function Actualiza(CODIGO_PRODUCTO As String, IDALMACEN As Integer, CANTIDAD As String) As Boolean
        Dim cmd As SqlClient.SqlCommand
        Dim strsql As String = ""
        Dim cn As New SqlClient.SqlConnection

        Try
            cn.ConnectionString = TelviZo.BusinessEntities.General.Conexion("ASINCRONO")
            cn.Open()

            strsql = "update ALMACENES_SALDOS set STOCK_FECHA= STOCK_FECHA " & CANTIDAD &
             " WHERE CODIGO_PRODUCTO=@CODIGO_PRODUCTO" &
             " AND IDALMACEN=" & IDALMACEN

            cmd = New SqlClient.SqlCommand(strsql, cn)
            cmd.Parameters.Add("@CODIGO_PRODUCTO", SqlDbType.VarChar).Value = If(CODIGO_PRODUCTO, "")
            cmd.ExecuteNonQuery()
            ' Returns True once the statement runs, even when no row matched.
            Return True

        Catch ex As Exception
            ' Any exception becomes False.
            Return False
        Finally
            ' The connection is disposed here whether the update succeeded or failed.
            cn.Dispose()
        End Try

    End Function

End Class
