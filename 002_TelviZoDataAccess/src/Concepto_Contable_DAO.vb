' Reads and writes the concepto_contable table and its per-company, per-year account mapping in
' concepto_contable_plan_cuenta through the Enterprise Library SqlDatabase class. Each method
' builds its own SqlDatabase from BusinessEntities.General.Conexion. Methods that depend on the
' company read codigo_empresa from appSettings on every call, so no state is kept between calls.
' Listar_Todos_Detalles produces the per-year grid that Nuevo_Detalles later writes back for that
' year, and Obtener_Cuenta looks up a single mapping. Exceptions caught inside each method's Try
' block are rethrown as a plain Exception that carries only the original message.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Public Class Concepto_Contable_DAO

    ''' <summary>
    ''' Returns every concept, whatever its codigo_estado, as the first table of the returned data
    ''' set.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim CadenaSQL As String = "SELECT codigo_concepto,descripcion,codigo_estado FROM concepto_contable"
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        Try
            Comando.CommandTimeout = 100000000
            Return DaTabase.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per concept whose codigo_estado is '01', left-joined to its account for the
    ''' given year and the configured company. Concepts without a mapping still appear, with cuenta
    ''' '' and a null cuenta_desc. The account description comes from plan_contable, using the plan
    ''' that plan_contable_empresa_anio assigns to the company for that year. Anio is echoed back as
    ''' a text column, so Anio 2024 gives every row anio '2024'.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Anio As Integer) As DataTable
        Dim CadenaSQL As String
        CadenaSQL = "SELECT a.codigo_concepto,a.descripcion AS concepto,ISNULL(b.cuenta,'') AS cuenta,c.descripcion AS cuenta_desc,'" & Anio & "' AS anio FROM concepto_contable a LEFT JOIN concepto_contable_plan_cuenta b ON a.codigo_concepto=b.codigo_concepto AND  b.anio='" & Anio & "' AND b.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' LEFT JOIN plan_contable_empresa_anio z ON z.idempresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND b.anio=z.anio LEFT JOIN plan_contable c ON b.cuenta=c.cuenta AND z.idplancontable=c.idplancontable WHERE a.codigo_estado='01' "
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        Dim Col As New DataColumn
        Try
            Comando.CommandTimeout = 100000000
            Dim Datos As DataTable = DaTabase.ExecuteDataSet(Comando).Tables(0)
            ' The Boolean editado column, False by default, is added after the query so callers
            ' can flag rows they change. AcceptChanges then leaves every row in the Unchanged
            ' state.
            Col = New DataColumn
            Col.DataType = Type.GetType("System.Boolean")
            Col.ColumnName = "editado"
            Col.DefaultValue = False
            Datos.Columns.Add(Col)
            Datos.AcceptChanges()
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a concept whose code is one above the highest existing code. The read and the insert
    ''' share one transaction.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Concepto_Contable_BE) As Boolean
        Dim CadenaSQL As String
        ' UPDLOCK with HOLDLOCK keeps the read locked until the transaction ends, so a concurrent
        ' Nuevo waits instead of reading the same maximum.
        CadenaSQL = "SELECT TOP 1 codigo_concepto FROM concepto_contable WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_concepto DESC"
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        Dim IntPedido As Integer = 0
        Try
            Using Conexion As DbConnection = DaTabase.CreateConnection
                Conexion.Open()
                Using Transaccion As DbTransaction = Conexion.BeginTransaction()
            Comando.CommandTimeout = 100000000
            Dim Datos As DbDataReader = DaTabase.ExecuteReader(Comando, Transaccion)
            Using (Datos)
                ' If the highest code is 7, the new code is 8. An empty table gives 1.
                If Datos.HasRows Then
                    Do While Datos.Read
                        IntPedido = Datos("codigo_concepto") + 1
                    Loop
                Else
                    IntPedido = 1
                End If
            End Using
            CadenaSQL = ""
            ' The read command is replaced, and the insert runs on the same connection and
            ' transaction.
            Comando.Dispose()
            CadenaSQL = "INSERT INTO concepto_contable (codigo_concepto,descripcion,codigo_estado) VALUES ('" & IntPedido & "',@descripcion,@codigo_estado)"
            Comando = DaTabase.GetSqlStringCommand(CadenaSQL)
            DaTabase.AddInParameter(Comando, "@descripcion", DbType.String, If(BE.Descripcion, ""))
            DaTabase.AddInParameter(Comando, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            Comando.CommandTimeout = 100000000
            ' True only when exactly one row was inserted. The commit happens either way. If an
            ' exception leaves the Using blocks before Commit, disposing the transaction rolls it
            ' back.
            Dim Insertado As Boolean = (DaTabase.ExecuteNonQuery(Comando, Transaccion) = 1)
            Transaccion.Commit()
            Return Insertado
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the configured company's whole mapping for BE.Anio in one transaction. All rows for
    ''' that year are deleted, then one row is inserted per entry of BE.Detalles. The delete filters
    ''' on BE.Anio, while each insert uses its own DetalleX.Anio.
    ''' </summary>
    Public Shared Function Nuevo_Detalles(ByVal BE As BusinessEntities.Concepto_Contable_BE) As Boolean
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand
        Dim IntCantidad As Integer = 0
        Try
            Using Conexion As DbConnection = DaTabase.CreateConnection
                Conexion.Open()
                Dim Transaccion As DbTransaction
                Transaccion = Conexion.BeginTransaction()
                Try
                    Dim CadenaSQL1 As String
                    CadenaSQL1 = "DELETE FROM concepto_contable_plan_cuenta WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND anio='" & BE.Anio & "'"
                    Comando = DaTabase.GetSqlStringCommand(CadenaSQL1)
                    Comando.CommandTimeout = 100000000
                    DaTabase.ExecuteNonQuery(Comando, Transaccion)
                    Comando.Dispose()
                    CadenaSQL1 = ""
                    Dim Cuentas As New List(Of String)
                    For Each DetalleX As BusinessEntities.Concepto_Contable_BE.DetalleBE In BE.Detalles
                        IntCantidad = IntCantidad + 1
                        CadenaSQL1 = CadenaSQL1 & "INSERT INTO concepto_contable_plan_cuenta (codigo_empresa,codigo_concepto,anio,cuenta) VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & DetalleX.Codigo_Concepto & "','" & DetalleX.Anio & "',@cuenta" & IntCantidad & "); "
                        Cuentas.Add(If(DetalleX.Cuenta, ""))
                    Next

                    ' With no details, only the delete is committed, which leaves the year with no
                    ' mappings.
                    If IntCantidad = 0 Then
                        Transaccion.Commit()
                        Return True
                    End If
                    Comando = DaTabase.GetSqlStringCommand(CadenaSQL1)
                    For I As Integer = 0 To Cuentas.Count - 1
                        DaTabase.AddInParameter(Comando, "@cuenta" & (I + 1), DbType.String, Cuentas(I))
                    Next
                    Comando.CommandTimeout = 100000000
                    ' ExecuteNonQuery returns the total rows affected by the batched inserts, so
                    ' three details must report 3. Any other count rolls back everything,
                    ' including the delete.
                    If DaTabase.ExecuteNonQuery(Comando, Transaccion) = IntCantidad Then
                        Transaccion.Commit()
                        Return True
                    Else
                        Transaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one concept by code. When no row matches, it returns a new entity with Codigo_Concepto
    ''' 0, which callers can test for absence.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Concepto As Integer) As BusinessEntities.Concepto_Contable_BE
        Dim CadenaSQL As String
        CadenaSQL = "SELECT codigo_concepto,descripcion,codigo_estado FROM concepto_contable WHERE codigo_concepto='" & Codigo_Concepto & "' "
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        Dim Obj As New Concepto_Contable_BE
        Try
            Comando.CommandTimeout = 100000000
            Dim Datos As DbDataReader = DaTabase.ExecuteReader(Comando)

            Using (Datos)
                If Datos.HasRows Then
                    Do While Datos.Read
                        ' Null columns become 0, '' and '01'. IIf evaluates both branches, but
                        ' reading a DBNull column does not throw, so this is harmless. If several
                        ' rows match, the last row read wins.
                        Obj.Codigo_Concepto = IIf(IsDBNull(Datos("codigo_concepto")) = True, 0, Datos("codigo_concepto"))
                        Obj.Descripcion = IIf(IsDBNull(Datos("descripcion")) = True, "", Datos("descripcion"))
                        Obj.Codigo_Estado = IIf(IsDBNull(Datos("codigo_estado")) = True, "01", Datos("codigo_estado"))
                    Loop

                    Return Obj
                End If
            End Using
            Obj.Codigo_Concepto = 0
            Return Obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the account mapped to a concept for the given year and the configured company. It
    ''' returns '' when no row exists or the cuenta is null, and the last row read wins if several
    ''' match.
    ''' </summary>
    Public Shared Function Obtener_Cuenta(ByVal Codigo_Concepto As Integer, ByVal Anio As Integer) As String
        Dim CadenaSQL As String
        CadenaSQL = "SELECT cuenta FROM concepto_contable_plan_cuenta WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' AND anio='" & Anio & "' AND codigo_concepto='" & Codigo_Concepto & "'"
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        Dim Obj As String = ""
        Try
            Comando.CommandTimeout = 100000000
            Dim Datos As DbDataReader = DaTabase.ExecuteReader(Comando)

            Using (Datos)
                If Datos.HasRows Then
                    Do While Datos.Read
                        Obj = IIf(IsDBNull(Datos("cuenta")) = True, "", Datos("cuenta"))
                    Loop
                    Return Obj
                End If
            End Using
            Obj = ""
            Return Obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates the description and state of the concept matched by BE.Codigo_Concepto, storing a
    ''' null value as ''. It returns True only when exactly one row changed, so an unknown code
    ''' gives False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Concepto_Contable_BE) As Boolean
        Dim CadenaSQL As String
        CadenaSQL = "UPDATE concepto_contable SET descripcion=@descripcion,codigo_estado=@codigo_estado WHERE codigo_concepto='" & BE.Codigo_Concepto & "'"
        Dim DaTabase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Comando As DbCommand = DaTabase.GetSqlStringCommand(CadenaSQL)
        DaTabase.AddInParameter(Comando, "@descripcion", DbType.String, If(BE.Descripcion, ""))
        DaTabase.AddInParameter(Comando, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Try
            Comando.CommandTimeout = 100000000
            Return (DaTabase.ExecuteNonQuery(Comando) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
