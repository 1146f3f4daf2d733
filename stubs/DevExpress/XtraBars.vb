' Stand-in for DevExpress WinForms bars, ribbon, alerts and tabbed MDI (XtraBars, XtraTabbedMdi), written
' for this program: only the types and members its forms use. Each bar item hands on to a plain control
' (a Button, a Label, a ComboBox) placed in the ribbon's pages or status bar; skins and appearance do nothing.

Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always = 0
        Never = 1
        OnlyInCustomizing = 2
        OnlyInRuntime = 3
    End Enum

    Public Enum BarMenuMerge
        MergeItems
    End Enum

    Public Enum BarItemLinkAlignment
        [Default]
        Right
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs

        Public Sub New(ByVal item As BarItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As BarItem
    End Class

    Public Delegate Sub ItemClickEventHandler(ByVal sender As Object, ByVal e As ItemClickEventArgs)

    ''' <summary>A bar item shows as one control, made the first time a ribbon page or status bar asks for it.</summary>
    Public MustInherit Class BarItem
        Inherits Component

        Private _caption As String
        Private _visibility As BarItemVisibility
        Private _enabled As Boolean = True
        Private _control As Control

        Public Event ItemClick As ItemClickEventHandler

        Public Property Id As Integer
        Public Property Name As String
        Public Property Glyph As Image
        Public Property LargeGlyph As Image
        Public Property LargeWidth As Integer
        Public Property CategoryGuid As Guid
        Public Property MergeType As BarMenuMerge

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(ByVal value As String)
                _caption = value
                Actualizar()
            End Set
        End Property

        ''' <summary>Always and OnlyInRuntime show the item at run time; Never and OnlyInCustomizing hide it.</summary>
        Public Property Visibility As BarItemVisibility
            Get
                Return _visibility
            End Get
            Set(ByVal value As BarItemVisibility)
                _visibility = value
                Actualizar()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
                Actualizar()
            End Set
        End Property

        Friend ReadOnly Property Control As Control
            Get
                If _control Is Nothing Then
                    _control = CrearControl()
                    Actualizar()
                End If
                Return _control
            End Get
        End Property

        Protected MustOverride Function CrearControl() As Control

        ''' <summary>Brings the control in line with the item's properties; nothing to do before it exists.</summary>
        Protected Overridable Sub Actualizar()
            If _control Is Nothing Then Return
            _control.Visible = (_visibility = BarItemVisibility.Always OrElse _visibility = BarItemVisibility.OnlyInRuntime)
            _control.Enabled = _enabled
        End Sub

        Protected ReadOnly Property Creado As Boolean
            Get
                Return _control IsNot Nothing
            End Get
        End Property

        Protected Sub OnItemClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem

        Private boton As Button

        Protected Overrides Function CrearControl() As Control
            ' A LargeWidth of 0 gives a fixed width of 80 here, and the height is always 68, where
            ' DevExpress sizes the button to its caption and glyph.
            boton = New Button With {.TextImageRelation = TextImageRelation.ImageAboveText, .Margin = New Padding(1),
                                     .Size = New Size(If(LargeWidth > 0, LargeWidth, 80), 68)}
            If LargeGlyph IsNot Nothing Then
                boton.Image = New Bitmap(LargeGlyph, 32, 32)
            ElseIf Glyph IsNot Nothing Then
                boton.Image = New Bitmap(Glyph, 16, 16)
            End If
            AddHandler boton.Click, Sub(sender, e) OnItemClick()
            Return boton
        End Function

        Protected Overrides Sub Actualizar()
            MyBase.Actualizar()
            If Creado Then boton.Text = Caption
        End Sub
    End Class

    Public Class BarStaticItem
        Inherits BarItem

        Private etiqueta As Label

        Public Property TextAlignment As StringAlignment
        Public ReadOnly Property ItemAppearance As New StateAppearances

        Protected Overrides Function CrearControl() As Control
            etiqueta = New Label With {.AutoSize = True, .Margin = New Padding(6)}
            Return etiqueta
        End Function

        Protected Overrides Sub Actualizar()
            MyBase.Actualizar()
            If Creado Then etiqueta.Text = Caption
        End Sub
    End Class

    ''' <summary>
    ''' A caption and an editor: a lookup edit is a drop-down list of its rows, any other editor shows
    ''' EditValue as text. EditValue is held here; the user's choice in the list sets it, while showing
    ''' a value or a new list does not.
    ''' </summary>
    Public Class BarEditItem
        Inherits BarItem

        Private _editValue As Object
        Private mostrando As Boolean
        Private etiqueta As Label
        Private editor As Control

        Public Property Edit As RepositoryItem
        Public Property Width As Integer
        Public Property Alignment As BarItemLinkAlignment

        Public Property EditValue As Object
            Get
                Return _editValue
            End Get
            Set(ByVal value As Object)
                _editValue = value
                Actualizar()
            End Set
        End Property

        Protected Overrides Function CrearControl() As Control
            etiqueta = New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
            Dim lookUp As RepositoryItemLookUpEdit = TryCast(Edit, RepositoryItemLookUpEdit)
            If lookUp IsNot Nothing Then
                Dim combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                ' Choosing in the list sets EditValue without raising any change event, unlike
                ' DevExpress, whose BarEditItem raises EditValueChanged.
                AddHandler combo.SelectedIndexChanged, Sub(sender, e) If Not mostrando Then _editValue = combo.SelectedValue
                AddHandler lookUp.DataSourceChanged, Sub(sender, e) Enlazar()
                editor = combo
            Else
                ' Any editor other than a lookup is a label here, so the user cannot type a value
                ' as in a DevExpress text or spin edit.
                editor = New Label With {.AutoSize = False, .Height = 20, .TextAlign = ContentAlignment.MiddleCenter, .Anchor = AnchorStyles.Left}
            End If
            If Width > 0 Then editor.Width = Width
            Dim panel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(2)}
            panel.Controls.Add(etiqueta)
            panel.Controls.Add(editor)
            Enlazar()
            Return panel
        End Function

        Private Sub Enlazar()
            Dim combo As ComboBox = TryCast(editor, ComboBox)
            If combo Is Nothing Then Return
            Dim lookUp As RepositoryItemLookUpEdit = DirectCast(Edit, RepositoryItemLookUpEdit)
            mostrando = True
            combo.DataSource = Nothing
            combo.DisplayMember = lookUp.DisplayMember
            combo.ValueMember = lookUp.ValueMember
            combo.DataSource = lookUp.DataSource
            mostrando = False
            Actualizar()
        End Sub

        Protected Overrides Sub Actualizar()
            MyBase.Actualizar()
            If Not Creado Then Return
            etiqueta.Text = Caption
            Dim combo As ComboBox = TryCast(editor, ComboBox)
            If combo Is Nothing Then
                editor.Text = If(_editValue Is Nothing, "", _editValue.ToString())
            ElseIf combo.DataSource IsNot Nothing Then
                mostrando = True
                If _editValue Is Nothing Then combo.SelectedIndex = -1 Else combo.SelectedValue = _editValue
                mostrando = False
            End If
        End Sub
    End Class

    Public Class BarManagerProperties
        Public Property AllowLinkLighting As Boolean = True
        Public Property DefaultGlyphSize As Size
        Public Property DefaultLargeGlyphSize As Size
    End Class

    Public Class BarAndDockingController
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property LookAndFeel As New UserLookAndFeel
        Public ReadOnly Property PropertiesBar As New BarManagerProperties

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    Public Class RibbonForm
        Inherits XtraEditors.XtraForm

        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
    End Class

    Public Class RibbonPageGroup
        Inherits Component

        Public Property Name As String
        Public Property Text As String
        Public Property ShowCaptionButton As Boolean = True
        Public ReadOnly Property ItemLinks As New List(Of BarItem)
    End Class

    Public Class RibbonPage
        Inherits Component

        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property Groups As New List(Of RibbonPageGroup)
    End Class

    ''' <summary>
    ''' Docked at the top: the page header items on a strip, then one tab per page holding its groups, each
    ''' group a row of item controls over its caption. Built when initialisation ends (or the control is created).
    ''' </summary>
    Public Class RibbonControl
        Inherits Panel
        Implements ISupportInitialize

        Private ReadOnly cabecera As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30, .FlowDirection = FlowDirection.RightToLeft}
        Private ReadOnly paginas As New TabControl With {.Dock = DockStyle.Fill}
        Private construido As Boolean

        Public Sub New()
            Dock = DockStyle.Top
            Controls.Add(paginas)
            Controls.Add(cabecera)
        End Sub

        Public Property ApplicationButtonText As String
        Public Property ApplicationIcon As Bitmap
        Public Property Controller As BarAndDockingController
        Public ReadOnly Property ExpandCollapseItem As BarItem = New BarButtonItem
        Public ReadOnly Property Items As New List(Of BarItem)
        Public Property MaxItemId As Integer
        Public ReadOnly Property PageHeaderItemLinks As New List(Of BarItem)
        Public ReadOnly Property Pages As New List(Of RibbonPage)
        Public ReadOnly Property RepositoryItems As New List(Of RepositoryItem)
        Public Property StatusBar As RibbonStatusBar

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Construir()
        End Sub

        Protected Overrides Sub OnCreateControl()
            Construir()
            MyBase.OnCreateControl()
        End Sub

        ''' <summary>
        ''' The ribbon is built only once, so pages, groups or items added after EndInit or the
        ''' first showing never appear in this stub, unlike DevExpress, whose ribbon shows items and
        ''' pages added at run time.
        ''' </summary>
        Private Sub Construir()
            If construido Then Return
            construido = True
            For Each item As BarItem In PageHeaderItemLinks
                cabecera.Controls.Add(item.Control)
            Next
            For Each pagina As RibbonPage In Pages
                Dim tab As New TabPage(pagina.Text)
                Dim grupos As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
                For Each grupo As RibbonPageGroup In pagina.Groups
                    Dim caja As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BorderStyle = BorderStyle.FixedSingle}
                    Dim botones As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
                    For Each item As BarItem In grupo.ItemLinks
                        botones.Controls.Add(item.Control)
                    Next
                    caja.Controls.Add(botones)
                    caja.Controls.Add(New Label With {.Text = grupo.Text, .AutoSize = True, .Anchor = AnchorStyles.None})
                    grupos.Controls.Add(caja)
                Next
                tab.Controls.Add(grupos)
                paginas.TabPages.Add(tab)
            Next
            If StatusBar IsNot Nothing Then StatusBar.Construir()
        End Sub
    End Class

    ''' <summary>Docked at the bottom: its item controls in a row, in light text on a dark background.</summary>
    Public Class RibbonStatusBar
        Inherits Panel

        Private ReadOnly fila As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        Private construido As Boolean

        Public Sub New()
            Dock = DockStyle.Bottom
            Controls.Add(fila)
        End Sub

        Public Property Ribbon As RibbonControl
        Public ReadOnly Property ItemLinks As New List(Of BarItem)

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            ForeColor = If(BackColor.GetBrightness() < 0.5, Color.White, SystemColors.ControlText)
            MyBase.OnBackColorChanged(e)
        End Sub

        Protected Overrides Sub OnCreateControl()
            Construir()
            MyBase.OnCreateControl()
        End Sub

        ''' <summary>
        ''' This is built only once as well, so items added to ItemLinks afterwards are not shown
        ''' here.
        ''' </summary>
        Friend Sub Construir()
            If construido Then Return
            construido = True
            For Each item As BarItem In ItemLinks
                fila.Controls.Add(item.Control)
            Next
        End Sub
    End Class

    Public Class ApplicationMenu
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String
        Public Property Ribbon As RibbonControl

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Alerter

    Public Enum AlertFormControlBoxPosition
        Right
    End Enum

    Public Enum AlertFormDisplaySpeed
        Slow
    End Enum

    ''' <summary>Show opens a small window at the bottom right of the screen that closes itself after AutoFormDelay.</summary>
    Public Class AlertControl
        Inherits Component

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property AutoFormDelay As Integer = 7000
        Public Property ControlBoxPosition As AlertFormControlBoxPosition
        Public Property FormDisplaySpeed As AlertFormDisplaySpeed
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowPinButton As Boolean = True
        Public Property ShowToolTips As Boolean = True

        ''' <summary>Shows caption and text; hotTrackedText takes the text's place while the mouse is over it.</summary>
        Public Sub Show(ByVal owner As Form, ByVal caption As String, ByVal text As String, ByVal hotTrackedText As String, ByVal image As Image)
            ' ShowCloseButton, ShowPinButton, ControlBoxPosition and FormDisplaySpeed are ignored.
            ' The window appears at once with only the tool window's close box, and nothing can
            ' pin it open, where DevExpress offers a pin button that stops the automatic close.
            Dim ventana As New Form With {.Text = caption, .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False,
                                          .TopMost = True, .StartPosition = FormStartPosition.Manual, .Size = New Size(340, 120)}
            Dim mensaje As New Label With {.Text = text, .Dock = DockStyle.Fill, .Padding = New Padding(6)}
            AddHandler mensaje.MouseEnter, Sub(sender, e) mensaje.Text = If(String.IsNullOrEmpty(hotTrackedText), text, hotTrackedText)
            AddHandler mensaje.MouseLeave, Sub(sender, e) mensaje.Text = text
            ventana.Controls.Add(mensaje)
            ventana.Controls.Add(New PictureBox With {.Image = image, .SizeMode = PictureBoxSizeMode.Zoom, .Dock = DockStyle.Left, .Width = 56})
            Dim area As Rectangle = Screen.FromControl(owner).WorkingArea
            ventana.Location = New Point(area.Right - ventana.Width - 8, area.Bottom - ventana.Height - 8)
            Dim reloj As New Timer With {.Interval = AutoFormDelay}
            AddHandler reloj.Tick, Sub(sender, e) ventana.Close()
            AddHandler ventana.FormClosed, Sub(sender, e) reloj.Dispose()
            ventana.Show()
            reloj.Start()
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTab

    Public Enum ClosePageButtonShowMode
        InAllTabPageHeaders
    End Enum

End Namespace

Namespace DevExpress.XtraTabbedMdi

    ''' <summary>MDI children show as the parent's ordinary MDI windows.</summary>
    Public Class XtraTabbedMdiManager
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>
        ''' This is only stored: no tabs are shown, so there are no close buttons in tab headers
        ''' here.
        ''' </summary>
        Public Property ClosePageButtonShowMode As XtraTab.ClosePageButtonShowMode
        Public Property Controller As XtraBars.BarAndDockingController
        Public Property MdiParent As Form

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
