' Reads and writes rows of PRODUCTOS_SKU_CLIENTE, which link a codigo_producto to a sku_cliente
' for a ruc_cliente and an idempresa. The bulk insert and bulk delete each open one connection and
' run every statement of the list under a single transaction, so a list is applied whole or not at
' all. The single insert follows the same pattern for one entity. The read filters by the
' idempresa in the application settings and joins productos for the product name. Every method
' builds its own SqlDatabase from General.Conexion(), and errors are rethrown as a new Exception
' carrying only the original message.
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Public Class SkuClientes_DAO

    ''' <summary>
    ''' Inserts every item of lista and sums the affected-row counts, committing only when the total
    ''' is at least one; for example three items that each insert one row give filas = 3, so the
    ''' transaction commits and True is returned.
    ''' </summary>
    Public Function nuevoVarios(lista As List(Of BusinessEntities.SkuCliente_BE)) As Boolean

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim query As String = ""
        Dim dbCommand As DbCommand

        Try
            Using con As DbConnection = db.CreateConnection
                con.Open()
                ' The same transaction is passed to every ExecuteNonQuery below, so an error on
                ' any item rolls back the rows already inserted for earlier items.
                Dim AccesoDatos As DbTransaction = con.BeginTransaction()
                Try
                    Dim filas As Integer = 0
                    For Each item In lista
                        query = "insert into PRODUCTOS_SKU_CLIENTE (codigo_producto,ruc_cliente,sku_cliente,idempresa) " & _
                    " values(@1,@2,@3,@4);"
                        ' A fresh command is built for each item, so the Parameters.Add calls
                        ' never meet an @1..@4 left over from the previous iteration.
                        dbCommand = db.GetSqlStringCommand(query)
                        dbCommand.CommandTimeout = 100000000
                        dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                        ' Nothing string properties are sent as empty strings rather than as
                        ' database nulls; the same holds for @2 and @3.
                        dbCommand.Parameters("@1").Value = If(item.Codigo_producto, "")
                        dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                        dbCommand.Parameters("@2").Value = If(item.Ruc_cliente, "")
                        dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                        dbCommand.Parameters("@3").Value = If(item.Sku_cliente, "")
                        dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                        dbCommand.Parameters("@4").Value = item.Idempresa
                        filas += db.ExecuteNonQuery(dbCommand, AccesoDatos)
                    Next

                    ' An empty list never enters the loop, leaves filas at 0 and ends here in a
                    ' rollback and False.
                    If filas >= 1 Then
                        AccesoDatos.Commit()
                        Return True
                    Else
                        AccesoDatos.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Rolling back before rethrowing undoes every insert done so far; the new
                    ' exception keeps only the message text, not the original type or stack trace.
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by codigo_producto alone, so each item removes every SKU row of that product
    ''' regardless of its ruc_cliente, sku_cliente or idempresa; filas counts all rows removed
    ''' across the list.
    ''' </summary>
    Public Function eliminar(lista As List(Of BusinessEntities.SkuCliente_BE)) As Boolean

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim query As String = ""
        Dim dbCommand As DbCommand

        Try
            Using con As DbConnection = db.CreateConnection
                con.Open()
                Dim AccesoDatos As DbTransaction = con.BeginTransaction()
                Try
                    Dim filas As Integer = 0
                    For Each item In lista
                        query = "delete from  PRODUCTOS_SKU_CLIENTE where codigo_producto=@1; "
                        dbCommand = db.GetSqlStringCommand(query)
                        dbCommand.CommandTimeout = 100000000
                        dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                        dbCommand.Parameters("@1").Value = If(item.Codigo_producto, "")
                        ' A repeated product code in the list, or one with no rows, adds 0 and
                        ' does not fail; only a total of 0 for the whole list causes rollback.
                        filas += db.ExecuteNonQuery(dbCommand, AccesoDatos)
                    Next

                    If filas >= 1 Then
                        AccesoDatos.Commit()
                        Return True
                    Else
                        AccesoDatos.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Single-row version of nuevoVarios with the same parameter mapping and the same
    ''' commit-on-at-least-one-row rule.
    ''' </summary>
    Public Function nuevo(ByVal BE As SkuCliente_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim query As String = ""
        Dim dbCommand As DbCommand

        Try
            Using con As DbConnection = db.CreateConnection
                con.Open()
                Dim AccesoDatos As DbTransaction = con.BeginTransaction()
                Try

                    query = "insert into PRODUCTOS_SKU_CLIENTE (codigo_producto,ruc_cliente,sku_cliente,idempresa) " & _
                   " values(@1,@2,@3,@4);"

                    dbCommand = db.GetSqlStringCommand(query)
                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    dbCommand.Parameters("@1").Value = If(BE.Codigo_producto, "")
                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    dbCommand.Parameters("@2").Value = If(BE.Ruc_cliente, "")
                    dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                    dbCommand.Parameters("@3").Value = If(BE.Sku_cliente, "")
                    dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                    dbCommand.Parameters("@4").Value = BE.Idempresa
                    If db.ExecuteNonQuery(dbCommand, AccesoDatos) >= 1 Then
                        AccesoDatos.Commit()
                        Return True
                    Else
                        AccesoDatos.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SKU links of the company configured in AppSettings("idempresa"), plus a Boolean
    ''' "ok" column set to False for every row.
    ''' </summary>
    Public Function traerSkuClientes() As DataTable
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim consulta As String
        Dim dbCommand As DbCommand
        Dim dtTabla As New DataTable
        ' The left join keeps SKU rows whose codigo_producto has no match in productos; their
        ' producto column comes back null.
        consulta = "select a.codigo_producto,sku_cliente,ruc_cliente,b.producto from PRODUCTOS_SKU_CLIENTE a left join productos b on a.codigo_producto=b.codigo_producto where a.idempresa=@1"

        dbCommand = db.GetSqlStringCommand(consulta)
        dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        dbCommand.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")

        Try
            dbCommand.CommandTimeout = 100000000
            dtTabla = db.ExecuteDataSet(dbCommand).Tables(0)
            dtTabla.Columns.Add("ok", GetType(Boolean))
            ' Because AcceptChanges runs before the loop, setting "ok" to False leaves every
            ' returned row in the Modified state.
            dtTabla.AcceptChanges()
            For Each item As DataRow In dtTabla.Rows
                item("ok") = False
            Next
            Return dtTabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
