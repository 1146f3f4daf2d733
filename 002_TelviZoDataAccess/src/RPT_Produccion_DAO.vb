' Builds report and lookup data for production orders by running stored procedures and inline SQL
' against SQL Server through the Enterprise Library SqlDatabase wrapper. Each call creates its own
' SqlDatabase from General.Conexion(). RPT_Produccion_DAO returns DataSets whose first table is
' renamed for its consumer. TallasyColores_DAO reads the size, colour and size-by-colour rows
' linked to one order and rewrites them in a single transaction, while Taller_DAO lists workshops.
' The classes share no state, and every method rethrows failures as a plain Exception carrying
' only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common

''' <summary>
''' Each method builds a stored-procedure command, adds its parameters, fills a DataSet and renames
''' Tables(0) only; any further result tables keep their default names.
''' </summary>
Public Class RPT_Produccion_DAO

#Region "Orden de desarrollo "
    Public Shared Function Listar_Orden_Desarrollo_1(ByVal idod As Integer) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet
        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("USP_REPORTE_ORDEN_DESARROLLO")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@IDOD", DbType.Int32, idod)
            sqlDB.AddInParameter(cmd, "@CUADRO", DbType.Int32, 1)
            dts = sqlDB.ExecuteDataSet(cmd)
            ' Tables(0) must exist; if the procedure returns no result set this line throws, and
            ' the caller receives the wrapped message.
            dts.Tables(0).AcceptChanges()
            dts.Tables(0).TableName = "TB_ORDEN_DESARROLLO_1"
            Return dts
        Catch ex As Exception
            ' Wrapping keeps only the message, so the original exception type and stack trace do
            ' not reach the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Orden_Desarrollo_2(ByVal idod As Integer) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet
        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("USP_REPORTE_ORDEN_DESARROLLO")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@IDOD", DbType.Int32, idod)
            sqlDB.AddInParameter(cmd, "@CUADRO", DbType.Int32, 2)
            dts = sqlDB.ExecuteDataSet(cmd)
            dts.Tables(0).AcceptChanges()
            dts.Tables(0).TableName = "TB_ORDEN_DESARROLLO_2"
            Return dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Orden_Desarrollo_3(ByVal idod As Integer) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet
        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("USP_REPORTE_ORDEN_DESARROLLO")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@IDOD", DbType.Int32, idod)
            sqlDB.AddInParameter(cmd, "@CUADRO", DbType.Int32, 3)
            dts = sqlDB.ExecuteDataSet(cmd)
            dts.Tables(0).AcceptChanges()
            dts.Tables(0).TableName = "TB_ORDEN_DESARROLLO_3"
            Return dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs USP_CONSULTA_CUADRO_ORDEN_PRODUCCION for one company and process text; the caller
    ''' receives the whole DataSet, not just the first table.
    ''' </summary>
    Public Shared Function Reporte_Orden_Produccion_1(idempresa As Integer, proceso As String) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet
        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("USP_CONSULTA_CUADRO_ORDEN_PRODUCCION")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@idempresa", DbType.Int32, idempresa)
            sqlDB.AddInParameter(cmd, "@proceso", DbType.String, proceso)
            dts = sqlDB.ExecuteDataSet(cmd)
            dts.Tables(0).AcceptChanges()
            ' Unlike the order-report methods, the first table is given an empty name here.
            dts.Tables(0).TableName = ""
            Return dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Reporte_Orden_Produccion_1, but calls USP_CONSULTA_CUADRO_OD with only the
    ''' company id.
    ''' </summary>
    Public Shared Function Reporte_Orden_Produccion_2(idempresa As Integer) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet
        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("USP_CONSULTA_CUADRO_OD")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@idempresa", DbType.Int32, idempresa)
            dts = sqlDB.ExecuteDataSet(cmd)
            dts.Tables(0).AcceptChanges()
            dts.Tables(0).TableName = ""
            Return dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "COLECCIONES"
    Public Shared Function Reporte_Colecciones_OD(ByVal idcoleccion As Integer) As DataSet
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim dts As New DataSet

        Try
            Dim cmd As DbCommand
            cmd = sqlDB.GetStoredProcCommand("usp_reporte_orden_desarrollo_coleccion")
            cmd.CommandTimeout = 100000000
            sqlDB.AddInParameter(cmd, "@IDCOLECCION", DbType.Int32, idcoleccion)
            dts = sqlDB.ExecuteDataSet(cmd)
            dts.Tables(0).AcceptChanges()
            dts.Tables(0).TableName = "TB_ORDEN_DESARROLLO_COLECCION"

            Return dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
End Class

''' <summary>
''' Reads and replaces the sizes, colours and size-by-colour quantities attached to one order
''' (idod). The two list methods return every size or colour whose codigo_estado is not '05', each
''' with an ok flag saying whether it is already linked to the order.
''' </summary>
Public Class TallasyColores_DAO
    
    Public Shared Function Lista_Todos_Talla_Color(IdOd As Integer) As DataTable
        ' The query text is built by concatenating the integer id, and total comes back as the
        ' constant 0.0 on every row.
        Dim str As String = "SELECT idtalla,idcolor,cantidad,0.0 AS total FROM produccion_od_talla_color WHERE idod=" & IdOd & ""
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqlDB.GetSqlStringCommand(str)
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = sqlDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Lista_Todos_Colores(IdOd As Integer) As DataTable
        ' The LEFT JOIN keeps every colour; ISNULL turns a missing link into idod 0, which the
        ' loop below reads as not selected.
        Dim str As String = "SELECT a.idcolor,a.color,a.abreviado,ISNULL(b.idod,0) AS idod FROM vista_colores a LEFT JOIN produccion_od_colores b ON b.idod=" & IdOd & " AND b.idcolor=a.idcolor WHERE a.codigo_estado<>'05'"
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqlDB.GetSqlStringCommand(str)
        Dim ds As New DataTable
        Dim C As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            ds = sqlDB.ExecuteDataSet(cmd).Tables(0)

            C = New DataColumn()
            C.DataType = Type.GetType("System.Boolean")
            C.ColumnName = "ok"
            ds.Columns.Add(C)

            For Each row As DataRow In ds.Rows
                ' For example, a colour linked to order 15 comes back with idod 15, so ok is True;
                ' an unlinked colour has idod 0, so ok is False.
                If row("idod") > 0 Then row("ok") = True Else row("ok") = False
            Next
            ' Marks the rows Unchanged so the ok values just set do not count as pending edits in
            ' the table's change tracking.
            ds.AcceptChanges()
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Lista_Todos_Tallas(IdOd As Integer) As DataTable
        ' Mirrors Lista_Todos_Colores for sizes; the view's color column is returned under the
        ' name talla.
        Dim str As String = "SELECT a.idtalla,a.color AS talla,a.abreviado,ISNULL(b.idod,0) AS idod FROM vista_tallas a LEFT JOIN produccion_od_tallas b ON b.idod=" & IdOd & " AND b.idtalla=a.idtalla WHERE a.codigo_estado<>'05'"
        Dim sqlDB As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqlDB.GetSqlStringCommand(str)
        Dim ds As New DataTable
        Dim C As New DataColumn
        Try
            cmd.CommandTimeout = 100000000
            ds = sqlDB.ExecuteDataSet(cmd).Tables(0)

            C = New DataColumn()
            C.DataType = Type.GetType("System.Boolean")
            C.ColumnName = "ok"
            ds.Columns.Add(C)

            For Each row As DataRow In ds.Rows
                If row("idod") > 0 Then row("ok") = True Else row("ok") = False
            Next
            ds.AcceptChanges()
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all size, colour and size-by-colour rows of order idod with the ones passed in. BE
    ''' supplies idtalla, idcolor and cantidad values, Filas_Tallas rows need an idtalla column and
    ''' Filas_Colores rows an idcolor column. Returns True after commit, or False after rollback
    ''' when a batch's affected-row count disagrees.
    ''' </summary>
    Public Shared Function Actualizar(BE As List(Of TallasyColores_BE), idod As Integer, Filas_Tallas() As DataRow, Filas_Colores() As DataRow) As Boolean
        Dim sqlDB As New SqlDatabase(General.Conexion())

        Dim st1 As DbCommand
        Dim st2 As DbCommand
        Dim st3 As DbCommand

        Dim Str_delete_talla_color As String
        Dim Str_delete_tallas As String
        Dim Str_delete_colores As String

        Dim Str_insert_talla_color As String
        Dim Str_insert_tallas As String
        Dim Str_insert_colores As String

        Try
            Using C As DbConnection = sqlDB.CreateConnection
                C.Open()
                ' All deletes and inserts run on this one transaction, so the order's old rows are
                ' removed only if the new ones are committed.
                Dim T As DbTransaction = C.BeginTransaction

                Try
                    ' The order's old rows are deleted first so the inserts below start from an
                    ' empty set for idod.
                    Str_delete_talla_color = "DELETE FROM PRODUCCION_OD_TALLA_COLOR WHERE idod=" & idod & ""
                    Str_delete_tallas = "DELETE FROM PRODUCCION_OD_TALLAS WHERE idod=" & idod & ""
                    Str_delete_colores = "DELETE FROM PRODUCCION_OD_COLORES WHERE idod=" & idod & ""

                    st1 = sqlDB.GetSqlStringCommand(Str_delete_talla_color)
                    st1.CommandTimeout = 100000000
                    sqlDB.ExecuteNonQuery(st1, T)

                    st2 = sqlDB.GetSqlStringCommand(Str_delete_tallas)
                    st2.CommandTimeout = 100000000
                    sqlDB.ExecuteNonQuery(st2, T)

                    st3 = sqlDB.GetSqlStringCommand(Str_delete_colores)
                    st3.CommandTimeout = 100000000
                    sqlDB.ExecuteNonQuery(st3, T)

                    '----------------------------------------------------------------------------------------------------------------------

                    Str_insert_talla_color = ""
                    ' cont counts the INSERT statements in the batch so the affected-row total can
                    ' be checked before committing.
                    Dim cont As Integer = 0
                    '-- INSERTOS DE TALLA COLOR
                    st1.Dispose()
                    For Each FE As TallasyColores_BE In BE
                        cont += 1
                        ' Statements are appended into one batch; values are written as quoted
                        ' literals and left for SQL Server to convert to the column types.
                        Str_insert_talla_color &= "INSERT INTO PRODUCCION_OD_TALLA_COLOR (idod,idtalla,idcolor,cantidad) VALUES ('" & idod & "','" & FE.idtalla & "','" & FE.idcolor & "','" & FE.cantidad & "'); "
                    Next

                    '----------------------------------------------------------------------------------------------------------------------

                    Str_insert_tallas = ""
                    Dim cont2 As Integer = 0
                    '-- INSERTOS DE TALLAS
                    st2.Dispose()
                    For Each FE As DataRow In Filas_Tallas
                        cont2 += 1
                        ' These statements are separated only by a space, which SQL Server accepts
                        ' between statements in one batch.
                        Str_insert_tallas &= "INSERT INTO PRODUCCION_OD_TALLAS (idod,idtalla) VALUES (" & "'" & idod & "','" & FE("idtalla") & "') "
                    Next

                    '----------------------------------------------------------------------------------------------------------------------

                    Str_insert_colores = ""
                    Dim cont3 As Integer = 0
                    '-- INSERTOS DE COLORES
                    st3.Dispose()
                    For Each FE As DataRow In Filas_Colores
                        cont3 += 1
                        Str_insert_colores &= "INSERT INTO PRODUCCION_OD_COLORES (idod,idcolor) VALUES (" & "'" & idod & "','" & FE("idcolor") & "') "
                    Next

                    '----------------------------------------------------------------------------------------------------------------------

                    st1 = sqlDB.GetSqlStringCommand(Str_insert_talla_color)
                    st1.CommandTimeout = 100000000

                    st2 = sqlDB.GetSqlStringCommand(Str_insert_tallas)
                    st2.CommandTimeout = 100000000

                    st3 = sqlDB.GetSqlStringCommand(Str_insert_colores)
                    st3.CommandTimeout = 100000000

                    ' ExecuteNonQuery on a batch returns the total rows affected, so each result
                    ' must equal its statement count; for example, three BE items give cont 3 and
                    ' need 3 rows. AndAlso stops at the first mismatch, so later batches are not
                    ' run before the rollback.
                    If sqlDB.ExecuteNonQuery(st1, T) = cont AndAlso sqlDB.ExecuteNonQuery(st2, T) = cont2 AndAlso sqlDB.ExecuteNonQuery(st3, T) = cont3 Then
                        T.Commit()
                        Return True
                    Else : T.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Any error also rolls back the deletes, leaving the order's previous rows in
                    ' place before the exception is rethrown.
                    T.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
    Public Class Taller_DAO
        ''' <summary>
        ''' Returns IDPERSONA and PERSONA for every row of vista_talleres, sorted by PERSONA.
        ''' </summary>
        Public Shared Function Lista_CB() As DataTable
            Dim str As String = "Select IDPERSONA,PERSONA from vista_talleres order by PERSONA "
            Dim sqlDB As New SqlDatabase(General.Conexion())
            Dim cmd As DbCommand = sqlDB.GetSqlStringCommand(str)

            Try
                cmd.CommandTimeout = 100000000
                Dim ds As DataSet = sqlDB.ExecuteDataSet(cmd)
                Return ds.Tables(0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function
    End Class
