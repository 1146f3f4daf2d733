' Builds the start menu of modules the current user may open and holds the queue routines that
' move sales and transfer documents through RabbitMQ. On load, Inicio filters the module table and
' binds it to the grid; a double-click runs Aceptar, which opens the chosen screen and closes this
' form. The queue helpers read pending rows from local stores, then verify, resend or publish them
' as JSON, using the late-bound sender classes in the RabbitMQ namespace. Once Timer1 runs, each
' tick starts BackgroundWorker1, whose work calls LeerColas, and that re-arms the timer on the UI
' thread unless the RabbitMQ session time is still in the future.
Imports TelviZo.BusinessLogic
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports TelviZo.BusinessEntities.DocumentoVentaAsincrono_BE
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports RabbitMQ

Public Class Main_Inicio

    ''' <summary>
    ''' Module rows returned by General_BL.Lista_CB_Modulos, pruned by Inicio and then bound to
    ''' GridControl1.
    ''' </summary>
    Dim TB As New DataTable
    ''' <summary>
    ''' Declared Int16, so Aceptar converts the focused cell value to a 16-bit integer before
    ''' comparing it with the eModulo values.
    ''' </summary>
    Dim IDModulo As Int16
    ''' <summary>
    ''' Sent as text with every validation and resend message, and set into
    ''' VALIDA_DOC_VTA_UPBE.COD_MARCA.
    ''' </summary>
    Private codigo_marca_sucursal As Integer
    ''' <summary>
    ''' Replaced on every ValidarColas call by the rows TraerDataSqlCompact returns; the "validado"
    ''' column is written in place on those rows.
    ''' </summary>
    Dim TbArchivos As New DataTable
    Dim TbImages As New DataTable
    ''' <summary>
    ''' Replaced on every EnviarColasValidacion call by the pending rows read from SQL Express.
    ''' </summary>
    Dim TbValidar As New DataTable
    Dim TBRecibirColas As New DataTable
    ''' <summary>
    ''' Overwritten once per header row in ColasAsincronas with the full detail of that transaction.
    ''' </summary>
    Dim BEAsincrono As New DocumentoVentaAsincrono_BE
    Dim BLAsincrono As New DocumentoVentaAsincrono_BL
    ''' <summary>
    ''' INI reader used for the BOTONES_PRODUCCION and TIEMPO_VENTA_DESCARGA settings, both under
    ''' the Configuracion section of General.RutaIni.
    ''' </summary>
    Dim mINI As New cIniArray
    Dim MQRecibirCola As Object = New RabbitMQ.DescargarColaValidarTda

    ''' <summary>
    ''' The module grid is filled here, so it is already populated when the form first appears.
    ''' </summary>
    Private Sub Inicio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Inicio()
    End Sub


    ''' <summary>
    ''' End stops the whole process, not only this form, so no other open form survives.
    ''' </summary>
    Private Sub cmdSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSalir.Click
        End
    End Sub

    ''' <summary>
    ''' The login form is shown first, so closing this form leaves a window on screen.
    ''' </summary>
    Private Sub cmdCambio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCambio.Click
        Login_p.Show()
        Me.Close()
    End Sub


    Private Sub LayoutView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LayoutView1.DoubleClick
        Aceptar()
    End Sub


    Public Sub Inicio()
        Try

            TB = General_BL.Lista_CB_Modulos()

            ' Select matches idmodulo as text; only the first match is handled. Delete only marks
            ' the row, and the AcceptChanges call after the last module removes it.
            Dim dr20 As DataRow() = TB.Select("idmodulo='20'")
            If dr20.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.SeguridadHH) Then
                    dr20(0).Item("foto") = My.Resources.seguridad
                Else
                    dr20(0).Delete()
                End If
            End If

            ' Modules 21, 23, 24, 25 and 27 are removed for every user, with no access check.
            Dim dr21 As DataRow() = TB.Select("idmodulo='21'")
            If dr21.Length > 0 Then
                dr21(0).Delete()
            End If

            Dim dr22 As DataRow() = TB.Select("idmodulo='22'")
            If dr22.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Compras) Then
                    dr22(0).Item("foto") = My.Resources.compras
                Else
                    dr22(0).Delete()
                End If
            End If
            Dim dr23 As DataRow() = TB.Select("idmodulo='23'")
            If dr23.Length > 0 Then
                dr23(0).Delete()
            End If

            Dim dr24 As DataRow() = TB.Select("idmodulo='24'")
            If dr24.Length > 0 Then
                dr24(0).Delete()
            End If

            Dim dr25 As DataRow() = TB.Select("idmodulo='25'")
            If dr25.Length > 0 Then
                dr25(0).Delete()
            End If

            Dim dr26 As DataRow() = TB.Select("idmodulo='26'")
            If dr26.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Ventas) Then
                    dr26(0).Item("foto") = My.Resources.comercial
                Else
                    dr26(0).Delete()
                End If
            End If

            Dim dr27 As DataRow() = TB.Select("idmodulo='27'")
            If dr27.Length > 0 Then
                dr27(0).Delete()
            End If

            Dim dr28 As DataRow() = TB.Select("idmodulo='28'")
            If dr28.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Inventarios) Then
                    dr28(0).Item("foto") = My.Resources.inventarios
                Else
                    dr28(0).Delete()
                End If
            End If


            Dim dr29 As DataRow() = TB.Select("idmodulo='29'")
            If dr29.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Distribucion) Then
                    dr29(0).Item("foto") = My.Resources.distribucion
                Else
                    dr29(0).Delete()
                End If
            End If

            Dim dr30 As DataRow() = TB.Select("idmodulo='30'")
            If dr30.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Compras30) Then
                    dr30(0).Item("foto") = My.Resources.compras
                Else
                    dr30(0).Delete()
                End If
            End If
            Dim dr31 As DataRow() = TB.Select("idmodulo='31'")
            If dr31.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Compras31) Then
                    dr31(0).Item("foto") = My.Resources.logistica
                Else
                    dr31(0).Delete()
                End If
            End If
            'Gerencial
            Dim dr5000 As DataRow() = TB.Select("idmodulo='5000'")
            If dr5000.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Gerencial) Then
                    dr5000(0).Item("foto") = My.Resources.gerencial
                Else
                    dr5000(0).Delete()
                End If
            End If

            'Logistica
            Dim dr5001 As DataRow() = TB.Select("idmodulo='5001'")
            If dr5001.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Logistica) Then
                    dr5001(0).Item("foto") = My.Resources.flota
                Else
                    dr5001(0).Delete()
                End If
            End If

            'Produccion
            Dim dr5002 As DataRow() = TB.Select("idmodulo='5002'")
            If dr5002.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Produccion) Then
                    dr5002(0).Item("foto") = My.Resources.produccion
                Else
                    dr5002(0).Delete()
                End If
            End If

            'Presupuesto
            Dim dr5003 As DataRow() = TB.Select("idmodulo='5003'")
            If dr5003.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Presupuesto) Then
                    dr5003(0).Item("foto") = My.Resources.chart128
                Else
                    dr5003(0).Delete()
                End If
            End If

            'Obras
            Dim dr5004 As DataRow() = TB.Select("idmodulo='5004'")
            If dr5004.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Obras) Then
                    dr5004(0).Item("foto") = My.Resources.obras
                Else
                    dr5004(0).Delete()
                End If
            End If

            Dim dr5005 As DataRow() = TB.Select("idmodulo='5005'")
            If dr5005.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Distribuciones) Then
                    dr5005(0).Item("foto") = My.Resources.distribucion
                Else
                    dr5005(0).Delete()
                End If
            End If

            'Finanzas
            Dim dr5006 As DataRow() = TB.Select("idmodulo='5006'")
            If dr5006.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.Finanzas) Then
                    dr5006(0).Item("foto") = My.Resources.finanzas
                Else
                    dr5006(0).Delete()
                End If
            End If

            'Call
            Dim dr5007 As DataRow() = TB.Select("idmodulo='5007'")
            If dr5007.Length > 0 Then
                If UsuarioBL.EsAccesibleModulo(General.eModulo.CallCenter) Then
                    dr5007(0).Item("foto") = My.Resources.Logo_HD
                Else
                    dr5007(0).Delete()
                End If
            End If
            ' Commits every Delete above so the marked rows leave the table before it is bound;
            ' rows for ids not named above stay without a new image.
            TB.AcceptChanges()
            GridControl1.DataSource = TB

            labUsuario.Text = ConfigurationManager.AppSettings("usuario")

            ' Row handles start at zero, so this focuses the second card in the view.
            LayoutView1.FocusedRowHandle = 1


        Catch ex As Exception
            ' Any failure while loading the list is shown as an alert carrying the exception
            ' message; the form stays open.
            AlertControl1.Show(Me, "Error", "Comuniquese con el Departamento de Soporte Tecnico del Sistema", ex.Message, My.Resources.problema)
        End Try
    End Sub

    Public Sub Aceptar()
        Try
            ' If the focused cell cannot be converted to Int16, the catch below shows the alert
            ' and the form is not closed.
            IDModulo = LayoutView1.GetFocusedRowCellValue("idmodulo")
            Select Case IDModulo
                Case General.eModulo.SeguridadHH
                    ' Only SeguridadHH and Compras30 open a screen; every other module listed here
                    ' falls through with an empty case, yet the form still closes below.
                    Main_Administrador.Show()
                Case General.eModulo.AsistenciaHH
                Case General.eModulo.Compras
                Case General.eModulo.ControlHH
                Case General.eModulo.ConsolaHH
                Case General.eModulo.RegistroHH
                Case General.eModulo.Ventas
                Case General.eModulo.ReportesHH
                Case General.eModulo.Inventarios
                Case General.eModulo.Distribucion
                Case General.eModulo.Compras30
                    Main_Pos_Oline.Show()
                Case General.eModulo.Compras31
                Case General.eModulo.Gerencial
                Case General.eModulo.Logistica
                Case General.eModulo.Produccion
                Case General.eModulo.Presupuesto
                Case General.eModulo.Obras
                Case General.eModulo.Distribuciones
                Case General.eModulo.Finanzas
                Case General.eModulo.CallCenter

            End Select
            Me.Close()
        Catch ex As Exception
            AlertControl1.Show(Me, "Error", "Comuniquese con el Departamento de Soporte Tecnico del Sistema", ex.Message, My.Resources.problema)
        End Try
    End Sub

    Private Sub Inicio_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    End Sub

    Public Sub LeerColasSegundoPlano()
        ' RunWorkerAsync throws InvalidOperationException on a busy worker, so a tick that arrives
        ' while LeerColas is still running is simply skipped.
        If BackgroundWorker1.IsBusy Then
        Else
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    Public Sub ValidarRefreshData()
        ' The empty default means a missing key behaves like any value other than "DESACTIVAR" and
        ' skips the check.
        Dim EstadoPendienteBotonRefresh As String = mINI.IniGet(General.RutaIni, "Configuracion", "BOTONES_PRODUCCION", "")
        If EstadoPendienteBotonRefresh = "DESACTIVAR" Then

            ' The check passes when at least one process named Refresh_Data exists; otherwise the
            ' message box, shown with DefaultDesktopOnly so it appears on the active desktop, asks
            ' the user to open that program.
            Dim aProcesos As Process() = System.Diagnostics.Process.GetProcessesByName("Refresh_Data")
            If aProcesos.Length > 0 Then
            Else
                System.Windows.Forms.MessageBox.Show("ABRIR LA APLICACION REFRESH DATA DEL ESCRITORIO...!!", "APLICACION CERRADA", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            End If

        End If
    End Sub

    Public Sub ValidarColas()
        TbArchivos.Clear()
        ' The "NO" argument is passed straight through to TraerDataSqlCompact and selects which
        ' local rows come back.
        TbArchivos = Reposiciones_BL.TraerDataSqlCompact("NO")

        ' First pass marks each row by asking VerificarCola about the key queue-IDORDER-group; for
        ' example queue "ventas", IDORDER 15 and group 2 give "ventas-15-2". Any answer other than
        ' "OK" counts as NO.
        For Each dr As DataRow In TbArchivos.Rows
            If Reposiciones_BL.VerificarCola(dr("queue") & "-" & dr("IDORDER") & "-" & dr("group")) = "OK" Then
                dr("validado") = "OK"
            Else
                dr("validado") = "NO"
            End If
        Next

        ' Declared as Object, so its methods are resolved at run time.
        Dim MQReenviar As Object = New RabbitMQ.EnviarColaMQ

        ' Second pass acts on the marks: NO rows are sent again with the label "IDORDER,group",
        ' while OK rows are updated in the SQL Compact store through ActualizaSqlCompact.
        For Each dr As DataRow In TbArchivos.Rows

            If dr("validado") = "NO" Then
                MQReenviar.sendQueueReenvioTransferencias(dr("queue"), dr("txt"), dr("IDORDER") & "," & dr("group"), General.ConexionMQ, Definiciones.Maquina)
            ElseIf dr("validado") = "OK" Then
                Reposiciones_BL.ActualizaSqlCompact(dr("queue"), dr("IDORDER"), dr("group"))
            End If

        Next
    End Sub

    Public Function GetJsonBE(ByVal json As String) As DocumentoVentaAsincrono_BE
        Dim jsSerializer As New JavaScriptSerializer()
        ' Raises the limit to 500,000,000 characters; JavaScriptSerializer defaults to 2,097,152,
        ' which larger documents can exceed. The same limit is set in GetJsonObj and GetJson.
        jsSerializer.MaxJsonLength = 500000000
        Return jsSerializer.Deserialize(Of DocumentoVentaAsincrono_BE)(json)
    End Function

    Public Function GetJsonObj(ByVal BE As Object) As String
        Dim jsSerializer As New JavaScriptSerializer()
        jsSerializer.MaxJsonLength = 500000000
        Return jsSerializer.Serialize(BE)
    End Function

    Public Function GetJson(ByVal dt As DataTable) As String
        Dim jsSerializer As New JavaScriptSerializer()
        jsSerializer.MaxJsonLength = 500000000
        ' Each row becomes a dictionary of column name to cell value, so a table with columns id
        ' and name holding the row (1, "a") serializes as [{"id":1,"name":"a"}].
        Return jsSerializer.Serialize(dt.Rows _
                      .Cast(Of DataRow)() _
                      .Select(Function(dr) dr.Table.Columns _
                                .Cast(Of DataColumn)() _
                                .ToDictionary(Function(col) col.ColumnName,
                                              Function(col) dr(col))))
    End Function

    Public Sub ReenvioColasAsincronas()
        Dim MQReenviar As Object = New RabbitMQ.EnviarColaMQ
        Dim MQAsincrono As Object = New RabbitMQ.EnviarColaExchange
        ' Missing queues are listed for the current General.PrefijoColas; each is republished with
        ' its stored queue name and text plus the brand code.
        Dim tbColasfaltantes As DataTable = BLAsincrono.ListarColasFaltante(General.PrefijoColas)

        For Each dr As DataRow In tbColasfaltantes.Rows
            MQAsincrono.sendQueueReenviov2(dr("queue"), dr("txt"), codigo_marca_sucursal.ToString)
        Next

    End Sub

    Public Sub ColasAsincronas()
        Try
            Dim MQAsincrono As Object = New RabbitMQ.EnviarColaExchange
            ' Each header row names one IDTRANSACCION whose full document is loaded and published
            ' in turn.
            Dim dt As DataTable = BLAsincrono.ListarVentasCabecera()
            Dim NombreExchange As String = ""
            Dim NombreQueue As String = ""
            Dim MensajeDetalle As String = ""
            Dim JsonMensaje As String = ""

            For Each dr As DataRow In dt.Rows
                BEAsincrono = BLAsincrono.ListarVentasLocalesDetalladas(dr("IDTRANSACCION"))
                ' Publishes the document to the exchange "venta_asincrona_slx" plus the prefix,
                ' labelled with code, series and number followed by ", 1"; for example "01",
                ' "F001" and "123" give "01F001123, 1".
                MQAsincrono.sendQueueExchange("venta_asincrona_slx" & General.PrefijoColas, BEAsincrono, BEAsincrono.Codigo_Documento & BEAsincrono.Numero_Serie & BEAsincrono.Numero_Documento & ", 1", "", General.Conexion("ASINCRONO"), Definiciones.Maquina)
                NombreExchange = "venta_asincrona_slx" & General.PrefijoColas
                NombreQueue = BEAsincrono.Codigo_Documento & BEAsincrono.Numero_Serie & BEAsincrono.Numero_Documento
                MensajeDetalle = "1"
                JsonMensaje = GetJsonObj(BEAsincrono)
                ' The flag is written only after the send returns, so a failed send leaves that
                ' transaction unflagged and, through the rethrow below, stops the remaining rows.
                BLAsincrono.ActualizaFlagGeneracionCola(dr("IDTRANSACCION"))
            Next

        Catch ex As Exception
            ' Wraps only the message, so callers receive a plain Exception without the original
            ' type.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub EnviarColasValidacion()
        Dim MQReenviar As Object = New RabbitMQ.EnviarColaMQ
        Dim MQValidar As Object = New RabbitMQ.EnviarColaRespuestaMQ
        Dim MQRecibirCola As Object = New RabbitMQ.ColaReceiverMQ
        Dim BE_DocumentoVentaAsincrono As DocumentoVentaAsincrono_BE
        Dim MQAsincrono As Object = New RabbitMQ.EnviarColaExchange

        TbValidar.Clear()
        ' Pending rows whose txt column holds a sales document serialized as JSON.
        TbValidar = BLAsincrono.TraerDataSqlExpress("NO")

        For Each dr As DataRow In TbValidar.Rows
            Try
                ' Rebuilds the document from its JSON so the validation message can reuse its
                ' code, branch, series and number.
                BE_DocumentoVentaAsincrono = GetJsonBE(dr("txt"))
                Dim BEValidar As New VALIDA_DOC_VTA_UPBE
                BEValidar.IDORDER = dr("IDORDER")
                BEValidar.COD_MARCA = codigo_marca_sucursal
                BEValidar.CODIGO_DOCUMENTO = BE_DocumentoVentaAsincrono.Codigo_Documento
                BEValidar.IDSUCURSAL = BE_DocumentoVentaAsincrono.idSucursal
                BEValidar.NUMERO_SERIE = BE_DocumentoVentaAsincrono.Numero_Serie
                BEValidar.NUMERO_DOCUMENTO = BE_DocumentoVentaAsincrono.Numero_Documento
                ' Both flags start as "N" in every validation message.
                BEValidar.FLAG_QUEUE = "N"
                BEValidar.FLAG_VALIDA = "N"
                ' Sent to the queue "valida_doc_vta_up_slx" plus the prefix, using the ASINCRONO
                ' connection.
                MQValidar.sendQueueTda("valida_doc_vta_up_slx" & General.PrefijoColas, codigo_marca_sucursal.ToString, BEValidar, Definiciones.Maquina, General.Conexion("ASINCRONO"))
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub RecibeColasValidar()
        ' LeerColas reaches this from the BackgroundWorker thread, and Timer1 must be changed on
        ' the UI thread, so the call is sent back there through Invoke.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf RecibeColasValidar))
            Return
        End If
        ' The INI value is in seconds and is multiplied into milliseconds; for example
        ' TIEMPO_VENTA_DESCARGA=30 gives an interval of 30000.
        Timer1.Interval = (mINI.IniGet(General.RutaIni, "Configuracion", "TIEMPO_VENTA_DESCARGA", "") * 1000)
        Timer1.Start()
    End Sub

    Public Function ValidarConexion() As Boolean
        Dim cnCentral As SqlClient.SqlConnection
        Try
            ' Opens and closes a connection to the CENTRAL database only to test it; any failure,
            ' including a bad connection string, returns False.
            cnCentral = New SqlClient.SqlConnection(General.Conexion("CENTRAL"))
            cnCentral.Open()
            cnCentral.Close()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub LeerColas()

        ' While General.Session_RabbitMQ is later than now, the call returns without re-arming the
        ' timer.
        If General.Session_RabbitMQ > Now Then
            Exit Sub
        End If

        RecibeColasValidar()

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Each tick only requests background work; LeerColasSegundoPlano skips the tick while the
        ' worker is busy.
        LeerColasSegundoPlano()
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Runs on the worker thread, which is why RecibeColasValidar has to marshal itself onto
        ' the form's thread.
        LeerColas()
    End Sub
End Class
