Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TelviZo.Asincrono
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' Jobs 8 and 9: the point-of-sale window sends the pending QUEUE_MQ rows (sales, guides) to the
''' central API on each tick of its timers (Main_Pos_Oline.EnvioVentasGuiasApi.vb), against the API stand-in
''' (stubs/ApiCentral) and the SQL Server stand-in, and writes each step to its daily log.
''' </summary>
<Collection("Programa")>
Public Class EnvioApiTests
    Implements IDisposable

    Private Const Token As String = "YOUR_API_TOKEN"
    Private ReadOnly procesos As New List(Of Process)
    Private ReadOnly inicio As DateTime = DateTime.Now.AddSeconds(-1)
    Private ReadOnly urlVentas As Object = TelviZo.Asincrono.My.MySettings.Default("API_URL_VENTAS")
    Private ReadOnly urlGuias As Object = TelviZo.Asincrono.My.MySettings.Default("API_URL_GUIAS")
    Private datosApi As String

    Public Sub New()
        SqlServerStandIn.Iniciar()
    End Sub

    ' Job 8: one tick sends the pending sales; the API takes the one whose txt is a JSON object
    ' (marked OK) and refuses the other (kept pending); every step is in the day's log.
    <Fact>
    Public Sub TimerEnvioVentasEnviaLasPendientesYMarcaLasAceptadas()
        Dim ventana As Main_Pos_Oline = NuevaVentana(IniciarApi(Token))
        Dim aceptada As Long = Sembrar("venta_asincrona_slx", "{""Identidad"":""12345678"",""idSucursal"":3}")
        Dim rechazada As Long = Sembrar("venta_asincrona_slx", "[1,2]")

        Tick(ventana, "Ventas")

        Assert.Equal("OK", Validado(aceptada))
        Assert.Equal("NO", Validado(rechazada))
        Assert.NotNull(Ejecutar("SELECT fechaproceso FROM QUEUE_MQ WHERE IDORDER=@id", rechazada))
        Dim registro As String = File.ReadAllText(Path.Combine(datosApi, "queue_mq.jsonl"))
        Assert.Contains("""IDORDER"":" & aceptada & ",", registro)
        Assert.Contains("""destination"":""12345678""", registro)
        Dim log As String = LineasDelLog()
        For Each evento As String In {"INICIO_HILO", "INICIO_ITERACION", "TOTAL_PENDIENTES", "FIN_ITERACION", "FIN_HILO"}
            Assert.Contains("PROCESO=VENTAS | EVENTO=" & evento & " ", log)
        Next
        Assert.Contains("EVENTO=ITEM_OK | COLA=venta_asincrona_slx | IDORDER=" & aceptada & " ", log)
        Assert.Contains("EVENTO=ITEM_ERROR | COLA=venta_asincrona_slx | IDORDER=" & rechazada & " | TOTAL= | DETALLE=txt no es un objeto JSON", log)
    End Sub

    ' Job 9: guides and goods-received notes go to the guides endpoint the same way.
    <Fact>
    Public Sub TimerEnvioGuiasEnviaGuiasYPartesDeEntrada()
        Dim ventana As Main_Pos_Oline = NuevaVentana(IniciarApi(Token))
        Dim guia As Long = Sembrar("guias_slx", "{""IdSucursal"":1}")
        Dim parte As Long = Sembrar("parte_entrada_slx", "{""IdSucursal"":1}")
        Dim rechazada As Long = Sembrar("guias_slx", """texto""")

        Tick(ventana, "Guias")

        Assert.Equal("OK", Validado(guia))
        Assert.Equal("OK", Validado(parte))
        Assert.Equal("NO", Validado(rechazada))
        Dim registro As String = File.ReadAllText(Path.Combine(datosApi, "queue_mq.jsonl"))
        Assert.Contains("""endpoint"":""insert_queue_mq_guias"",""recibido"":", registro)
        Assert.Contains("""queue"":""parte_entrada_slx"",""idqueue"":1,""IDORDER"":" & parte & ",", registro)
        Dim log As String = LineasDelLog()
        Assert.Contains("PROCESO=GUIAS | EVENTO=ITEM_OK | COLA=guias_slx | IDORDER=" & guia & " ", log)
        Assert.Contains("PROCESO=GUIAS | EVENTO=ITEM_ERROR | COLA=guias_slx | IDORDER=" & rechazada & " ", log)
        Assert.Contains("PROCESO=GUIAS | EVENTO=FIN_HILO ", log)
    End Sub

    ' Jobs 8 and 9: with the API unreachable the run stops at its first item, marks nothing and
    ' tries no further item.
    <Fact>
    Public Sub SinConexionSeDetieneYTodoQuedaPendiente()
        Dim ventana As Main_Pos_Oline = NuevaVentana("http://127.0.0.1:" & PuertoLibre())
        For Each cola As String In {"venta_asincrona_slx", "guias_slx"}
            Dim segunda As Long = Sembrar(cola, "{}")
            Dim primera As Long = Sembrar(cola, "{}")

            Tick(ventana, If(cola = "guias_slx", "Guias", "Ventas"))

            Dim log As String = LineasDelLog()
            Assert.Contains("EVENTO=SIN_INTERNET_REINTENTO_PENDIENTE | COLA=" & cola & " | IDORDER=" & primera & " | TOTAL= | DETALLE=Se perdió conexión. No se marca", log)
            Assert.DoesNotContain("IDORDER=" & segunda & " ", log)
            Assert.Null(Ejecutar("SELECT fechaproceso FROM QUEUE_MQ WHERE IDORDER=@id", primera))
            Assert.Equal("NO", Validado(segunda))
        Next
    End Sub

    ' Jobs 8 and 9: an API that refuses the token (HTTP 401) stops the run as well.
    <Fact>
    Public Sub Http401SeDetieneSinMarcar()
        Dim ventana As Main_Pos_Oline = NuevaVentana(IniciarApi("OTRO_TOKEN"))
        For Each cola As String In {"venta_asincrona_slx", "parte_entrada_slx"}
            Dim segunda As Long = Sembrar(cola, "{}")
            Dim primera As Long = Sembrar(cola, "{}")

            Tick(ventana, If(cola = "parte_entrada_slx", "Guias", "Ventas"))

            Dim log As String = LineasDelLog()
            Assert.Contains("EVENTO=API_401_NO_AUTORIZADO | COLA=" & cola & " | IDORDER=" & primera & " | TOTAL= | DETALLE=El API respondió 401.", log)
            Assert.DoesNotContain("IDORDER=" & segunda & " ", log)
            Assert.Null(Ejecutar("SELECT fechaproceso FROM QUEUE_MQ WHERE IDORDER=@id", primera))
        Next
    End Sub

    ' Jobs 8 and 9: a tick during an active run skips it; once the run has not moved for five
    ' minutes the watchdog frees it and the tick starts a new run.
    <Fact>
    Public Sub ElWatchdogLiberaUnaCorridaAtascada()
        Dim ventana As Main_Pos_Oline = NuevaVentana(IniciarApi(Token))
        For Each proceso As String In {"Ventas", "Guias"}
            Dim fila As Long = Sembrar(If(proceso = "Ventas", "venta_asincrona_slx", "guias_slx"), "{}")
            Campo(ventana, "procesoEnvio" & proceso & "Activo", True)
            Campo(ventana, "ultimoMovimiento" & proceso, DateTime.Now.AddMinutes(-2))

            Tick(ventana, proceso, False)
            Assert.Equal("NO", Validado(fila))
            Assert.Contains("PROCESO=" & proceso.ToUpper() & " | EVENTO=TIMER_OMITIDO_PROCESO_ACTIVO ", LineasDelLog())

            Campo(ventana, "ultimoMovimiento" & proceso, DateTime.Now.AddMinutes(-6))
            Tick(ventana, proceso)
            Assert.Contains("PROCESO=" & proceso.ToUpper() & " | EVENTO=WATCHDOG_LIBERA_PROCESO ", LineasDelLog())
            Assert.Equal("OK", Validado(fila))
        Next
    End Sub

    ' Job 7 beside job 8: when the local queue cannot start (the store's database does not
    ' answer), the error goes to the day's log.
    <Fact>
    Public Sub ColasLocalesQueFallanQuedanEnElLog()
        Dim asincrono As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("ASINCRONO")
        Dim cadena As String = asincrono.ConnectionString
        Dim ventana As New Main_Pos_Oline()
        Try
            asincrono.ConnectionString = New SqlConnectionStringBuilder(cadena) With {.DataSource = "127.0.0.1," & PuertoLibre(), .ConnectTimeout = 3}.ConnectionString
            GetType(Main_Pos_Oline).GetMethod("EjecutarColasLocalesSegundoPlano", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ventana, Nothing)
            Dim limite As DateTime = DateTime.Now.AddSeconds(60)
            While CBool(Campo(ventana, "procesoColasLocalesActivo"))
                Assert.True(DateTime.Now < limite, "Las colas locales no terminaron")
                Thread.Sleep(100)
            End While
        Finally
            asincrono.ConnectionString = cadena
        End Try

        Assert.Contains("PROCESO=COLAS_LOCALES | EVENTO=ERROR_GENERANDO_COLAS_LOCALES ", LineasDelLog())
    End Sub

    ' Jobs 8 and 9: an item the API refuses leaves an already validated row of the same order and
    ' queue validated, so that row is not sent again.
    <Fact>
    Public Sub ItemRechazadoNoDevuelveAPendienteLaFilaValidadaDeLaMismaOrden()
        Dim ventana As Main_Pos_Oline = NuevaVentana(IniciarApi(Token))
        For Each cola As String In {"venta_asincrona_slx", "guias_slx"}
            Dim idorder As Long = Sembrar(cola, "[1,2]")
            Ejecutar("INSERT INTO QUEUE_MQ ([queue],idqueue,IDORDER,IDECOMMERCE,fecha,[group],tipo,txt,MAQUINA,IDHASH,validado) " &
                     "SELECT [queue],idqueue,IDORDER,IDECOMMERCE,fecha,[group],tipo,'{}',MAQUINA,'validada','OK' FROM QUEUE_MQ WHERE IDORDER=@id", idorder)

            Tick(ventana, If(cola = "guias_slx", "Guias", "Ventas"))

            Assert.Contains("EVENTO=ITEM_ERROR | COLA=" & cola & " | IDORDER=" & idorder & " ", LineasDelLog())
            Assert.Equal("OK", CStr(Ejecutar("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@id AND IDHASH='validada'", idorder)))
            Assert.Equal("NO", CStr(Ejecutar("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@id AND IDHASH<>'validada'", idorder)))
        Next
    End Sub

    ''' <summary>
    ''' A point-of-sale window whose API addresses (read from My.Settings when it is created) are
    ''' those of the server at base.
    ''' </summary>
    Private Function NuevaVentana(ByVal base As String) As Main_Pos_Oline
        TelviZo.Asincrono.My.MySettings.Default("API_URL_VENTAS") = base & "/api/v1/consultaoutside/insert_queue_mq"
        TelviZo.Asincrono.My.MySettings.Default("API_URL_GUIAS") = base & "/api/v1/consultaoutside/insert_queue_mq_guias"
        Return New Main_Pos_Oline()
    End Function

    ''' <summary>Raises the timer's Tick as its minute does, and waits for the run it starts to end.</summary>
    Private Sub Tick(ByVal ventana As Main_Pos_Oline, ByVal proceso As String, Optional ByVal esperar As Boolean = True)
        Dim timer As Windows.Forms.Timer = CType(GetType(Main_Pos_Oline).GetProperty("TimerEnvio" & proceso, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventana), Windows.Forms.Timer)
        GetType(Windows.Forms.Timer).GetMethod("OnTick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(timer, {EventArgs.Empty})
        Dim limite As DateTime = DateTime.Now.AddSeconds(60)
        While esperar AndAlso CBool(Campo(ventana, "procesoEnvio" & proceso & "Activo"))
            Assert.True(DateTime.Now < limite, "La corrida de " & proceso & " no terminó")
            Thread.Sleep(100)
        End While
    End Sub

    Private Shared Function Campo(ByVal ventana As Main_Pos_Oline, ByVal nombre As String, ParamArray valor As Object()) As Object
        Dim f As FieldInfo = GetType(Main_Pos_Oline).GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic)
        If valor.Length > 0 Then f.SetValue(ventana, valor(0))
        Return f.GetValue(ventana)
    End Function

    ''' <summary>
    ''' A pending row of the queue with a new IDORDER. Each new row is dated older than any row
    ''' sown before it in this run (a second back for each millisecond), so a run, oldest first,
    ''' takes the last one sown first.
    ''' </summary>
    Private Shared Function Sembrar(ByVal cola As String, ByVal txt As String) As Long
        Dim idorder As Long = 900000000L + New Random(Guid.NewGuid().GetHashCode()).Next(1, 99999999)
        Dim fecha As DateTime = New DateTime(2000, 1, 1).AddSeconds(-Math.Round((DateTime.Now - Process.GetCurrentProcess().StartTime).TotalMilliseconds))
        Ejecutar("INSERT INTO QUEUE_MQ ([queue],idqueue,IDORDER,IDECOMMERCE,fecha,[group],tipo,txt,MAQUINA,IDHASH,validado) " &
                 "VALUES (@cola,1,@id,1,@fecha,'1','3',@txt,'CAJA01',@hash,'NO')", idorder, "@cola", cola, "@fecha", fecha, "@txt", txt, "@hash", Guid.NewGuid().ToString("N"))
        Thread.Sleep(5)
        Return idorder
    End Function

    Private Shared Function Validado(ByVal idorder As Long) As String
        Return CStr(Ejecutar("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@id", idorder))
    End Function

    ''' <summary>One statement on the queue database the program sends from (ASINCRONO).</summary>
    Private Shared Function Ejecutar(ByVal sql As String, ByVal idorder As Long, ParamArray parametros As Object()) As Object
        Using cn As New SqlConnection(General.Conexion("ASINCRONO"))
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", idorder)
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
                Next
                Dim valor As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(valor), Nothing, valor)
            End Using
        End Using
    End Function

    ''' <summary>The lines of today's log that the program wrote during this test.</summary>
    Private Function LineasDelLog() As String
        Dim archivo As String = Path.Combine("C:\Torberio-Data", "colas_api_" & DateTime.Now.ToString("yyyyMMdd") & ".txt")
        Using lector As New StreamReader(New FileStream(archivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return String.Join(vbLf, lector.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(l) DateTime.ParseExact(l.Substring(0, 23), "yyyy-MM-dd HH:mm:ss.fff", Nothing) >= inicio))
        End Using
    End Function

    Private Shared Function PuertoLibre() As Integer
        Dim oyente As New TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Return puerto
    End Function

    ''' <summary>
    ''' Starts the API stand-in on a free port with a new data folder (datosApi) and the token it
    ''' accepts; returns its address.
    ''' </summary>
    Private Function IniciarApi(ByVal tokenApi As String) As String
        Dim puerto As Integer = PuertoLibre()
        datosApi = Path.Combine(Path.GetTempPath(), "telvizo-api-" & Guid.NewGuid().ToString("N"))
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ApiCentral.exe") & """ " & puerto & " """ & datosApi & """ " & tokenApi)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim proceso As Process = Process.Start(info)
        procesos.Add(proceso)
        Assert.True(proceso.StandardOutput.ReadLine() IsNot Nothing, "ApiCentral.exe no arrancó")
        Return "http://127.0.0.1:" & puerto
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        TelviZo.Asincrono.My.MySettings.Default("API_URL_VENTAS") = urlVentas
        TelviZo.Asincrono.My.MySettings.Default("API_URL_GUIAS") = urlGuias
        For Each proceso As Process In procesos.Where(Function(p) Not p.HasExited)
            proceso.Kill()
            proceso.WaitForExit(5000)
        Next
        If datosApi IsNot Nothing AndAlso Directory.Exists(datosApi) Then Directory.Delete(datosApi, True)
    End Sub
End Class
