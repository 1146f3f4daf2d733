' Handles the point-of-sale main form's cash-register and sales actions. Caja_Reg reads the
' branch's POS bank accounts and either asks the user to pick one, opens register setup, or copies
' the single account's settings into the in-memory AppSettings that later steps read. Ribbon
' button handlers open sales lists, gift cards, online sales and a chain of credit-note dialogs,
' each passing on what the previous step chose. ValidarColas and ObtenerVentasPendientes work on
' queued messages: the first re-sends unconfirmed transfers, and the second loads pending
' asynchronous sales and pulls person and branch identifiers out of each JSON payload. The JSON
' helpers and ValidarConexion are small standalone utilities.
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports System.Collections.Generic
Imports TelviZo.BusinessLogic

Partial Public Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "VARIABLES"

#End Region

    ''' <summary>
    ''' Loads the bank accounts flagged for POS use at the branch set in the idsucursal app setting,
    ''' and branches on how many come back: more than one opens a selection dialog, none warns and
    ''' opens register maintenance, and exactly one is applied directly.
    ''' </summary>
    Public Sub Caja_Reg()
        Dim DTCuentaBancoxSucursal As DataTable = CuentaBanco_BL.Lista_CB(False, "a.flag_pos='S' and a.idsucursal='" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'")

        If DTCuentaBancoxSucursal.Rows.Count > 1 Then

            Dim frm As New Mantenimientos.Win.Man_Caja_Registradora_CB
            frm.ShowDialog()
        ElseIf DTCuentaBancoxSucursal.Rows.Count = 0 Then

            AlertControl1.Show(Me, "Error", "No ha inicializado ninguna Caja", "error", My.Resources.problema)

            Dim frmCajas As New Mantenimientos.Win.Man_Caja_Registradora

            If frmCajas.Visible Then
                frmCajas.Focus()
            Else
                frmCajas.Show()
            End If

            Return

        Else

            ' With exactly one row the loop runs once. AppSettings.Set changes only the in-memory
            ' settings for this process, not the config file, so these values last until the
            ' application closes.
            Dim dr As DataRow

            For Each dr In DTCuentaBancoxSucursal.Rows

                System.Configuration.ConfigurationManager.AppSettings.Set("codigo_banco", dr("codigo_banco"))
                System.Configuration.ConfigurationManager.AppSettings.Set("cuenta_banco", dr("cuenta_banco"))

                System.Configuration.ConfigurationManager.AppSettings.Set("serie_documento", dr("serie_documento"))
                ' A null printer series is stored as an empty string so readers of the setting
                ' never receive DBNull.
                System.Configuration.ConfigurationManager.AppSettings.Set("serie_impresora_pos", IIf(IsDBNull(dr("serie_impresora")), "", dr("serie_impresora")))
                System.Configuration.ConfigurationManager.AppSettings.Set("observacion_documentos", dr("observacion_documentos"))

                ' The print port is overwritten only when the account defines a non-empty port
                ' that differs from the current one; an empty or null port keeps whatever port was
                ' already configured.
                If IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion")) <> "" Then
                    If System.Configuration.ConfigurationManager.AppSettings("puerto_impresion_pos") <> IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion")) Then

                        System.Configuration.ConfigurationManager.AppSettings.Set("puerto_impresion_pos", IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion")))

                    End If
                End If

                ' Only the exact value "S" enables touch-panel mode; null, empty or any other
                ' value stores False.
                If IIf(IsDBNull(dr("flag_touch_panel")), "", dr("flag_touch_panel")) = "S" Then
                    System.Configuration.ConfigurationManager.AppSettings.Set("flag_touch_panel", True)
                Else
                    System.Configuration.ConfigurationManager.AppSettings.Set("flag_touch_panel", False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the sales list as a single MDI child: if a child tagged "ListaVentas" already exists
    ''' it is focused and the new instance is never shown, otherwise the new form is tagged so later
    ''' clicks find it.
    ''' </summary>
    Private Sub btnListaVentas_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnListaVentas.ItemClick

        Dim f As New Mantenimientos.Win.ListaVentas

        f.idmodulo = 30
        f.TBTarjeta = TbImages

        Mantenimientos.Win.Util.launchRibbon(Me, f)

        For Each frm As Form In Me.MdiChildren

            If frm.Tag = "ListaVentas" Then
                frm.Focus()
                Return
            End If

        Next

        f.Tag = "ListaVentas"
        f.MdiParent = Me
        f.Show()

    End Sub

    ''' <summary>
    ''' Walks the credit-note flow through successive modal dialogs, each of which signals that the
    ''' user accepted by setting its Tag to "1"; any other Tag stops the flow at that step.
    ''' </summary>
    Private Sub btnNotaCredito_ItemClick_1(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnNotaCredito.ItemClick

        Dim F As New Mantenimientos.Win.FacturaBoleta
        F.ShowDialog()

        If F.Tag = "1" Then

            Dim Local_Origen As New Mantenimientos.Win.LocalOrigen
            Local_Origen.ShowDialog()

            If Local_Origen.Tag = "1" Then

                ' Flag_Origen_NC and Origen_NC are class fields, so they keep the last chosen
                ' origin even if a later dialog is cancelled.
                Flag_Origen_NC = Local_Origen.FlagOrigen

                ' "S" means the referenced invoice was issued at this store, and the local lookup
                ' dialog is used; any other value takes the remote lookup path with origin "OTRO
                ' LOCAL".
                If Local_Origen.FlagOrigen = "S" Then

                    Origen_NC = "LOCAL"

                    Dim Local_factura As New Mantenimientos.Win.FacturaBoletaNotaCreditoLocal

                    Local_factura.FlagDocManual = F.flag_docManual
                    Local_factura.Codigo_Documento = F.Codigo_Documento
                    Local_factura.ShowDialog()

                    If Local_factura.Tag = "1" Then

                        ' The reference data (series, number, document code, transaction id,
                        ' document type) is copied from the lookup dialog, while the
                        ' manual-document flag and Codigo_Doc come from the first dialog F.
                        Dim frm_local As New Mantenimientos.Win.VentaRapidaNuevaNCLocal
                        frm_local.serie_Ref = Local_factura.serie_documento
                        frm_local.Documento_Ref = Local_factura.Documento
                        frm_local.Codigo_Documento_Ref = Local_factura.Codigo_Documento
                        frm_local.Flag_DocManual_Ref = F.flag_docManual

                        frm_local.Idtransaccion = Local_factura.Idtransaccion
                        frm_local.tipo_doc_Ref = Local_factura.tipo_doc_ref

                        frm_local.Flag_Origen_NC = Flag_Origen_NC
                        frm_local.Origen_NC = Origen_NC
                        frm_local.Codigo_Doc = F.Codigo_Documento
                        frm_local.ShowDialog()

                    End If

                Else

                    Origen_NC = "OTRO LOCAL"

                    Dim Local_factura_remoto As New Mantenimientos.Win.FacturaBoletaNotaCreditoRemoto

                    Local_factura_remoto.Codigo_Documento = F.Codigo_Documento
                    Local_factura_remoto.FlagDocManual = F.flag_docManual
                    Local_factura_remoto.ShowDialog()

                    If Local_factura_remoto.Tag = "1" Then

                        ' The remote path opens the same credit-note form as the local path, but
                        ' takes its series, number and manual flag from the remote lookup dialog's
                        ' own properties.
                        Dim frm_remoto As New Mantenimientos.Win.VentaRapidaNuevaNCLocal
                        frm_remoto.serie_Ref = Local_factura_remoto.Numero_Serie
                        frm_remoto.Documento_Ref = Local_factura_remoto.Numero_Documento
                        frm_remoto.Flag_DocManual_Ref = Local_factura_remoto.FlagDocManual

                        frm_remoto.Codigo_Documento_Ref = Local_factura_remoto.Codigo_Documento

                        frm_remoto.Idtransaccion = Local_factura_remoto.idtransaccion
                        frm_remoto.tipo_doc_Ref = Local_factura_remoto.tipo_doc_ref

                        frm_remoto.Flag_Origen_NC = Flag_Origen_NC
                        frm_remoto.Origen_NC = Origen_NC
                        frm_remoto.Codigo_Doc = F.Codigo_Documento
                        frm_remoto.ShowDialog()

                    End If

                End If

            End If

        End If

    End Sub

    Private Sub btnCampañaActualizacionDatos_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnCampañaActualizacionDatos.ItemClick
        Dim Campan_Act_datos As New Mantenimientos.Win.ActualizacionDatos
        Campan_Act_datos.ShowDialog()
    End Sub

    Private Sub btnGiftCard_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnGiftCard.ItemClick

        Dim f As New Mantenimientos.Win.Tran_GiftCard
        f.idmodulo = 30
        f.TBTarjeta = TbImages

        Mantenimientos.Win.Util.launchRibbon(Me, f)

    End Sub

    ''' <summary>
    ''' Runs the check only when the ini key BOTONES_PRODUCCION under Configuracion equals
    ''' "DESACTIVAR"; it then looks for a running process named Refresh_Data and warns when none is
    ''' found. DefaultDesktopOnly shows the box on the active desktop rather than owned by this
    ''' form.
    ''' </summary>
    Public Sub ValidarRefreshData()

        If mINI.IniGet(General.RutaIni, "Configuracion", "BOTONES_PRODUCCION", "") = "DESACTIVAR" Then
            Dim proc() As System.Diagnostics.Process

            proc = System.Diagnostics.Process.GetProcessesByName("Refresh_Data")

            If proc.Length > 0 Then
            Else
                MessageBox.Show("ABRIR LA APLICACION REFRESH DATA DEL ESCRITORIO...!!", "APLICACION CERRADA", _
                                MessageBoxButtons.OK, MessageBoxIcon.Warning, _
                                MessageBoxDefaultButton.Button1, _
                                MessageBoxOptions.DefaultDesktopOnly)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Works in two passes so that every row's confirmation state is known before anything is
    ''' re-sent. Rows still unconfirmed are sent again, and rows already confirmed are marked as
    ''' done in the local store.
    ''' </summary>
    Public Sub ValidarColas()
        TbArchivos.Clear()
        ' The table is replaced by the rows the local store returns for the "NO" filter; the Clear
        ' above only empties the previous table.
        TbArchivos = Reposiciones_BL.TraerDataSqlCompact("NO")

        'Validando si realmente se envió a la cola principal
        For Each dr As DataRow In TbArchivos.Rows
            ' The confirmation key joins queue, order id and group with hyphens, for example queue
            ' "q1", order 25 and group "g" give "q1-25-g".
            If Reposiciones_BL.VerificarCola(dr.Item("queue") & "-" & dr.Item("IDORDER") & "-" & dr.Item("group")) = "OK" Then
                dr.Item("validado") = "OK"
            Else
                dr.Item("validado") = "NO"
            End If
        Next

        'Enviando a la cola principal
        Dim ENVIARCOLA As Object = New RabbitMQ.EnviarColaMQ

        For Each dr As DataRow In TbArchivos.Rows
            If dr.Item("validado") = "NO" Then
                ' The order id and group are joined with a comma here, unlike the hyphen used in
                ' the confirmation key.
                ENVIARCOLA.sendQueueReenvioTransferencias(dr.Item("queue"), dr.Item("txt"), dr.Item("IDORDER") & "," & dr.Item("group"), General.ConexionMQ, Definiciones.Maquina)
            ElseIf dr.Item("validado") = "OK" Then
                Reposiciones_BL.ActualizaSqlCompact(dr.Item("queue"), dr.Item("IDORDER"), dr.Item("group"))
            End If
        Next

    End Sub

    Private Sub btnPedidosWeb_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnPedidosWeb.ItemClick


    End Sub

    ''' <summary>
    ''' Deserializes a JSON string into DocumentoVentaAsincrono_BE. The raised MaxJsonLength
    ''' (500,000,000 characters) lets large sale documents pass the serializer's length check.
    ''' </summary>
    Function GetJsonBE(json As String) As DocumentoVentaAsincrono_BE
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()

        Dim myObject As DocumentoVentaAsincrono_BE = Nothing

        js.MaxJsonLength = 500000000

        myObject = DirectCast(js.Deserialize(json, GetType(DocumentoVentaAsincrono_BE)), DocumentoVentaAsincrono_BE)

        Return myObject
    End Function

    Function GetJsonObj(BE As Object) As String
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        js.MaxJsonLength = 500000000

        Return js.Serialize(BE)
    End Function

    ''' <summary>
    ''' Serializes a DataTable as a JSON array with one object per row, keyed by column name; for
    ''' columns id and name, a row (1, "a") becomes {"id":1,"name":"a"}.
    ''' </summary>
    Function GetJson(dt As DataTable) As String

        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim columns = dt.Columns.Cast(Of DataColumn)()

        js.MaxJsonLength = 500000000

        Return js.Serialize(dt.Rows.Cast(Of DataRow)().[Select](Function(r) columns.ToDictionary(Function(c) c.ColumnName, Function(c) r(c))))

    End Function

    ''' <summary>
    ''' Reports whether a connection to the "CENTRAL" database can be opened. Any exception,
    ''' including a bad connection string or a timeout, yields False, and the Using block closes the
    ''' connection before True is returned.
    ''' </summary>
    Public Function ValidarConexion() As Boolean
        Try
            Dim Conn As String = General.Conexion("CENTRAL")
            Using Connection As Data.SqlClient.SqlConnection = New Data.SqlClient.SqlConnection(Conn)
                Connection.Open()
                Return True
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same single-instance pattern as the sales list, keyed on the tag "ListaVentasLocal".
    ''' </summary>
    Private Sub btnVentasLocal_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnVentasLocal.ItemClick

        Dim f As New Mantenimientos.Win.ListaVentasLocal

        f.idmodulo = 30
        f.TBTarjeta = TbImages

        Mantenimientos.Win.Util.launchRibbon(Me, f)
        For Each frm As Form In Me.MdiChildren

            If frm.Tag = "ListaVentasLocal" Then
                frm.Focus()
                Return
            End If

        Next

        f.Tag = "ListaVentasLocal"
        f.MdiParent = Me
        f.Show()

    End Sub

    ''' <summary>
    ''' Hands the form's preloaded promotion, payment, points and voucher tables to the online sale
    ''' window, which is shown as a separate window rather than an MDI child.
    ''' </summary>
    Private Sub btnVentaOnline_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnVentaOnline.ItemClick

        Dim frm As New Mantenimientos.Win.VentaRapidaRetailEC

        frm.BEParametrosPuntos = BEParametrosPuntos
        frm.TBFormaPagoVenta = TBFormaPagoVenta
        frm.TBPuntosSucursales = TBPuntosSucursales
        frm.TBPromociones = TBPromociones
        frm.TBLiquidaciones = TBLiquidaciones
        frm.codigo_marca_sucursal = codigo_marca_sucursal
        frm.TBValesAutomaticos = TBValesAutomaticos
        frm.TBValesXAplicar = TBValesXAplicar
        frm.TBValesXAplicarCategoria = TBValesXAplicarCategoria
        frm.TBValesXAplicarTemporada = TBValesXAplicarTemporada

        frm.TBTarjeta = TbImages
        frm.IdModulo = 30

        If frm.Visible Then
            frm.Focus()
        Else
            frm.Show()
        End If

    End Sub

    ''' <summary>
    ''' Returns up to 50 of the oldest messages on queue venta_asincrona_slx whose VALIDADO is null
    ''' or 'NO', in ascending date order. NOLOCK reads without taking shared locks, so rows being
    ''' written concurrently may be included.
    ''' </summary>
    Private Function ObtenerVentasPendientes(connectionString As String) As List(Of Mantenimientos.Win.QueueMqPendiente)

        Dim lista As New List(Of Mantenimientos.Win.QueueMqPendiente)

        Using cn As New SqlClient.SqlConnection(connectionString)
            cn.Open()

            Dim sql As String =
                "SELECT TOP 50 " &
                " idqueue, " &
                " queue, " &
                " idmessage, " &
                " IDORDER, " &
                " fecha, " &
                " destination, " &
                " txt, " &
                " idpersona, " &
                " Maquina, " &
                " IDHASH " &
                " FROM QUEUE_MQ WITH (NOLOCK) " &
                " WHERE ISNULL(VALIDADO, 'NO') = 'NO' and QUEUE='venta_asincrona_slx' " &
                " ORDER BY fecha ASC  "

            Using cmd As New SqlClient.SqlCommand(sql, cn)

                ' The command timeout reuses the INTERVALO_SEGUNDOS class value.
                cmd.CommandTimeout = INTERVALO_SEGUNDOS

                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                    While dr.Read()

                        Dim obj As New Mantenimientos.Win.QueueMqPendiente
                        obj.IdQueue = CLng(dr("idqueue"))
                        obj.Queue = dr("queue").ToString()
                        obj.IdOrder = CLng(dr("IDORDER"))
                        obj.Fecha = CDate(dr("fecha"))
                        obj.Txt = dr("txt").ToString()
                        Dim identidad As String = ""
                        Dim idPersona As Integer = 0
                        Dim idSucursal As Integer = 0

                        ' Destination, IdPersona and IdMessage are filled from the JSON payload
                        ' rather than from the selected destination, idpersona and idmessage
                        ' columns. IdMessage carries the branch id as text, and "0" means no
                        ' branch was found.
                        ExtraerDatosPersonaDesdeTxt(obj.Txt, identidad, idPersona, idSucursal)
                        obj.Destination = identidad
                        obj.IdPersona = idPersona
                        obj.IdMessage = CStr(idSucursal)
                        obj.Maquina = dr("MAQUINA").ToString()
                        obj.IdHash = dr("IDHASH").ToString()
                        lista.Add(obj)

                    End While

                End Using

            End Using

        End Using

        Return lista

    End Function

    ''' <summary>
    ''' Extracts identity document, person id and branch id from a payload whose layout depends on
    ''' the message type, trying each known location in order until a value is found. JObject
    ''' property lookup is case-sensitive, which is why "Idpersona", "IdPersona", "idSucursal" and
    ''' "IdSucursal" are each checked.
    ''' </summary>
    Private Sub ExtraerDatosPersonaDesdeTxt(ByVal txtJson As String, ByRef identidad As String, ByRef idPersona As Integer, ByRef idSucursal As Integer)
        identidad = ""
        idPersona = 0
        idSucursal = 0

        Try

            Dim obj = Newtonsoft.Json.Linq.JObject.Parse(txtJson)

            ' --- ESTRUCTURA CON NODO DE MAESTRO PERSONA

            If obj("Identidad") IsNot Nothing AndAlso obj("Identidad").Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                identidad = obj("Identidad").ToString()
            End If

            ' A blank top-level Identidad counts as missing, so the first person in the MPersonas
            ' array is used instead.
            If identidad.Trim() = "" Then

                Dim tokenDni = obj.SelectToken("MPersonas[0].Numero_Identidad")
                If tokenDni IsNot Nothing AndAlso tokenDni.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                    identidad = tokenDni.ToString()
                End If

            End If

            ' --- ESTRUCTURA CON NODO DE MAESTRO PERSONA

            If obj("Idpersona") IsNot Nothing AndAlso obj("Idpersona").Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                ' A failed TryParse leaves idPersona at 0, which lets the next fallback run. For
                ' example, "IdPersona":"x" with MPersonas[0].IdPersona 15 ends with 15.
                Integer.TryParse(obj("Idpersona").ToString(), idPersona)
            End If

            ' --- ESTRUCTURA CON NODO DE ESTRUCTURA NUEVA DEDOC VENTA

            If idPersona = 0 Then
                If obj("IdPersona") IsNot Nothing AndAlso obj("IdPersona").Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                    Integer.TryParse(obj("IdPersona").ToString(), idPersona)
                End If
            End If

            ' --- ESTRUCTURA CON NODO DE MAESTRO PERSONA

            If idPersona = 0 Then
                Dim tokenPer = obj.SelectToken("MPersonas[0].IdPersona")
                If tokenPer IsNot Nothing AndAlso tokenPer.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                    Integer.TryParse(tokenPer.ToString(), idPersona)
                End If
            End If


            ' --- ESTRUCTURA CON NODO DE ALAMACEN NUEVO TEMPORADA, y PROMOCION TemProAlmacen

            If obj("idSucursal") IsNot Nothing AndAlso obj("idSucursal").Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                Integer.TryParse(obj("idSucursal").ToString(), idSucursal)
            End If

            ' --- ESTRUCTURA CON NODO DE ALAMACEN NUEVO VALES AUTOMATICO

            If idSucursal = 0 Then
                If obj("IdSucursal") IsNot Nothing AndAlso obj("IdSucursal").Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                    Integer.TryParse(obj("IdSucursal").ToString(), idSucursal)
                End If
            End If

            ' --- ESTRUCTURA CON NODO DE ALAMACEN NUEVO DEVOLUCION, TRASLADO, ENTRADA, SALIDA

            If idSucursal = 0 Then
                ' The last fallback reads the branch from the first kardex header entry. If none
                ' of the three locations yields a number, idSucursal stays 0.
                Dim tokenSuc = obj.SelectToken("CabeceraKardex[0].IdSucursal")
                If tokenSuc IsNot Nothing AndAlso tokenSuc.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                    Integer.TryParse(tokenSuc.ToString(), idSucursal)
                End If
            End If

        Catch ex As Exception
            ' Invalid JSON, or a payload that is not a JSON object, resets all three outputs,
            ' including any values already found before the error.
            identidad = ""
            idPersona = 0
            idSucursal = 0
        End Try
    End Sub

End Class
