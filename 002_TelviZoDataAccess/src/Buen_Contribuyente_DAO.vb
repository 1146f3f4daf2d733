' Mirrors the retention-agent access code for the buenos_contribuyentes table, which holds a RUC
' and business name per row. Listar_Todos reads every row. Contar_Registro lets a caller test one
' RUC for membership. Nuevo replaces the full contents from a list. The replace runs as a delete
' followed by one insert per item on a single transaction, and it commits only when every insert
' lands. Errors are rethrown as plain Exceptions holding just the message text.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.Common

Public Class Buen_Contribuyente_DAO


    Public Shared Function Listar_Todos() As DataTable
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim dt As DataTable
        Dim cad As String
        cad = "SELECT ruc,razon_social FROM buenos_contribuyentes"
        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        Try
            dr.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dr).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Contar_Registro(ByVal RUC As String) As Integer
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim cad As String
        cad = "SELECT COUNT(ruc) FROM buenos_contribuyentes WHERE ruc=@ruc "
        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        ' Nothing becomes an empty string before binding. The scalar COUNT comes back as an Object
        ' and is converted implicitly to the Integer result, so a non-zero value means the RUC
        ' exists.
        db.AddInParameter(dr, "@ruc", DbType.String, If(RUC, ""))
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteScalar(dr)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Nuevo(ByVal BE As List(Of Buen_Contribuyente_BE)) As Boolean
        Dim dr As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim cont As Integer = 0
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    'elimnación de buenos contribuyentes 
                    sql = "DELETE FROM buenos_contribuyentes"
                    dr = db.GetSqlStringCommand(sql)
                    dr.CommandTimeout = 100000000
                    ' Because this delete is part of transaction tr, the table is not actually
                    ' emptied unless the commit below runs.
                    db.ExecuteNonQuery(dr, tr)
                    sql = ""
                    dr.Dispose()
                    Dim filas As Integer = 0
                    ' cont counts list items and filas counts rows the database reports as
                    ' inserted. The two are compared after the loop.
                    If IsNothing(BE) = False Then
                        sql = "INSERT INTO buenos_contribuyentes (ruc,razon_social) VALUES (@ruc,@razon_social)"
                        For Each ln As Buen_Contribuyente_BE In BE
                            cont = cont + 1
                            dr = db.GetSqlStringCommand(sql)
                            db.AddInParameter(dr, "@ruc", DbType.String, If(ln.RUC, ""))
                            db.AddInParameter(dr, "@razon_social", DbType.String, If(ln.Razon_Social, ""))
                            dr.CommandTimeout = 100000000
                            filas = filas + db.ExecuteNonQuery(dr, tr)
                            dr.Dispose()
                        Next
                    End If
                    ' A Nothing or empty list commits straight away, leaving the table with no
                    ' rows.
                    If cont = 0 Then
                        tr.Commit()
                        Return True
                    End If
                    ' For example, two items with one row each give filas 2 and cont 2, so the
                    ' transaction commits. If they differ, the delete and all inserts roll back
                    ' and False is returned.
                    If filas = cont Then
                        tr.Commit()
                        Return True
                    End If
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any failure rolls back the delete too, so the previous list survives.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
