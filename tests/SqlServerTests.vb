Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) once per test run, on a free port of
''' 127.0.0.1 and a new data folder, and points the connection strings of the test settings at it.
''' </summary>
Public Module SqlServerStandIn
    Private ReadOnly candado As New Object()
    Private proceso As Process
    Private datos As String

    Public Sub Iniciar()
        SyncLock candado
            If proceso IsNot Nothing Then Return
            ' The program writes its files (send log, certificate) under the working folder: keep them in bin.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            ' SqlServer.exe and its schema.sql come into the test output with the project reference.
            Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
            Dim oyente As New TcpListener(IPAddress.Loopback, 0)
            oyente.Start()
            Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
            oyente.Stop()
            datos = Path.Combine(Path.GetTempPath(), "telvizo-sql-" & Guid.NewGuid().ToString("N"))

            Dim inicio As New ProcessStartInfo("mono", """" & Path.Combine(carpeta, "SqlServer.exe") & """ " & puerto & " """ & datos & """")
            inicio.UseShellExecute = False
            inicio.RedirectStandardOutput = True
            inicio.RedirectStandardError = True
            proceso = Process.Start(inicio)
            AddHandler proceso.OutputDataReceived, Sub(s, e) Return
            AddHandler proceso.ErrorDataReceived, Sub(s, e) Return
            proceso.BeginOutputReadLine()
            proceso.BeginErrorReadLine()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) Detener()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e) Detener()

            Dim limite As DateTime = DateTime.Now.AddSeconds(20)
            Do
                Try
                    Using prueba As New TcpClient()
                        prueba.Connect(IPAddress.Loopback, puerto)
                    End Using
                    Exit Do
                Catch ex As SocketException
                    If DateTime.Now > limite OrElse proceso.HasExited Then Throw New InvalidOperationException("El stand-in de SQL Server no arrancó.", ex)
                    Threading.Thread.Sleep(100)
                End Try
            Loop

            ' The test settings name port 14330; this run's server listens on another one.
            Dim soloLectura As FieldInfo = GetType(ConfigurationElement).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                First(Function(f) f.FieldType Is GetType(Boolean) AndAlso f.Name.ToLowerInvariant().Contains("readonly"))
            For Each cadena As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If cadena.ConnectionString.Contains("127.0.0.1,14330") Then
                    soloLectura.SetValue(cadena, False)
                    cadena.ConnectionString = cadena.ConnectionString.Replace("127.0.0.1,14330", "127.0.0.1," & puerto)
                End If
            Next
        End SyncLock
    End Sub

    Private Sub Detener()
        Try
            If proceso IsNot Nothing AndAlso Not proceso.HasExited Then
                proceso.Kill()
                proceso.WaitForExit(5000)
            End If
            If datos IsNot Nothing AndAlso Directory.Exists(datos) Then Directory.Delete(datos, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Runs one statement with its parameters through the project's SqlDatabase.</summary>
    Public Function Ejecutar(sql As String, ParamArray parametros As Object()) As Object
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        For i As Integer = 0 To parametros.Length - 1 Step 2
            db.AddInParameter(cmd, CStr(parametros(i)), If(TypeOf parametros(i + 1) Is DateTime, DbType.DateTime, If(TypeOf parametros(i + 1) Is Integer, DbType.Int32, If(TypeOf parametros(i + 1) Is Decimal, DbType.Decimal, DbType.String))), parametros(i + 1))
        Next
        Return db.ExecuteScalar(cmd)
    End Function
End Module

<Collection("Programa")>
Public Class SqlServerTests

    Public Sub New()
        SqlServerStandIn.Iniciar()
    End Sub

    ' Job 5: the exchange rate of the day is read with the date sent as text (Definiciones.MiFecha),
    ' compared with a datetime column as SQL Server converts it.
    <Fact>
    Public Sub Tipo_Cambio_DAO_lee_el_tipo_de_cambio_del_dia()
        Dim fecha As DateTime = New DateTime(2031, 1, 1).AddDays(New Random().Next(0, 3000))
        SqlServerStandIn.Ejecutar("INSERT INTO tipo_cambio (codigo_moneda,fecha,codigo_moneda_cambio,tc_compra,tc_venta,tipo_cambio_comercial) VALUES ('02',@fecha,'01',3.5,3.75,3.7)",
                                  "@fecha", fecha)

        Dim leido As Tipo_Cambio_BE = Tipo_Cambio_DAO.Obtener("02", fecha.AddHours(15))

        Assert.Equal(3.75D, CDec(leido.TC_Venta))
        Assert.Equal(3.7D, CDec(leido.Tipo_Cambio_Comercial))
        Assert.Equal(fecha, CDate(leido.Fecha))
    End Sub

    ' Job 5: the branch's version is inserted the first time and updated afterwards, with parameters
    ' inside the DAO's transaction.
    <Fact>
    Public Sub Venta_DAO_graba_la_version_de_la_sucursal()
        Dim sucursal As Integer = New Random().Next(1000, 100000)

        Assert.True(Venta_DAO.Grabar_Version(sucursal, "1.0.0"))
        Assert.True(Venta_DAO.Grabar_Version(sucursal, "1.0.1"))

        Assert.Equal("1.0.1", SqlServerStandIn.Ejecutar("SELECT version FROM SUCURSALES_VERSIONES WHERE idsucursal=@id", "@id", sucursal))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM SUCURSALES_VERSIONES WHERE idsucursal=@id", "@id", sucursal)))
    End Sub

    ' Job 17: a user whose groups cannot be written keeps the name and groups it had; the update
    ' and the deletes made before the failure are rolled back with the transaction.
    <Fact>
    Public Sub UsuarioDAO_Grabar_revierte_todo_si_falla_un_grupo()
        Dim codigo As String = "U" & New Random().Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO sys_usuarios (codigo_usuario,nombre,codigo_estado) VALUES (@codigo,'Antes','01')", "@codigo", codigo)
        SqlServerStandIn.Ejecutar("INSERT INTO erp_grupo_usuario (idgrupo,codigo_usuario) VALUES (5,@codigo)", "@codigo", codigo)
        Dim usuario As New UsuarioBE With {.Codigo_Usuario = codigo, .Nombre = "Despues", .Clave = "x", .Grupos = New List(Of Integer) From {7, 7},
                                           .Empresas = New List(Of Integer)}

        Assert.False(UsuarioDAO.Grabar(usuario, New DataTable()))

        Assert.Equal("Antes", SqlServerStandIn.Ejecutar("SELECT nombre FROM sys_usuarios WHERE codigo_usuario=@codigo", "@codigo", codigo))
        Assert.Equal(5, CInt(SqlServerStandIn.Ejecutar("SELECT idgrupo FROM erp_grupo_usuario WHERE codigo_usuario=@codigo", "@codigo", codigo)))
    End Sub

    ' Job 15: the upgrade routine adds the column the first time only; a second run finds it and
    ' leaves the table alone.
    <Fact>
    Public Sub EntityMapper_agrega_la_columna_una_sola_vez()
        SqlServerStandIn.Ejecutar("ALTER TABLE CABECERA_KARDEX DROP COLUMN CODIGO_INVENTARIO")
        Assert.Equal(0, EntityMapper.Existe_Campo("CODIGO_INVENTARIO", "CABECERA_KARDEX"))

        Assert.True(EntityMapper.Campo_Add_Codigo_Inventario_Cabecera_Kardex())
        Assert.True(EntityMapper.Campo_Add_Codigo_Inventario_Cabecera_Kardex())

        Assert.Equal(1, EntityMapper.Existe_Campo("CODIGO_INVENTARIO", "CABECERA_KARDEX"))
    End Sub
End Class
