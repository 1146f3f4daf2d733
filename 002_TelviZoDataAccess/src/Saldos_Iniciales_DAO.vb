' Maintains yearly opening stock balances in saldos_iniciales, keyed by company, warehouse, year
' and product. The company code is always read from the codigo_empresa app setting and the user
' from usuario_id. Calcular hands a bulk opening run to the sp_aperturar_saldos_iniciales stored
' procedure, while the other methods read, count, insert and update single rows over that same
' four-part key. Dates reach the database as strings built by Definiciones.MiFecha, and audit
' columns take the current time, the configured user and Definiciones.Maquina. Calcular and
' Actualiza report errors as False, whereas the rest rethrow them as a plain Exception carrying
' only the message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Public Class Saldos_Iniciales_DAO

    ''' <summary>
    ''' Runs the stored procedure for one warehouse and year, starting at Fecha with its time part
    ''' dropped by .Date. Any nonzero affected-row count converts to True. A zero skips the Return,
    ''' so the function ends with its default False, which is also what any exception gives.
    ''' </summary>
    Public Shared Function Calcular(ByVal Anio As Integer, ByVal Codigo_Almacen As String, ByVal Fecha As DateTime) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetStoredProcCommand("sp_aperturar_saldos_iniciales")
        Try
            ' CommandTimeout is in seconds, so 1000000 lets the procedure run for more than eleven
            ' days before the client gives up.
            cmd.CommandTimeout = 1000000
            db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
            db.AddInParameter(cmd, "@anio", DbType.Int64, Anio)
            db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(Fecha.Date))
            db.AddInParameter(cmd, "@USUARIO", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
            db.AddInParameter(cmd, "@MAQUINA", DbType.String, Definiciones.Maquina)
            db.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
            If db.ExecuteNonQuery(cmd) Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The left join keeps balance rows whose product has no match in m_productos for the same
    ''' company, and their producto column comes back as NULL. The table holds every product for the
    ''' given warehouse and year, with no ORDER BY.
    ''' </summary>
    Public Shared Function ListarTodos(ByVal Codigo_Almacen As String, ByVal Anio As Integer) As DataTable
        Dim sql As String = "select a.codigo_almacen,a.anio,a.codigo_producto,b.producto,a.fecha_inicial,a.cantidad " & _
                                "from saldos_iniciales a " & _
                                "left join m_productos b " & _
                                "on a.codigo_empresa=b.codigo_empresa " & _
                                "and a.codigo_producto=b.codigo_producto where a.codigo_empresa=@codigo_empresa and a.codigo_almacen=@codigo_almacen and a.anio=@anio"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        Try
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Fetches one balance by its full four-part key. When no row matches, the entity comes back
    ''' with Codigo_Producto set to an empty string, which serves as the not-found marker instead of
    ''' Nothing.
    ''' </summary>
    Public Shared Function Obetener(ByVal Codigo_Almacen As String, ByVal Anio As Integer, ByVal Codigo_Producto As String) As Saldos_Iniciales_BE
        Dim sql As String = "select " & _
                                "codigo_almacen," & _
                                "anio," & _
                                "codigo_producto," & _
                                "fecha_inicial," & _
                                "cantidad " & _
                            "from saldos_iniciales where codigo_empresa=@codigo_empresa and codigo_almacen=@codigo_almacen and anio=@anio and codigo_producto=@codigo_producto"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        Dim BE As New Saldos_Iniciales_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(cmd)
            If dr.HasRows Then
                While dr.Read
                    BE.Codigo_Almacen = IIf(IsDBNull(dr("codigo_almacen")), "", dr("codigo_almacen"))
                    BE.Anio = IIf(IsDBNull(dr("anio")), 0, dr("anio"))
                    BE.Codigo_Producto = IIf(IsDBNull(dr("codigo_producto")), "", dr("codigo_producto"))
                    ' Fecha_Inicial is a DateTime, since other methods call .Date on it. A NULL
                    ' date therefore leaves its default value, and a NULL cantidad becomes 0.
                    BE.Fecha_Inicial = IIf(IsDBNull(dr("fecha_inicial")), Nothing, dr("fecha_inicial"))
                    BE.Cantidad = IIf(IsDBNull(dr("cantidad")), 0.0, dr("cantidad"))
                End While
                Return BE
            Else
                BE.Codigo_Producto = ""
                Return BE
            End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the date and quantity and stamps the update audit columns on the row matching BE's
    ''' four-part key. It returns True only when exactly one row changed. Exceptions are caught and
    ''' also return False, so False covers both a database error and a key with no row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Saldos_Iniciales_BE) As Boolean
        Dim sql As String = "UPDATE saldos_iniciales " & _
                            "SET fecha_inicial=@fecha_inicial," & _
                            "cantidad=@cantidad," & _
                            "fecha_actualiza=@fecha_actualiza," & _
                            "usuario_actualiza=@usuario_actualiza," & _
                            "maquina_actualiza=@maquina_actualiza where codigo_empresa=@codigo_empresa and " & _
                            "codigo_almacen=@codigo_almacen and " & _
                            "anio=@anio and " & _
                            "codigo_producto=@codigo_producto"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        ' .Date drops the time of the stored opening date, while fecha_actualiza below is built
        ' from Now with its time part included.
        db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(BE.Fecha_Inicial.Date))
        db.AddInParameter(cmd, "@cantidad", DbType.Decimal, BE.Cantidad)
        db.AddInParameter(cmd, "@fecha_actualiza", DbType.String, Definiciones.MiFecha(Now))
        db.AddInParameter(cmd, "@usuario_actualiza", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
        db.AddInParameter(cmd, "@maquina_actualiza", DbType.String, Definiciones.Maquina)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@codigo_almacen", DbType.String, BE.Codigo_Almacen)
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
    ''' Inserts a new balance row. The costs, prices, codigo_estado and flag_automatico are fixed
    ''' literals in the SQL, so only product, year, warehouse, date and quantity come from BE.
    ''' ContarRegistro counts rows for the same key: a zero count means Nuevo applies, and a nonzero
    ''' count means Actualiza does.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Saldos_Iniciales_BE) As Boolean
        Dim sql As String = "insert into saldos_iniciales " & _
                            "(codigo_empresa,codigo_producto,anio,codigo_almacen,fecha_inicial,cantidad,costo_mn,precio_mn,costo_me,precio_me,codigo_estado,flag_automatico,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                            "values (@codigo_empresa,@codigo_producto,@anio,@codigo_almacen,@fecha_inicial,@cantidad,'0.0','0.0','0.0','0.0','01','N',@fecha_creacion,@usuario_creacion,@maquina_creacion)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, BE.Codigo_Producto)
        db.AddInParameter(cmd, "@anio", DbType.Int32, BE.Anio)
        db.AddInParameter(cmd, "@codigo_almacen", DbType.String, BE.Codigo_Almacen)
        db.AddInParameter(cmd, "@fecha_inicial", DbType.String, Definiciones.MiFecha(BE.Fecha_Inicial.Date))
        db.AddInParameter(cmd, "@cantidad", DbType.Decimal, BE.Cantidad)
        ' The creation stamp is the current moment from Now, separate from the opening date
        ' carried in BE.Fecha_Inicial.
        db.AddInParameter(cmd, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now))
        db.AddInParameter(cmd, "@usuario_creacion", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
        db.AddInParameter(cmd, "@maquina_creacion", DbType.String, Definiciones.Maquina)
        Try
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts balance rows for the same key that Obetener and Actualiza use. It gives 0, for
    ''' example, when the product has no opening balance for that warehouse and year. ExecuteScalar
    ''' returns an Object, which is converted to Integer on return.
    ''' </summary>
    Public Shared Function ContarRegistro(ByVal Codigo_Almacen As String, ByVal Anio As Integer, ByVal Codigo_Producto As String) As Integer
        Dim sql As String = "select count(codigo_producto) from saldos_iniciales where codigo_empresa=@codigo_empresa and codigo_almacen=@codigo_almacen and anio=@anio and codigo_producto=@codigo_producto"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@codigo_almacen", DbType.String, Codigo_Almacen)
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, Codigo_Producto)
        Try
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
