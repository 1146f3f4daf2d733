' Keeps the agentes_retencion table, a list of RUC numbers with business names, and lets callers
' read it, test whether a RUC is in it, or replace the whole list. Listar_Todos returns every row.
' Contar_Registro counts the matches for one RUC. Nuevo deletes all rows and reloads them from a
' list inside one transaction, so the old list stays in place unless the whole reload succeeds.
' Each method builds its own SqlDatabase from General.Conexion and rethrows any failure as a plain
' Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.Common

Public Class Agente_Retencion_DAO


    Public Shared Function Listar_Todos() As DataTable
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim dt As DataTable
        Dim cad As String
        cad = "SELECT ruc,razon_social FROM agentes_retencion"
        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        Try
            ' CommandTimeout is in seconds, so this very large value lets the full-table read run
            ' without timing out.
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
        cad = "SELECT COUNT(ruc) FROM agentes_retencion WHERE ruc=@ruc "
        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        ' A Nothing RUC is sent as an empty string, so it only matches rows whose ruc is empty.
        ' The Object returned by ExecuteScalar is converted implicitly to Integer, and 0 means the
        ' RUC is not listed.
        db.AddInParameter(dr, "@ruc", DbType.String, If(RUC, ""))
        Try
            dr.CommandTimeout = 100000000
            Return db.ExecuteScalar(dr)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Nuevo(ByVal BE As List(Of Agente_Retencion_BE)) As Boolean
        Dim dr As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim cont As Integer = 0
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    'eliminación de agentes de retención 
                    sql = "DELETE FROM agentes_retencion"
                    dr = db.GetSqlStringCommand(sql)
                    dr.CommandTimeout = 100000000
                    ' The delete runs in the same transaction as the inserts, so a rollback
                    ' further down brings the old rows back.
                    db.ExecuteNonQuery(dr, tr)

                    sql = ""
                    dr.Dispose()

                    Dim filas As Integer = 0
                    If IsNothing(BE) = False Then
                        sql = "INSERT INTO agentes_retencion (ruc,razon_social) VALUES (@ruc,@razon_social)"
                        For Each ln As Agente_Retencion_BE In BE
                            cont = cont + 1
                            dr = db.GetSqlStringCommand(sql)
                            db.AddInParameter(dr, "@ruc", DbType.String, If(ln.RUC, ""))
                            db.AddInParameter(dr, "@razon_social", DbType.String, If(ln.Razon_Social, ""))
                            dr.CommandTimeout = 100000000
                            filas = filas + db.ExecuteNonQuery(dr, tr)
                            dr.Dispose()
                        Next
                    End If

                    ' An empty or Nothing list still commits, which leaves the table empty.
                    If cont = 0 Then
                        tr.Commit()
                        Return True
                    End If

                    ' filas adds up the rows each insert reports. With three items that each
                    ' report 1, filas and cont are both 3 and the reload commits. Any mismatch
                    ' rolls back the delete as well and returns False.
                    If filas = cont Then
                        tr.Commit()
                        Return True
                    End If

                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
