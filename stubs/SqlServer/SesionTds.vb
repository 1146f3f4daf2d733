' Stand-in for SQL Server: one client connection speaking TDS 7.4 as System.Data.SqlClient does:
' PRELOGIN (no encryption offered), LOGIN7, SQL batches, RPC (sp_executesql and procedures by
' name), bulk loads (SqlBulkCopy), transaction manager requests (begin, commit, rollback, save)
' and attention.
Imports System.Net.Sockets

Friend Class SesionTds
    Private ReadOnly cliente As TcpClient
    Private flujo As NetworkStream
    Private tamanoPaquete As Integer = 4096
    Private sesion As SesionSql
    Private descriptor As Long
    Private Shared contadorTransacciones As Long

    Public Sub New(cliente As TcpClient)
        Me.cliente = cliente
    End Sub

    Public Sub Atender()
        Try
            cliente.NoDelay = True
            flujo = cliente.GetStream()
            Do
                Dim tipo As Byte, estado As Byte
                Dim datos As Byte() = LeerMensaje(tipo, estado)
                If datos Is Nothing Then Exit Do
                ' the session is held while it works: a write of another session may make its
                ' open transaction step aside, on its connection (SesionSql.EscribirAlLado)
                SyncLock If(CObj(sesion), Me)
                    ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN: a pooled connection is reused.
                    If (estado And &H18) <> 0 AndAlso sesion IsNot Nothing Then
                        If sesion.Reiniciar((estado And &H10) <> 0) Then descriptor = 0
                    End If
                    Select Case tipo
                        Case &H12 : Prelogin()
                        Case &H10 : Login(datos)
                        Case &H1 : Lote(datos)
                        Case &H3 : Rpc(datos)
                        Case &H7 : Carga(datos)
                        Case &HE : Transaccion(datos)
                        Case &H6 : Atencion()
                        Case Else
                            Dim w As New EscritorTds()
                            w.ErrorToken(50000, 20, "Tipo de paquete TDS no soportado: " & tipo)
                            w.Done(&HFD, 2, 0, 0)
                            Enviar(w)
                    End Select
                End SyncLock
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer (stand-in): " & ex.ToString())
        Finally
            If sesion IsNot Nothing Then
                SyncLock sesion
                    sesion.Cerrar()
                End SyncLock
            End If
            cliente.Close()
        End Try
    End Sub

    Private Function LeerExacto(buffer As Byte(), cantidad As Integer) As Boolean
        Dim leidos As Integer = 0
        While leidos < cantidad
            Dim n As Integer = flujo.Read(buffer, leidos, cantidad - leidos)
            If n <= 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>Reads the packets of one message up to end-of-message; Nothing when the client is gone.</summary>
    Private Function LeerMensaje(ByRef tipo As Byte, ByRef estadoInicial As Byte) As Byte()
        Dim cuerpo As New MemoryStream()
        Dim cabecera(7) As Byte
        Dim primero As Boolean = True
        Do
            If Not LeerExacto(cabecera, 8) Then Return Nothing
            Dim largo As Integer = (CInt(cabecera(2)) << 8) Or cabecera(3)
            Dim datos(largo - 9) As Byte
            If largo > 8 AndAlso Not LeerExacto(datos, largo - 8) Then Return Nothing
            If primero Then
                tipo = cabecera(0)
                estadoInicial = cabecera(1)
                primero = False
            End If
            cuerpo.Write(datos, 0, Math.Max(0, largo - 8))
            If (cabecera(1) And 1) <> 0 Then Exit Do
        Loop
        Return cuerpo.ToArray()
    End Function

    Private Sub Enviar(w As EscritorTds, Optional tipo As Byte = 4)
        Dim datos As Byte() = w.Bytes()
        Dim porPaquete As Integer = tamanoPaquete - 8
        Dim pos As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim n As Integer = Math.Min(porPaquete, datos.Length - pos)
            Dim ultimo As Boolean = pos + n >= datos.Length
            Dim paquete(n + 7) As Byte
            paquete(0) = tipo
            paquete(1) = If(ultimo, CByte(1), CByte(0))
            paquete(2) = CByte(((n + 8) >> 8) And &HFF)
            paquete(3) = CByte((n + 8) And &HFF)
            paquete(6) = CByte(numero And &HFF)
            Buffer.BlockCopy(datos, pos, paquete, 8, n)
            flujo.Write(paquete, 0, paquete.Length)
            pos += n
            numero += 1
            If ultimo Then Exit Do
        Loop
        flujo.Flush()
    End Sub

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (2 = not supported, so no TLS), INSTOPT, THREADID, MARS.
        Dim w As New EscritorTds()
        Dim opciones As Integer() = {0, 1, 2, 3, 4}
        Dim largos As Integer() = {6, 1, 1, 4, 1}
        Dim desplazamiento As Integer = opciones.Length * 5 + 1
        For i As Integer = 0 To opciones.Length - 1
            w.B(CByte(opciones(i)))
            w.B(CByte(desplazamiento >> 8)) : w.B(CByte(desplazamiento And &HFF))
            w.B(0) : w.B(CByte(largos(i)))
            desplazamiento += largos(i)
        Next
        w.B(&HFF)
        w.Raw(New Byte() {11, 0, 8, &H34, 0, 0})
        w.B(2)
        w.B(0)
        w.Raw(New Byte() {0, 0, 0, 0})
        w.B(0)
        Enviar(w)
    End Sub

    Private Shared Function Texto(datos As Byte(), desplazamiento As Integer, caracteres As Integer) As String
        If caracteres <= 0 Then Return ""
        Return Encoding.Unicode.GetString(datos, desplazamiento, caracteres * 2)
    End Function

    Private Sub Login(datos As Byte())
        ' LOGIN7 is read only for its packet size and database name. The user name and password
        ' are never checked, so any login succeeds once the database opens, unlike SQL Server,
        ' which fails a login whose credentials it does not accept.
        Dim tamano As Integer = BitConverter.ToInt32(datos, 8)
        Dim baseDatos As String = Texto(datos, BitConverter.ToUInt16(datos, 68), BitConverter.ToUInt16(datos, 70))
        Dim w As New EscritorTds()
        Try
            If baseDatos = "" Then baseDatos = "master"
            sesion = New SesionSql(baseDatos)
        Catch ex As Exception
            w.ErrorToken(4060, 11, "Cannot open database """ & baseDatos & """ requested by the login. The login failed. " & ex.Message)
            w.Done(&HFD, 2, 0, 0)
            Enviar(w)
            Return
        End Try
        If tamano >= 512 AndAlso tamano <= 32767 Then tamanoPaquete = tamano
        w.EnvCambio(1, baseDatos, "master")
        w.EnvCambioBinario(7, New Byte() {&H9, &H4, &HD0, &H0, &H34}, New Byte() {})
        w.EnvCambio(2, "us_english", "")
        w.LoginAck()
        w.EnvCambio(4, tamanoPaquete.ToString(), tamanoPaquete.ToString())
        w.Done(&HFD, 0, 0, 0)
        Enviar(w)
    End Sub

    Private Shared Function SaltarCabeceras(datos As Byte()) As Integer
        ' ALL_HEADERS: its first DWORD is its whole length.
        If datos.Length < 4 Then Return 0
        Return BitConverter.ToInt32(datos, 0)
    End Function

    Private Sub Lote(datos As Byte())
        Dim inicio As Integer = SaltarCabeceras(datos)
        Dim sql As String = Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio)
        Dim resultados As New List(Of Resultado)
        Dim falla As ErrorSql = Nothing
        Try
            sesion.EjecutarLote(sql, Nothing, resultados)
        Catch ex As ErrorSql
            falla = ex
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer (stand-in): " & ex.ToString())
            falla = New ErrorSql(50000, ex.Message)
        End Try
        Dim w As New EscritorTds()
        EscribirResultados(w, resultados, &HFD, falla IsNot Nothing)
        If falla IsNot Nothing Then
            w.ErrorToken(falla.Numero, falla.Clase, falla.Message)
            w.Done(&HFD, 2, 0, 0)
        ElseIf resultados.Count = 0 Then
            w.Done(&HFD, 0, 0, 0)
        End If
        Enviar(w)
    End Sub

    Private Sub EscribirResultados(w As EscritorTds, resultados As List(Of Resultado), tokenDone As Byte, sigueAlgo As Boolean)
        For i As Integer = 0 To resultados.Count - 1
            Dim r As Resultado = resultados(i)
            Dim estado As Integer = 0
            If i < resultados.Count - 1 OrElse sigueAlgo Then estado = estado Or 1
            If r.Conteo >= 0 Then estado = estado Or &H10
            If r.Columnas IsNot Nothing Then
                w.ColMetadata(r.Columnas)
                For Each fila In r.Filas
                    w.B(&HD1)
                    For c As Integer = 0 To r.Columnas.Count - 1
                        w.Valor(r.Columnas(c).Tipo, fila(c))
                    Next
                Next
            End If
            w.Done(tokenDone, estado, r.Comando, Math.Max(0, r.Conteo))
        Next
    End Sub

    Private Sub Rpc(datos As Byte())
        Dim w As New EscritorTds()
        Dim resultados As New List(Of Resultado)
        Dim falla As ErrorSql = Nothing
        Dim lector As New LectorRpc(datos, SaltarCabeceras(datos))
        Dim llamada As LlamadaRpc = Nothing
        Try
            llamada = lector.Leer()
            sesion.EjecutarRpc(llamada, resultados)
        Catch ex As ErrorSql
            falla = ex
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer (stand-in): " & ex.ToString())
            falla = New ErrorSql(50000, ex.Message)
        End Try
        EscribirResultados(w, resultados, &HFF, True)
        If falla IsNot Nothing Then
            w.ErrorToken(falla.Numero, falla.Clase, falla.Message)
            w.Done(&HFE, 2, 0, 0)
        Else
            w.ReturnStatus(0)
            Dim ordinal As Integer = 0
            For Each p In llamada.Parametros
                If p.Salida Then w.ReturnValue(ordinal, p.Nombre, p.Tipo, p.Tipo.Convertir(p.Valor))
                ordinal += 1
            Next
            w.Done(&HFE, 0, 0, 0)
        End If
        Enviar(w)
    End Sub

    ''' <summary>The rows of SqlBulkCopy, after its INSERT BULK.</summary>
    Private Sub Carga(datos As Byte())
        Dim w As New EscritorTds()
        Try
            Dim filas As New List(Of Object())
            Dim columnas As List(Of String) = New LectorRpc(datos, 0).LeerCarga(filas)
            w.Done(&HFD, &H10, &HC3, sesion.CargarFilas(columnas, filas))
        Catch ex As ErrorSql
            w.ErrorToken(ex.Numero, ex.Clase, ex.Message)
            w.Done(&HFD, 2, 0, 0)
        End Try
        Enviar(w)
    End Sub

    Private Sub Transaccion(datos As Byte())
        Dim pos As Integer = SaltarCabeceras(datos)
        Dim solicitud As Integer = BitConverter.ToUInt16(datos, pos)
        Dim w As New EscritorTds()
        Try
            Select Case solicitud
                Case 5 ' TM_BEGIN_XACT
                    sesion.IniciarTransaccion()
                    descriptor = Threading.Interlocked.Increment(contadorTransacciones)
                    w.EnvCambioBinario(8, BitConverter.GetBytes(descriptor), New Byte() {})
                Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    Dim nombreLargo As Integer = datos(pos + 2)
                    Dim nombre As String = Texto(datos, pos + 3, nombreLargo)
                    Dim banderas As Integer = If(pos + 3 + nombreLargo * 2 < datos.Length, datos(pos + 3 + nombreLargo * 2), 0)
                    If solicitud = 7 Then
                        sesion.ConfirmarTransaccion()
                        w.EnvCambioBinario(9, New Byte() {}, BitConverter.GetBytes(descriptor))
                    ElseIf nombre <> "" AndAlso sesion.RevertirAPunto(nombre) Then
                        ' rollback to a save point keeps the transaction
                    Else
                        sesion.RevertirTransaccion()
                        w.EnvCambioBinario(10, New Byte() {}, BitConverter.GetBytes(descriptor))
                    End If
                    If (banderas And 1) <> 0 Then
                        sesion.IniciarTransaccion()
                        descriptor = Threading.Interlocked.Increment(contadorTransacciones)
                        w.EnvCambioBinario(8, BitConverter.GetBytes(descriptor), New Byte() {})
                    End If
                Case 9 ' TM_SAVE_XACT
                    sesion.PuntoGuardado(Texto(datos, pos + 3, datos(pos + 2)))
                Case Else
                    ' Requests other than begin, commit, rollback and save, such as enlisting in a
                    ' distributed transaction, fail here with error 8522, while SQL Server can
                    ' take part in distributed transactions.
                    Throw New ErrorSql(8522, "Distributed transactions are not supported by this server.")
            End Select
            w.Done(&HFD, 0, 0, 0)
        Catch ex As ErrorSql
            w.ErrorToken(ex.Numero, ex.Clase, ex.Message)
            w.Done(&HFD, 2, 0, 0)
        End Try
        Enviar(w)
    End Sub

    Private Sub Atencion()
        Dim w As New EscritorTds()
        ' Attention is answered at once with a DONE carrying the attention bit, and nothing is
        ' cancelled, because each message is read and fully answered before the next one. SQL
        ' Server instead stops the request that is still running when the attention arrives.
        w.Done(&HFD, &H20, 0, 0)
        Enviar(w)
    End Sub
End Class
