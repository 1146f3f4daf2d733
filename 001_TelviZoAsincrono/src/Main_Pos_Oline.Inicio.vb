' Sets up the main point-of-sale ribbon window for the logged-in user and starts its background
' sending work. On load, menu buttons are shown or hidden by permission, then Inicio selects the
' working company, records it in AppSettings and the window title, and runs a fixed chain of
' loaders. After that, two one-minute timers and three background routines start. Closing asks for
' confirmation and, once confirmed, brings back Main_Inicio.
Imports DevExpress.XtraBars
Imports BL = TelviZo.BusinessLogic
Imports BE = TelviZo.BusinessEntities

Partial Public Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Shared, so every instance of this form locks on the same object.
    ''' </summary>
    Private Shared ReadOnly _lockLogColasApi As New Object

    ''' <summary>
    ''' Permissions are applied before Inicio, so hidden buttons stay hidden even if Inicio fails
    ''' partway. The timers and background routines start only after Inicio has returned, whether it
    ''' finished or stopped in its error handler.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        valida_usuario()
        Inicio()
        ' The interval is in milliseconds, so 60000 fires once a minute.
        TimerEnvioVentas.Interval = 60000
        TimerEnvioVentas.Start()

        TimerEnvioGuias.Interval = 60000
        TimerEnvioGuias.Start()
        ' Ejecutar de manera asincrona

        ' ----- COLAS - PENDIENTES DE ENVIO
        EjecutarColasLocalesSegundoPlano()
        ' ----- VENTAS
        EjecutarEnvioVentasSegundoPlano(False)
        ' ----- GUIAS
        EjecutarEnvioGuiasSegundoPlano(False)
    End Sub

    ''' <summary>
    ''' Runs only when FormClosing was not cancelled, so Main_Inicio reappears only after the user
    ''' answers Yes.
    ''' </summary>
    Private Sub Main_Acceso_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Main_Inicio.Show()
    End Sub
    ''' <summary>
    ''' Answering No sets e.Cancel, which keeps the window open and skips FormClosed.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If MessageBox.Show("Salir del sistema ?", "Salir", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then e.Cancel = True
    End Sub
    ''' <summary>
    ''' Each button's visibility comes from one EsAccesible check with menu access. Buttons that
    ''' share a program code, such as btnAnalisisVenta and btnAnalisisVenta2, always get the same
    ''' result.
    ''' </summary>
    Public Sub valida_usuario()
        ' A denied menu permission hides the button.
        btnVentaRapida.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6057_Pto_Pedido, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnListaVentas.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6058_Pto_LstPedido, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnMovimientoCaja.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6059_Pto_MovCaja, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnCierreCaja.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6060_Pto_CieCaja, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnGiftCard.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6129_Pto_GiftCard, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)


        btnNotaCredito.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6061_Pto_NotaCredito, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnDevolucionDinero.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6062_Pto_DevDinero, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnStockDocumentos.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6065_Pto_LstAtencion, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)

        btnAnalisisVenta.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6066_Analisis_Ventas, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnVentaVenderes.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6067_Venta_Por_Vendedor, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnRankingProducto.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6068_Ranking_Productos, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnRankingCliente.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6069_Ranking_Clientes, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)

        'meta
        btnAvanceMeta.Visibility = IIf(BL.UsuarioBL.EsAccesible(6148, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)

        'Analisis de Venta
        btnAnalisisVenta2.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6066_Analisis_Ventas, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnVentaVendedor2.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6067_Venta_Por_Vendedor, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnRankingproductos2.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6068_Ranking_Productos, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnRankingCliente2.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6069_Ranking_Clientes, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)

        btnEntreTiendas.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6146_Seguimiento_TRF, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)

        btnSerieDocumento.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6130_Mnt_SerieDoc, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnListaPrecios.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6131_Mnt_LisPrecios, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnTipoPrecio.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6132_Mnt_TipPrecios, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnTipoCambio.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6133_Mnt_TipCambio, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnFormaPago.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6134_Mnt_FormaPago, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnVendedores.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6135_Mnt_Vendedor, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnProveedores.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p5016_mnt_proveedor, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnProductos.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6137_Mnt_Producto, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
        btnParametros.Visibility = IIf(BL.UsuarioBL.EsAccesible(BE.General.ePrograma.p6138_Mnt_Parametro, BE.Definiciones.eTipoAcceso.Menu) = True, BarItemVisibility.Always, BarItemVisibility.Never)
    End Sub

    ''' <summary>
    ''' Every step runs inside one Try. An exception in any step skips all the steps after it and
    ''' only shows an alert, so the form stays open with whatever was loaded up to that point.
    ''' </summary>
    Public Sub Inicio()
        Try
            TipoCambioCero()

            Dim versionInfo As FileVersionInfo
            versionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
            ' The deployment version is appended to the caption only for network-deployed runs.
            ' Otherwise the caption keeps its designer text.
            If My.Application.IsNetworkDeployed Then
                ' Late bound, so that this method also runs where System.Deployment has no ClickOnce (Mono).
                BarStaticItem1.Caption = BarStaticItem1.Caption & " - " & CObj(My.Application).Deployment.CurrentVersion.ToString()
            End If

            gNombreUsuario.Caption = My.Settings.usuario_nombre

            ' Changes the culture for code that runs after this point, including the loaders
            ' below.
            My.Application.ChangeCulture("es-PE")

            ' Starts from the companies linked to the configured usuario_id. When that returns no
            ' rows, it falls back to the whole list from Lista_CB with an empty filter.
            TB_Empresa = BL.UsuarioBL.empresaPorUsuarios(System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
            If TB_Empresa.Rows.Count = 0 Then
                TB_Empresa = BL.Empresa_BL.Lista_CB("")
            End If

            cbEmpresa.DataSource = TB_Empresa
            ' The combo stays disabled while its default value is chosen below, and is enabled
            ' again afterwards.
            comboEmpresa.Enabled = False

            Dim filas_Empresa_Def() As DataRow
            filas_Empresa_Def = TB_Empresa.Select("flag_default='S'")
            ' Picks the first row flagged 'S'. Without one, the loop overwrites EditValue on each
            ' row, so the last row wins: with rows A, B and C it ends on C. If the table is empty,
            ' EditValue keeps its previous value.
            If filas_Empresa_Def.Length > 0 Then
                comboEmpresa.EditValue = filas_Empresa_Def(0).Item("idempresa")
            Else
                For Each fila As DataRow In TB_Empresa.Rows
                    comboEmpresa.EditValue = fila.Item("idempresa")
                Next
            End If
            comboEmpresa.Enabled = True

            ' The filter is built from the chosen idempresa. Each matching row sets the window
            ' title and writes that id under both codigo_empresa and idempresa, so with several
            ' matches the last one wins.
            Filas_Empresa = TB_Empresa.Select("idempresa='" & comboEmpresa.EditValue & "'")
            For Each fila As DataRow In Filas_Empresa
                Me.Text = fila.Item("empresa")
                System.Configuration.ConfigurationManager.AppSettings.Set("codigo_empresa", fila.Item("idempresa"))
                System.Configuration.ConfigurationManager.AppSettings.Set("idempresa", fila.Item("idempresa"))
            Next

            ' Unlike valida_usuario, this button depends on the system credential rather than on a
            ' user permission. It is shown for eCredencial.T or for any of the three listed
            ' numeric credential values.
            If BE.General.CredencialSistema = BE.General.eCredencial.T Or BE.General.CredencialSistema = 155 Or BE.General.CredencialSistema = 188 Or BE.General.CredencialSistema = 189 Then
                btnCuentasXCobrar.Visibility = BarItemVisibility.Always
            Else
                btnCuentasXCobrar.Visibility = BarItemVisibility.Never
            End If

            ' These loaders run in this fixed order, and only after the company values above have
            ' been written to AppSettings.
            Libro_Automatico()
            Empresa()
            Tipo_Cambio()   ' Seleccion de Tipo de Cambio
            Pto_Vta() ' Punto de Venta
            Lista_Precios()
            Caja_Reg() ' Caja Registradora y Tipo Caja
            Tasa_IGV()
            parametrosEmpresa()
            motivoAnulacionPos()
            parametrosPuntos()
            PromocionesCampanias()
            Liquidaciones()
            valesAutomaticos()

            promociones_cruzadas_vigentes()

        Catch ex As Exception
            ' ex.Message is shown as the alert's detail text.
            AlertControl1.Show(Me, "Error", "Comuniquese con el Departamento de Soporte Tecnico del Sistema", ex.Message, My.Resources.problema)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the configured idsucursal and version_sistema settings to Venta_BL.Grabar_Version. The
    ''' Boolean result is stored only in the local R.
    ''' </summary>
    Private Sub Grabar_Version()
        Dim R As Boolean
        R = BL.Venta_BL.Grabar_Version(System.Configuration.ConfigurationManager.AppSettings("idsucursal"), System.Configuration.ConfigurationManager.AppSettings("version_sistema"))
    End Sub

    ''' <summary>
    ''' Called last in Inicio. A non-numeric idsucursal makes CType throw, and Inicio's Catch then
    ''' reports it.
    ''' </summary>
    Private Sub promociones_cruzadas_vigentes()
        Dim _Pc_BL As TelviZo.BusinessLogic.PromocionesCruzadas_BL
        _Pc_BL = New TelviZo.BusinessLogic.PromocionesCruzadas_BL
        flag_promocion_cruzada = _Pc_BL.FlagPromocionesCruzadasVigentes(CType(System.Configuration.ConfigurationManager.AppSettings("idsucursal"), Integer))
        ' The flag is kept both in the flag_promocion_cruzada member and in AppSettings.
        ' pc_flag_entre_empresas is reset to False on every call.
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_promocion_cruzada", flag_promocion_cruzada)
        System.Configuration.ConfigurationManager.AppSettings.Set("pc_flag_entre_empresas", False)
    End Sub

End Class
