Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>Warehouse movement types (almacenes_movimientos).</summary>
Public Class Almacen_Movimiento_DAO

    ''' <summary>
    ''' The first active movement of the given direction ("E" entry, "S" exit) whose column named
    ''' Campo holds Valor; 0 when none.
    ''' </summary>
    Public Shared Function buscaMovimento(ByVal Campo As String, ByVal Valor As String, ByVal Entrada_Salida As String) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT TOP 1 idmovimiento FROM almacenes_movimientos WITH (nolock) " &
                                                     "WHERE " & Campo & "=@valor AND entrada_salida=@entrada_salida AND ISNULL(codigo_estado,'01')='01' ORDER BY idmovimiento")
        db.AddInParameter(cmd, "@valor", DbType.String, If(Valor, ""))
        db.AddInParameter(cmd, "@entrada_salida", DbType.String, If(Entrada_Salida, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim id As Object = db.ExecuteScalar(cmd)
            Return IIf(id Is Nothing OrElse IsDBNull(id), 0, id)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
