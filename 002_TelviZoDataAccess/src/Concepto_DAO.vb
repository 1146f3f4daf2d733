' Reads and writes accounting concepts in concepto_contable and their per-year account mapping in
' concepto_contable_plan_cuenta, through shared functions that each build their own SqlDatabase
' from General.Conexion. Queries on the mapping are scoped to the company in the codigo_empresa
' app setting, which is read again in each query. Writes that compute a key or replace a set of
' rows open one connection and run every command on its transaction; plain reads and Actualiza run
' without one. Errors inside the Try blocks are rethrown as a plain Exception that carries only
' the original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Concepto_DAO
    Public Shared Function Listar_Todos() As DataTable
        Dim Sql As String
        Sql = "SELECT codigo_concepto,descripcion,codigo_estado FROM concepto_contable"
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        Dim ds As DataSet
        obj_sql = obj_db.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is in seconds, so this value means the call waits as long as the
            ' query takes; the same value is set on every command in this class.
            obj_sql.CommandTimeout = 100000000
            ds = obj_db.ExecuteDataSet(obj_sql)
            ' Returns the rows of the whole table with no filter on codigo_estado, so inactive
            ' concepts are included.
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Every active concept (codigo_estado '01') appears once per mapping row for Anio. The LEFT
    ''' JOINs keep concepts that have no account for that year, and those rows get '' for cuenta and
    ''' cuenta_desc.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Anio As Integer) As DataTable
        Dim Sql As String
        ' Anio is echoed back as a literal anio column so each row carries the year it was queried
        ' for, even when no mapping row matched.
        Sql = "SELECT a.codigo_concepto,a.descripcion AS concepto,ISNULL(b.cuenta,'') AS cuenta,ISNULL(c.descripcion,'') AS cuenta_desc,'" & Anio & "' AS anio FROM concepto_contable a " &
              "LEFT JOIN concepto_contable_plan_cuenta b ON a.codigo_concepto=b.codigo_concepto AND " &
              " b.anio='" & Anio & "' AND b.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' " &
              "LEFT JOIN plan_contable_empresa_anio z ON z.idempresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND b.anio=z.anio " &
              "LEFT JOIN plan_contable c ON b.cuenta=c.cuenta AND z.idplancontable=c.idplancontable " &
              "WHERE a.codigo_estado='01' "

        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        Dim ds As DataSet
        obj_sql = obj_db.GetSqlStringCommand(Sql)

        Dim Col_Editado As New DataColumn
        Try
            obj_sql.CommandTimeout = 100000000
            ds = obj_db.ExecuteDataSet(obj_sql)
            Dim dt As DataTable
            dt = ds.Tables(0)
            ' Adds a Boolean editado column, False on every row, that exists only in the returned
            ' DataTable and not in the database.
            Col_Editado = New DataColumn
            Col_Editado.DataType = System.Type.GetType("System.Boolean")
            Col_Editado.ColumnName = "editado"
            Col_Editado.DefaultValue = False
            dt.Columns.Add(Col_Editado)
            ' Marks all rows Unchanged, so later edits to the table (such as setting editado) are
            ' the only changes the DataTable tracks.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As Concepto_BE) As Boolean
        ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction ends. A second
        ' Nuevo running at the same time waits here instead of reading the same highest code.
        Dim Sql As String = "SELECT TOP 1 codigo_concepto FROM concepto_contable WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_concepto DESC"
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        obj_sql = obj_db.GetSqlStringCommand(Sql)

        Dim Codigo_tar_credito As Integer = 0
        Try
            Using cn = obj_db.CreateConnection
                cn.Open()
                Using tran = cn.BeginTransaction
            Dim dr As DbDataReader
            obj_sql.CommandTimeout = 100000000
            ' The read runs on tran, so the lock it takes lasts until Commit.
            dr = obj_db.ExecuteReader(obj_sql, tran)
            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        ' ORDER BY DESC with TOP 1 returns at most one row. If the highest code is
                        ' 7, the new code is 8.
                        Codigo_tar_credito = dr("codigo_concepto") + 1
                    End While
                Else
                    ' An empty table starts the numbering at 1.
                    Codigo_tar_credito = 1
                End If
            End Using
            Sql = ""
            obj_sql.Dispose()
            Sql = "INSERT INTO concepto_contable (codigo_concepto,descripcion,codigo_estado) VALUES ('" & Codigo_tar_credito & "',@descripcion,@codigo_estado)"
            obj_sql = obj_db.GetSqlStringCommand(Sql)
            obj_db.AddInParameter(obj_sql, "@descripcion", DbType.String, If(BE.Descripcion, ""))
            obj_db.AddInParameter(obj_sql, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            obj_sql.CommandTimeout = 100000000
            ' The insert runs on the same transaction as the locked read. The method returns True
            ' only when exactly one row was written; the transaction is committed either way.
            Dim insertado As Boolean = obj_db.ExecuteNonQuery(obj_sql, tran) = 1
            tran.Commit()
            Return insertado
                End Using
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the company's whole account mapping for BE.Anio with the rows in BE.Detalles, all
    ''' in one transaction.
    ''' </summary>
    Public Shared Function Nuevo_Detalles(ByVal BE As Concepto_BE) As Boolean
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand

        Dim contador As Integer = 0
        Try
            Using cn = obj_db.CreateConnection
                cn.Open()
                Using tran = cn.BeginTransaction
                    Try
                        Dim Sql As String
                        ' Clears every existing mapping for the company and BE.Anio first. The new
                        ' rows below take their year from each item.Anio instead.
                        Sql = "DELETE FROM concepto_contable_plan_cuenta WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND anio='" & BE.Anio & "'"
                        obj_sql = obj_db.GetSqlStringCommand(Sql)
                        obj_sql.CommandTimeout = 100000000
                        obj_db.ExecuteNonQuery(obj_sql, tran)
                        obj_sql.Dispose()

                        Sql = ""
                        ' Builds one batch of INSERT statements. Each account value gets a
                        ' numbered parameter, @cuenta1 through @cuentaN, and contador ends equal
                        ' to the number of details.
                        For Each item In BE.Detalles
                            contador = contador + 1
                            Sql = Sql & "INSERT INTO concepto_contable_plan_cuenta (codigo_empresa,codigo_concepto,anio,cuenta) VALUES ('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & item.Codigo_Concepto & "','" & item.Anio & "',@cuenta" & contador & "); "
                        Next

                        ' When Detalles is empty, only the delete is committed, so an empty list
                        ' clears the year's mapping and still returns True.
                        If contador = 0 Then
                            tran.Commit()
                            Return True
                        End If

                        obj_sql = obj_db.GetSqlStringCommand(Sql)
                        Dim indice As Integer = 0
                        ' Walks Detalles in the same order as the loop above, so @cuentaN is bound
                        ' to the value of the Nth INSERT.
                        For Each item In BE.Detalles
                            indice = indice + 1
                            obj_db.AddInParameter(obj_sql, "@cuenta" & indice, DbType.String, If(item.Cuenta, ""))
                        Next
                        obj_sql.CommandTimeout = 100000000
                        ' For the whole batch, ExecuteNonQuery returns the total of affected rows.
                        ' For example, 3 details must report 3 rows, or the delete and all inserts
                        ' are rolled back.
                        If obj_db.ExecuteNonQuery(obj_sql, tran) = contador Then
                            tran.Commit()
                            Return True
                        End If

                        tran.Rollback()
                        Return False

                    Catch ex As Exception
                        ' Rolls back the delete as well, then the outer Catch wraps the error
                        ' message again.
                        tran.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                End Using
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a Concepto_BE whose Codigo_Concepto is 0 when no row matches. Callers test that
    ''' value to tell a missing concept apart.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Concepto As Integer) As Concepto_BE
        Dim Sql As String = "SELECT codigo_concepto,descripcion,codigo_estado FROM concepto_contable WHERE codigo_concepto='" & Codigo_Concepto & "' "
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        obj_sql = obj_db.GetSqlStringCommand(Sql)
        Dim Codigo_tar_credito As New Concepto_BE
        Try
            Dim dr As DbDataReader
            obj_sql.CommandTimeout = 100000000
            dr = obj_db.ExecuteReader(obj_sql)
            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        With Codigo_tar_credito
                            ' Null columns fall back to 0, '' and '01' (for codigo_estado), so the
                            ' entity never holds DBNull.
                            .Codigo_Concepto = IIf(IsDBNull(dr.Item("codigo_concepto")) = True, 0, dr.Item("codigo_concepto"))
                            .Descripcion = IIf(IsDBNull(dr.Item("descripcion")) = True, "", dr.Item("descripcion"))
                            .Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")) = True, "01", dr.Item("codigo_estado"))
                        End With
                    End While
                    Return Codigo_tar_credito
                End If
            End Using
            Codigo_tar_credito.Codigo_Concepto = 0

            Return Codigo_tar_credito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the mapped account for a concept, year and the configured company, or '' when there
    ''' is no mapping or it is null. If several rows match, the last one read wins.
    ''' </summary>
    Public Shared Function Obtener_Cuenta(ByVal Codigo_Concepto As Integer, ByVal Anio As Integer) As String
        Dim Sql As String = "SELECT cuenta FROM concepto_contable_plan_cuenta WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND anio='" & Anio & "' AND codigo_concepto='" & Codigo_Concepto & "'"
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        obj_sql = obj_db.GetSqlStringCommand(Sql)
        Dim cuenta As String = ""
        Try
            Dim dr As DbDataReader
            obj_sql.CommandTimeout = 100000000
            dr = obj_db.ExecuteReader(obj_sql)
            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        cuenta = IIf(IsDBNull(dr.Item("cuenta")) = True, "", dr.Item("cuenta"))
                    End While
                    Return cuenta
                End If
            End Using
            cuenta = ""
            Return cuenta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one column, named by Filtro, from a concept. The value comes back as a string under
    ''' the alias variable, or '' when the concept is missing or the value is null.
    ''' </summary>
    Public Shared Function Obtener_Variable(ByVal Codigo_Concepto As Integer, Filtro As String) As String
        ' Filtro is placed inside brackets as a column name, and any ']' in it is doubled so the
        ' whole text stays one identifier.
        Dim Sql As String = "SELECT [" & If(Filtro, "").Replace("]", "]]") & "] AS variable FROM concepto_contable WHERE codigo_concepto='" & Codigo_Concepto & "' "
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        obj_sql = obj_db.GetSqlStringCommand(Sql)
        Dim variable As String = ""
        Try
            Dim dr As DbDataReader
            obj_sql.CommandTimeout = 100000000
            dr = obj_db.ExecuteReader(obj_sql)
            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        variable = IIf(IsDBNull(dr.Item("variable")) = True, "", dr.Item("variable"))
                    End While
                    Return variable
                End If
            End Using
            variable = ""
            Return variable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites descripcion and codigo_estado, storing '' for null values. Returns True only when
    ''' exactly one concept row was updated, so an unknown code gives False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Concepto_BE) As Boolean
        Dim Sql As String = "UPDATE concepto_contable SET descripcion=@descripcion,codigo_estado=@codigo_estado WHERE codigo_concepto='" & BE.Codigo_Concepto & "'"
        Dim obj_db As New SqlDatabase(General.Conexion)
        Dim obj_sql As DbCommand
        obj_sql = obj_db.GetSqlStringCommand(Sql)
        obj_db.AddInParameter(obj_sql, "@descripcion", DbType.String, If(BE.Descripcion, ""))
        obj_db.AddInParameter(obj_sql, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Try
            obj_sql.CommandTimeout = 100000000
            Return obj_db.ExecuteNonQuery(obj_sql) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
