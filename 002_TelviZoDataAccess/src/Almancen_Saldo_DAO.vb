' Reads the stock_fecha balance for one product in one warehouse, scoped to the company id in the
' idempresa app setting. It returns the value as a Decimal, or 0 when no row matches or the column
' is null.
Imports Microsoft.Practices
Imports System.Data.Common
Imports System.Configuration
Public Class Almancen_Saldo_DAO
    Public Shared Function Obtener_Stock_Fecha(ByVal Codigo_Producto As String, ByVal IdAlmacen As Integer) As Decimal

        Dim Command As DbCommand
        Dim Db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim Reader As DbDataReader
        Dim SQL As String = "SELECT stock_fecha FROM almacenes_saldos WHERE codigo_producto=@codigo_producto AND idalmacen=@idalmacen AND idempresa=@idempresa"

        Db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())

        Command = Db.GetSqlStringCommand(SQL)
        Db.AddInParameter(Command, "@codigo_producto", DbType.String, Codigo_Producto)
        Db.AddInParameter(Command, "@idalmacen", DbType.String, CStr(IdAlmacen))
        ' The company filter comes from configuration, so the same product and warehouse can give
        ' different results per deployment.
        Db.AddInParameter(Command, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))

        ' This default is what the caller gets when the query returns no rows.
        Obtener_Stock_Fecha = 0

        Try
            Command.CommandTimeout = 100000000
            Reader = Db.ExecuteReader(Command)
            Using Reader
                If Reader.HasRows Then
                    While (Reader.Read)
                        ' If several rows match, each read overwrites the result, so the last row
                        ' read wins.
                        Obtener_Stock_Fecha = IIf(IsDBNull(Reader("stock_fecha")), 0, Reader("stock_fecha"))
                    End While
                Else
                    Obtener_Stock_Fecha = 0
                End If
            End Using

        Catch ex As Exception
            ' Callers see a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
