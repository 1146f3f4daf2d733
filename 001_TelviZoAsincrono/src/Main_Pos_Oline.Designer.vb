Partial Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main_Pos_Oline))
        Me.RibbonControl = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.BarAndDockingController1 = New DevExpress.XtraBars.BarAndDockingController()
        Me.comboEmpresa = New DevExpress.XtraBars.BarEditItem()
        Me.cbEmpresa = New DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit()
        Me.gNombreUsuario = New DevExpress.XtraBars.BarEditItem()
        Me.RepositoryItemMarqueeProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemMarqueeProgressBar()
        Me.BarStaticItem1 = New DevExpress.XtraBars.BarStaticItem()
        Me.btnAfiliado = New DevExpress.XtraBars.BarButtonItem()
        Me.btnClienes = New DevExpress.XtraBars.BarButtonItem()
        Me.btnLiquidacionVentas = New DevExpress.XtraBars.BarButtonItem()
        Me.btnliquidacionComodato = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVendedores = New DevExpress.XtraBars.BarButtonItem()
        Me.btnFormaPago = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarStaticItem2 = New DevExpress.XtraBars.BarStaticItem()
        Me.btnSerieDocumento = New DevExpress.XtraBars.BarButtonItem()
        Me.btnTipoCambio = New DevExpress.XtraBars.BarButtonItem()
        Me.btnGuiasRemision = New DevExpress.XtraBars.BarButtonItem()
        Me.btnListaPrecios = New DevExpress.XtraBars.BarButtonItem()
        Me.btnTipoPrecio = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVentaRapida = New DevExpress.XtraBars.BarButtonItem()
        Me.btnParametros = New DevExpress.XtraBars.BarButtonItem()
        Me.btnCajaRegistradora = New DevExpress.XtraBars.BarButtonItem()
        Me.btnListaVentas = New DevExpress.XtraBars.BarButtonItem()
        Me.btnMovimientoCaja = New DevExpress.XtraBars.BarButtonItem()
        Me.btnCierreCaja = New DevExpress.XtraBars.BarButtonItem()
        Me.btnNotaCredito = New DevExpress.XtraBars.BarButtonItem()
        Me.btnDevolucionDinero = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAnalisisVenta = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVentaVenderes = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRankingProducto = New DevExpress.XtraBars.BarButtonItem()
        Me.btnStockDocumentos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRankingCliente = New DevExpress.XtraBars.BarButtonItem()
        Me.btnParteEntrada = New DevExpress.XtraBars.BarButtonItem()
        Me.btnParteSalida = New DevExpress.XtraBars.BarButtonItem()
        Me.btnProveedores = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRecalcularStock = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAperturaInventario = New DevExpress.XtraBars.BarButtonItem()
        Me.btnTomaInventario = New DevExpress.XtraBars.BarButtonItem()
        Me.btnStockFecha = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAnalisisMovimiento = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAnalisisStock = New DevExpress.XtraBars.BarButtonItem()
        Me.btnStock2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnInventarioInicial = New DevExpress.XtraBars.BarButtonItem()
        Me.btnListaConsignaciones = New DevExpress.XtraBars.BarButtonItem()
        Me.btnLiquidarConsignaciones = New DevExpress.XtraBars.BarButtonItem()
        Me.btnStockConListaPrecios = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAnalisisVenta2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVentaVendedor2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRankingproductos2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRankingCliente2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnProductos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnImpresionEtiquetas = New DevExpress.XtraBars.BarButtonItem()
        Me.btnCambioClave = New DevExpress.XtraBars.BarButtonItem()
        Me.btnActualización = New DevExpress.XtraBars.BarButtonItem()
        Me.btnKardexProducto = New DevExpress.XtraBars.BarButtonItem()
        Me.btnProductosVendidos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRecalcular = New DevExpress.XtraBars.BarButtonItem()
        Me.btnNuevaTarjeta = New DevExpress.XtraBars.BarButtonItem()
        Me.btnConsultaSaldosPuntos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnMovimientosPuntos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPuntosChic2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRecepcionDespachos = New DevExpress.XtraBars.BarButtonItem()
        Me.btnGiftCard = New DevExpress.XtraBars.BarButtonItem()
        Me.btnCuentasXCobrar = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEntreTiendas = New DevExpress.XtraBars.BarButtonItem()
        Me.btnAvanceMeta = New DevExpress.XtraBars.BarButtonItem()
        Me.btnSeguimientoTRF = New DevExpress.XtraBars.BarButtonItem()
        Me.btnRegAsistencia = New DevExpress.XtraBars.BarButtonItem()
        Me.btnincidentes = New DevExpress.XtraBars.BarButtonItem()
        Me.btnEntradaOC = New DevExpress.XtraBars.BarButtonItem()
        Me.btnActualizarSqlCompact = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVentasLocal = New DevExpress.XtraBars.BarButtonItem()
        Me.btnVentaOnline = New DevExpress.XtraBars.BarButtonItem()
        Me.btnPedidosWeb = New DevExpress.XtraBars.BarButtonItem()
        Me.btnCampañaActualizacionDatos = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage3 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup7 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPageGroup2 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.ApplicationMenu1 = New DevExpress.XtraBars.Ribbon.ApplicationMenu()
        Me.XtraTabbedMdiManager1 = New DevExpress.XtraTabbedMdi.XtraTabbedMdiManager()
        Me.BarAndDockingController2 = New DevExpress.XtraBars.BarAndDockingController()
        Me.AlertControl1 = New DevExpress.XtraBars.Alerter.AlertControl()
        Me.btnPuntosChic = New DevExpress.XtraBars.BarButtonItem()
        Me.Timer1 = New System.Windows.Forms.Timer()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarAndDockingController1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cbEmpresa, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemMarqueeProgressBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.XtraTabbedMdiManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarAndDockingController2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ApplicationButtonText = Nothing
        Me.RibbonControl.ApplicationIcon = CType(resources.GetObject("RibbonControl.ApplicationIcon"), System.Drawing.Bitmap)
        Me.RibbonControl.Controller = Me.BarAndDockingController1
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl.ExpandCollapseItem, Me.comboEmpresa, Me.gNombreUsuario, Me.BarStaticItem1, Me.btnAfiliado, Me.btnClienes, Me.btnLiquidacionVentas, Me.btnliquidacionComodato, Me.btnVendedores, Me.btnFormaPago, Me.BarButtonItem1, Me.BarStaticItem2, Me.btnSerieDocumento, Me.btnTipoCambio, Me.btnGuiasRemision, Me.btnListaPrecios, Me.btnTipoPrecio, Me.btnVentaRapida, Me.btnParametros, Me.btnCajaRegistradora, Me.btnListaVentas, Me.btnMovimientoCaja, Me.btnCierreCaja, Me.btnNotaCredito, Me.btnDevolucionDinero, Me.btnAnalisisVenta, Me.btnVentaVenderes, Me.btnRankingProducto, Me.btnStockDocumentos, Me.btnRankingCliente, Me.btnParteEntrada, Me.btnParteSalida, Me.btnProveedores, Me.btnRecalcularStock, Me.btnAperturaInventario, Me.btnTomaInventario, Me.btnStockFecha, Me.btnAnalisisMovimiento, Me.btnAnalisisStock, Me.btnStock2, Me.btnInventarioInicial, Me.btnListaConsignaciones, Me.btnLiquidarConsignaciones, Me.btnStockConListaPrecios, Me.btnAnalisisVenta2, Me.btnVentaVendedor2, Me.btnRankingproductos2, Me.btnRankingCliente2, Me.btnProductos, Me.btnImpresionEtiquetas, Me.btnCambioClave, Me.btnActualización, Me.btnKardexProducto, Me.btnProductosVendidos, Me.btnRecalcular, Me.btnNuevaTarjeta, Me.btnConsultaSaldosPuntos, Me.btnMovimientosPuntos, Me.btnPuntosChic2, Me.btnRecepcionDespachos, Me.btnGiftCard, Me.btnCuentasXCobrar, Me.btnEntreTiendas, Me.btnAvanceMeta, Me.btnSeguimientoTRF, Me.btnRegAsistencia, Me.btnincidentes, Me.btnEntradaOC, Me.btnActualizarSqlCompact, Me.BarButtonItem2, Me.btnVentasLocal, Me.btnVentaOnline, Me.btnPedidosWeb, Me.btnCampañaActualizacionDatos})
        Me.RibbonControl.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl.MaxItemId = 206
        Me.RibbonControl.Name = "RibbonControl"
        Me.RibbonControl.PageHeaderItemLinks.Add(Me.comboEmpresa)
        Me.RibbonControl.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage3})
        Me.RibbonControl.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.cbEmpresa, Me.RepositoryItemMarqueeProgressBar1})
        Me.RibbonControl.Size = New System.Drawing.Size(1136, 157)
        Me.RibbonControl.StatusBar = Me.RibbonStatusBar
        '
        'BarAndDockingController1
        '
        Me.BarAndDockingController1.LookAndFeel.SkinName = "Blueprint"
        Me.BarAndDockingController1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.BarAndDockingController1.PropertiesBar.AllowLinkLighting = False
        Me.BarAndDockingController1.PropertiesBar.DefaultGlyphSize = New System.Drawing.Size(16, 16)
        Me.BarAndDockingController1.PropertiesBar.DefaultLargeGlyphSize = New System.Drawing.Size(32, 32)
        '
        'comboEmpresa
        '
        Me.comboEmpresa.Caption = " Empresa : "
        Me.comboEmpresa.Edit = Me.cbEmpresa
        Me.comboEmpresa.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.accept
        Me.comboEmpresa.Id = 2
        Me.comboEmpresa.Name = "comboEmpresa"
        Me.comboEmpresa.Width = 200
        '
        'cbEmpresa
        '
        Me.cbEmpresa.AutoHeight = False
        Me.cbEmpresa.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cbEmpresa.Columns.AddRange(New DevExpress.XtraEditors.Controls.LookUpColumnInfo() {New DevExpress.XtraEditors.Controls.LookUpColumnInfo("codigo_empresa", "Codigo", 20, DevExpress.Utils.FormatType.None, "", False, DevExpress.Utils.HorzAlignment.[Default]), New DevExpress.XtraEditors.Controls.LookUpColumnInfo("empresa", "Empresa")})
        Me.cbEmpresa.DisplayMember = "empresa"
        Me.cbEmpresa.Name = "cbEmpresa"
        Me.cbEmpresa.NullText = "[Empresa]"
        Me.cbEmpresa.ShowHeader = False
        Me.cbEmpresa.ValueMember = "idempresa"
        '
        'gNombreUsuario
        '
        Me.gNombreUsuario.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        Me.gNombreUsuario.Caption = "usuario"
        Me.gNombreUsuario.Edit = Me.RepositoryItemMarqueeProgressBar1
        Me.gNombreUsuario.EditValue = "TORBERIO ERP"
        Me.gNombreUsuario.Id = 6
        Me.gNombreUsuario.Name = "gNombreUsuario"
        Me.gNombreUsuario.Width = 100
        '
        'RepositoryItemMarqueeProgressBar1
        '
        Me.RepositoryItemMarqueeProgressBar1.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.RepositoryItemMarqueeProgressBar1.Appearance.ForeColor = System.Drawing.Color.Maroon
        Me.RepositoryItemMarqueeProgressBar1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.RepositoryItemMarqueeProgressBar1.MarqueeAnimationSpeed = 250
        Me.RepositoryItemMarqueeProgressBar1.Name = "RepositoryItemMarqueeProgressBar1"
        Me.RepositoryItemMarqueeProgressBar1.ProgressAnimationMode = DevExpress.Utils.Drawing.ProgressAnimationMode.Cycle
        Me.RepositoryItemMarqueeProgressBar1.ShowTitle = True
        '
        'BarStaticItem1
        '
        Me.BarStaticItem1.Caption = "POS ONLINE"
        Me.BarStaticItem1.Id = 53
        Me.BarStaticItem1.ItemAppearance.Normal.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BarStaticItem1.ItemAppearance.Normal.ForeColor = System.Drawing.Color.White
        Me.BarStaticItem1.ItemAppearance.Normal.Options.UseFont = True
        Me.BarStaticItem1.ItemAppearance.Normal.Options.UseForeColor = True
        Me.BarStaticItem1.Name = "BarStaticItem1"
        Me.BarStaticItem1.TextAlignment = System.Drawing.StringAlignment.Near
        '
        'btnAfiliado
        '
        Me.btnAfiliado.Caption = "Afiliado"
        Me.btnAfiliado.Id = 115
        Me.btnAfiliado.LargeGlyph = CType(resources.GetObject("btnAfiliado.LargeGlyph"), System.Drawing.Image)
        Me.btnAfiliado.LargeWidth = 70
        Me.btnAfiliado.Name = "btnAfiliado"
        Me.btnAfiliado.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnClienes
        '
        Me.btnClienes.Caption = "Clientes"
        Me.btnClienes.Id = 123
        Me.btnClienes.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.add_user1
        Me.btnClienes.LargeWidth = 70
        Me.btnClienes.Name = "btnClienes"
        '
        'btnLiquidacionVentas
        '
        Me.btnLiquidacionVentas.Caption = "Ventas"
        Me.btnLiquidacionVentas.Id = 125
        Me.btnLiquidacionVentas.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.note
        Me.btnLiquidacionVentas.LargeWidth = 70
        Me.btnLiquidacionVentas.Name = "btnLiquidacionVentas"
        '
        'btnliquidacionComodato
        '
        Me.btnliquidacionComodato.Caption = "Comodato"
        Me.btnliquidacionComodato.Id = 127
        Me.btnliquidacionComodato.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.note
        Me.btnliquidacionComodato.LargeWidth = 70
        Me.btnliquidacionComodato.Name = "btnliquidacionComodato"
        '
        'btnVendedores
        '
        Me.btnVendedores.Caption = "Vendedores"
        Me.btnVendedores.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnVendedores.Id = 129
        Me.btnVendedores.Name = "btnVendedores"
        '
        'btnFormaPago
        '
        Me.btnFormaPago.Caption = "Formas de Pago"
        Me.btnFormaPago.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnFormaPago.Id = 130
        Me.btnFormaPago.Name = "btnFormaPago"
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "BarButtonItem1"
        Me.BarButtonItem1.Id = 133
        Me.BarButtonItem1.Name = "BarButtonItem1"
        '
        'BarStaticItem2
        '
        Me.BarStaticItem2.Caption = "BarStaticItem2"
        Me.BarStaticItem2.Id = 134
        Me.BarStaticItem2.Name = "BarStaticItem2"
        Me.BarStaticItem2.TextAlignment = System.Drawing.StringAlignment.Near
        '
        'btnSerieDocumento
        '
        Me.btnSerieDocumento.Caption = "Serie Documentos"
        Me.btnSerieDocumento.Id = 135
        Me.btnSerieDocumento.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.edit_page
        Me.btnSerieDocumento.LargeWidth = 70
        Me.btnSerieDocumento.Name = "btnSerieDocumento"
        '
        'btnTipoCambio
        '
        Me.btnTipoCambio.Caption = "Tipo de Cambio"
        Me.btnTipoCambio.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnTipoCambio.Id = 136
        Me.btnTipoCambio.Name = "btnTipoCambio"
        '
        'btnGuiasRemision
        '
        Me.btnGuiasRemision.Caption = "Guías de Remisión"
        Me.btnGuiasRemision.Id = 142
        Me.btnGuiasRemision.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.shopping_cart
        Me.btnGuiasRemision.LargeWidth = 65
        Me.btnGuiasRemision.Name = "btnGuiasRemision"
        '
        'btnListaPrecios
        '
        Me.btnListaPrecios.Caption = "Lista de Precios"
        Me.btnListaPrecios.Id = 143
        Me.btnListaPrecios.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.book_accept
        Me.btnListaPrecios.LargeWidth = 70
        Me.btnListaPrecios.Name = "btnListaPrecios"
        '
        'btnTipoPrecio
        '
        Me.btnTipoPrecio.Caption = "Tipo de Precio"
        Me.btnTipoPrecio.Id = 144
        Me.btnTipoPrecio.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.add_pages
        Me.btnTipoPrecio.LargeWidth = 70
        Me.btnTipoPrecio.Name = "btnTipoPrecio"
        '
        'btnVentaRapida
        '
        Me.btnVentaRapida.Caption = "Venta Rapida"
        Me.btnVentaRapida.Id = 145
        Me.btnVentaRapida.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.shopping_cart
        Me.btnVentaRapida.LargeWidth = 60
        Me.btnVentaRapida.Name = "btnVentaRapida"
        '
        'btnParametros
        '
        Me.btnParametros.Caption = "Parametros de Venta"
        Me.btnParametros.Id = 147
        Me.btnParametros.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.process_info
        Me.btnParametros.LargeWidth = 70
        Me.btnParametros.MergeType = DevExpress.XtraBars.BarMenuMerge.MergeItems
        Me.btnParametros.Name = "btnParametros"
        '
        'btnCajaRegistradora
        '
        Me.btnCajaRegistradora.Caption = "Caja Registradora"
        Me.btnCajaRegistradora.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnCajaRegistradora.Id = 148
        Me.btnCajaRegistradora.Name = "btnCajaRegistradora"
        Me.btnCajaRegistradora.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnListaVentas
        '
        Me.btnListaVentas.Caption = "Lista de Ventas"
        Me.btnListaVentas.Id = 149
        Me.btnListaVentas.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.sale
        Me.btnListaVentas.LargeWidth = 60
        Me.btnListaVentas.Name = "btnListaVentas"
        '
        'btnMovimientoCaja
        '
        Me.btnMovimientoCaja.Caption = "Movimiento Caja"
        Me.btnMovimientoCaja.Enabled = False
        Me.btnMovimientoCaja.Id = 150
        Me.btnMovimientoCaja.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.book_search
        Me.btnMovimientoCaja.LargeWidth = 62
        Me.btnMovimientoCaja.Name = "btnMovimientoCaja"
        Me.btnMovimientoCaja.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnCierreCaja
        '
        Me.btnCierreCaja.Caption = "Cierre Caja"
        Me.btnCierreCaja.Id = 151
        Me.btnCierreCaja.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.note_accept
        Me.btnCierreCaja.LargeWidth = 60
        Me.btnCierreCaja.Name = "btnCierreCaja"
        '
        'btnNotaCredito
        '
        Me.btnNotaCredito.Caption = "Nota de Credito"
        Me.btnNotaCredito.Id = 153
        Me.btnNotaCredito.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.folder_down
        Me.btnNotaCredito.LargeWidth = 60
        Me.btnNotaCredito.Name = "btnNotaCredito"
        '
        'btnDevolucionDinero
        '
        Me.btnDevolucionDinero.Caption = "Devolución Dinero"
        Me.btnDevolucionDinero.Id = 154
        Me.btnDevolucionDinero.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.page_delete
        Me.btnDevolucionDinero.LargeWidth = 60
        Me.btnDevolucionDinero.Name = "btnDevolucionDinero"
        Me.btnDevolucionDinero.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnAnalisisVenta
        '
        Me.btnAnalisisVenta.Caption = "Analisis de Ventas"
        Me.btnAnalisisVenta.Id = 155
        Me.btnAnalisisVenta.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.chart
        Me.btnAnalisisVenta.LargeWidth = 60
        Me.btnAnalisisVenta.Name = "btnAnalisisVenta"
        '
        'btnVentaVenderes
        '
        Me.btnVentaVenderes.Caption = "Ventas por Vendedor"
        Me.btnVentaVenderes.Id = 156
        Me.btnVentaVenderes.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.user_search
        Me.btnVentaVenderes.LargeWidth = 62
        Me.btnVentaVenderes.Name = "btnVentaVenderes"
        '
        'btnRankingProducto
        '
        Me.btnRankingProducto.Caption = "Ranking por Producto"
        Me.btnRankingProducto.Id = 157
        Me.btnRankingProducto.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.chart1
        Me.btnRankingProducto.LargeWidth = 62
        Me.btnRankingProducto.Name = "btnRankingProducto"
        '
        'btnStockDocumentos
        '
        Me.btnStockDocumentos.Caption = "Stocks"
        Me.btnStockDocumentos.Id = 158
        Me.btnStockDocumentos.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.notebook_search
        Me.btnStockDocumentos.LargeWidth = 60
        Me.btnStockDocumentos.Name = "btnStockDocumentos"
        Me.btnStockDocumentos.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnRankingCliente
        '
        Me.btnRankingCliente.Caption = "Ranking por Cliente"
        Me.btnRankingCliente.Id = 159
        Me.btnRankingCliente.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.users
        Me.btnRankingCliente.LargeWidth = 62
        Me.btnRankingCliente.Name = "btnRankingCliente"
        '
        'btnParteEntrada
        '
        Me.btnParteEntrada.Caption = "Parte de Entrada"
        Me.btnParteEntrada.Id = 161
        Me.btnParteEntrada.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.page_next
        Me.btnParteEntrada.LargeWidth = 70
        Me.btnParteEntrada.Name = "btnParteEntrada"
        '
        'btnParteSalida
        '
        Me.btnParteSalida.Caption = "Parte de Salida"
        Me.btnParteSalida.Id = 162
        Me.btnParteSalida.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.page_previous
        Me.btnParteSalida.LargeWidth = 70
        Me.btnParteSalida.Name = "btnParteSalida"
        '
        'btnProveedores
        '
        Me.btnProveedores.Caption = "Proveedores"
        Me.btnProveedores.Id = 163
        Me.btnProveedores.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.add_user1
        Me.btnProveedores.LargeWidth = 70
        Me.btnProveedores.Name = "btnProveedores"
        '
        'btnRecalcularStock
        '
        Me.btnRecalcularStock.Caption = "Recalcular Stock"
        Me.btnRecalcularStock.Id = 164
        Me.btnRecalcularStock.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.process_down
        Me.btnRecalcularStock.LargeWidth = 65
        Me.btnRecalcularStock.Name = "btnRecalcularStock"
        '
        'btnAperturaInventario
        '
        Me.btnAperturaInventario.Caption = "Apertura Inventario Inicial"
        Me.btnAperturaInventario.Id = 165
        Me.btnAperturaInventario.Name = "btnAperturaInventario"
        '
        'btnTomaInventario
        '
        Me.btnTomaInventario.Caption = "Toma de Inventario"
        Me.btnTomaInventario.Id = 166
        Me.btnTomaInventario.Name = "btnTomaInventario"
        '
        'btnStockFecha
        '
        Me.btnStockFecha.Caption = "Stock a la fecha"
        Me.btnStockFecha.Id = 167
        Me.btnStockFecha.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.calendar
        Me.btnStockFecha.LargeWidth = 65
        Me.btnStockFecha.Name = "btnStockFecha"
        '
        'btnAnalisisMovimiento
        '
        Me.btnAnalisisMovimiento.Caption = "Análisis de Movimiento"
        Me.btnAnalisisMovimiento.Id = 168
        Me.btnAnalisisMovimiento.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.notebook_search
        Me.btnAnalisisMovimiento.LargeWidth = 65
        Me.btnAnalisisMovimiento.Name = "btnAnalisisMovimiento"
        '
        'btnAnalisisStock
        '
        Me.btnAnalisisStock.Caption = "Análisis de Stock"
        Me.btnAnalisisStock.Id = 169
        Me.btnAnalisisStock.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.folder_search
        Me.btnAnalisisStock.LargeWidth = 65
        Me.btnAnalisisStock.Name = "btnAnalisisStock"
        '
        'btnStock2
        '
        Me.btnStock2.Caption = "Stock"
        Me.btnStock2.Id = 171
        Me.btnStock2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.notebook_search
        Me.btnStock2.LargeWidth = 65
        Me.btnStock2.Name = "btnStock2"
        Me.btnStock2.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnInventarioInicial
        '
        Me.btnInventarioInicial.Caption = "Inventario Inicial"
        Me.btnInventarioInicial.Id = 172
        Me.btnInventarioInicial.Name = "btnInventarioInicial"
        '
        'btnListaConsignaciones
        '
        Me.btnListaConsignaciones.Caption = "Lista Consiganciones"
        Me.btnListaConsignaciones.Id = 173
        Me.btnListaConsignaciones.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.page_add
        Me.btnListaConsignaciones.LargeWidth = 80
        Me.btnListaConsignaciones.Name = "btnListaConsignaciones"
        '
        'btnLiquidarConsignaciones
        '
        Me.btnLiquidarConsignaciones.Caption = "Liquidar Consignaciones"
        Me.btnLiquidarConsignaciones.Id = 174
        Me.btnLiquidarConsignaciones.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.phone_book_edit
        Me.btnLiquidarConsignaciones.LargeWidth = 80
        Me.btnLiquidarConsignaciones.Name = "btnLiquidarConsignaciones"
        '
        'btnStockConListaPrecios
        '
        Me.btnStockConListaPrecios.Caption = "Stock y PVP"
        Me.btnStockConListaPrecios.Id = 175
        Me.btnStockConListaPrecios.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.book_accept
        Me.btnStockConListaPrecios.LargeWidth = 65
        Me.btnStockConListaPrecios.Name = "btnStockConListaPrecios"
        Me.btnStockConListaPrecios.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnAnalisisVenta2
        '
        Me.btnAnalisisVenta2.Caption = "Análisis de Venta"
        Me.btnAnalisisVenta2.Id = 176
        Me.btnAnalisisVenta2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.chart
        Me.btnAnalisisVenta2.LargeWidth = 65
        Me.btnAnalisisVenta2.Name = "btnAnalisisVenta2"
        '
        'btnVentaVendedor2
        '
        Me.btnVentaVendedor2.Caption = "Venta por Vendedor"
        Me.btnVentaVendedor2.Id = 177
        Me.btnVentaVendedor2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.user_search
        Me.btnVentaVendedor2.LargeWidth = 65
        Me.btnVentaVendedor2.Name = "btnVentaVendedor2"
        '
        'btnRankingproductos2
        '
        Me.btnRankingproductos2.Caption = "Ranking de Productos"
        Me.btnRankingproductos2.Id = 178
        Me.btnRankingproductos2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.chart1
        Me.btnRankingproductos2.LargeWidth = 65
        Me.btnRankingproductos2.Name = "btnRankingproductos2"
        '
        'btnRankingCliente2
        '
        Me.btnRankingCliente2.Caption = "Ranking por Cliente"
        Me.btnRankingCliente2.Id = 179
        Me.btnRankingCliente2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.users
        Me.btnRankingCliente2.LargeWidth = 65
        Me.btnRankingCliente2.Name = "btnRankingCliente2"
        '
        'btnProductos
        '
        Me.btnProductos.Caption = "Productos"
        Me.btnProductos.Id = 180
        Me.btnProductos.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.tablet
        Me.btnProductos.LargeWidth = 65
        Me.btnProductos.Name = "btnProductos"
        '
        'btnImpresionEtiquetas
        '
        Me.btnImpresionEtiquetas.Caption = "Impresión de Etiquetas"
        Me.btnImpresionEtiquetas.Id = 181
        Me.btnImpresionEtiquetas.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.sale2
        Me.btnImpresionEtiquetas.Name = "btnImpresionEtiquetas"
        '
        'btnCambioClave
        '
        Me.btnCambioClave.Caption = "Cambio de Clave"
        Me.btnCambioClave.Id = 182
        Me.btnCambioClave.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.lock
        Me.btnCambioClave.LargeWidth = 65
        Me.btnCambioClave.Name = "btnCambioClave"
        Me.btnCambioClave.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnActualización
        '
        Me.btnActualización.Caption = "Buscar Actualización"
        Me.btnActualización.Id = 183
        Me.btnActualización.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.globe
        Me.btnActualización.LargeWidth = 65
        Me.btnActualización.Name = "btnActualización"
        '
        'btnKardexProducto
        '
        Me.btnKardexProducto.Caption = "Kardex por Producto"
        Me.btnKardexProducto.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnKardexProducto.Id = 184
        Me.btnKardexProducto.Name = "btnKardexProducto"
        '
        'btnProductosVendidos
        '
        Me.btnProductosVendidos.Caption = "Productos Vendidos"
        Me.btnProductosVendidos.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnProductosVendidos.Id = 185
        Me.btnProductosVendidos.Name = "btnProductosVendidos"
        '
        'btnRecalcular
        '
        Me.btnRecalcular.Caption = "Recalcular Stock"
        Me.btnRecalcular.Id = 186
        Me.btnRecalcular.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.process_down
        Me.btnRecalcular.LargeWidth = 65
        Me.btnRecalcular.Name = "btnRecalcular"
        '
        'btnNuevaTarjeta
        '
        Me.btnNuevaTarjeta.Caption = "Nueva Tarjeta Puntos Chic"
        Me.btnNuevaTarjeta.Id = 187
        Me.btnNuevaTarjeta.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.credit_cart
        Me.btnNuevaTarjeta.Name = "btnNuevaTarjeta"
        Me.btnNuevaTarjeta.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnConsultaSaldosPuntos
        '
        Me.btnConsultaSaldosPuntos.Caption = "Consulta de Saldos"
        Me.btnConsultaSaldosPuntos.Id = 188
        Me.btnConsultaSaldosPuntos.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.shopping_cart
        Me.btnConsultaSaldosPuntos.LargeWidth = 65
        Me.btnConsultaSaldosPuntos.Name = "btnConsultaSaldosPuntos"
        '
        'btnMovimientosPuntos
        '
        Me.btnMovimientosPuntos.Caption = "Movimientos"
        Me.btnMovimientosPuntos.Id = 189
        Me.btnMovimientosPuntos.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.phone_book_edit
        Me.btnMovimientosPuntos.LargeWidth = 65
        Me.btnMovimientosPuntos.Name = "btnMovimientosPuntos"
        '
        'btnPuntosChic2
        '
        Me.btnPuntosChic2.Caption = "Puntos Chic"
        Me.btnPuntosChic2.Id = 190
        Me.btnPuntosChic2.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.sale
        Me.btnPuntosChic2.LargeWidth = 65
        Me.btnPuntosChic2.Name = "btnPuntosChic2"
        '
        'btnRecepcionDespachos
        '
        Me.btnRecepcionDespachos.Caption = "Recepción Despachos"
        Me.btnRecepcionDespachos.Id = 191
        Me.btnRecepcionDespachos.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.package
        Me.btnRecepcionDespachos.LargeWidth = 60
        Me.btnRecepcionDespachos.Name = "btnRecepcionDespachos"
        '
        'btnGiftCard
        '
        Me.btnGiftCard.Caption = "Gift Card"
        Me.btnGiftCard.Id = 192
        Me.btnGiftCard.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.credit_cart
        Me.btnGiftCard.LargeWidth = 60
        Me.btnGiftCard.Name = "btnGiftCard"
        '
        'btnCuentasXCobrar
        '
        Me.btnCuentasXCobrar.Caption = "Ctas. x  Cobrar"
        Me.btnCuentasXCobrar.Id = 193
        Me.btnCuentasXCobrar.LargeGlyph = CType(resources.GetObject("btnCuentasXCobrar.LargeGlyph"), System.Drawing.Image)
        Me.btnCuentasXCobrar.Name = "btnCuentasXCobrar"
        '
        'btnEntreTiendas
        '
        Me.btnEntreTiendas.Caption = "Transferencias"
        Me.btnEntreTiendas.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnEntreTiendas.Id = 194
        Me.btnEntreTiendas.Name = "btnEntreTiendas"
        '
        'btnAvanceMeta
        '
        Me.btnAvanceMeta.Caption = "Avance de Meta"
        Me.btnAvanceMeta.Id = 195
        Me.btnAvanceMeta.LargeGlyph = CType(resources.GetObject("btnAvanceMeta.LargeGlyph"), System.Drawing.Image)
        Me.btnAvanceMeta.Name = "btnAvanceMeta"
        '
        'btnSeguimientoTRF
        '
        Me.btnSeguimientoTRF.Caption = "Seguimiento de TRF"
        Me.btnSeguimientoTRF.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnSeguimientoTRF.Id = 196
        Me.btnSeguimientoTRF.Name = "btnSeguimientoTRF"
        '
        'btnRegAsistencia
        '
        Me.btnRegAsistencia.Caption = "Reg. Asistencia"
        Me.btnRegAsistencia.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnRegAsistencia.Id = 197
        Me.btnRegAsistencia.Name = "btnRegAsistencia"
        '
        'btnincidentes
        '
        Me.btnincidentes.Caption = "Incidentes"
        Me.btnincidentes.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.btnincidentes.Id = 198
        Me.btnincidentes.Name = "btnincidentes"
        '
        'btnEntradaOC
        '
        Me.btnEntradaOC.Caption = "Entrada con O.C."
        Me.btnEntradaOC.CategoryGuid = New System.Guid("6ffddb2b-9015-4d97-a4c1-91613e0ef537")
        Me.btnEntradaOC.Id = 199
        Me.btnEntradaOC.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.folder_up
        Me.btnEntradaOC.LargeWidth = 65
        Me.btnEntradaOC.Name = "btnEntradaOC"
        '
        'btnActualizarSqlCompact
        '
        Me.btnActualizarSqlCompact.Caption = "Actualizar SqlCompact Local"
        Me.btnActualizarSqlCompact.Id = 200
        Me.btnActualizarSqlCompact.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.database_process
        Me.btnActualizarSqlCompact.Name = "btnActualizarSqlCompact"
        '
        'BarButtonItem2
        '
        Me.BarButtonItem2.Caption = "Concesionario Tortevex"
        Me.BarButtonItem2.Glyph = Global.TelviZo.Asincrono.My.Resources.Resources.green_button
        Me.BarButtonItem2.Id = 201
        Me.BarButtonItem2.Name = "BarButtonItem2"
        '
        'btnVentasLocal
        '
        Me.btnVentasLocal.Caption = "Lista de Ventas Local"
        Me.btnVentasLocal.Id = 202
        Me.btnVentasLocal.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.sale2
        Me.btnVentasLocal.Name = "btnVentasLocal"
        '
        'btnVentaOnline
        '
        Me.btnVentaOnline.Caption = "Venta Ecommerce"
        Me.btnVentaOnline.Id = 203
        Me.btnVentaOnline.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.dollar_currency_sign
        Me.btnVentaOnline.Name = "btnVentaOnline"
        Me.btnVentaOnline.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'btnPedidosWeb
        '
        Me.btnPedidosWeb.Caption = "Pedidos Web"
        Me.btnPedidosWeb.Glyph = CType(resources.GetObject("btnPedidosWeb.Glyph"), System.Drawing.Image)
        Me.btnPedidosWeb.Id = 204
        Me.btnPedidosWeb.LargeGlyph = CType(resources.GetObject("btnPedidosWeb.LargeGlyph"), System.Drawing.Image)
        Me.btnPedidosWeb.Name = "btnPedidosWeb"
        '
        'btnCampañaActualizacionDatos
        '
        Me.btnCampañaActualizacionDatos.Caption = "Campaña Actualizacion Datos"
        Me.btnCampañaActualizacionDatos.Glyph = CType(resources.GetObject("btnCampañaActualizacionDatos.Glyph"), System.Drawing.Image)
        Me.btnCampañaActualizacionDatos.Id = 205
        Me.btnCampañaActualizacionDatos.LargeGlyph = CType(resources.GetObject("btnCampañaActualizacionDatos.LargeGlyph"), System.Drawing.Image)
        Me.btnCampañaActualizacionDatos.Name = "btnCampañaActualizacionDatos"
        '
        'RibbonPage3
        '
        Me.RibbonPage3.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup7, Me.RibbonPageGroup2})
        Me.RibbonPage3.Name = "RibbonPage3"
        Me.RibbonPage3.Text = "Documentos"
        '
        'RibbonPageGroup7
        '
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnVentaRapida)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnPedidosWeb)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnVentasLocal)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnListaVentas)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnGiftCard)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnVentaOnline)
        Me.RibbonPageGroup7.ItemLinks.Add(Me.btnCampañaActualizacionDatos)
        Me.RibbonPageGroup7.Name = "RibbonPageGroup7"
        Me.RibbonPageGroup7.ShowCaptionButton = False
        Me.RibbonPageGroup7.Text = "Movimientos"
        '
        'RibbonPageGroup2
        '
        Me.RibbonPageGroup2.ItemLinks.Add(Me.btnNotaCredito)
        Me.RibbonPageGroup2.Name = "RibbonPageGroup2"
        Me.RibbonPageGroup2.ShowCaptionButton = False
        Me.RibbonPageGroup2.Text = "Devoluciones"
        '
        'RibbonStatusBar
        '
        Me.RibbonStatusBar.BackColor = System.Drawing.Color.Black
        Me.RibbonStatusBar.ItemLinks.Add(Me.gNombreUsuario)
        Me.RibbonStatusBar.ItemLinks.Add(Me.BarStaticItem1)
        Me.RibbonStatusBar.Location = New System.Drawing.Point(0, 485)
        Me.RibbonStatusBar.Name = "RibbonStatusBar"
        Me.RibbonStatusBar.Ribbon = Me.RibbonControl
        Me.RibbonStatusBar.Size = New System.Drawing.Size(1136, 31)
        '
        'ApplicationMenu1
        '
        Me.ApplicationMenu1.Name = "ApplicationMenu1"
        Me.ApplicationMenu1.Ribbon = Me.RibbonControl
        '
        'XtraTabbedMdiManager1
        '
        Me.XtraTabbedMdiManager1.ClosePageButtonShowMode = DevExpress.XtraTab.ClosePageButtonShowMode.InAllTabPageHeaders
        Me.XtraTabbedMdiManager1.Controller = Me.BarAndDockingController2
        Me.XtraTabbedMdiManager1.MdiParent = Me
        '
        'BarAndDockingController2
        '
        Me.BarAndDockingController2.LookAndFeel.SkinName = "Blueprint"
        Me.BarAndDockingController2.LookAndFeel.UseDefaultLookAndFeel = False
        Me.BarAndDockingController2.PropertiesBar.AllowLinkLighting = False
        Me.BarAndDockingController2.PropertiesBar.DefaultGlyphSize = New System.Drawing.Size(16, 16)
        Me.BarAndDockingController2.PropertiesBar.DefaultLargeGlyphSize = New System.Drawing.Size(32, 32)
        '
        'AlertControl1
        '
        Me.AlertControl1.LookAndFeel.SkinName = "Blueprint"
        Me.AlertControl1.LookAndFeel.UseDefaultLookAndFeel = False
        '
        'btnPuntosChic
        '
        Me.btnPuntosChic.Caption = "Puntos Chic"
        Me.btnPuntosChic.Id = 102
        Me.btnPuntosChic.LargeGlyph = Global.TelviZo.Asincrono.My.Resources.Resources.sale
        Me.btnPuntosChic.LargeWidth = 70
        Me.btnPuntosChic.Name = "btnPuntosChic"
        Me.btnPuntosChic.Visibility = DevExpress.XtraBars.BarItemVisibility.OnlyInRuntime
        '
        'Main_Pos_Oline
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1136, 516)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Controls.Add(Me.RibbonControl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.Name = "Main_Pos_Oline"
        Me.Ribbon = Me.RibbonControl
        Me.StatusBar = Me.RibbonStatusBar
        Me.Text = "POS ONLINE"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.RibbonControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarAndDockingController1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cbEmpresa, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemMarqueeProgressBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ApplicationMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.XtraTabbedMdiManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarAndDockingController2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
