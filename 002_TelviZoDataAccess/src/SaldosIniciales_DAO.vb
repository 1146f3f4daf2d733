' Reads and writes the per-year opening stock and cost balances of products by warehouse, always
' scoped to the company id taken from the "idempresa" app setting. Each shared method opens its
' own SqlDatabase from General.Conexion(), builds a parameterized command and runs it, so no state
' is shared between calls. Calcular fills balances through a stored procedure; the other methods
' list, fetch, count, insert, update or delete rows of ALMACENES_SALDO_INICIAL_ANIO keyed by
' company, warehouse, year and product code. Failures are handled unevenly: Calcular and Actualiza
' return False, while the others rethrow a new Exception carrying only the message.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class SaldosIniciales_DAO

    ''' <summary>
    ''' Runs the opening-balance stored procedure for one warehouse and year. The Integer from
    ''' ExecuteNonQuery is read as a Boolean, so any nonzero count, including -1 when the procedure
    ''' reports no row counts, gives True. Only zero, or any exception, gives False.
    ''' </summary>
    Public Shared Function Calcular(ByVal Anio As Integer, Codigo_Almacen As String, Fecha As Date) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetStoredProcCommand("USP_APERTURAR_SALDOINICAL_KARDEX")
        Try

            ' CommandTimeout is in seconds, so this lets the procedure run for about eleven and a
            ' half days before the client gives up.
            cmd.CommandTimeout = 1000000
            db.AddInParameter(cmd, "@idempresa", DbType.Int64, ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(cmd, "@anio", DbType.Int64, Anio)
            ' The date travels as the string built by Definiciones.MiFecha from the date part
            ' only, so any time of day is dropped.
            db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(Fecha.Date))
            ' The warehouse code arrives as a String but is typed Int64 here. A non-numeric value
            ' makes the call fail, and the Catch turns that into False.
            db.AddInParameter(cmd, "@idalmacen", DbType.Int64, Codigo_Almacen)

            If db.ExecuteNonQuery(cmd) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists balances for a year, joined to product, unit and warehouse names. A Codigo_Almacen of
    ''' 0 or less drops the warehouse filter and lists every warehouse. The left joins keep balance
    ''' rows whose product, unit or warehouse is missing, with nulls in those columns.
    ''' </summary>
    Public Shared Function ListarTodos(ByVal Codigo_Almacen As Integer, ByVal Anio As Integer) As DataTable
        Dim cmd As DbCommand
        Dim query As String = "select a.idalmacen,a.anio,a.codigo_producto,b.producto,a.fecha_inicial,a.stock_inicial as cantidad,costo_unit_mn,costo_unit_me,costo_mn,costo_me,b.codigo_barras ,b.codigo_unimed ,d.almacen ,unidad_medida=c.abreviado" &
                                 " from ALMACENES_SALDO_INICIAL_ANIO a left join productos b on a.codigo_producto=b.codigo_producto left join m_unidadmedida c on b.codigo_unimed=c.codigo_unimed left join almacenes d on a.idalmacen=d.idalmacen where a.idempresa=@idempresa "
        ' This condition must match the one that adds @idalmacen below. Otherwise the SQL would
        ' reference an undeclared parameter, or carry an unused one.
        If Codigo_Almacen > 0 Then query += " and a.idalmacen=@idalmacen"
        query += " and a.anio=@anio"

        Dim db As New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(query)
        db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        If Codigo_Almacen > 0 Then db.AddInParameter(cmd, "@idalmacen", DbType.Int32, Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)

        Try
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message survives the rethrow; the original exception type and stack trace
            ' are lost to callers.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fetches the single balance row for company, warehouse, year and product into a new entity.
    ''' If no row matches, an otherwise default entity comes back with Codigo_Producto cleared,
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function Obetener(ByVal Codigo_Almacen As String, ByVal Anio As Integer, ByVal Codigo_Producto As String) As SaldosIniciales_BE

        Dim query As String = "select idalmacen,anio,codigo_producto,fecha_inicial,stock_inicial as cantidad ,costo_unit_mn,costo_unit_me,costo_mn,costo_me from ALMACENES_SALDO_INICIAL_ANIO " &
                              "where idempresa=@idempresa and idalmacen=@idalmacen and anio=@anio and codigo_producto=@codigo_producto"

        Dim Db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = Db.GetSqlStringCommand(query)
        Db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        Db.AddInParameter(cmd, "@idalmacen", DbType.String, Codigo_Almacen)
        Db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        Db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        Dim be As New SaldosIniciales_BE
        Try
            Using dr As DbDataReader = Db.ExecuteReader(cmd)
            If dr.HasRows Then
                ' The WHERE clause covers the whole key, so normally at most one row is read. If
                ' several matched, the last one read would win.
                While dr.Read = True
                    ' Each null column is replaced by a default: an empty string, 0, or Nothing,
                    ' which becomes the type's default value for Fecha_Inicial. IIf evaluates both
                    ' branches, but reading the item twice is harmless here.
                    be.Codigo_Almacen = IIf(IsDBNull(dr.Item("idalmacen")), "", dr.Item("idalmacen"))
                    be.Anio = IIf(IsDBNull(dr.Item("anio")), 0, dr.Item("anio"))
                    be.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")), "", dr.Item("codigo_producto"))
                    be.Fecha_Inicial = IIf(IsDBNull(dr.Item("fecha_inicial")), Nothing, dr.Item("fecha_inicial"))
                    be.Cantidad = IIf(IsDBNull(dr.Item("cantidad")), 0.0, dr.Item("cantidad"))
                    be.Precio_MN = IIf(IsDBNull(dr.Item("costo_unit_mn")), 0.0, dr.Item("costo_unit_mn"))
                    be.Precio_ME = IIf(IsDBNull(dr.Item("costo_unit_me")), 0.0, dr.Item("costo_unit_me"))
                    be.Costo_MN = IIf(IsDBNull(dr.Item("costo_mn")), 0.0, dr.Item("costo_mn"))
                    be.Costo_ME = IIf(IsDBNull(dr.Item("costo_me")), 0.0, dr.Item("costo_me"))
                End While
            Else
                be.Codigo_Producto = ""
            End If
            End Using

            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the date, quantity and cost fields of an existing row. The key columns only locate
    ''' the row and are never changed. It returns True only when exactly one row was updated. A
    ''' missing row (zero updated) or any exception gives False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As SaldosIniciales_BE) As Boolean

        Dim query As String = "UPDATE ALMACENES_SALDO_INICIAL_ANIO SET fecha_inicial=@fecha_inicial,stock_inicial=@stock_inicial ,costo_unit_mn=@costo_unit_mn ,costo_unit_me=@costo_unit_me ,costo_mn=@costo_mn ,costo_me=@costo_me" &
                              " where idempresa=@idempresa and idalmacen=@idalmacen and anio=@anio and codigo_producto=@codigo_producto"

        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(query)
        ' The time part is dropped through .Date before formatting, as in Calcular and Nuevo.
        db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(BE.Fecha_Inicial.Date))
        db.AddInParameter(cmd, "@stock_inicial", DbType.Decimal, BE.Cantidad)
        db.AddInParameter(cmd, "@costo_unit_mn", DbType.Decimal, BE.Precio_MN)
        db.AddInParameter(cmd, "@costo_unit_me", DbType.Decimal, BE.Precio_ME)
        db.AddInParameter(cmd, "@costo_mn", DbType.Decimal, BE.Costo_MN)
        db.AddInParameter(cmd, "@costo_me", DbType.Decimal, BE.Costo_ME)
        db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        db.AddInParameter(cmd, "@idalmacen", DbType.String, BE.Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, BE.Anio)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, BE.Codigo_Producto)

        Try
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new balance row with codigo_estado fixed to '01'. It returns True only when
    ''' exactly one row was inserted. Unlike Actualiza, a database error is rethrown instead of
    ''' returning False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As SaldosIniciales_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim query As String = "insert into ALMACENES_SALDO_INICIAL_ANIO (idempresa,codigo_producto ,anio,idalmacen,fecha_inicial,stock_inicial,costo_unit_mn,costo_unit_me,costo_mn,costo_me,codigo_estado) values (@idempresa,@codigo_producto,@anio,@idalmacen,@fecha_inicial,@stock_inicial,@costo_unit_mn,@costo_unit_me,@costo_mn,@costo_me,'01')"
        Dim cmd As DbCommand = db.GetSqlStringCommand(query)
        db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, BE.Codigo_Producto)
        db.AddInParameter(cmd, "@anio", DbType.Int32, BE.Anio)
        db.AddInParameter(cmd, "@idalmacen", DbType.String, BE.Codigo_Almacen)
        db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(BE.Fecha_Inicial.Date))
        db.AddInParameter(cmd, "@stock_inicial", DbType.Decimal, BE.Cantidad)
        db.AddInParameter(cmd, "@costo_unit_mn", DbType.Decimal, BE.Precio_MN)
        db.AddInParameter(cmd, "@costo_unit_me", DbType.Decimal, BE.Precio_ME)
        db.AddInParameter(cmd, "@costo_mn", DbType.Decimal, BE.Costo_MN)
        db.AddInParameter(cmd, "@costo_me", DbType.Decimal, BE.Costo_ME)

        Try
            If db.ExecuteNonQuery(cmd) = 1 Then Return True Else Return False

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function eliminar(codigo_producto As String, idalmacen As Integer, anio As Integer) As Boolean
        Dim Query As String = "delete from ALMACENES_SALDO_INICIAL_ANIO where idempresa=@1 and idalmacen=@2 and anio=@3 and codigo_producto=@4 "
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

        cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")

        cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
        cmd.Parameters("@2").Value = idalmacen

        cmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
        cmd.Parameters("@3").Value = anio

        cmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.VarChar))
        cmd.Parameters("@4").Value = codigo_producto
        Dim rpta As Boolean
        Try
            If db.ExecuteNonQuery(cmd) = 1 Then rpta = True Else rpta = False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return rpta
    End Function

    ''' <summary>
    ''' Counts rows with the full key, so the result is normally 0 or 1. COUNT always yields a row,
    ''' so ExecuteScalar never returns Nothing here. Its Object result is converted implicitly to
    ''' Integer on return.
    ''' </summary>
    Public Shared Function ContarRegistro(ByVal Codigo_Almacen As String, ByVal Anio As Integer, ByVal Codigo_Producto As String) As Integer

        Dim query As String = "select count(codigo_producto) from ALMACENES_SALDO_INICIAL_ANIO where idempresa=@idempresa and idalmacen=@idalmacen and anio=@anio and codigo_producto=@codigo_producto"

        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(query)
        db.AddInParameter(cmd, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        db.AddInParameter(cmd, "@idalmacen", DbType.String, Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        Try
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
