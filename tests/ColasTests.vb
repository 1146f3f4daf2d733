Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports RabbitMQ.Client
Imports TelviZo.Asincrono
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' Job 4: the queue routines of the launcher (Main_Inicio) and their copies in the point-of-sale
''' window, against the SQL Server stand-in, the local SQL Server Compact store (stubs/SqlServerCe)
''' and the RabbitMQ server of this machine.
''' </summary>
<Collection("Programa")>
Public Class ColasTests
    Implements IDisposable

    Private ReadOnly prefijo As String = "_prueba" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly rutaIni As String = General.RutaIni
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "telvizo-colas-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly numero As Integer = New Random(Guid.NewGuid().GetHashCode()).Next(100000, 999999)

    Public Sub New()
        SqlServerStandIn.Iniciar()
        Directory.CreateDirectory(carpeta)
        ConfigurationManager.AppSettings.Set("prefijo_colas", prefijo)
    End Sub

    ' ColasAsincronas publishes each sale not yet queued to its exchange, records it as pending
    ' and flags the sale; ReenvioColasAsincronas publishes the pending record again as it is.
    <Fact>
    Public Sub ColasAsincronasPublicaYMarcaLaVentaYReenvioLaRepite()
        Dim cn As String = General.Conexion("ASINCRONO")
        Ejecutar(cn, "INSERT INTO CABECERA_DOCUMENTO (idempresa,fecha_documento,codigo_documento,numero_serie,numero_documento,idsucursal,identidad,idpersona,codigo_estado,FLAG_GENERACION_COLAS) " &
                     "VALUES (1,GETDATE(),'03',7,@numero,1,'12345678',0,'01','NO')", numero)
        Dim cola As String = "venta_asincrona_slx" & prefijo
        Dim inicio As New Main_Inicio

        inicio.ColasAsincronas()

        Dim publicado As List(Of String) = Mensajes(cola, True)
        Dim mensaje As String = publicado.Single(Function(m) New JavaScriptSerializer().Deserialize(Of DocumentoVentaAsincrono_BE)(m).Numero_Documento = numero)
        Assert.Equal(1, Ejecutar(cn, "SELECT COUNT(*) FROM QUEUE_MQ WHERE [queue]=@cola AND validado='NO' AND txt=@txt", numero, "@cola", cola, "@txt", mensaje))
        Assert.Equal("OK", Ejecutar(cn, "SELECT FLAG_GENERACION_COLAS FROM CABECERA_DOCUMENTO WHERE numero_documento=@numero", numero))

        inicio.ColasAsincronas()
        inicio.ReenvioColasAsincronas()

        Assert.Equal(publicado, Mensajes(cola, True))
    End Sub

    ' The published sale carries its generic-print flag (FLAG_GENERICO), not the migrated flag.
    <Fact>
    Public Sub ColasAsincronasPublicaElFlagDeImpresionGenericaDeLaVenta()
        Dim cn As String = General.Conexion("ASINCRONO")
        Ejecutar(cn, "INSERT INTO CABECERA_DOCUMENTO (idempresa,fecha_documento,codigo_documento,numero_serie,numero_documento,idsucursal,identidad,idpersona,codigo_estado,FLAG_GENERACION_COLAS,FLAG_GENERICO,FLAG_MIGRADO) " &
                     "VALUES (1,GETDATE(),'03',7,@numero,1,'12345678',0,'01','NO','S','N')", numero)

        Call New Main_Inicio().ColasAsincronas()

        Dim venta As DocumentoVentaAsincrono_BE = Mensajes("venta_asincrona_slx" & prefijo, True).Select(Function(m) New JavaScriptSerializer().Deserialize(Of DocumentoVentaAsincrono_BE)(m)).Single(Function(v) v.Numero_Documento = numero)
        Assert.Equal("S N", venta.Flag_Imprime_Generico & " " & venta.Flag_Migrado)
    End Sub

    ' EnviarColasValidacion asks, for each pending record, that its sale be validated, and records
    ' the request as done.
    <Fact>
    Public Sub EnviarColasValidacionPideValidarCadaVentaPendiente()
        Dim cn As String = General.Conexion("ASINCRONO")
        Dim venta As New DocumentoVentaAsincrono_BE With {.Codigo_Documento = "03", .Numero_Serie = 7, .Numero_Documento = numero, .idSucursal = 4}
        Ejecutar(cn, "INSERT INTO QUEUE_MQ ([queue],IDORDER,fecha,[group],txt,validado) VALUES ('venta_asincrona_slx',@numero,GETDATE(),'1',@txt,'NO')",
                 numero, "@txt", New JavaScriptSerializer().Serialize(venta))
        Dim cola As String = "valida_doc_vta_up_slx" & prefijo

        Call New Main_Inicio().EnviarColasValidacion()

        Dim pedido As VALIDA_DOC_VTA_UPBE = Mensajes(cola, False).Select(Function(m) New JavaScriptSerializer().Deserialize(Of VALIDA_DOC_VTA_UPBE)(m)).Single(Function(m) m.IDORDER = numero)
        Assert.Equal("03 7 " & numero & " 4 N N", String.Join(" ", pedido.CODIGO_DOCUMENTO, pedido.NUMERO_SERIE, pedido.NUMERO_DOCUMENTO, pedido.IDSUCURSAL, pedido.FLAG_QUEUE, pedido.FLAG_VALIDA))
        Assert.Equal("OK", Ejecutar(cn, "SELECT validado FROM QUEUE_MQ WHERE [queue]=@cola AND IDORDER=@numero", numero, "@cola", cola))
    End Sub

    ' ValidarColas: a message of the local store that the central queue holds is marked OK there;
    ' one it lacks is sent to its queue again and recorded in the central queue, so that the next
    ' check (the point-of-sale window's copy) marks it OK.
    <Fact>
    Public Sub ValidarColasMarcaLoRecibidoYReenviaLoQueFalta()
        AppDomain.CurrentDomain.SetData("DataDirectory", carpeta)
        Dim cola As String = "transferencias" & prefijo
        Local("INSERT INTO QUEUE_MQ ([queue],IDORDER,fecha,[group],txt,validado) VALUES (@cola,@idorder,@fecha,'2',@txt,'NO')", cola, numero, "{""recibido"":1}")
        Local("INSERT INTO QUEUE_MQ ([queue],IDORDER,fecha,[group],txt,validado) VALUES (@cola,@idorder,@fecha,'2',@txt,'NO')", cola, numero + 1, "{""falta"":1}")
        Ejecutar(General.ConexionMQ, "INSERT INTO QUEUE_MQ ([queue],IDORDER,[group],txt,validado) VALUES (@cola,@numero,'2','{}','OK')", numero, "@cola", cola)

        Call New Main_Inicio().ValidarColas()

        Assert.Equal({"OK", "NO"}, {Local("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@idorder", cola, numero), Local("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@idorder", cola, numero + 1)})
        Assert.Equal({"{""falta"":1}"}, Mensajes(cola, False))
        Assert.Equal("{""falta"":1}", Ejecutar(General.ConexionMQ, "SELECT txt FROM QUEUE_MQ WHERE [queue]=@cola AND IDORDER=@numero AND [group]='2'", numero + 1, "@cola", cola))

        Call New Main_Pos_Oline().ValidarColas()

        Assert.Equal("OK", Local("SELECT validado FROM QUEUE_MQ WHERE IDORDER=@idorder", cola, numero + 1))
        Assert.Empty(Mensajes(cola, False))
    End Sub

    ' LeerColas waits while the RabbitMQ session is in the future; otherwise it starts Timer1 with
    ' the INI's seconds, and each tick (worker, LeerColas, RecibeColasValidar) reads them again.
    <Fact>
    Public Sub Timer1LeeLasColasCadaTantosSegundosDelIni()
        Dim sesion As Date = General.Session_RabbitMQ
        Using inicio As New Main_Inicio
            Try
                General.RutaIni = Ini("TIEMPO_VENTA_DESCARGA=1")
                General.Session_RabbitMQ = Now.AddHours(1)
                inicio.LeerColas()
                Assert.False(inicio.Timer1.Enabled)

                General.Session_RabbitMQ = Nothing
                inicio.LeerColas()
                Assert.True(inicio.Timer1.Enabled)
                Assert.Equal(1000, inicio.Timer1.Interval)

                File.WriteAllText(General.RutaIni, "[Configuracion]" & vbLf & "TIEMPO_VENTA_DESCARGA=2")
                Dim limite As DateTime = DateTime.Now.AddSeconds(10)
                While inicio.Timer1.Interval <> 2000 AndAlso DateTime.Now < limite
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                End While
                Assert.Equal(2000, inicio.Timer1.Interval)
            Finally
                inicio.Timer1.Stop()
                General.Session_RabbitMQ = sesion
            End Try
        End Using
    End Sub

    ' ValidarConexion (both windows) is True only while the central database answers.
    <Fact>
    Public Sub ValidarConexionDiceSiLaCentralResponde()
        Dim central As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("CENTRAL")
        Dim cadena As String = central.ConnectionString
        Dim inicio As New Main_Inicio
        Dim pos As New Main_Pos_Oline
        Assert.True(inicio.ValidarConexion())
        Assert.True(pos.ValidarConexion())
        Try
            central.ConnectionString = New SqlConnectionStringBuilder(cadena) With {.DataSource = "127.0.0.1," & PuertoLibre(), .ConnectTimeout = 3}.ConnectionString
            Assert.False(inicio.ValidarConexion())
            Assert.False(pos.ValidarConexion())
        Finally
            central.ConnectionString = cadena
        End Try
    End Sub

    ' ValidarRefreshData (both windows): with BOTONES_PRODUCCION=DESACTIVAR it asks to open the
    ' Refresh Data program unless a process of that name runs; otherwise it says nothing.
    <Fact>
    Public Sub ValidarRefreshDataAvisaSiRefreshDataNoCorre()
        Dim ventanas As Object() = {New Main_Inicio, New Main_Pos_Oline}
        For Each ventana As Object In ventanas
            General.RutaIni = Ini("BOTONES_PRODUCCION=DESACTIVAR")
            Assert.Equal("APLICACION CERRADA", Avisos(Sub() ventana.ValidarRefreshData()).Single())

            General.RutaIni = Ini("BOTONES_PRODUCCION=ACTIVAR")
            Assert.Empty(Avisos(Sub() ventana.ValidarRefreshData()))
        Next

        General.RutaIni = Ini("BOTONES_PRODUCCION=DESACTIVAR")
        Dim programa As String = Path.Combine(carpeta, "Refresh_Data")
        File.Copy("/bin/sleep", programa)
        Using refresh As Process = Process.Start(New ProcessStartInfo(programa, "30") With {.UseShellExecute = False})
            Try
                For Each ventana As Object In ventanas
                    Assert.Empty(Avisos(Sub() ventana.ValidarRefreshData()))
                Next
            Finally
                refresh.Kill()
            End Try
        End Using
    End Sub

    ' GetJson turns a table into an array of objects by column; GetJsonObj and GetJsonBE carry a
    ' sale to JSON and back, across both windows' copies.
    <Fact>
    Public Sub GetJsonSerializaTablasYVentas()
        Dim inicio As New Main_Inicio
        Dim pos As New Main_Pos_Oline
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("txt", GetType(String))
        tabla.Rows.Add(1, "a")
        Dim venta As New DocumentoVentaAsincrono_BE With {.Codigo_Documento = "03", .Numero_Serie = 7, .Numero_Documento = numero}

        Assert.Equal("[{""id"":1,""txt"":""a""}]", inicio.GetJson(tabla))
        Assert.Equal("[{""id"":1,""txt"":""a""}]", pos.GetJson(tabla))
        Assert.Equal(numero, pos.GetJsonBE(inicio.GetJsonObj(venta)).Numero_Documento)
        Assert.Equal("03", inicio.GetJsonBE(pos.GetJsonObj(venta)).Codigo_Documento)
    End Sub

    ''' <summary>The titles of the message boxes that the action shows (each is closed at once).</summary>
    Private Shared Function Avisos(ByVal accion As Action) As List(Of String)
        Dim titulos As New List(Of String)
        Using reloj As New Timer With {.Interval = 100}
            AddHandler reloj.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                           titulos.Add(f.Text)
                                           f.Close()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return titulos
    End Function

    Private Function Ini(ByVal linea As String) As String
        Dim archivo As String = Path.Combine(carpeta, "TelviZo.ini")
        File.WriteAllText(archivo, "[Configuracion]" & vbLf & linea)
        Return archivo
    End Function

    ''' <summary>
    ''' Every message waiting in the queue, taken off the server; the queue (and with exchange, the
    ''' exchange of its name) is deleted afterwards.
    ''' </summary>
    Private Shared Function Mensajes(ByVal cola As String, ByVal exchange As Boolean) As List(Of String)
        Dim lista As New List(Of String)
        Using conexion As IConnection = New ConnectionFactory().CreateConnection()
            Using canal As IModel = conexion.CreateModel()
                Try
                    Do
                        Dim mensaje As BasicGetResult = canal.BasicGet(cola, True)
                        If mensaje Is Nothing Then Exit Do
                        lista.Add(Encoding.UTF8.GetString(mensaje.Body.ToArray()))
                    Loop
                    canal.QueueDelete(cola)
                    If exchange Then canal.ExchangeDelete(cola)
                Catch ex As RabbitMQ.Client.Exceptions.OperationInterruptedException
                End Try
            End Using
        End Using
        Return lista
    End Function

    Private Shared Function Ejecutar(ByVal cn As String, ByVal sql As String, ByVal numero As Integer, ParamArray parametros As Object()) As Object
        Using conexion As New SqlConnection(cn)
            conexion.Open()
            Using cmd As New SqlCommand(sql, conexion)
                cmd.Parameters.AddWithValue("@numero", numero)
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>One statement on the local SQL Server Compact store the program reads (a query gives its first value).</summary>
    Private Shared Function Local(ByVal sql As String, ByVal cola As String, ByVal idorder As Integer, Optional ByVal txt As String = Nothing) As Object
        Dim conexion As New SqlCeConnection With {.ConnectionString = General.ConexionMQSQLCompact}
        conexion.Open()
        Dim adaptador As New SqlCeDataAdapter(sql, conexion)
        Dim cmd As SqlCeCommand = adaptador.SelectCommand
        cmd.Parameters.AddWithValue("@cola", cola)
        cmd.Parameters.AddWithValue("@idorder", idorder)
        cmd.Parameters.AddWithValue("@fecha", Now)
        cmd.Parameters.AddWithValue("@txt", If(txt, ""))
        If Not sql.StartsWith("SELECT") Then Return cmd.ExecuteNonQuery()
        Dim tabla As New DataTable
        adaptador.Fill(tabla)
        Return tabla.Rows(0)(0)
    End Function

    Private Shared Function PuertoLibre() As Integer
        Dim oyente As New TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Return puerto
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ConfigurationManager.AppSettings.Set("prefijo_colas", "")
        General.RutaIni = rutaIni
        AppDomain.CurrentDomain.SetData("DataDirectory", Nothing)
        Directory.Delete(carpeta, True)
    End Sub
End Class
