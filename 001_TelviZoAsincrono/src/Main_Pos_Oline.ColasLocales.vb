' Starts the local sales queues on a background thread and provides the logging and HTTP
' diagnostic helpers used by the queue and API processes. EjecutarColasLocalesSegundoPlano sets
' the procesoColasLocalesActivo flag and hands IniciarColasLocales to the thread pool.
' IniciarColasLocales builds a ColasVentasLocal from connection, prefix and machine values plus
' two callbacks, then starts it. Failures are written by EscribirLogColasApi as one pipe-delimited
' line in a daily text file, with every field cleaned by LimpiarTextoLog.
' ObtenerMensajeWebException turns a WebException into text that EsErrorConexionTemporal and
' EsErrorAutorizacionApi classify by substring.
Imports System.Net
Imports System.Threading
Imports System.Web.Script.Serialization
Imports DevExpress.XtraEditors.Controls
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities.VentaModel
Imports System.IO
Imports DevExpress.XtraBars.Ribbon
Imports Mantenimientos.Win

Partial Public Class Main_Pos_Oline
    Inherits RibbonForm

    Private Sub IniciarColasLocales()
        ' The two lambdas are passed as delegates, so the service calls back into BLAsincrono and
        ' GetJsonObj for each transaction id or entity instead of receiving the data up front.
        servicioColasLocal = New ColasVentasLocal(
            General.Conexion("ASINCRONO"),
            General.PrefijoColas,
            Definiciones.Maquina(),
            Function(idTransaccion) BLAsincrono.ListarVentasLocalesDetalladas(idTransaccion),
            Function(be) GetJsonObj(be))

        ' Iniciar runs on the calling thread, which is a pool thread when reached through
        ' EjecutarColasLocalesSegundoPlano, so the active flag stays set until it returns.
        servicioColasLocal.Iniciar()
    End Sub

    Private Sub EjecutarColasLocalesSegundoPlano()
        ' Skips the call while an earlier run is still in progress; the flag is cleared only in
        ' the Finally block below.
        If procesoColasLocalesActivo Then Return

        procesoColasLocalesActivo = True

        ' The work runs on a thread pool thread so the form's UI thread is not blocked, and
        ' exceptions are caught inside because an unhandled exception on a pool thread ends the
        ' process.
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    IniciarColasLocales()
                Catch ex As Exception
                    Console.WriteLine("Error generando colas locales: " & ex.Message)
                    EscribirLogColasApi("COLAS_LOCALES", "ERROR_GENERANDO_COLAS_LOCALES", detalle:=ex.ToString())
                Finally
                    ' Reset in Finally, so a failed run still lets the next call start a new one.
                    procesoColasLocalesActivo = False
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' A total of -1 means "not given": only values of 0 or more are written, otherwise the TOTAL
    ''' field is left empty.
    ''' </summary>
    Private Sub EscribirLogColasApi(proceso As String, evento As String, Optional cola As String = "", Optional idOrder As String = "", Optional detalle As String = "", Optional total As Integer = -1)
        Try
            Dim ruta As String = RUTA_LOG_COLAS_API

            If Not Directory.Exists(ruta) Then
                Directory.CreateDirectory(ruta)
            End If

            ' The file name uses the local date in yyyyMMdd form, so a new log file begins each
            ' day.
            Dim archivoLog As String = Path.Combine(ruta, "colas_api_" & DateTime.Now.ToString("yyyyMMdd") & ".txt")
            Dim totalTexto As String = ""
            If total >= 0 Then totalTexto = total.ToString()
            Dim linea As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") &
                                  " | PROCESO=" & LimpiarTextoLog(proceso) &
                                  " | EVENTO=" & LimpiarTextoLog(evento) &
                                  " | COLA=" & LimpiarTextoLog(cola) &
                                  " | IDORDER=" & LimpiarTextoLog(idOrder) &
                                  " | TOTAL=" & LimpiarTextoLog(totalTexto) &
                                  " | DETALLE=" & LimpiarTextoLog(detalle)

            ' Calls come from pool threads and the UI thread; the lock serializes appends so lines
            ' do not interleave or collide on file access.
            SyncLock _lockLogColasApi
                File.AppendAllText(archivoLog, linea & Environment.NewLine, System.Text.Encoding.UTF8)
            End SyncLock

        Catch ex As Exception
            ' The inner Try ensures that a logging failure never raises an exception to the
            ' caller.
            Try
                Console.WriteLine("No se pudo escribir log en C:\Torberio-Data: " & ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Keeps each field on one line and free of the "|" separator, so each entry stays parseable.
    ''' For example, "a|b" followed by CR LF and "c" becomes "a/b  c".
    ''' </summary>
    Private Function LimpiarTextoLog(texto As String) As String
        If texto Is Nothing Then Return ""

        texto = texto.Replace(vbCr, " ") _
                     .Replace(vbLf, " ") _
                     .Replace("|", "/") _
                     .Replace(vbTab, " ")

        ' Caps the field at 800 characters plus "...", which is at most 803 characters before the
        ' final Trim.
        If texto.Length > 800 Then
            texto = texto.Substring(0, 800) & "..."
        End If

        Return texto.Trim()
    End Function

    Private Function ProbarConexionApi(url As String, proceso As String) As Boolean
        Try
            ' This setting is process-wide, so it applies to every later request made in the
            ' process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            ' HEAD retrieves only the status line and headers, and each phase gets a 10-second
            ' timeout.
            request.Method = "HEAD"
            request.Timeout = 10000
            request.ReadWriteTimeout = 10000
            request.Accept = "application/json"

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                EscribirLogColasApi(proceso, "API_CONEXION_OK", detalle:="HTTP " & CInt(response.StatusCode).ToString() & " - " & response.StatusDescription)
                Return True
            End Using

        Catch ex As WebException
            ' Any HTTP error response, such as 401 or 500, still proves the server is reachable,
            ' so it returns True; only a failure with no response returns False.
            If ex.Response IsNot Nothing Then
                Try
                    Using response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                        EscribirLogColasApi(proceso, "API_RESPONDE_CON_ERROR_HTTP", detalle:="HTTP " & CInt(response.StatusCode).ToString() & " - " & response.StatusDescription)
                        Return True
                    End Using
                Catch
                End Try
            End If

            EscribirLogColasApi(proceso, "API_SIN_CONEXION", detalle:=ex.Message)
            Return False

        Catch ex As Exception
            EscribirLogColasApi(proceso, "API_ERROR_PROBANDO_CONEXION", detalle:=ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Matches lowercase substrings, so it recognises both the "SIN_CONEXION_TEMPORAL" prefix built
    ''' by ObtenerMensajeWebException and English or Spanish framework messages. For example, "The
    ''' operation has timed out" matches "timed out".
    ''' </summary>
    Private Function EsErrorConexionTemporal(mensaje As String) As Boolean
        If mensaje Is Nothing Then Return False

        Dim textoError As String = mensaje.ToLower()

        Return textoError.Contains("sin_conexion_temporal") _
            OrElse textoError.Contains("timeout") _
            OrElse textoError.Contains("timed out") _
            OrElse textoError.Contains("se excedió el tiempo") _
            OrElse textoError.Contains("se agoto el tiempo") _
            OrElse textoError.Contains("no se puede resolver") _
            OrElse textoError.Contains("the remote name could not be resolved") _
            OrElse textoError.Contains("name resolution failure") _
            OrElse textoError.Contains("connectfailure") _
            OrElse textoError.Contains("connectionclosed") _
            OrElse textoError.Contains("connection closed") _
            OrElse textoError.Contains("unable to connect") _
            OrElse textoError.Contains("no such host") _
            OrElse textoError.Contains("host desconocido") _
            OrElse textoError.Contains("falló la conexión") _
            OrElse textoError.Contains("conexión subyacente") _
            OrElse textoError.Contains("connection was closed")
    End Function

    Private Function EsErrorAutorizacionApi(mensaje As String) As Boolean
        If mensaje Is Nothing Then Return False

        Dim textoError As String = mensaje.ToLower()

        ' "http 401" matches the text ObtenerMensajeWebException produces, for example "HTTP 401
        ' Unauthorized | ...".
        Return textoError.Contains("http 401") _
            OrElse textoError.Contains("unauthorized") _
            OrElse textoError.Contains("no autorizado")
    End Function

    Private Function ObtenerMensajeWebException(ex As WebException) As String
        Dim mensaje As String = ""

        Try

            ' When the server responded, its body is returned together with the status. The status
            ' categories below apply only when there is no response or the body cannot be read.
            If ex.Response IsNot Nothing Then
                Using response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    Using reader As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                        mensaje = reader.ReadToEnd()
                        Return "HTTP " & CInt(response.StatusCode).ToString() & " " & response.StatusDescription & " | " & mensaje
                    End Using
                End Using
            End If

        Catch
        End Try

        ' These transport failures get the SIN_CONEXION_TEMPORAL prefix that
        ' EsErrorConexionTemporal looks for; every other status is reported as ERROR_HTTP.
        Select Case ex.Status
            Case WebExceptionStatus.Timeout,
                 WebExceptionStatus.NameResolutionFailure,
                 WebExceptionStatus.ConnectFailure,
                 WebExceptionStatus.ReceiveFailure,
                 WebExceptionStatus.ConnectionClosed,
                 WebExceptionStatus.SendFailure

                Return "SIN_CONEXION_TEMPORAL: " & ex.Status.ToString() & " | " & ex.Message
        End Select

        Return "ERROR_HTTP: " & ex.Status.ToString() & " | " & ex.Message
    End Function

End Class
