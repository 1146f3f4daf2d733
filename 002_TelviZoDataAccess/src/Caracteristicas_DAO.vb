Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Data access for characteristics and their items. Each method builds its own SqlDatabase from
''' General.Conexion. Reads return a DataTable or an ItemBE. Writes run inside a local transaction
''' and report success only when exactly one row is affected. Every failure is rethrown as a plain
''' Exception that carries only the original message, so callers cannot catch provider-specific
''' exception types.
''' </summary>
Public Class Caracteristicas_DAO

    ''' <summary>
    ''' Returns every item of one characteristic in any state, sorted by item text. The table gets
    ''' an extra Boolean "ok" column set to False on every row.
    ''' </summary>
    Public Function traerItemsPorCaracteristica(ByVal idcaracteristica As Integer) As DataTable
        Dim consulta As String = "select iditem,item,abreviado,codigo_estado from caracteristicas_items WITH(NOLOCK) where idcaracteristica=@1 order by item"
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Dim DTdatos As New DataTable
        Try
            comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            comando.Parameters.Item("@1").Value = idcaracteristica
            comando.CommandTimeout = 100000000
            DTdatos = db.ExecuteDataSet(comando).Tables(0)
            ' The "ok" column is not in the query. It exists only on the client table, so it is
            ' never written back to caracteristicas_items by this class.
            DTdatos.Columns.Add("ok", GetType(Boolean))
            DTdatos.AcceptChanges()
            For Each dr As System.Data.DataRow In DTdatos.Rows
                ' Filling the new column marks each row as modified. The AcceptChanges that
                ' follows resets all rows to Unchanged, so later change tracking on the table only
                ' reflects edits made after it is returned.
                dr("ok") = False
            Next
            DTdatos.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return DTdatos
    End Function

    ''' <summary>
    ''' Same shape as traerItemsPorCaracteristica, including the "ok" column. It keeps only rows
    ''' whose codigo_estado is '01'.
    ''' </summary>
    Public Function traerItemsPorCaracteristicaLight(ByVal idcaracteristica As Integer) As DataTable
        Dim consulta As String = "select iditem,item,abreviado,codigo_estado from caracteristicas_items WITH(NOLOCK) where idcaracteristica=@1 and codigo_estado = '01' order by item"
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Dim DTdatos As New DataTable
        Try
            comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            comando.Parameters.Item("@1").Value = idcaracteristica
            comando.CommandTimeout = 100000000
            DTdatos = db.ExecuteDataSet(comando).Tables(0)
            DTdatos.Columns.Add("ok", GetType(Boolean))
            DTdatos.AcceptChanges()
            For Each dr As System.Data.DataRow In DTdatos.Rows
                dr("ok") = False
            Next
            DTdatos.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return DTdatos
    End Function

    ''' <summary>
    ''' Looks up one item by the pair characteristic and item id. The single-table result is handed
    ''' to Util.llenaEntidad, which fills and returns the ItemBE. The query does not select
    ''' codigo_estado. If nothing matches, the result is whatever llenaEntidad produces from an
    ''' empty table.
    ''' </summary>
    Public Function traerItemPorCaracteristicaPorItem(ByVal idcaracteristica As Integer, ByVal iditem As Integer) As Caracteristicas_BE.ItemBE
        Dim consulta As String = "select iditem,item,abreviado from caracteristicas_items WITH(NOLOCK) where idcaracteristica=@1 and iditem=@2"
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Dim DTdatos As New DataTable
        Dim reg As New Caracteristicas_BE.ItemBE
        Try
            comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            comando.Parameters.Item("@1").Value = idcaracteristica
            comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
            comando.Parameters.Item("@2").Value = iditem
            comando.CommandTimeout = 100000000
            DTdatos = db.ExecuteDataSet(comando).Tables(0)
            reg = Util.llenaEntidad(reg, DTdatos)

            ' The DataTable is no longer needed once its values have been passed to the entity.
            DTdatos.Dispose()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return reg
    End Function
    ''' <summary>
    ''' Returns all characteristics with no filter and no ordering, so row order is whatever the
    ''' server produces.
    ''' </summary>
    Public Function traerCaracteristicas() As DataTable
        Dim consulta As String = "select idcaracteristica,caracteristica,identificador from caracteristicas WITH(NOLOCK) "
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            comando.CommandTimeout = 100000000
            Return db.ExecuteDataSet(comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The filtro text is appended verbatim after the FROM clause. Callers must supply a complete
    ''' clause, such as a WHERE or ORDER BY with its keyword, or an empty string for all rows.
    ''' </summary>
    Public Function traerCaracteristicasPorFiltro(ByVal filtro As String) As DataTable
        Dim consulta As String = "select idcaracteristica,caracteristica,identificador from caracteristicas WITH(NOLOCK) " & filtro & ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            comando.CommandTimeout = 100000000
            Return db.ExecuteDataSet(comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Looks up characteristics by their identificador text. The result is a table because the
    ''' query does not restrict it to one row.
    ''' </summary>
    Public Function traerCaracteristicaPorIdentificador(ByVal identificador As String) As DataTable
        Dim consulta As String = "select idcaracteristica,caracteristica,identificador from caracteristicas WITH(NOLOCK) where identificador=@1"
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            comando.CommandTimeout = 100000000
            comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            comando.Parameters.Item("@1").Value = identificador
            Return db.ExecuteDataSet(comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new item under BE.idcaracteristicas with codigo_estado fixed at '01'. It returns
    ''' True when the insert affects exactly one row.
    ''' </summary>
    Public Function nuevoItem(ByVal BE As Caracteristicas_BE.ItemBE) As Boolean
        Dim sql As String
        Dim resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand
        Dim result As Integer = 0
        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                ' Both the id lookup and the insert are passed this transaction, so they run on
                ' the same open connection and commit or roll back together.
                Dim transaccion As DbTransaction = conection.BeginTransaction

                Try
                    ' The next id is one more than the largest iditem across the whole table, not
                    ' per characteristic. For example, if the maximum is 41, the new item gets 42,
                    ' so iditem alone identifies an item.
                    sql = "SELECT max(iditem)+1 FROM caracteristicas_items "
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000
                    ' On an empty table max() yields NULL and the id becomes 1. Otherwise the
                    ' scalar is executed a second time to get the value. IIf evaluates both
                    ' branches, so the query runs twice in every case.
                    result = IIf(IsDBNull(db.ExecuteScalar(comando, transaccion)), 1, db.ExecuteScalar(comando, transaccion))
                    comando.Dispose()

                    sql = ""
                    ' The computed id and BE.idcaracteristicas are concatenated into the SQL text,
                    ' while item and abreviado go through parameters. A Nothing item or abreviado
                    ' is sent as an empty string.
                    sql = "insert into caracteristicas_items(iditem,item,abreviado,idcaracteristica,codigo_estado) values(" & result & ",@1,@2,'" & BE.idcaracteristicas & "','01') "
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000
                    comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                    comando.Parameters.Item("@1").Value = If(BE.item, "")
                    comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    comando.Parameters.Item("@2").Value = If(BE.abreviado, "")
                    ' A row count other than 1 rolls back and returns False rather than throwing.
                    If db.ExecuteNonQuery(comando, transaccion) = 1 Then
                        transaccion.Commit()
                        resultado = True
                    Else
                        transaccion.Rollback()
                        resultado = False
                    End If
                Catch ex As Exception
                    ' Any error during the lookup or insert undoes the transaction before the
                    ' exception is rethrown. The Using block then closes the connection.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Inserts a new characteristic whose codigo_estado comes from BE, unlike items, which are
    ''' always inserted as '01'.
    ''' </summary>
    Public Function nuevaCaracteristica(ByVal BE As Caracteristicas_BE) As Boolean
        Dim sql As String
        Dim resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand
        Dim result As Integer = 0
        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                Dim transaccion As DbTransaction = conection.BeginTransaction

                Try
                    sql = "SELECT max(idcaracteristica) FROM caracteristicas "
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000
                    Dim maximo As Object = db.ExecuteScalar(comando, transaccion)
                    ' A NULL maximum (empty table) becomes 0, so the first characteristic gets id
                    ' 1. A maximum of 7 gives 8.
                    result = If(IsDBNull(maximo), 0, CInt(maximo))
                    result = result + 1

                    comando.Dispose()

                    sql = ""
                    sql = "insert into caracteristicas(idcaracteristica,caracteristica,identificador,codigo_estado) values(" & result & ",@1,@2,@3) "
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000
                    comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                    comando.Parameters.Item("@1").Value = If(BE.Caracteristica, "")
                    comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    comando.Parameters.Item("@2").Value = If(BE.Identificador, "")
                    comando.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    comando.Parameters.Item("@3").Value = If(BE.Codigo_estado, "")
                    ' Commits only when exactly one row was inserted. Otherwise it rolls back and
                    ' returns False.
                    If db.ExecuteNonQuery(comando, transaccion) = 1 Then
                        transaccion.Commit()
                        resultado = True
                    Else
                        transaccion.Rollback()
                        resultado = False
                    End If
                Catch ex As Exception
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Deletes an item by iditem alone, which works because nuevoItem assigns iditem uniquely
    ''' across all characteristics.
    ''' </summary>
    Public Function eliminarItem(ByVal iditem As Integer) As Boolean
        Dim sql As String
        Dim resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand
        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                Dim transaccion As DbTransaction = conection.BeginTransaction
                Try
                    sql = "delete from caracteristicas_items where iditem=@1"
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000

                    comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    comando.Parameters.Item("@1").Value = iditem

                    ' Zero rows deleted, meaning the id was not found, rolls back and returns
                    ' False. Rolling back also covers any count other than one.
                    If db.ExecuteNonQuery(comando, transaccion) = 1 Then
                        transaccion.Commit()
                        resultado = True
                    Else
                        transaccion.Rollback()
                        resultado = False
                    End If
                Catch ex As Exception
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Deletes a characteristic by id. Its items in caracteristicas_items are not touched by this
    ''' statement. buscarCaracteristicaEnItems lets a caller check for existing items before calling
    ''' this.
    ''' </summary>
    Public Function eliminarCaracteristica(ByVal idcaracteristica As Integer) As Boolean
        Dim sql As String
        Dim resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand
        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                Dim transaccion As DbTransaction = conection.BeginTransaction
                Try
                    sql = "delete from caracteristicas where idcaracteristica=@1"
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000

                    comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    comando.Parameters.Item("@1").Value = idcaracteristica

                    ' Returns True only for exactly one deleted row. A missing id gives False
                    ' after rollback.
                    If db.ExecuteNonQuery(comando, transaccion) = 1 Then
                        transaccion.Commit()
                        resultado = True
                    Else
                        transaccion.Rollback()
                        resultado = False
                    End If
                Catch ex As Exception
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the codigo_producto of one row in productos_caracteristicas that references the
    ''' item, showing whether the item is in use. When no row matches, ExecuteScalar returns
    ''' Nothing, so the function returns Nothing rather than an empty string.
    ''' </summary>
    Public Function buscarItemEnProductos(ByVal iditem As Integer) As String
        Dim consulta As String = "select top 1 codigo_producto from productos_caracteristicas WITH(NOLOCK) where iditem=@1"
        Dim DB As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(consulta)
        Dim item As String = ""
        Try
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters.Item("@1").Value = iditem
            cmd.CommandTimeout = 100000000
            item = DB.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Returns the text of one item belonging to the characteristic, showing whether the
    ''' characteristic still has items. It returns Nothing when it has none.
    ''' </summary>
    Public Function buscarCaracteristicaEnItems(ByVal idcaracteristica As Integer) As String
        Dim consulta As String = "select top 1 item from caracteristicas_items WITH(NOLOCK) where idcaracteristica=@1"
        Dim DB As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(consulta)
        Dim item As String = ""
        Try
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters.Item("@1").Value = idcaracteristica
            cmd.CommandTimeout = 100000000
            item = DB.ExecuteScalar(cmd)
        Catch ex As Exception
            item = ""
            Throw New Exception(ex.Message)
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Updates item, abreviado and codigo_estado for the row matched by both the characteristic id
    ''' and the item id, so an item cannot be moved to another characteristic through this method.
    ''' </summary>
    Public Function actualizarItem(ByVal BE As Caracteristicas_BE.ItemBE) As Boolean
        Dim sql As String
        Dim resultado As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand
        Dim result As Integer = 0
        Try
            Using conection As DbConnection = db.CreateConnection
                conection.Open()
                Dim transaccion As DbTransaction = conection.BeginTransaction
                Try
                    sql = ""
                    ' The parameter numbering follows the WHERE-first order used below: @1 and @2
                    ' locate the row, while @3 to @5 hold the new values.
                    sql = "update caracteristicas_items set item=@3,abreviado=@4,codigo_estado=@5  where idcaracteristica=@1 and iditem=@2 "
                    comando = db.GetSqlStringCommand(sql)
                    comando.CommandTimeout = 100000000
                    comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    comando.Parameters.Item("@1").Value = BE.idcaracteristicas
                    comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                    comando.Parameters.Item("@2").Value = BE.iditem
                    comando.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    comando.Parameters.Item("@3").Value = If(BE.item, "")
                    comando.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                    comando.Parameters.Item("@4").Value = If(BE.abreviado, "")
                    comando.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                    ' Nothing fields are written as empty strings, so an unset Codigo_estado
                    ' clears the state instead of keeping the stored one.
                    comando.Parameters.Item("@5").Value = If(BE.Codigo_estado, "")
                    ' False after rollback means no row matched the characteristic and item pair.
                    If db.ExecuteNonQuery(comando, transaccion) = 1 Then
                        transaccion.Commit()
                        resultado = True
                    Else
                        transaccion.Rollback()
                        resultado = False
                    End If
                Catch ex As Exception
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Lists items with codigo_estado '01' across all characteristics, joined to their
    ''' characteristic's name. With the default empty descripcion it returns all of them. Otherwise
    ''' it returns only items whose text equals descripcion exactly.
    ''' </summary>
    Public Function traerItemPorCaracteristicaPorDescripcion(Optional descripcion As String = "") As DataTable
        Dim consulta As String = "select iditem,item,abreviado,a.codigo_estado,a.idcaracteristica,b.caracteristica from caracteristicas_items a WITH(NOLOCK) inner join caracteristicas b WITH(NOLOCK) on a.idcaracteristica=b.idcaracteristica where a.codigo_estado='01' "
        If descripcion <> "" Then
            ' The filter is added only for a non-empty description. The parameter below is
            ' declared in both cases, and the statement simply leaves it unreferenced when the
            ' filter is absent.
            consulta += "and a.item = @1 "
        End If
        ' The a. prefix on item and codigo_estado is needed because caracteristicas also has a
        ' codigo_estado column, making the unqualified name ambiguous in the join.
        consulta += "order by a.item"
        Dim db As New SqlDatabase(General.Conexion)
        Dim comando As DbCommand = db.GetSqlStringCommand(consulta)
        Dim DTdatos As New DataTable
        Try
            comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            comando.Parameters.Item("@1").Value = descripcion
            comando.CommandTimeout = 100000000
            DTdatos = db.ExecuteDataSet(comando).Tables(0)
            ' Adds the client-only "ok" column and resets row states exactly as the other item
            ' listings do, so callers can treat all three tables the same way.
            DTdatos.Columns.Add("ok", GetType(Boolean))
            DTdatos.AcceptChanges()
            For Each dr As System.Data.DataRow In DTdatos.Rows
                dr("ok") = False
            Next
            DTdatos.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return DTdatos
    End Function

End Class
