Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Each shared function below works on the table COMPRAS_PROFORMA_LUGAR_ENTREGA through a new
''' SqlDatabase built from General.Conexion. The write functions run inside their own transaction
''' and report success as a Boolean. Every function rethrows a failure as a plain Exception that
''' keeps only the original message.
''' </summary>
Public Class LugarEntrega_DAO

    ''' <summary>
    ''' Gives the new row the highest existing idLugarEntrega plus one, inserts it and commits only
    ''' when exactly one row was inserted. It returns True after a commit and False after a
    ''' rollback. The id it used is not returned, so a caller wanting the row back must look it up
    ''' again.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As LugarEntrega_BE) As Boolean
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim flag As Boolean = False
        Dim codigo As Integer = 0
        Dim sql As String = ""
        Try
            Using dbcon As Common.DbConnection = db.CreateConnection
                dbcon.Open()
                ' The transaction covers both the id lookup and the insert, so the lock taken by
                ' the read is held until the insert commits or rolls back.
                Dim dbtx As Common.DbTransaction = dbcon.BeginTransaction()
                Try
                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends. A second concurrent nuevo therefore waits here instead of reading the
                    ' same top id and inserting a duplicate key.
                    sql = "SELECT TOP 1 idLugarEntrega FROM COMPRAS_PROFORMA_LUGAR_ENTREGA WITH (UPDLOCK, HOLDLOCK) ORDER BY idLugarEntrega DESC"
                    dbcmd = db.GetSqlStringCommand(sql)
                    dbcmd.CommandTimeout = 100000000

                    ' Passing dbtx makes the reader run on the transaction's connection. A command
                    ' outside the transaction would not see the lock and would block against it.
                    Using dr As Common.DbDataReader = db.ExecuteReader(dbcmd, dbtx)
                        If dr.HasRows = True Then
                            Do While dr.Read
                                ' TOP 1 with ORDER BY DESC yields at most one row, so the loop
                                ' runs once; for example, a current maximum of 7 gives codigo 8.
                                codigo = dr("idLugarEntrega") + 1
                            Loop
                        Else
                            ' An empty table starts the numbering at 1.
                            codigo = 1
                        End If
                        dr.Close()
                    End Using
                    dbcmd.Dispose()
                    sql = ""
                    sql = "insert into COMPRAS_PROFORMA_LUGAR_ENTREGA (idLugarEntrega,ciudad,direccion) values(@1,@2,@3) "
                    dbcmd = db.GetSqlStringCommand(sql)
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbcmd.Parameters("@1").Value = codigo
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    ' A Ciudad or Direccion of Nothing is stored as an empty string rather than as
                    ' NULL.
                    dbcmd.Parameters("@2").Value = If(BE.Ciudad, "")
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    dbcmd.Parameters("@3").Value = If(BE.Direccion, "")
                    dbcmd.CommandTimeout = 100000000
                    ' Any affected-row count other than 1 is treated as failure and undone, so
                    ' True always means exactly one row was added.
                    If db.ExecuteNonQuery(dbcmd, dbtx) = 1 Then
                        dbtx.Commit()
                        flag = True
                    Else
                        dbtx.Rollback()
                        flag = False
                    End If
                Catch ex As Exception
                    ' Rolling back before rethrowing releases the lock taken by the id read. Only
                    ' the message of the original exception is kept.
                    dbtx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return flag
    End Function

    ''' <summary>
    ''' Overwrites ciudad and direccion of the row whose id is BE.IdLugarEntrega. Unlike nuevo, it
    ''' passes Ciudad and Direccion without replacing Nothing.
    ''' </summary>
    Public Shared Function actualiza(ByVal BE As LugarEntrega_BE) As Boolean
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim flag As Boolean = False
        Dim codigo As Integer = 0
        Dim sql As String = ""
        Try
            Using dbcon As Common.DbConnection = db.CreateConnection
                dbcon.Open()
                Dim dbtx As Common.DbTransaction = dbcon.BeginTransaction()
                Try
                    sql = "update COMPRAS_PROFORMA_LUGAR_ENTREGA set ciudad=@1,direccion=@2 where idLugarEntrega=@3 "
                    dbcmd = db.GetSqlStringCommand(sql)
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                    dbcmd.Parameters("@1").Value = BE.Ciudad
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    dbcmd.Parameters("@2").Value = BE.Direccion
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                    dbcmd.Parameters("@3").Value = BE.IdLugarEntrega
                    dbcmd.CommandTimeout = 100000000
                    ' An id with no row affects 0 rows, so the transaction is rolled back and
                    ' False is returned. For example, updating id 99 when only ids 1 to 5 exist
                    ' changes nothing and returns False.
                    If db.ExecuteNonQuery(dbcmd, dbtx) = 1 Then
                        dbtx.Commit()
                        flag = True
                    Else
                        dbtx.Rollback()
                        flag = False
                    End If
                Catch ex As Exception
                    dbtx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return flag
    End Function

    ''' <summary>
    ''' Returns every delivery place in the first table of the result set, in no guaranteed order
    ''' because the query has no ORDER BY.
    ''' </summary>
    Public Shared Function traerLugaresEntrega() As DataTable
        Dim dbcmd As Common.DbCommand
        Dim sql As String = "select idLugarEntrega,ciudad,direccion from COMPRAS_PROFORMA_LUGAR_ENTREGA"
        Dim db As New SqlDatabase(General.Conexion)
        dbcmd = db.GetSqlStringCommand(sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The parameter has no declared type, so any value the Int parameter accepts can be passed.
    ''' When no row matches, the returned entity is the freshly constructed one with its default
    ''' property values rather than Nothing.
    ''' </summary>
    Public Shared Function traerLugarEntregaID(ByVal idLugarEntrega) As LugarEntrega_BE
        Dim dbcmd As Common.DbCommand
        Dim sql As String = "select idLugarEntrega,ciudad,direccion from COMPRAS_PROFORMA_LUGAR_ENTREGA where idLugarEntrega=@1"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dr As Common.DbDataReader
        Dim be As New LugarEntrega_BE
        Try
            dbcmd = db.GetSqlStringCommand(sql)
            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbcmd.Parameters("@1").Value = idLugarEntrega
            dbcmd.CommandTimeout = 100000000
            dr = db.ExecuteReader(dbcmd)
            ' The Using block disposes the reader once its row has been copied into be.
            Using dr
                If dr.HasRows = True Then
                    Do While dr.Read
                        ' A NULL column is replaced by an empty string before it is assigned to
                        ' the entity property.
                        be.IdLugarEntrega = IIf(IsDBNull(dr("idLugarEntrega")) = True, "", dr("idLugarEntrega"))
                        be.Ciudad = IIf(IsDBNull(dr("ciudad")) = True, "", dr("ciudad"))
                        be.Direccion = IIf(IsDBNull(dr("direccion")) = True, "", dr("direccion"))
                    Loop
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Deletes by id and returns True only when exactly one row was removed; a missing id rolls
    ''' back and returns False.
    ''' </summary>
    Public Shared Function eliminar(ByVal idLugarEntrega As Integer) As Boolean
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim flag As Boolean = False
        Dim codigo As Integer = 0
        Dim sql As String = ""
        Try
            Using dbcon As Common.DbConnection = db.CreateConnection
                dbcon.Open()
                Dim dbtx As Common.DbTransaction = dbcon.BeginTransaction()
                Try
                    sql = "delete from COMPRAS_PROFORMA_LUGAR_ENTREGA where idLugarEntrega=@1 "
                    dbcmd = db.GetSqlStringCommand(sql)
                    dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbcmd.Parameters("@1").Value = idLugarEntrega
                    dbcmd.CommandTimeout = 100000000
                    If db.ExecuteNonQuery(dbcmd, dbtx) = 1 Then
                        dbtx.Commit()
                        flag = True
                    Else
                        dbtx.Rollback()
                        flag = False
                    End If
                Catch ex As Exception
                    dbtx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return flag
    End Function

End Class
