' Stand-in for DevExpress WinForms grid and layout view (XtraGrid, XtraLayout), written for this program:
' only the types and members its forms use. The grid shows its rows as cards handing on to plain Windows
' Forms controls; carousel, filter and customization options are accepted and do nothing.

Imports System.Drawing.Drawing2D
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraGrid

    ''' <summary>The main view's cards in one row, centred from top to bottom, over the background image.</summary>
    Public Class GridControl
        Inherits FlowLayoutPanel
        Implements ISupportInitialize

        Private _dataSource As Object
        Private _mainView As Views.Base.BaseView

        Public Sub New()
            AutoScroll = True
            WrapContents = False
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            Dim vista As Views.Layout.LayoutView = TryCast(_mainView, Views.Layout.LayoutView)
            If vista IsNot Nothing Then Padding = New Padding(8, Math.Max(0, (ClientSize.Height - vista.CardMinSize.Height) \ 2 - 8), 8, 0)
            MyBase.OnResize(e)
        End Sub

        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
        Public ReadOnly Property RepositoryItems As New List(Of RepositoryItem)
        Public ReadOnly Property ViewCollection As New List(Of Views.Base.BaseView)

        Public Property MainView As Views.Base.BaseView
            Get
                Return _mainView
            End Get
            Set(ByVal value As Views.Base.BaseView)
                ' Setting the main view after DataSource shows no rows here until DataSource is
                ' set again, unlike DevExpress, where a newly assigned view shows the grid's
                ' current data.
                _mainView = value
                If value IsNot Nothing Then value.GridControl = Me
            End Set
        End Property

        ''' <summary>Setting it shows its rows again through the main view.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                If _mainView IsNot Nothing Then _mainView.Refrescar()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Enum ScrollVisibility
        Never
    End Enum

    Public Enum GridAnimationType
        AnimateAllContent
    End Enum

    Public Enum ShowFilterPanelMode
        Never
    End Enum

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String
        Public Property GridControl As GridControl

        ''' <summary>Shows the grid's data source again.</summary>
        Friend MustOverride Sub Refrescar()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class LayoutViewColumn
        Inherits Component

        Public Property Name As String
        Public Property Caption As String
        Public Property FieldName As String
        Public Property ColumnEdit As RepositoryItem
        Public Property LayoutViewField As Views.Layout.LayoutViewField
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Layout

    Public Enum FieldTextAlignMode
        AutoSize
    End Enum

    Public Enum LayoutViewMode
        Carousel
    End Enum

    Public Class LayoutViewAppearances
        Public ReadOnly Property CardCaption As New AppearanceObject
        Public ReadOnly Property ViewBackground As New AppearanceObject
    End Class

    Public Class LayoutViewOptionsBehavior
        Public Property AllowExpandCollapse As Boolean = True
        Public Property Editable As Boolean = True
        Public Property ScrollVisibility As Base.ScrollVisibility
    End Class

    Public Class LayoutViewOptionsCarouselMode
        Public Property BottomCardAlphaLevel As Single
        Public Property BottomCardScale As Single
        Public Property CardCount As Integer
        Public Property FrameCount As Integer
        Public Property FrameDelay As Integer
        Public Property InterpolationMode As InterpolationMode
        Public Property PitchAngle As Single
    End Class

    Public Class LayoutViewOptionsCustomization
        Public Property AllowFilter As Boolean = True
        Public Property AllowSort As Boolean = True
        Public Property ShowGroupCardCaptions As Boolean = True
        Public Property ShowGroupCardIndents As Boolean = True
        Public Property ShowGroupCards As Boolean = True
        Public Property ShowGroupFields As Boolean = True
        Public Property ShowGroupHiddenItems As Boolean = True
        Public Property ShowGroupLayout As Boolean = True
        Public Property ShowGroupLayoutTreeView As Boolean = True
        Public Property ShowGroupView As Boolean = True
        Public Property ShowResetShrinkButtons As Boolean = True
        Public Property ShowSaveLoadLayoutButtons As Boolean = True
    End Class

    Public Class LayoutViewOptionsFilter
        Public Property AllowColumnMRUFilterList As Boolean = True
        Public Property AllowMRUFilterList As Boolean = True
    End Class

    Public Class LayoutViewOptionsItemText
        Public Property AlignMode As FieldTextAlignMode
    End Class

    Public Class LayoutViewOptionsView
        Public Property AnimationType As Base.GridAnimationType
        Public Property ShowCardExpandButton As Boolean = True
        Public Property ShowFilterPanelMode As Base.ShowFilterPanelMode
        Public Property ShowHeaderPanel As Boolean = True
        Public Property ViewMode As LayoutViewMode
    End Class

    Public Class LayoutViewField
        Inherits XtraLayout.BaseLayoutItem

        Public Property EditorPreferredWidth As Integer
        Public Property ImageAlignment As ContentAlignment
        Public Property TextAlignMode As XtraLayout.TextAlignModeItem
        Public Property TextToControlDistance As Integer
        Public Property TextVisible As Boolean = True
    End Class

    Public Class LayoutViewCard
        Inherits XtraLayout.BaseLayoutItem

        Public Property HeaderButtonsLocation As GroupElementLocation
        Public ReadOnly Property Items As New List(Of XtraLayout.BaseLayoutItem)
        Public Property Padding As XtraLayout.Utils.Padding
    End Class

    ''' <summary>
    ''' Each row of the grid's data source is a card: a caption from CardCaptionFormat ({0} the row number,
    ''' {1} the row count, {2} on the values of Columns in order) over the fields that are not hidden, a
    ''' picture for a column edited by a picture edit, text for the others. Clicking a card focuses its row;
    ''' double-clicking it also raises DoubleClick.
    ''' </summary>
    Public Class LayoutView
        Inherits Base.BaseView

        Private filas As IList = New List(Of Object)
        Private Const SinFila As Integer = Integer.MinValue

        Private foco As Integer = SinFila

        Public Event DoubleClick As EventHandler

        Public Property ActiveFilterEnabled As Boolean = True
        Public ReadOnly Property Appearance As New LayoutViewAppearances
        Public Property BorderStyle As XtraEditors.Controls.BorderStyles
        Public Property CardCaptionFormat As String
        Public Property CardMinSize As Size = New Size(200, 190)
        Public ReadOnly Property Columns As New List(Of XtraGrid.Columns.LayoutViewColumn)
        Public ReadOnly Property HiddenItems As New List(Of XtraLayout.BaseLayoutItem)
        ''' <summary>
        ''' The cards never let the user edit a value here, whatever OptionsBehavior.Editable says;
        ''' this and the option classes below are only stored.
        ''' </summary>
        Public ReadOnly Property OptionsBehavior As New LayoutViewOptionsBehavior
        Public ReadOnly Property OptionsCarouselMode As New LayoutViewOptionsCarouselMode
        Public ReadOnly Property OptionsCustomization As New LayoutViewOptionsCustomization
        Public ReadOnly Property OptionsFilter As New LayoutViewOptionsFilter
        Public ReadOnly Property OptionsItemText As New LayoutViewOptionsItemText
        Public ReadOnly Property OptionsView As New LayoutViewOptionsView
        Public Property PaintStyleName As String
        Public Property SynchronizeClones As Boolean = True
        Public Property TemplateCard As LayoutViewCard

        ''' <summary>The focused row's index; a value outside the rows leaves the focus where it is.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return foco
            End Get
            Set(ByVal value As Integer)
                If value < 0 OrElse value >= filas.Count Then Return
                foco = value
                For Each tarjeta As Control In GridControl.Controls
                    Dim enfocada As Boolean = (CInt(tarjeta.Tag) = foco)
                    tarjeta.BackColor = If(enfocada, SystemColors.Highlight, SystemColors.Window)
                    tarjeta.ForeColor = If(enfocada, SystemColors.HighlightText, SystemColors.WindowText)
                    If enfocada Then GridControl.ScrollControlIntoView(tarjeta)
                Next
            End Set
        End Property

        ''' <summary>The focused row's value of the field, or Nothing with no row focused.</summary>
        Public Function GetFocusedRowCellValue(ByVal fieldName As String) As Object
            If foco < 0 Then Return Nothing
            Return Valor(foco, fieldName)
        End Function

        Private Function Valor(ByVal fila As Integer, ByVal campo As String) As Object
            Dim propiedad As PropertyDescriptor = ListBindingHelper.GetListItemProperties(GridControl.DataSource).Find(campo, True)
            If propiedad Is Nothing Then Return Nothing
            Return propiedad.GetValue(filas(fila))
        End Function

        ''' <summary>
        ''' Cards are made only when DataSource is assigned, and each card reads its values once.
        ''' Rows later added to, removed from or changed in the list do not show here, unlike
        ''' DevExpress, which follows the list's change notifications.
        ''' </summary>
        Friend Overrides Sub Refrescar()
            Dim grid As GridControl = GridControl
            grid.SuspendLayout()
            For Each tarjeta As Control In grid.Controls.Cast(Of Control)().ToList()
                tarjeta.Dispose()
            Next
            filas = If(grid.DataSource Is Nothing, New List(Of Object), DirectCast(ListBindingHelper.GetList(grid.DataSource), IList))
            foco = SinFila
            For i As Integer = 0 To filas.Count - 1
                grid.Controls.Add(CrearTarjeta(i))
            Next
            grid.ResumeLayout()
            FocusedRowHandle = 0
        End Sub

        Private Function CrearTarjeta(ByVal fila As Integer) As Control
            Dim tarjeta As New Panel With {.Size = CardMinSize, .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle, .Margin = New Padding(8), .Tag = fila}
            Dim imagen As PictureBox = Nothing
            ' Fields stack in the order of Columns here. TemplateCard and the items' locations and
            ' sizes are ignored, where DevExpress lays each card out from the template card.
            For Each columna As XtraGrid.Columns.LayoutViewColumn In Columns
                If columna.LayoutViewField IsNot Nothing AndAlso HiddenItems.Contains(columna.LayoutViewField) Then Continue For
                Dim dato As Object = Valor(fila, columna.FieldName)
                Dim foto As RepositoryItemPictureEdit = TryCast(columna.ColumnEdit, RepositoryItemPictureEdit)
                If foto IsNot Nothing Then
                    imagen = New PictureBox With {.Dock = DockStyle.Fill, .Image = AImagen(dato),
                                                  .SizeMode = If(foto.SizeMode = XtraEditors.Controls.PictureSizeMode.Zoom, PictureBoxSizeMode.Zoom, PictureBoxSizeMode.Normal)}
                    tarjeta.Controls.Add(imagen)
                Else
                    Dim conTexto As Boolean = columna.LayoutViewField Is Nothing OrElse columna.LayoutViewField.TextVisible
                    tarjeta.Controls.Add(New Label With {.Dock = DockStyle.Top, .Text = If(conTexto, columna.Caption & ": ", "") & Convert.ToString(dato)})
                End If
            Next
            If Not String.IsNullOrEmpty(CardCaptionFormat) Then
                Dim valores As New List(Of Object) From {fila + 1, filas.Count}
                valores.AddRange(Columns.Select(Function(c) Valor(fila, c.FieldName)))
                tarjeta.Controls.Add(New Label With {.Dock = DockStyle.Top, .TextAlign = ContentAlignment.MiddleCenter, .Height = 22,
                                                     .Text = String.Format(CardCaptionFormat, valores.ToArray())})
            End If
            ' The picture takes the room the text leaves.
            If imagen IsNot Nothing Then imagen.BringToFront()
            For Each parte As Control In tarjeta.Controls.Cast(Of Control)().Concat({tarjeta})
                AddHandler parte.Click, Sub(sender, e) FocusedRowHandle = fila
                AddHandler parte.DoubleClick, Sub(sender, e)
                                                  FocusedRowHandle = fila
                                                  RaiseEvent DoubleClick(Me, EventArgs.Empty)
                                              End Sub
            Next
            Return tarjeta
        End Function

        Private Shared Function AImagen(ByVal dato As Object) As Image
            If TypeOf dato Is Byte() Then Return Image.FromStream(New IO.MemoryStream(DirectCast(dato, Byte())))
            Return TryCast(dato, Image)
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraLayout

    Public Enum TextAlignModeItem
        CustomSize
    End Enum

    Public Class BaseLayoutItem
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String
        Public Property CustomizationFormText As String
        Public Property Location As Point
        Public Property Size As Size
        Public Property Text As String
        Public Property TextLocation As Locations
        Public Property TextSize As Size

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraLayout.Utils

    Public Structure Padding
        Public Sub New(ByVal left As Integer, ByVal right As Integer, ByVal top As Integer, ByVal bottom As Integer)
            Me.Left = left
            Me.Right = right
            Me.Top = top
            Me.Bottom = bottom
        End Sub

        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
    End Structure

End Namespace
