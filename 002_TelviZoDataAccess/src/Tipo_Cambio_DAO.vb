Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data
Imports System
Imports System.Configuration
Imports TelviZo.BusinessEntities

''' <summary>
''' Static data access for the tipo_cambio table. Each call opens its own SqlDatabase from
''' General.Conexion and keeps no state between calls.
''' </summary>
Public Class Tipo_Cambio_DAO

    Public Shared Function Listar_Todos(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable

        Dim strCmd As String

        ' nolock reads may include rows that other transactions have not committed yet.
        strCmd = "SELECT a.fecha,a.codigo_moneda,a.tipo_cambio_comercial,a.codigo_moneda_cambio,b.moneda,c.moneda as moneda_cambio,a.tc_compra,a.tc_venta " & _
                    "FROM tipo_cambio a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_moneda c with (nolock) ON a.codigo_moneda_cambio=c.codigo_moneda " & _
                    "WHERE YEAR(a.fecha)=@anio AND MONTH(a.fecha)=@mes"



        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@anio", DbType.Int32, Anio)
        ' A month outside 1 to 12, or a month with no rates, gives an empty table rather than an
        ' error.
        db.AddInParameter(dbCommand, "@mes", DbType.Int32, Mes)

        Try
            dbCommand.CommandTimeout = 100000000
            'Llenamos el objeto dataset con el resultado de la consulta
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Contar_Registro(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime) As Integer

        Dim strCmd As String
        strCmd = "SELECT COUNT(codigo_moneda) FROM tipo_cambio with (nolock) WHERE codigo_moneda=@codigo_moneda AND fecha=@fecha"

        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(Fecha.Date))

        Try
            dbCommand.CommandTimeout = 100000000
            ' COUNT never returns null, so the result is 0 when the currency has no rate that day.
            Dim Contador As Integer = CInt(db.ExecuteScalar(dbCommand))
            Return Contador
        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Tipo_Cambio_BE) As Boolean
        ' crea la consulta de inserción
        Dim strCmd As String = "INSERT INTO tipo_cambio (codigo_moneda,fecha,codigo_moneda_cambio,tc_venta,tc_compra,tipo_cambio_comercial,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                        "VALUES (@codigo_moneda,@fecha,@codigo_moneda_cambio,@tc_venta,@tc_compra,@tipo_cambio_comercial,@fecha_creacion,@usuario_creacion,@maquina_creacion)"

        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(BE.Fecha.Date))
        db.AddInParameter(dbCommand, "@codigo_moneda_cambio", DbType.String, If(BE.Codigo_Moneda_Cambio, ""))
        db.AddInParameter(dbCommand, "@tc_venta", DbType.Decimal, BE.TC_Venta)
        db.AddInParameter(dbCommand, "@tc_compra", DbType.Decimal, BE.TC_Compra)
        db.AddInParameter(dbCommand, "@tipo_cambio_comercial", DbType.Decimal, BE.Tipo_Cambio_Comercial)
        db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now()))
        ' The audit user comes from the usuario_id app setting. If it is missing, an empty string
        ' is stored.
        db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
        db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, If(Definiciones.Maquina, ""))

        Try
            dbCommand.CommandTimeout = 100000000
            Dim intFilasAfectadas As Integer = db.ExecuteNonQuery(dbCommand)
            ' A failed insert, such as a duplicate key, throws instead of returning False.
            Return intFilasAfectadas >= 1
        Catch ex As Exception
            ' Only the message is kept, so callers cannot tell a SQL error from a connection error
            ' by exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime) As BusinessEntities.Tipo_Cambio_BE
        Dim strCmd As String
        strCmd = "SELECT codigo_moneda,fecha,tc_venta,codigo_moneda_cambio,tipo_cambio_comercial,tc_compra " & _
                    "FROM tipo_cambio with (nolock) WHERE Codigo_Moneda=@codigo_moneda AND fecha=@fecha"

        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(Fecha.Date))

        Dim BE As New BusinessEntities.Tipo_Cambio_BE
        Try

            dbCommand.CommandTimeout = 100000000
            'Asignamos la consulta de retorno a un datareader
            Using monedaReader As DbDataReader = CType(db.ExecuteReader(dbCommand), DbDataReader)
                If monedaReader.HasRows Then
                    ' If more than one row matches, the last one read fills the entity.
                    While monedaReader.Read()
                        BE.Codigo_Moneda = IIf(IsDBNull(monedaReader("codigo_moneda")), "", monedaReader("codigo_moneda"))
                        BE.Fecha = IIf(IsDBNull(monedaReader("fecha")), Nothing, monedaReader("fecha"))
                        BE.TC_Venta = IIf(IsDBNull(monedaReader("tc_venta")), 0.0, monedaReader("tc_venta"))
                        BE.Codigo_Moneda_Cambio = IIf(IsDBNull(monedaReader("codigo_moneda_cambio")), "", monedaReader("codigo_moneda_cambio"))
                        BE.Tipo_Cambio_Comercial = IIf(IsDBNull(monedaReader("tipo_cambio_comercial")), 0.0, monedaReader("tipo_cambio_comercial"))
                        BE.TC_Compra = IIf(IsDBNull(monedaReader("tc_compra")), 0.0, monedaReader("tc_compra"))
                    End While
                    Return BE
                End If
            End Using
            ' With no matching row, Fecha stays at Nothing (DateTime.MinValue), which is how a
            ' caller can tell that nothing was found. The text fields keep the entity's defaults.
            BE.Fecha = Nothing
            Return BE

        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Tipo_Cambio_BE) As Boolean
        ' crea la consulta de actualizacion
        Dim strCmd As String = "UPDATE tipo_cambio SET tipo_cambio_comercial=@tipo_cambio_comercial,tc_venta=" & _
            "@tc_venta,tc_compra=@tc_compra,fecha_actualiza=" & _
            "@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza" & _
            " WHERE codigo_moneda=@codigo_moneda AND fecha=@fecha"

        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@tipo_cambio_comercial", DbType.Decimal, BE.Tipo_Cambio_Comercial)
        db.AddInParameter(dbCommand, "@tc_venta", DbType.Decimal, BE.TC_Venta)
        db.AddInParameter(dbCommand, "@tc_compra", DbType.Decimal, BE.TC_Compra)
        db.AddInParameter(dbCommand, "@fecha_actualiza", DbType.String, Definiciones.MiFecha(Now()))
        db.AddInParameter(dbCommand, "@usuario_actualiza", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
        db.AddInParameter(dbCommand, "@maquina_actualiza", DbType.String, If(Definiciones.Maquina(), ""))
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(BE.Fecha.Date))

        Try
            dbCommand.CommandTimeout = 100000000
            Dim intFilasAfectadas As Integer = db.ExecuteNonQuery(dbCommand)
            ' True only when exactly one row changed. A currency and day with no row gives False,
            ' not an error.
            Return intFilasAfectadas = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener_TC_Venta(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime) As Decimal
        ' For these two credential values the rate is always 1 and no query runs.
        If General.CredencialSistema = 40 Or General.CredencialSistema = 84 Then
            Return 1
        End If

        Dim strCmd As String
        strCmd = "SELECT tc_venta,tipo_cambio_comercial FROM tipo_cambio with(nolock) WHERE codigo_moneda=@codigo_moneda AND fecha=@fecha"

        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(Codigo_Moneda, ""))
        ' Sends only the first 8 characters of MiFecha's text, while Obtener and Obtener_Variable
        ' pass Fecha.Date to MiFecha.
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Left(Definiciones.MiFecha(Fecha), 8))

        Try
            dbCommand.CommandTimeout = 100000000
            'Asignamos la consulta de retorno a un datareader
            Using monedaReader As DbDataReader = CType(db.ExecuteReader(dbCommand), DbDataReader)
                Dim item As Decimal
                If monedaReader.HasRows Then
                    While monedaReader.Read()
                        ' When tc_venta is null or 0, the row's tipo_cambio_comercial is used
                        ' instead.
                        item = IIf(IsDBNull(monedaReader("tc_venta")), 0.0, monedaReader("tc_venta"))
                        If item = 0 Then
                            item = IIf(IsDBNull(monedaReader("tipo_cambio_comercial")), 0, monedaReader("tipo_cambio_comercial"))
                        End If
                    End While
                    Return item
                End If
            End Using
            ' Nothing in a Decimal function is 0, so a missing row and a stored zero look the same
            ' to the caller.
            Return Nothing

        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try


    End Function

    Public Shared Function Obtener_TC_Comercial(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime) As Decimal
        ' Same rule as Obtener_TC_Venta: these two credential values always get 1.
        If General.CredencialSistema = 40 Or General.CredencialSistema = 84 Then
            Return 1
        End If

        Dim strCmd As String
        strCmd = "SELECT tipo_cambio_comercial FROM tipo_cambio with(nolock) WHERE codigo_moneda=@codigo_moneda AND fecha=@fecha"


        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Left(Definiciones.MiFecha(Fecha), 8))

        Try
            dbCommand.CommandTimeout = 100000000
            'Asignamos la consulta de retorno a un datareader
            Using monedaReader As DbDataReader = CType(db.ExecuteReader(dbCommand), DbDataReader)
                Dim item As Decimal
                If monedaReader.HasRows Then
                    While monedaReader.Read()
                        item = IIf(IsDBNull(monedaReader("tipo_cambio_comercial")), 0.0, monedaReader("tipo_cambio_comercial"))
                    End While
                    Return item
                End If
            End Using
            ' Returns 0 when no row exists for that currency and day, the same as a null
            ' commercial rate.
            Return Nothing

        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try


    End Function

    Public Shared Function Obtener_Variable(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime, ByVal Filtro As String) As Decimal
        Dim strCmd As String
        ' A column name cannot be passed as a parameter, so it is built into the SQL text, and
        ' only after Nombre_Columna has wrapped it as a bracketed identifier.
        strCmd = "SELECT " & Nombre_Columna(Filtro) & " AS variable FROM tipo_cambio with (nolock) WHERE codigo_moneda=@codigo_moneda AND fecha=@fecha"

        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(Codigo_Moneda, ""))
        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(Fecha.Date))
        Try
            dbCommand.CommandTimeout = 100000000
            'Asignamos la consulta de retorno a un datareader
            Using monedaReader As DbDataReader = CType(db.ExecuteReader(dbCommand), DbDataReader)
                Dim item As Decimal
                If monedaReader.HasRows Then
                    While monedaReader.Read()
                        item = IIf(IsDBNull(monedaReader("variable")), 0.0, monedaReader("variable"))
                    End While
                    Return item
                End If
            End Using
            ' Returns 0 when there is no row, and also when the chosen column is null.
            Return Nothing

        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Turns any text into one bracket-quoted identifier, so a filter value cannot end the name and
    ''' add more SQL. "tc_venta" and "[tc_venta]" both give "[tc_venta]", and "a]b" gives "[a]]b]".
    ''' </summary>
    Private Shared Function Nombre_Columna(ByVal Columna As String) As String
        ' A null or blank filter gives "[]", an empty identifier, which the server refuses, and
        ' that error is rethrown.
        Dim nombre As String = If(Columna, "").Trim()
        ' Strips one outer pair of brackets and undoes their "]]" escapes first, so a name that is
        ' already quoted is not quoted twice.
        If nombre.Length > 1 AndAlso nombre.StartsWith("[") AndAlso nombre.EndsWith("]") Then
            nombre = nombre.Substring(1, nombre.Length - 2).Replace("]]", "]")
        End If
        Return "[" & nombre.Replace("]", "]]") & "]"
    End Function

    Public Shared Function Listar_Ultimo_TC(ByVal Anio As Integer) As DataTable

        Dim strCmd As String

        ' TOP 1 with fecha descending leaves at most one row, the latest date among the matches.
        strCmd = "SELECT TOP 1 a.fecha,a.codigo_moneda,a.tipo_cambio_comercial,a.codigo_moneda_cambio,b.moneda,c.moneda as moneda_cambio,a.tc_compra,a.tc_venta " & _
                "FROM tipo_cambio a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_moneda c with (nolock) ON a.codigo_moneda_cambio=c.codigo_moneda " & _
                "WHERE (YEAR(a.fecha)=@anio OR YEAR(a.fecha)=@anio_anterior) AND a.codigo_moneda='02' order by a.fecha desc "

        'Realizamos la conexión física con la base de datos
        Dim db As Database = New Sql.SqlDatabase(General.Conexion)
        'Creamos un objeto para trabajar sin mantener la conexión abierta con la base de datos
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strCmd)
        db.AddInParameter(dbCommand, "@anio", DbType.Int32, Anio)
        ' The year before is also searched. For example, Anio 2024 searches 2024 and 2023.
        db.AddInParameter(dbCommand, "@anio_anterior", DbType.Int32, Anio - 1)

        Try
            dbCommand.CommandTimeout = 100000000
            'Llenamos el objeto dataset con el resultado de la consulta
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            'Si hubo un error en la consulta/conexión lanzamos una excepción con el mensaje de error
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
