Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
''' <summary>
''' Reads and maintains store replenishment settings. Listar_Todos returns a joined report of
''' store–line settings. The other four methods insert, read, update and delete per-store product
''' maximums in REPOSICIONES_TIENDA_SKU. Every method builds its own SqlDatabase from
''' General.Conexion, so no state is shared between calls. Each write opens a connection it owns,
''' runs one command inside a transaction, and commits only when the affected-row count matches what
''' that method expects; otherwise it rolls back and returns False. Failures reach callers as a
''' plain Exception carrying only the original message.
''' </summary>
Public Class ParametroTiendaLinea_DAO
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim _BaseDatos As New SqlDatabase(General.Conexion)
        ' The inner joins keep a settings row only when its local, branch, store brand, product
        ' brand and line all resolve. Season and category are left joins, so a missing match
        ' yields NULL temporada or categoria. Style 120 cut to 16 characters gives fecha_registro
        ' as "yyyy-mm-dd hh:mi".
        Dim strQuery = "  select f.item as temporada, a.idlocal, a.flag_linea_habilitado, a.safety_stock, a.lead_time, a.iop_days, a.order_cycle, a.outl_days  " _
            & " , d.marca as marcatienda , d1.marca as marcaproducto ,  b.codigo as codtienda , " _
            & "b.abreviado as descripcionlocal , e.linea   , venta_ultima_semana_un, a.prioridad, j.categoria, fecha_registro=convert(char(16),a.fecha_registro ,120)  " _
            & " FROM REPOSICIONES_TIENDA_LINEA a  WITH(NOLOCK)     " _
            & " inner join REPOSICIONES_LOCAL b WITH(NOLOCK) on b.IDLOCAL =a.IDLOCAL      " _
            & " inner join M_SUCURSALES c WITH(NOLOCK) on c.IDSUCURSAL =b.IDSUCURSAL      " _
            & " inner join M_MARCAS d WITH(NOLOCK) on d.CODIGO_MARCA = c.CODIGO_MARCA      " _
            & " inner join M_MARCAS d1 WITH(NOLOCK) on d1.CODIGO_MARCA = a.CODIGO_MARCA_TIENDA      " _
            & " inner join FAMILIA_LINEAS e WITH(NOLOCK) on a.IDLINEA = e.IDLINEA  " _
            & " left join caracteristicas_items f WITH(NOLOCK) on f.iditem = a.iditem_temporada  " _
            & " left join FAMILIA_CATEGORIAS j ON a.IDCATEGORIA =j.IDCATEGORIA "
        ' filtro is raw SQL appended after "where 1=1 and", for example "a.idlocal = 5". In VB a
        ' Nothing string compares equal to "", so both Nothing and an empty filter add no WHERE
        ' clause.
        If filtro <> "" Then
            strQuery = strQuery & " where 1=1 and  " & filtro
        End If
        ' The ORDER BY is appended after the optional filter so that it stays the final clause.
        strQuery = strQuery & " order by  a.prioridad ASC"
        Dim cmd = _BaseDatos.GetSqlStringCommand(strQuery)

        Try
            cmd.CommandTimeout = 100000000
            ' Only the first result table is returned.
            Return _BaseDatos.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when exactly one row is inserted. IdLocal and ParametroMaximo are
    ''' concatenated into the SQL text; only the product code is passed as a parameter.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim _BaseDatos As New SqlDatabase(General.Conexion)
        Dim sqlquery As String = ""
        Dim resultado As Integer = 0
        Try
            Using cn As DbConnection = _BaseDatos.CreateConnection()
                cn.Open()
                Dim t As DbTransaction = cn.BeginTransaction()
                Try
                    sqlquery = "INSERT INTO REPOSICIONES_TIENDA_SKU ( idlocal, codigo_producto, parametro_maximo) VALUES ( '" & BE.IdLocal & "', @codigo_producto," & BE.ParametroMaximo & " )"
                    Dim cmd = _BaseDatos.GetSqlStringCommand(sqlquery)
                    _BaseDatos.AddInParameter(cmd, "@codigo_producto", DbType.String, BE.Codigo_Producto)
                    cmd.CommandTimeout = 100000000
                    ' Passing the transaction makes the command run on the transaction's
                    ' connection instead of a new one.
                    Dim stado As Boolean = _BaseDatos.ExecuteNonQuery(cmd, t) = 1
                    If stado = True Then
                        t.Commit()
                        Return True
                    Else
                        t.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback runs before the rethrow. The outer catch then wraps the
                    ' exception a second time, still keeping only the message.
                    t.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no row matches, this returns a new ParametroMaximo_BE with default values rather than
    ''' Nothing. If several rows match, the loop overwrites the fields on each pass, so the last row
    ''' wins.
    ''' </summary>
    Public Shared Function Obtener(ByVal idLocal As Integer, ByVal Codigo_Producto As String) As ParametroMaximo_BE
        Dim _BaseDatos As New SqlDatabase(General.Conexion)
        Dim strQuery As String
        strQuery = "SELECT idlocal, codigo_producto, parametro_maximo  " _
        & "FROM REPOSICIONES_TIENDA_SKU " _
        & "WHERE idlocal='" & idLocal & "'  and Codigo_Producto = @codigo_producto"

        Dim cmd = _BaseDatos.GetSqlStringCommand(strQuery)
        _BaseDatos.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        Dim be As New ParametroMaximo_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = _BaseDatos.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read()
                        ' IIf evaluates both branches, but only the chosen value is assigned.
                        ' DBNull maps to 0 for numbers and to "" for the product code.
                        be.IdLocal = IIf(IsDBNull(dr("idlocal")) = True, 0, dr("idlocal"))
                        be.Codigo_Producto = IIf(IsDBNull(dr("codigo_producto")) = True, "", dr("codigo_producto"))
                        be.ParametroMaximo = IIf(IsDBNull(dr("parametro_maximo")) = True, 0, dr("parametro_maximo"))
                    End While
                    Return be
                End If
            End Using
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Commits only when exactly one row changes. Zero matches, or several rows for the same local
    ''' and product, roll back and return False. parametro_maximo is written as a quoted literal,
    ''' which SQL Server converts to the column's type.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ParametroMaximo_BE) As Boolean
        Dim sql As String = ""
        Dim cmd As DbCommand
        Dim _BaseDatos As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = _BaseDatos.CreateConnection()
                cn.Open()
                Dim t As DbTransaction = cn.BeginTransaction()
                Try
                    sql = "UPDATE REPOSICIONES_TIENDA_SKU SET parametro_maximo='" & BE.ParametroMaximo & "' WHERE idlocal='" & BE.IdLocal & "' AND codigo_producto=@codigo_producto"
                    cmd = _BaseDatos.GetSqlStringCommand(sql)
                    _BaseDatos.AddInParameter(cmd, "@codigo_producto", DbType.String, BE.Codigo_Producto)
                    cmd.CommandTimeout = 100000000
                    Dim resultado As Integer = _BaseDatos.ExecuteNonQuery(cmd, t)
                    If resultado = 1 Then
                        t.Commit()
                        Return True
                    Else
                        t.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    t.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes every SKU maximum for the local. It returns True when at least one row is deleted
    ''' and rolls back when none are.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idlocal As Integer) As Boolean
        Dim _BaseDatos As New SqlDatabase(General.Conexion)
        Dim sqlquery As String = ""
        Dim resultado As Integer = 0
        Try
            Using cn As DbConnection = _BaseDatos.CreateConnection()
                cn.Open()
                Dim t As DbTransaction = cn.BeginTransaction()
                Try
                    sqlquery = "delete REPOSICIONES_TIENDA_SKU where idlocal = '" & idlocal & "'"
                    Dim cmd = _BaseDatos.GetSqlStringCommand(sqlquery)
                    cmd.CommandTimeout = 100000000
                    Dim stado As Boolean = _BaseDatos.ExecuteNonQuery(cmd, t) > 0
                    If stado = True Then
                        t.Commit()
                        Return True
                    Else
                        t.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    t.Rollback()
                    ' A bare Throw keeps the original SqlException, so the outer filter can still
                    ' read its Number.
                    Throw
                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
