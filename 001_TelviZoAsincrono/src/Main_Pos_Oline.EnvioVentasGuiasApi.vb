' Sends pending rows of the QUEUE_MQ table to a central HTTP API, with one pipeline for sales and
' one for guide and entry documents, each started by its own timer tick. A tick starts a
' thread-pool worker that is guarded by an active flag. The worker reads the pending rows, embeds
' each row's txt JSON in a request body, posts it through PostJson and updates the row according
' to the reply. Both pipelines share PostJson, MarcarQueueComoValidada and MarcarQueueConError,
' while each keeps its own active flag and last-activity timestamp; the worker refreshes the
' timestamp and the tick reads it as a watchdog. A failure that EsErrorConexionTemporal or
' EsErrorAutorizacionApi recognises stops the batch, so the remaining rows stay pending for the
' next run.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports Mantenimientos.Win

Partial Public Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    '============================================================
    ' ENVÍO AUTOMÁTICO DE VENTAS QUEUE_MQ HACIA API CENTRAL
    '============================================================

    ' The central API addresses come from the settings (app.config), their defaults the central API.
    Private ReadOnly API_URL_VENTAS As String = My.Settings.API_URL_VENTAS
    ''' <summary>
    ''' Both addresses are instance fields read once when the form is constructed, so a settings
    ''' change made later is not seen by this instance.
    ''' </summary>
    Private ReadOnly API_URL_GUIAS As String = My.Settings.API_URL_GUIAS


    ''' <summary>
    ''' Builds the sales request body from one queue row, posts it and turns every outcome into a
    ''' QueueApiResponse instead of throwing. Invalid txt, an unparseable or empty reply, a
    ''' WebException and any other exception each come back as success = False with a message, which
    ''' is what ProcesarVentasPendientes classifies.
    ''' </summary>
    Private Function EnviarVentaApi(venta As QueueMqPendiente, apiToken As String) As QueueApiResponse

        Try
            ' Setting SecurityProtocol changes the process-wide default, so it also affects every
            ' other request made after this call; PostJson sets it again.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim txtJson As JToken

            Try
                ' The txt column is parsed first so that it is embedded as a nested JSON object
                ' rather than an escaped string. A row whose txt does not parse fails here without
                ' any network call.
                txtJson = JToken.Parse(venta.Txt)
            Catch ex As Exception
                Return New QueueApiResponse With {
                    .success = False,
                    .mensaje = "TXT no es JSON válido: " & ex.Message
                }
            End Try

            Dim requestBody As New JObject()

            ' The key names and casing here are the contract with the sales endpoint; renaming one
            ' changes what the API receives.
            requestBody.Add("api_token", apiToken)
            requestBody.Add("IDMESSAGE", venta.IdMessage)
            requestBody.Add("IDORDER", venta.IdOrder)
            requestBody.Add("fecha", venta.Fecha.ToString("yyyy-MM-dd HH:mm:ss"))
            requestBody.Add("destination", venta.Destination)
            requestBody.Add("txt", txtJson)
            requestBody.Add("idpersona", venta.IdPersona)
            requestBody.Add("MAQUINA", venta.Maquina)
            requestBody.Add("IDHASH", venta.IdHash)

            ' Formatting.None produces a compact single-line body, which is also what gets counted
            ' into ContentLength in PostJson.
            Dim jsonBody As String = requestBody.ToString(Formatting.None)

            ' PostJson throws WebException for connection failures, timeouts and non-success HTTP
            ' statuses, so reaching the next line means a response body was read.
            Dim responseText As String = PostJson(API_URL_VENTAS, jsonBody)

            ' The raw reply is logged before it is deserialized, so a body that later fails to
            ' parse is still kept in the log.
            EscribirLogColasApi(
                "VENTAS",
                "API_RESPUESTA",
                venta.Queue,
                venta.IdOrder.ToString(),
                responseText,
                -1
            )

            Dim respuestaApi As QueueApiResponse = Nothing

            Try
                ' The bare Catch turns a non-JSON reply, such as an HTML error page, into a
                ' failure that carries the raw text as its message.
                respuestaApi = Newtonsoft.Json.JsonConvert.DeserializeObject(Of QueueApiResponse)(responseText)
            Catch
                Return New QueueApiResponse With {
                    .success = False,
                    .mensaje = "Respuesta inválida del API: " & responseText
                }
            End Try

            ' Deserializing a body that is the JSON literal null yields Nothing, which is reported
            ' here rather than returned as a null result.
            If respuestaApi Is Nothing Then
                Return New QueueApiResponse With {
                    .success = False,
                    .mensaje = "Respuesta vacía del API"
                }
            End If

            Return respuestaApi

        Catch ex As WebException

            ' The message text built from the WebException is what the caller later passes to
            ' EsErrorConexionTemporal and EsErrorAutorizacionApi, so its wording decides whether
            ' the batch stops or the row is marked with an error.
            Dim mensaje As String = ObtenerMensajeWebException(ex)

            EscribirLogColasApi(
                "VENTAS",
                "API_WEB_EXCEPTION",
                venta.Queue,
                venta.IdOrder.ToString(),
                mensaje,
                -1
            )

            Return New QueueApiResponse With {
                .success = False,
                .mensaje = mensaje
            }

        Catch ex As Exception

            ' Any non-web exception, for example from logging or serialization, is logged and
            ' reported as a failure prefixed with "Error enviando al API ventas".
            EscribirLogColasApi(
                "VENTAS",
                "API_EXCEPTION",
                venta.Queue,
                venta.IdOrder.ToString(),
                ex.Message,
                -1
            )

            Return New QueueApiResponse With {
                .success = False,
                .mensaje = "Error enviando al API ventas: " & ex.Message
            }

        End Try

    End Function
    ''' <summary>
    ''' Reads at most 50 pending guide and entry rows, oldest fecha first, so a backlog is drained
    ''' in chunks of 50 per worker run. VALIDADO NULL counts as pending through ISNULL.
    ''' </summary>
    Private Function ObtenerGuiasPendientes(connectionString As String) As List(Of QueueMqPendiente)

        Dim lista As New List(Of QueueMqPendiente)

        Using cn As New SqlConnection(connectionString)

            cn.Open()

            ' WITH (NOLOCK) reads without taking shared locks, so rows still being written by
            ' another transaction can be returned. [group] is bracketed because group is a
            ' reserved word.
            Dim sql As String =
            "SELECT TOP 50 " &
            " idqueue, " &
            " queue, " &
            " IDORDER, " &
            " IDECOMMERCE, " &
            " fecha, " &
            " [group], " &
            " tipo, " &
            " txt, " &
            " Maquina, " &
            " IDHASH " &
            " FROM QUEUE_MQ WITH (NOLOCK) " &
            " WHERE ISNULL(VALIDADO, 'NO') = 'NO' " &
            " AND QUEUE IN ('guias_slx','parte_entrada_slx') " &
            " ORDER BY fecha ASC "


            Using cmd As New SqlCommand(sql, cn)

                ' CommandTimeout is in seconds, so this query is given as long as the interval
                ' constant allows before SqlCommand throws.
                cmd.CommandTimeout = INTERVALO_SEGUNDOS

                Using dr As SqlDataReader = cmd.ExecuteReader()

                    While dr.Read()

                        Dim item As New QueueMqPendiente()

                        ' CLng and CDate throw on a DBNull value. A NULL in idqueue, IDORDER,
                        ' IDECOMMERCE or fecha therefore aborts the whole read, and the exception
                        ' reaches the worker's catch.
                        item.IdQueue = CLng(dr("idqueue"))
                        item.Queue = dr("queue").ToString()
                        item.IdOrder = CLng(dr("IDORDER"))
                        item.IdEcomerce = CLng(dr("IDECOMMERCE"))
                        item.Fecha = CDate(dr("fecha"))
                        ' The reader exposes the column as group without brackets. Text columns
                        ' that are NULL become an empty string because DBNull.ToString returns "".
                        item.Group = dr("group").ToString()
                        item.Tipo = dr("tipo").ToString()
                        item.Txt = dr("txt").ToString()
                        ' The query selects Maquina while this reads MAQUINA; SqlDataReader falls
                        ' back to a case-insensitive name match, so both spellings resolve to the
                        ' same column.
                        item.Maquina = dr("MAQUINA").ToString()
                        item.IdHash = dr("IDHASH").ToString()

                        lista.Add(item)

                    End While

                End Using

            End Using

        End Using

        Return lista

    End Function

    ''' <summary>
    ''' Does the same as EnviarVentaApi for guide rows, with its own body layout and endpoint. Every
    ''' outcome is returned as a QueueApiResponse, with failures carrying a message that
    ''' ProcesarGuiasPendientes classifies.
    ''' </summary>
    Private Function EnviarGuiaApi(guia As QueueMqPendiente, apiToken As String) As QueueApiResponse

        Try
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim txtJson As JToken

            Try
                ' Invalid txt returns a failure before any network call, just as it does for
                ' sales.
                txtJson = JToken.Parse(guia.Txt)
            Catch ex As Exception
                Return New QueueApiResponse With {
                .success = False,
                .mensaje = "TXT no es JSON válido: " & ex.Message
            }
            End Try

            Dim requestBody As New JObject()

            requestBody.Add("api_token", apiToken)
            requestBody.Add("queue", guia.Queue)
            ' idqueue, IDECOMMERCE, tipo and estado are sent as constant values, the same for
            ' every guide, and are not taken from the row's columns.
            requestBody.Add("idqueue", 1)
            requestBody.Add("IDORDER", guia.IdOrder)
            requestBody.Add("IDECOMMERCE", 1)
            requestBody.Add("fecha", guia.Fecha.ToString("yyyy-MM-dd HH:mm:ss"))
            requestBody.Add("group", guia.Group)
            requestBody.Add("tipo", 3)
            requestBody.Add("txt", txtJson)
            requestBody.Add("estado", "09")
            requestBody.Add("MAQUINA", guia.Maquina)
            requestBody.Add("IDHASH", guia.IdHash)

            ' The body keys differ from the sales body: queue and group are sent here, while
            ' destination and idpersona are not.
            Dim jsonBody As String = requestBody.ToString(Formatting.None)

            Dim responseText As String = PostJson(API_URL_GUIAS, jsonBody)

            EscribirLogColasApi(
                "GUIAS",
                "API_RESPUESTA",
                guia.Queue,
                guia.IdOrder.ToString(),
                responseText,
                -1
            )

            Dim respuestaApi As QueueApiResponse = Nothing

            Try
                ' A non-JSON reply becomes a failure whose message contains the raw reply text.
                respuestaApi = Newtonsoft.Json.JsonConvert.DeserializeObject(Of QueueApiResponse)(responseText)
            Catch
                Return New QueueApiResponse With {
                .success = False,
                .mensaje = "Respuesta inválida del API GUÍAS: " & responseText
            }
            End Try

            If respuestaApi Is Nothing Then
                Return New QueueApiResponse With {
                .success = False,
                .mensaje = "Respuesta vacía del API GUÍAS"
            }
            End If

            Return respuestaApi

        Catch ex As WebException

            ' This message decides the caller's path: it is checked for connection and 401
            ' patterns before the row is marked with an error.
            Dim mensaje As String = ObtenerMensajeWebException(ex)

            EscribirLogColasApi(
            "GUIAS",
            "API_WEB_EXCEPTION",
            guia.Queue,
            guia.IdOrder.ToString(),
            mensaje,
            -1
        )

            Return New QueueApiResponse With {
            .success = False,
            .mensaje = mensaje
        }

        Catch ex As Exception

            EscribirLogColasApi(
            "GUIAS",
            "API_EXCEPTION",
            guia.Queue,
            guia.IdOrder.ToString(),
            ex.Message,
            -1
        )

            Return New QueueApiResponse With {
            .success = False,
            .mensaje = "Error enviando guía al API: " & ex.Message
        }

        End Try

    End Function
    ''' <summary>
    ''' Runs on a thread-pool thread started by EjecutarEnvioGuiasSegundoPlano. It reads one batch
    ''' and sends the rows one at a time in fecha order. A success marks the row OK. A failure
    ''' classified as connection or 401 ends the whole batch. Any other failure marks the row with
    ''' an error and moves on to the next row.
    ''' </summary>
    Private Sub ProcesarGuiasPendientes()

        Dim conQueue As String = TelviZo.BusinessEntities.General.Conexion("ASINCRONO")

        ' The timestamp is refreshed at each step so that the timer's watchdog sees activity. A
        ' run that stays in one step longer than the allowed minutes has its flag released by the
        ' tick.
        ultimoMovimientoGuias = DateTime.Now

        EscribirLogColasApi(
            "GUIAS",
            "INICIO_ITERACION",
            "",
            "",
            "Buscando guías pendientes en QUEUE_MQ",
            -1
        )

        ' A SQL error here is not caught in this method; it propagates to the worker's catch,
        ' which logs PROCESO_EXCEPTION.
        Dim colaGuias As List(Of QueueMqPendiente) = ObtenerGuiasPendientes(conQueue)

        ' The final argument carries the row count only on TOTAL_PENDIENTES entries; the other log
        ' calls pass -1.
        If colaGuias Is Nothing OrElse colaGuias.Count = 0 Then

            EscribirLogColasApi(
                "GUIAS",
                "TOTAL_PENDIENTES",
                "guias_slx/parte_entrada_slx",
                "",
                "No hay guías pendientes",
                0
            )

            Exit Sub
        End If

        EscribirLogColasApi(
            "GUIAS",
            "TOTAL_PENDIENTES",
            "guias_slx/parte_entrada_slx",
            "",
            "Guías pendientes encontradas para procesar",
            colaGuias.Count
        )

        ' The per-item Try keeps an exception on one row from skipping the rows that follow it,
        ' unless the exception is recognised as a connection error.
        For Each item As QueueMqPendiente In colaGuias

            Try

                ultimoMovimientoGuias = DateTime.Now

                EscribirLogColasApi(
                    "GUIAS",
                    "INICIO_ENVIO_ITEM",
                    item.Queue,
                    item.IdOrder.ToString(),
                    "Inicia envío de guía al API",
                    -1
                )

                Dim retorno As QueueApiResponse = EnviarGuiaApi(item, API_TOKEN)

                ultimoMovimientoGuias = DateTime.Now

                ' Only success = True counts. A reply that lacks success deserializes with it
                ' False and goes down the error path.
                If retorno IsNot Nothing AndAlso retorno.success Then

                    ' The update matches on IDORDER and QUEUE rather than idqueue, so every
                    ' pending row with that pair is marked OK together.
                    MarcarQueueComoValidada(conQueue, item.IdOrder, item.Queue, retorno.secuencial, retorno.mensaje)

                    EscribirLogColasApi(
                        "GUIAS",
                        "ITEM_OK",
                        item.Queue,
                        item.IdOrder.ToString(),
                        "Guía enviada correctamente. Mensaje API: " & retorno.mensaje,
                        -1
                    )

                Else

                    Dim mensajeError As String = ""

                    If retorno IsNot Nothing Then
                        mensajeError = retorno.mensaje
                    Else
                        mensajeError = "Respuesta nula del API"
                    End If

                    ' On a connection error the row is left untouched and the batch ends. The
                    ' remaining rows are retried, together with this one, on a later tick.
                    If EsErrorConexionTemporal(mensajeError) Then

                        EscribirLogColasApi(
                            "GUIAS",
                            "SIN_INTERNET_REINTENTO_PENDIENTE",
                            item.Queue,
                            item.IdOrder.ToString(),
                            "Se perdió conexión. No se marca la guía. Queda VALIDADO='NO' para reintentar. " & mensajeError,
                            -1
                        )

                        ' Exit Sub leaves through the worker's Finally, which clears the active
                        ' flag, so the next tick can start a new run.
                        Exit Sub
                    End If

                    ' A 401 also stops the batch, because with a rejected token every later row
                    ' would fail the same way.
                    If EsErrorAutorizacionApi(mensajeError) Then
                        EscribirLogColasApi(
                        "GUIAS",
                        "API_401_NO_AUTORIZADO",
                        item.Queue,
                        item.IdOrder.ToString(),
                        "El API respondió 401. No es falta de internet. Revisar token/autorización. " & mensajeError,
                        -1
                    )

                        Exit Sub
                    End If

                    ' This runs only for failures that are neither connection nor 401 errors, such
                    ' as invalid txt or an API rejection. The loop then continues with the next
                    ' row.
                    MarcarQueueConError(conQueue, item.IdOrder, item.Queue, mensajeError)

                    EscribirLogColasApi(
                        "GUIAS",
                        "ITEM_ERROR",
                        item.Queue,
                        item.IdOrder.ToString(),
                        mensajeError,
                        -1
                    )

                End If

            Catch ex As Exception

                ' The exception path also refreshes the timestamp so the watchdog does not count
                ' it as idle time.
                ultimoMovimientoGuias = DateTime.Now

                Dim mensajeError As String = ex.Message

                ' An exception, for example from the database update, that is recognised as a
                ' connection error also ends the batch without touching the row.
                If EsErrorConexionTemporal(mensajeError) Then

                    EscribirLogColasApi(
                        "GUIAS",
                        "SIN_INTERNET_EXCEPTION_REINTENTO",
                        item.Queue,
                        item.IdOrder.ToString(),
                        "Excepción de conexión. Se reintentará luego. " & mensajeError,
                        -1
                    )

                    Exit Sub
                End If


                ' Other exceptions are only logged; the row is not updated and the loop moves on.
                EscribirLogColasApi(
                "GUIAS",
                "ITEM_EXCEPTION",
                item.Queue,
                item.IdOrder.ToString(),
                mensajeError,
                -1
            )

            End Try

        Next

        EscribirLogColasApi(
            "GUIAS",
            "FIN_ITERACION",
            "guias_slx/parte_entrada_slx",
            "",
            "Finalizó iteración de guías",
            -1
        )

    End Sub

    ''' <summary>
    ''' Starts a new guide run unless one is already active. An active run is left alone while it
    ''' has shown activity within MAX_MINUTOS_SIN_MOVIMIENTO minutes; otherwise its flag is released
    ''' and a new run starts on this same tick.
    ''' </summary>
    Private Sub TimerEnvioGuias_Tick(sender As Object, e As EventArgs) Handles TimerEnvioGuias.Tick

        If procesoEnvioGuiasActivo Then

            Dim minutosSinMovimiento As Double = 0

            ' Nothing for a DateTime means DateTime.MinValue. An unset timestamp therefore counts
            ' as zero idle minutes instead of a huge span.
            If ultimoMovimientoGuias <> Nothing Then
                minutosSinMovimiento = (DateTime.Now - ultimoMovimientoGuias).TotalMinutes
            End If

            ' For example, if the last activity was at 10:00 and the tick fires at 10:07, the idle
            ' time is 7.00 minutes and is compared with the limit.
            If minutosSinMovimiento >= MAX_MINUTOS_SIN_MOVIMIENTO Then

                EscribirLogColasApi(
            "GUIAS",
            "WATCHDOG_LIBERA_PROCESO",
            "",
            "",
            "Proceso guías activo sin movimiento por " & minutosSinMovimiento.ToString("0.00") & " minutos. Se libera bandera para reintentar.",
            -1
        )

                ' Releasing the flag does not stop the earlier worker. If that worker resumes, its
                ' Finally clears the flag again when it ends.
                procesoEnvioGuiasActivo = False
                ultimoMovimientoGuias = Nothing

            Else
                EscribirLogColasApi(
                "GUIAS",
                "TIMER_OMITIDO_PROCESO_ACTIVO",
                "",
                "",
                "Proceso guías aún activo. Minutos sin movimiento: " & minutosSinMovimiento.ToString("0.00"),
                -1
            )

                Exit Sub
            End If

        End If

        ' The fall-through covers both a flag that was never set and one just released by the
        ' watchdog.
        EjecutarEnvioGuiasSegundoPlano(True)

    End Sub

    ''' <summary>
    ''' Sets the active flag and queues ProcesarGuiasPendientes on a thread-pool thread, so the
    ''' caller returns at once and the HTTP and SQL work runs off the calling thread.
    ''' </summary>
    Private Sub EjecutarEnvioGuiasSegundoPlano(Optional reiniciarTimer As Boolean = True)

        If procesoEnvioGuiasActivo Then
            EscribirLogColasApi(
                "GUIAS",
                "PROCESO_OMITIDO",
                "",
                "",
                "Ya existe una ejecución de guías activa",
                -1
            )

            ' BeginInvoke is attempted only when the form's window handle exists, because
            ' Control.BeginInvoke throws without one.
            If reiniciarTimer AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(Sub()

                               End Sub)
            End If

            Exit Sub
        End If

        ' The flag is set before the work is queued, so a tick that arrives before the worker
        ' starts already sees a run in progress.
        procesoEnvioGuiasActivo = True

        EscribirLogColasApi(
            "GUIAS",
            "INICIO_HILO",
            "",
            "",
            "Inicia proceso de envío de guías a central",
            -1
        )

        ' The worker must catch everything: an exception that escapes a thread-pool work item
        ' terminates the process.
        ThreadPool.QueueUserWorkItem(Sub()

                                         Try

                                             ProcesarGuiasPendientes()

                                         Catch ex As Exception

                                             EscribirLogColasApi(
                                                 "GUIAS",
                                                 "PROCESO_EXCEPTION",
                                                 "",
                                                 "",
                                                 ex.Message,
                                                 -1
                                             )

                                         Finally

                                             ' Clearing the flag in Finally releases it after
                                             ' success, early exit or an exception alike, so later
                                             ' ticks can run again.
                                             procesoEnvioGuiasActivo = False

                                             EscribirLogColasApi(
                                                 "GUIAS",
                                                 "FIN_HILO",
                                                 "",
                                                 "",
                                                 "Finalizó proceso de envío de guías",
                                                 -1
                                             )

                                             ' This runs on the pool thread, and BeginInvoke is
                                             ' what hands work to the form's own thread; the
                                             ' handle check avoids a throw once the form is gone.
                                             If reiniciarTimer AndAlso Me.IsHandleCreated Then
                                                 Me.BeginInvoke(Sub()

                                                                End Sub)
                                             End If

                                         End Try

                                     End Sub)

    End Sub

    ''' <summary>
    ''' Marks every still-pending row that has the given IDORDER and QUEUE as OK and stamps
    ''' fechaproceso with the server's current time.
    ''' </summary>
    Private Sub MarcarQueueComoValidada(connectionString As String, idOrder As Long, queue As String, secuencialApi As Long?, mensajeApi As String)

        Using cn As New SqlConnection(connectionString)

            cn.Open()

            ' The pending filter makes a repeated call harmless: rows already marked OK are not
            ' updated again.
            Dim sql As String =
            " UPDATE QUEUE_MQ " &
            " SET " &
            " VALIDADO = 'OK', " &
            " fechaproceso = GETDATE() " &
            " WHERE IDORDER = @IDORDER " &
            " AND QUEUE = @QUEUE " &
            " AND ISNULL(VALIDADO, 'NO') = 'NO' "

            Using cmd As New SqlCommand(sql, cn)

                cmd.Parameters.AddWithValue("@IDORDER", idOrder)
                cmd.Parameters.AddWithValue("@QUEUE", queue)

                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

    Private Sub MarcarQueueConError(connectionString As String, idOrder As Long, queue As String, mensajeError As String)

        Using cn As New SqlConnection(connectionString)

            cn.Open()

            ' The ISNULL filter touches only rows that are still pending, so a row with the same
            ' IDORDER and QUEUE that is already marked 'OK' stays validated and is not sent again.
            Dim sql As String =
            " UPDATE QUEUE_MQ " &
            " SET " &
            " VALIDADO = 'NO', " &
            " fechaproceso = GETDATE() " &
            " WHERE IDORDER = @IDORDER " &
            " AND QUEUE = @QUEUE " &
            " AND ISNULL(VALIDADO, 'NO') = 'NO' "

            Using cmd As New SqlCommand(sql, cn)

                cmd.Parameters.AddWithValue("@IDORDER", idOrder)
                cmd.Parameters.AddWithValue("@QUEUE", queue)

                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub
    ''' <summary>
    ''' Posts a JSON string and returns the response body as text. Any failure, including HTTP error
    ''' statuses, is thrown as a WebException for the callers to handle.
    ''' </summary>
    Private Function PostJson(url As String, jsonBody As String) As String

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Without Expect100Continue the body is sent immediately instead of waiting for a 100
        ' Continue reply from the server.
        ServicePointManager.Expect100Continue = False
        ' DefaultConnectionLimit applies to ServicePoints created after it is set, and it affects
        ' the whole process.
        ServicePointManager.DefaultConnectionLimit = 100

        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json"
        ' Timeout (20 s) covers GetRequestStream and GetResponse; ReadWriteTimeout (20 s) covers
        ' writing the body and reading the reply.
        request.Timeout = 20000
        request.ReadWriteTimeout = 20000
        ' With KeepAlive off, each call opens a fresh connection and closes it afterwards, so a
        ' dropped connection is not reused on the next row.
        request.KeepAlive = False
        ' A Nothing proxy bypasses any system-configured proxy and connects directly.
        request.Proxy = Nothing
        request.UserAgent = "Torberio-Asincrono-Colas"

        ' The body is encoded as UTF-8 to match the charset declared in ContentType.
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonBody)

        ' ContentLength must be the byte count, not the character count: {"a":"ñ"} is 9 characters
        ' but 10 bytes, because ñ takes two bytes.
        request.ContentLength = byteArray.Length

        Using dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        ' GetResponse throws WebException for 4xx and 5xx statuses, so only a success status
        ' reaches the reader.
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using

        End Using

    End Function
    ''' <summary>
    ''' Works like TimerEnvioGuias_Tick but uses the sales flag and timestamp, which are independent
    ''' of the guide ones, so both pipelines can run at the same time.
    ''' </summary>
    Private Sub TimerEnvioVentas_Tick(sender As Object, e As EventArgs) Handles TimerEnvioVentas.Tick

        If procesoEnvioVentasActivo Then

            Dim minutosSinMovimiento As Double = 0

            ' An unset timestamp counts as zero idle minutes, so a run in that state is not
            ' released on this tick.
            If ultimoMovimientoVentas <> Nothing Then
                minutosSinMovimiento = (DateTime.Now - ultimoMovimientoVentas).TotalMinutes
            End If

            If minutosSinMovimiento >= MAX_MINUTOS_SIN_MOVIMIENTO Then
                EscribirLogColasApi(
                    "VENTAS",
                    "WATCHDOG_LIBERA_PROCESO",
                    "",
                    "",
                    "Proceso ventas activo sin movimiento por " & minutosSinMovimiento.ToString("0.00") & " minutos. Se libera bandera para reintentar.",
                    -1
                )

                procesoEnvioVentasActivo = False
                ultimoMovimientoVentas = Nothing
            Else
                EscribirLogColasApi(
                    "VENTAS",
                    "TIMER_OMITIDO_PROCESO_ACTIVO",
                    "",
                    "",
                    "Proceso ventas aún activo. Minutos sin movimiento: " & minutosSinMovimiento.ToString("0.00"),
                    -1
                )

                Exit Sub
            End If

        End If

        EjecutarEnvioVentasSegundoPlano(True)

    End Sub
    ''' <summary>
    ''' Works like EjecutarEnvioGuiasSegundoPlano for sales. The flag is checked and set on the
    ''' calling thread, and then ProcesarVentasPendientes is queued on the thread pool.
    ''' </summary>
    Private Sub EjecutarEnvioVentasSegundoPlano(Optional reiniciarTimer As Boolean = True)

        If procesoEnvioVentasActivo Then

            EscribirLogColasApi(
                "VENTAS",
                "PROCESO_OMITIDO",
                "",
                "",
                "Ya existe una ejecución de ventas activa",
                -1
            )

            If reiniciarTimer AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(Sub()

                               End Sub)
            End If

            Exit Sub
        End If

        ' Setting the flag before queueing makes ticks that arrive while the work item is starting
        ' skip instead of launching a second run.
        procesoEnvioVentasActivo = True

        EscribirLogColasApi(
            "VENTAS",
            "INICIO_HILO",
            "",
            "",
            "Inicia proceso de envío de ventas a central",
            -1
        )

        ' Exceptions from ProcesarVentasPendientes, such as a failed pending-sales query, are
        ' caught here so they cannot terminate the process.
        ThreadPool.QueueUserWorkItem(Sub()

                                         Try

                                             ProcesarVentasPendientes()

                                         Catch ex As Exception

                                             EscribirLogColasApi(
                                                 "VENTAS",
                                                 "PROCESO_EXCEPTION",
                                                 "",
                                                 "",
                                                 ex.Message,
                                                 -1
                                             )

                                         Finally

                                             ' Finally clears the flag on every exit path of the
                                             ' run, including the early Exit Sub on a connection
                                             ' or 401 error.
                                             procesoEnvioVentasActivo = False

                                             EscribirLogColasApi(
                                                 "VENTAS",
                                                 "FIN_HILO",
                                                 "",
                                                 "",
                                                 "Finalizó proceso de envío de ventas",
                                                 -1
                                             )

                                             If reiniciarTimer AndAlso Me.IsHandleCreated Then
                                                 Me.BeginInvoke(Sub()

                                                                End Sub)
                                             End If

                                         End Try

                                     End Sub)

    End Sub
    ''' <summary>
    ''' Sends pending sales in the order ObtenerVentasPendientes returns them. It uses the same
    ''' rules as the guide run: OK on success, stop the batch on a connection or 401 error, and
    ''' otherwise mark the row with an error and continue.
    ''' </summary>
    Private Sub ProcesarVentasPendientes()

        Dim conQueue As String = TelviZo.BusinessEntities.General.Conexion("ASINCRONO")

        ultimoMovimientoVentas = DateTime.Now

        EscribirLogColasApi(
            "VENTAS",
            "INICIO_ITERACION",
            "",
            "",
            "Buscando ventas pendientes en QUEUE_MQ",
            -1
        )

        ' Pending sales are read in one call; a failure here propagates to the worker's catch.
        Dim colaVentas As List(Of QueueMqPendiente) = ObtenerVentasPendientes(conQueue)

        If colaVentas Is Nothing OrElse colaVentas.Count = 0 Then

            EscribirLogColasApi(
                "VENTAS",
                "TOTAL_PENDIENTES",
                "venta_asincrona_slx",
                "",
                "No hay ventas pendientes",
                0
            )

            Exit Sub
        End If

        EscribirLogColasApi(
            "VENTAS",
            "TOTAL_PENDIENTES",
            "venta_asincrona_slx",
            "",
            "Ventas pendientes encontradas para procesar",
            colaVentas.Count
        )

        ' Each row has its own Try, so an ordinary exception on one sale does not skip the rest of
        ' the batch.
        For Each ventaQueue As QueueMqPendiente In colaVentas

            Try

                ultimoMovimientoVentas = DateTime.Now

                EscribirLogColasApi(
                    "VENTAS",
                    "INICIO_ENVIO_ITEM",
                    ventaQueue.Queue,
                    ventaQueue.IdOrder.ToString(),
                    "Inicia envío de venta al API",
                    -1
                )

                Dim retorno As QueueApiResponse = EnviarVentaApi(ventaQueue, API_TOKEN)

                ultimoMovimientoVentas = DateTime.Now

                ' A row is marked OK only when the API reports success = True.
                If retorno IsNot Nothing AndAlso retorno.success Then

                    MarcarQueueComoValidada(conQueue, ventaQueue.IdOrder, ventaQueue.Queue, retorno.secuencial, retorno.mensaje)

                    EscribirLogColasApi(
                        "VENTAS",
                        "ITEM_OK",
                        ventaQueue.Queue,
                        ventaQueue.IdOrder.ToString(),
                        "Venta enviada correctamente. Mensaje API: " & retorno.mensaje,
                        -1
                    )

                Else

                    Dim mensajeError As String = ""

                    If retorno IsNot Nothing Then
                        mensajeError = retorno.mensaje
                    Else
                        mensajeError = "Respuesta nula del API"
                    End If

                    ' On a connection failure the sale is left pending and the batch stops; the
                    ' next tick starts again from the oldest pending rows.
                    If EsErrorConexionTemporal(mensajeError) Then

                        EscribirLogColasApi(
                            "VENTAS",
                            "SIN_INTERNET_REINTENTO_PENDIENTE",
                            ventaQueue.Queue,
                            ventaQueue.IdOrder.ToString(),
                            "Se perdió conexión. No se marca la venta. Queda VALIDADO='NO' para reintentar. " & mensajeError,
                            -1
                        )

                        Exit Sub
                    End If

                    ' A 401 stops the batch without touching the row, since the remaining sales
                    ' would be rejected the same way.
                    If EsErrorAutorizacionApi(mensajeError) Then
                        EscribirLogColasApi(
                        "VENTAS",
                        "API_401_NO_AUTORIZADO",
                        ventaQueue.Queue,
                        ventaQueue.IdOrder.ToString(),
                        "El API respondió 401. No es falta de internet. Revisar token/autorización. " & mensajeError,
                        -1
                    )

                        Exit Sub
                    End If

                    ' Other API failures run the error update and continue with the next sale.
                    MarcarQueueConError(conQueue, ventaQueue.IdOrder, ventaQueue.Queue, mensajeError)

                    EscribirLogColasApi(
                        "VENTAS",
                        "ITEM_ERROR",
                        ventaQueue.Queue,
                        ventaQueue.IdOrder.ToString(),
                        mensajeError,
                        -1
                    )

                End If

            Catch ex As Exception

                ' The timestamp is refreshed on the exception path so that a run which keeps
                ' failing quickly is not treated as stalled by the watchdog.
                ultimoMovimientoVentas = DateTime.Now


                Dim mensajeError As String = ex.Message

                ' Only exceptions recognised as connection errors end the batch; any other
                ' exception is logged and the loop continues.
                If EsErrorConexionTemporal(mensajeError) Then

                    EscribirLogColasApi(
                        "VENTAS",
                        "SIN_INTERNET_EXCEPTION_REINTENTO",
                        ventaQueue.Queue,
                        ventaQueue.IdOrder.ToString(),
                        "Excepción de conexión. Se reintentará luego. " & mensajeError,
                        -1
                    )

                    Exit Sub
                End If

                EscribirLogColasApi(
                    "VENTAS",
                    "ITEM_EXCEPTION",
                    ventaQueue.Queue,
                    ventaQueue.IdOrder.ToString(),
                    mensajeError,
                    -1
                )

            End Try

        Next

        ' This entry is written only when the loop finishes without an early exit, so a missing
        ' FIN_ITERACION alongside FIN_HILO marks a batch that was cut short.
        EscribirLogColasApi(
            "VENTAS",
            "FIN_ITERACION",
            "venta_asincrona_slx",
            "",
            "Finalizó iteración de ventas",
            -1
        )

    End Sub

End Class
