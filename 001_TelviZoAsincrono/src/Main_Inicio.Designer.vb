<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main_Inicio
    Inherits DevExpress.XtraEditors.XtraForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main_Inicio))
        Me.GridControl1 = New DevExpress.XtraGrid.GridControl()
        Me.LayoutView1 = New DevExpress.XtraGrid.Views.Layout.LayoutView()
        Me.colModulo = New DevExpress.XtraGrid.Columns.LayoutViewColumn()
        Me.layoutViewField_LayoutViewColumn1 = New DevExpress.XtraGrid.Views.Layout.LayoutViewField()
        Me.colImagen = New DevExpress.XtraGrid.Columns.LayoutViewColumn()
        Me.imgFoto = New DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit()
        Me.layoutViewField_LayoutViewColumn1_2 = New DevExpress.XtraGrid.Views.Layout.LayoutViewField()
        Me.colIDModulo = New DevExpress.XtraGrid.Columns.LayoutViewColumn()
        Me.layoutViewField_LayoutViewColumn1_1 = New DevExpress.XtraGrid.Views.Layout.LayoutViewField()
        Me.LayoutViewCard1 = New DevExpress.XtraGrid.Views.Layout.LayoutViewCard()
        Me.MarqueeProgressBarControl1 = New DevExpress.XtraEditors.MarqueeProgressBarControl()
        Me.cmdSalir = New DevExpress.XtraEditors.SimpleButton()
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.labUsuario = New DevExpress.XtraEditors.LabelControl()
        Me.cmdIngresar = New DevExpress.XtraEditors.SimpleButton()
        Me.cmdCambio = New DevExpress.XtraEditors.SimpleButton()
        Me.AlertControl1 = New DevExpress.XtraBars.Alerter.AlertControl(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.layoutViewField_LayoutViewColumn1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgFoto, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.layoutViewField_LayoutViewColumn1_2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.layoutViewField_LayoutViewColumn1_1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutViewCard1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MarqueeProgressBarControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GridControl1
        '
        Me.GridControl1.BackgroundImage = CType(resources.GetObject("GridControl1.BackgroundImage"), System.Drawing.Image)
        Me.GridControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridControl1.Location = New System.Drawing.Point(0, 0)
        Me.GridControl1.LookAndFeel.SkinName = "Black"
        Me.GridControl1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.GridControl1.MainView = Me.LayoutView1
        Me.GridControl1.Name = "GridControl1"
        Me.GridControl1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.imgFoto})
        Me.GridControl1.Size = New System.Drawing.Size(650, 350)
        Me.GridControl1.TabIndex = 0
        Me.GridControl1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.LayoutView1})
        '
        'LayoutView1
        '
        Me.LayoutView1.ActiveFilterEnabled = False
        Me.LayoutView1.Appearance.CardCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LayoutView1.Appearance.CardCaption.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.LayoutView1.Appearance.CardCaption.Options.UseFont = True
        Me.LayoutView1.Appearance.CardCaption.Options.UseForeColor = True
        Me.LayoutView1.Appearance.ViewBackground.BackColor = System.Drawing.Color.Black
        Me.LayoutView1.Appearance.ViewBackground.BackColor2 = System.Drawing.Color.Gray
        Me.LayoutView1.Appearance.ViewBackground.Options.UseBackColor = True
        Me.LayoutView1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Style3D
        Me.LayoutView1.CardCaptionFormat = "{2}"
        Me.LayoutView1.CardMinSize = New System.Drawing.Size(200, 190)
        Me.LayoutView1.Columns.AddRange(New DevExpress.XtraGrid.Columns.LayoutViewColumn() {Me.colModulo, Me.colImagen, Me.colIDModulo})
        Me.LayoutView1.GridControl = Me.GridControl1
        Me.LayoutView1.HiddenItems.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.layoutViewField_LayoutViewColumn1, Me.layoutViewField_LayoutViewColumn1_1})
        Me.LayoutView1.Name = "LayoutView1"
        Me.LayoutView1.OptionsBehavior.AllowExpandCollapse = False
        Me.LayoutView1.OptionsBehavior.Editable = False
        Me.LayoutView1.OptionsBehavior.ScrollVisibility = DevExpress.XtraGrid.Views.Base.ScrollVisibility.Never
        Me.LayoutView1.OptionsCarouselMode.BottomCardAlphaLevel = 1.0!
        Me.LayoutView1.OptionsCarouselMode.BottomCardScale = 0.5!
        Me.LayoutView1.OptionsCarouselMode.CardCount = 5
        Me.LayoutView1.OptionsCarouselMode.FrameCount = 600
        Me.LayoutView1.OptionsCarouselMode.FrameDelay = 5000
        Me.LayoutView1.OptionsCarouselMode.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High
        Me.LayoutView1.OptionsCarouselMode.PitchAngle = 1.3!
        Me.LayoutView1.OptionsCustomization.AllowFilter = False
        Me.LayoutView1.OptionsCustomization.AllowSort = False
        Me.LayoutView1.OptionsCustomization.ShowGroupCardCaptions = False
        Me.LayoutView1.OptionsCustomization.ShowGroupCardIndents = False
        Me.LayoutView1.OptionsCustomization.ShowGroupCards = False
        Me.LayoutView1.OptionsCustomization.ShowGroupFields = False
        Me.LayoutView1.OptionsCustomization.ShowGroupHiddenItems = False
        Me.LayoutView1.OptionsCustomization.ShowGroupLayout = False
        Me.LayoutView1.OptionsCustomization.ShowGroupLayoutTreeView = False
        Me.LayoutView1.OptionsCustomization.ShowGroupView = False
        Me.LayoutView1.OptionsCustomization.ShowResetShrinkButtons = False
        Me.LayoutView1.OptionsCustomization.ShowSaveLoadLayoutButtons = False
        Me.LayoutView1.OptionsFilter.AllowColumnMRUFilterList = False
        Me.LayoutView1.OptionsFilter.AllowMRUFilterList = False
        Me.LayoutView1.OptionsItemText.AlignMode = DevExpress.XtraGrid.Views.Layout.FieldTextAlignMode.AutoSize
        Me.LayoutView1.OptionsView.AnimationType = DevExpress.XtraGrid.Views.Base.GridAnimationType.AnimateAllContent
        Me.LayoutView1.OptionsView.ShowCardExpandButton = False
        Me.LayoutView1.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.LayoutView1.OptionsView.ShowHeaderPanel = False
        Me.LayoutView1.OptionsView.ViewMode = DevExpress.XtraGrid.Views.Layout.LayoutViewMode.Carousel
        Me.LayoutView1.PaintStyleName = "Skin"
        Me.LayoutView1.SynchronizeClones = False
        Me.LayoutView1.TemplateCard = Me.LayoutViewCard1
        '
        'colModulo
        '
        Me.colModulo.Caption = "Módulo"
        Me.colModulo.FieldName = "modulo"
        Me.colModulo.LayoutViewField = Me.layoutViewField_LayoutViewColumn1
        Me.colModulo.Name = "colModulo"
        '
        'layoutViewField_LayoutViewColumn1
        '
        Me.layoutViewField_LayoutViewColumn1.EditorPreferredWidth = 189
        Me.layoutViewField_LayoutViewColumn1.Location = New System.Drawing.Point(0, 0)
        Me.layoutViewField_LayoutViewColumn1.Name = "layoutViewField_LayoutViewColumn1"
        Me.layoutViewField_LayoutViewColumn1.Size = New System.Drawing.Size(194, 39)
        Me.layoutViewField_LayoutViewColumn1.TextLocation = DevExpress.Utils.Locations.Left
        Me.layoutViewField_LayoutViewColumn1.TextSize = New System.Drawing.Size(38, 13)
        '
        'colImagen
        '
        Me.colImagen.ColumnEdit = Me.imgFoto
        Me.colImagen.FieldName = "foto"
        Me.colImagen.LayoutViewField = Me.layoutViewField_LayoutViewColumn1_2
        Me.colImagen.Name = "colImagen"
        '
        'imgFoto
        '
        Me.imgFoto.Name = "imgFoto"
        Me.imgFoto.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        '
        'layoutViewField_LayoutViewColumn1_2
        '
        Me.layoutViewField_LayoutViewColumn1_2.EditorPreferredWidth = 183
        Me.layoutViewField_LayoutViewColumn1_2.ImageAlignment = System.Drawing.ContentAlignment.TopCenter
        Me.layoutViewField_LayoutViewColumn1_2.Location = New System.Drawing.Point(0, 0)
        Me.layoutViewField_LayoutViewColumn1_2.Name = "layoutViewField_LayoutViewColumn1_2"
        Me.layoutViewField_LayoutViewColumn1_2.Size = New System.Drawing.Size(194, 60)
        Me.layoutViewField_LayoutViewColumn1_2.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize
        Me.layoutViewField_LayoutViewColumn1_2.TextSize = New System.Drawing.Size(0, 0)
        Me.layoutViewField_LayoutViewColumn1_2.TextToControlDistance = 0
        Me.layoutViewField_LayoutViewColumn1_2.TextVisible = False
        '
        'colIDModulo
        '
        Me.colIDModulo.Caption = "ID Modulo"
        Me.colIDModulo.FieldName = "idmodulo"
        Me.colIDModulo.LayoutViewField = Me.layoutViewField_LayoutViewColumn1_1
        Me.colIDModulo.Name = "colIDModulo"
        '
        'layoutViewField_LayoutViewColumn1_1
        '
        Me.layoutViewField_LayoutViewColumn1_1.EditorPreferredWidth = 10
        Me.layoutViewField_LayoutViewColumn1_1.Location = New System.Drawing.Point(0, 33)
        Me.layoutViewField_LayoutViewColumn1_1.Name = "layoutViewField_LayoutViewColumn1_1"
        Me.layoutViewField_LayoutViewColumn1_1.Size = New System.Drawing.Size(194, 27)
        Me.layoutViewField_LayoutViewColumn1_1.TextSize = New System.Drawing.Size(38, 20)
        '
        'LayoutViewCard1
        '
        Me.LayoutViewCard1.CustomizationFormText = "LayoutViewCard1"
        Me.LayoutViewCard1.HeaderButtonsLocation = DevExpress.Utils.GroupElementLocation.AfterText
        Me.LayoutViewCard1.Items.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.layoutViewField_LayoutViewColumn1_2})
        Me.LayoutViewCard1.Name = "LayoutViewCard1"
        Me.LayoutViewCard1.Padding = New DevExpress.XtraLayout.Utils.Padding(2, 2, 2, 2)
        Me.LayoutViewCard1.Text = "TemplateCard"
        Me.LayoutViewCard1.TextLocation = DevExpress.Utils.Locations.[Default]
        '
        'MarqueeProgressBarControl1
        '
        Me.MarqueeProgressBarControl1.EditValue = "TORBERIO ERP"
        Me.MarqueeProgressBarControl1.Location = New System.Drawing.Point(420, 3)
        Me.MarqueeProgressBarControl1.Name = "MarqueeProgressBarControl1"
        Me.MarqueeProgressBarControl1.Properties.Appearance.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MarqueeProgressBarControl1.Properties.Appearance.ForeColor = System.Drawing.Color.DarkRed
        Me.MarqueeProgressBarControl1.Properties.LookAndFeel.SkinName = "The Asphalt World"
        Me.MarqueeProgressBarControl1.Properties.LookAndFeel.UseDefaultLookAndFeel = False
        Me.MarqueeProgressBarControl1.Properties.MarqueeAnimationSpeed = 200
        Me.MarqueeProgressBarControl1.Properties.ProgressAnimationMode = DevExpress.Utils.Drawing.ProgressAnimationMode.PingPong
        Me.MarqueeProgressBarControl1.Properties.ReadOnly = True
        Me.MarqueeProgressBarControl1.Properties.ShowTitle = True
        Me.MarqueeProgressBarControl1.Size = New System.Drawing.Size(199, 20)
        Me.MarqueeProgressBarControl1.TabIndex = 1
        '
        'cmdSalir
        '
        Me.cmdSalir.Appearance.Font = New System.Drawing.Font("Arial Black", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSalir.Appearance.Options.UseFont = True
        Me.cmdSalir.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.cmdSalir.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdSalir.ImageLocation = DevExpress.XtraEditors.ImageLocation.BottomRight
        Me.cmdSalir.Location = New System.Drawing.Point(625, -4)
        Me.cmdSalir.LookAndFeel.SkinName = "The Asphalt World"
        Me.cmdSalir.LookAndFeel.UseDefaultLookAndFeel = False
        Me.cmdSalir.Name = "cmdSalir"
        Me.cmdSalir.Size = New System.Drawing.Size(19, 19)
        Me.cmdSalir.TabIndex = 4
        Me.cmdSalir.Text = "x"
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.MarqueeProgressBarControl1)
        Me.PanelControl1.Controls.Add(Me.labUsuario)
        Me.PanelControl1.Controls.Add(Me.cmdSalir)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(650, 28)
        Me.PanelControl1.TabIndex = 5
        '
        'labUsuario
        '
        Me.labUsuario.Appearance.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.labUsuario.Appearance.ForeColor = System.Drawing.Color.Black
        Me.labUsuario.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.labUsuario.Location = New System.Drawing.Point(5, 7)
        Me.labUsuario.Name = "labUsuario"
        Me.labUsuario.Size = New System.Drawing.Size(52, 13)
        Me.labUsuario.TabIndex = 7
        Me.labUsuario.Text = "USUARIO"
        '
        'cmdIngresar
        '
        Me.cmdIngresar.Image = CType(resources.GetObject("cmdIngresar.Image"), System.Drawing.Image)
        Me.cmdIngresar.ImageLocation = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.cmdIngresar.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.cmdIngresar.Location = New System.Drawing.Point(278, 299)
        Me.cmdIngresar.LookAndFeel.SkinName = "Black"
        Me.cmdIngresar.LookAndFeel.UseDefaultLookAndFeel = False
        Me.cmdIngresar.Name = "cmdIngresar"
        Me.cmdIngresar.Size = New System.Drawing.Size(87, 49)
        Me.cmdIngresar.TabIndex = 6
        Me.cmdIngresar.Text = "&Ingresar"
        Me.cmdIngresar.Visible = False
        '
        'cmdCambio
        '
        Me.cmdCambio.Image = CType(resources.GetObject("cmdCambio.Image"), System.Drawing.Image)
        Me.cmdCambio.Location = New System.Drawing.Point(3, 317)
        Me.cmdCambio.LookAndFeel.SkinName = "VS2010"
        Me.cmdCambio.LookAndFeel.UseDefaultLookAndFeel = False
        Me.cmdCambio.Name = "cmdCambio"
        Me.cmdCambio.Size = New System.Drawing.Size(34, 32)
        Me.cmdCambio.TabIndex = 8
        '
        'AlertControl1
        '
        Me.AlertControl1.AutoFormDelay = 5000
        Me.AlertControl1.ControlBoxPosition = DevExpress.XtraBars.Alerter.AlertFormControlBoxPosition.Right
        Me.AlertControl1.FormDisplaySpeed = DevExpress.XtraBars.Alerter.AlertFormDisplaySpeed.Slow
        Me.AlertControl1.LookAndFeel.SkinName = "Money Twins"
        Me.AlertControl1.LookAndFeel.UseDefaultLookAndFeel = False
        Me.AlertControl1.ShowCloseButton = False
        Me.AlertControl1.ShowPinButton = False
        Me.AlertControl1.ShowToolTips = False
        '
        'Timer1
        '
        '
        'BackgroundWorker1
        '
        '
        'Main_Inicio
        '
        Me.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.Appearance.BackColor2 = System.Drawing.Color.Transparent
        Me.Appearance.ForeColor = System.Drawing.Color.Transparent
        Me.Appearance.Options.UseBackColor = True
        Me.Appearance.Options.UseForeColor = True
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImageLayoutStore = System.Windows.Forms.ImageLayout.Tile
        Me.BackgroundImageStore = CType(resources.GetObject("$this.BackgroundImageStore"), System.Drawing.Image)
        Me.CancelButton = Me.cmdSalir
        Me.ClientSize = New System.Drawing.Size(650, 350)
        Me.Controls.Add(Me.cmdCambio)
        Me.Controls.Add(Me.cmdIngresar)
        Me.Controls.Add(Me.PanelControl1)
        Me.Controls.Add(Me.GridControl1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.LookAndFeel.SkinName = "Black"
        Me.LookAndFeel.UseDefaultLookAndFeel = False
        Me.Name = "Main_Inicio"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Inicio"
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.layoutViewField_LayoutViewColumn1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgFoto, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.layoutViewField_LayoutViewColumn1_2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.layoutViewField_LayoutViewColumn1_1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutViewCard1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MarqueeProgressBarControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        Me.PanelControl1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GridControl1 As DevExpress.XtraGrid.GridControl
    Friend WithEvents LayoutView1 As DevExpress.XtraGrid.Views.Layout.LayoutView
    Friend WithEvents colModulo As DevExpress.XtraGrid.Columns.LayoutViewColumn
    Friend WithEvents MarqueeProgressBarControl1 As DevExpress.XtraEditors.MarqueeProgressBarControl
    Friend WithEvents cmdSalir As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents colImagen As DevExpress.XtraGrid.Columns.LayoutViewColumn
    Friend WithEvents imgFoto As DevExpress.XtraEditors.Repository.RepositoryItemPictureEdit
    Friend WithEvents layoutViewField_LayoutViewColumn1 As DevExpress.XtraGrid.Views.Layout.LayoutViewField
    Friend WithEvents layoutViewField_LayoutViewColumn1_2 As DevExpress.XtraGrid.Views.Layout.LayoutViewField
    Friend WithEvents LayoutViewCard1 As DevExpress.XtraGrid.Views.Layout.LayoutViewCard
    Friend WithEvents cmdIngresar As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents labUsuario As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmdCambio As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents colIDModulo As DevExpress.XtraGrid.Columns.LayoutViewColumn
    Friend WithEvents layoutViewField_LayoutViewColumn1_1 As DevExpress.XtraGrid.Views.Layout.LayoutViewField
    Friend WithEvents AlertControl1 As DevExpress.XtraBars.Alerter.AlertControl
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker

End Class
