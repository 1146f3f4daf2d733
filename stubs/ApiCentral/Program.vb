' Stand-in for the central API that the point-of-sale window posts its queue rows to
' (Main_Pos_Oline.ProcesarVentasPendientes and ProcesarGuiasPendientes): the endpoints
' .../insert_queue_mq and .../insert_queue_mq_guias, served with HttpListener on 127.0.0.1.
'
'   mono ApiCentral.exe PORT [DATA_FOLDER] [API_TOKEN]
'
' The token comes from appSettings "api_token" unless given on the command line; a request with
' another api_token gets HTTP 401. Each item taken is appended to DATA_FOLDER/queue_mq.jsonl
' (default: the folder "data" beside the program) with its sequence number, endpoint, IDORDER and
' IDHASH; a non-empty IDHASH already recorded gets its first sequence number back. The answer is the JSON
' the program reads: success, mensaje, secuencial.

Module Program

    Private token As String
    Private archivo As String
    Private secuencial As Long
    Private registrados As New Dictionary(Of String, Long)

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("uso: ApiCentral.exe PUERTO [CARPETA_DATOS] [API_TOKEN]")
            Return 2
        End If

        Dim carpeta As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        token = If(args.Length > 2, args(2), ConfigurationManager.AppSettings("api_token"))
        Directory.CreateDirectory(carpeta)
        archivo = Path.Combine(carpeta, "queue_mq.jsonl")

        ' Items recorded by an earlier run keep their sequence numbers.
        If File.Exists(archivo) Then
            For Each linea As String In File.ReadAllLines(archivo)
                If linea.Trim() = "" Then Continue For
                Dim registro As JObject = JObject.Parse(linea)
                secuencial = Math.Max(secuencial, CLng(registro("secuencial")))
                registrados(CStr(registro("IDHASH"))) = CLng(registro("secuencial"))
            Next
        End If

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & CInt(args(0)) & "/")
        listener.Start()
        Console.WriteLine("ApiCentral (stand-in) escuchando en http://127.0.0.1:" & CInt(args(0)) & "/, registro " & archivo)

        Do
            Atender(listener.GetContext())
        Loop
    End Function

    Private Sub Atender(ByVal ctx As HttpListenerContext)
        Try
            Dim endpoint As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
            endpoint = endpoint.Substring(endpoint.LastIndexOf("/"c) + 1)
            If ctx.Request.HttpMethod <> "POST" OrElse (endpoint <> "insert_queue_mq" AndAlso endpoint <> "insert_queue_mq_guias") Then
                Responder(ctx, 404, False, "Ruta no encontrada: " & ctx.Request.Url.AbsolutePath, Nothing)
                Exit Sub
            End If

            Dim cuerpo As String
            Using lector As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                cuerpo = lector.ReadToEnd()
            End Using

            Dim item As JObject
            Try
                item = JObject.Parse(cuerpo)
            Catch ex As JsonException
                Responder(ctx, 400, False, "El cuerpo no es un objeto JSON: " & ex.Message, Nothing)
                Exit Sub
            End Try

            If CStr(item("api_token")) <> token Then
                Responder(ctx, 401, False, "No autorizado: api_token inválido", Nothing)
                Exit Sub
            End If

            If item("txt") Is Nothing OrElse item("txt").Type <> JTokenType.Object Then
                Responder(ctx, 200, False, "txt no es un objeto JSON", Nothing)
                Exit Sub
            End If
            If item("IDORDER") Is Nothing OrElse item("IDORDER").Type <> JTokenType.Integer Then
                Responder(ctx, 200, False, "IDORDER falta o no es un número", Nothing)
                Exit Sub
            End If

            Dim idhash As String = CStr(item("IDHASH"))
            If idhash <> "" AndAlso registrados.ContainsKey(idhash) Then
                Responder(ctx, 200, True, "IDHASH ya registrado", registrados(idhash))
                Exit Sub
            End If

            secuencial += 1
            item.Remove("api_token")
            Dim registro As New JObject From {
                {"secuencial", secuencial},
                {"endpoint", endpoint},
                {"recibido", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")},
                {"IDORDER", item("IDORDER")},
                {"IDHASH", idhash},
                {"item", item}
            }
            File.AppendAllText(archivo, registro.ToString(Formatting.None) & vbLf)
            registrados(idhash) = secuencial
            Responder(ctx, 200, True, "Registrado", secuencial)
        Catch ex As Exception
            Responder(ctx, 500, False, "Error del API: " & ex.Message, Nothing)
        End Try
    End Sub

    Private Sub Responder(ByVal ctx As HttpListenerContext, ByVal estado As Integer, ByVal success As Boolean, ByVal mensaje As String, ByVal numero As Long?)
        Dim respuesta As New JObject From {{"success", success}, {"mensaje", mensaje}, {"secuencial", If(numero.HasValue, New JValue(numero.Value), JValue.CreateNull())}}
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(respuesta.ToString(Formatting.None))
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath & " -> " & estado & " " & mensaje)
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
