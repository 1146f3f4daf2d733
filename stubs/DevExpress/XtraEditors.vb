' Stand-in for DevExpress WinForms editors (XtraEditors, Repository, Controls), written for this program:
' only the types and members its forms use, handing on to the plain Windows Forms controls.

Imports DevExpress.LookAndFeel
Imports DevExpress.Utils

Namespace DevExpress.XtraEditors

    Public Class XtraForm
        Inherits Form

        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel

        Public Property BackgroundImageStore As Image
            Get
                Return BackgroundImage
            End Get
            Set(ByVal value As Image)
                BackgroundImage = value
            End Set
        End Property

        Public Property BackgroundImageLayoutStore As ImageLayout
            Get
                Return BackgroundImageLayout
            End Get
            Set(ByVal value As ImageLayout)
                BackgroundImageLayout = value
            End Set
        End Property
    End Class

    Public Enum ImageLocation
        MiddleCenter
        BottomRight
    End Enum

    Public Class SimpleButton
        Inherits Button

        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel
        Public Property ButtonStyle As Controls.BorderStyles
        ''' <summary>
        ''' ImageLocation and ButtonStyle are only stored. The image sits where Button puts it,
        ''' where DevExpress places it by ImageLocation.
        ''' </summary>
        Public Property ImageLocation As ImageLocation
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class LabelControl
        Inherits Label

        Public Sub New()
            ' A LabelControl grows with its text.
            AutoSize = True
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject
        Public Shadows Property BorderStyle As Controls.BorderStyles
    End Class

    ''' <summary>Shows its title (EditValue); the marquee animation is not drawn.</summary>
    Public Class MarqueeProgressBarControl
        Inherits Label

        Public ReadOnly Property Properties As New Repository.RepositoryItemMarqueeProgressBar

        ''' <summary>
        ''' The value shows whatever Properties.ShowTitle says, where DevExpress shows the title
        ''' only when ShowTitle is True.
        ''' </summary>
        Public Property EditValue As Object
            Get
                Return Text
            End Get
            Set(ByVal value As Object)
                Text = If(value Is Nothing, "", value.ToString())
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum BorderStyles
        NoBorder
        Style3D
    End Enum

    Public Enum PictureSizeMode
        Clip
        Zoom
    End Enum

    Public Enum ButtonPredefines
        Combo
    End Enum

    Public Class EditorButton
        Public Sub New(ByVal kind As ButtonPredefines)
            Me.Kind = kind
        End Sub

        Public Property Kind As ButtonPredefines
    End Class

    Public Class LookUpColumnInfo
        Public Sub New(ByVal fieldName As String, ByVal caption As String)
            Me.FieldName = fieldName
            Me.Caption = caption
        End Sub

        ''' <summary>
        ''' formatType, formatString and alignment are dropped here, while DevExpress keeps them on
        ''' the column.
        ''' </summary>
        Public Sub New(ByVal fieldName As String, ByVal caption As String, ByVal width As Integer, ByVal formatType As FormatType, ByVal formatString As String, ByVal visible As Boolean, ByVal alignment As HorzAlignment)
            Me.New(fieldName, caption)
            Me.Width = width
            Me.Visible = visible
        End Sub

        Public Property FieldName As String
        Public Property Caption As String
        Public Property Width As Integer
        Public Property Visible As Boolean = True
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String
        Public Property AutoHeight As Boolean = True
        Public Property [ReadOnly] As Boolean
        Public ReadOnly Property Appearance As New AppearanceObject
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem

        Public Property SizeMode As Controls.PictureSizeMode
    End Class

    Public Class RepositoryItemMarqueeProgressBar
        Inherits RepositoryItem

        Public Property MarqueeAnimationSpeed As Integer
        Public Property ProgressAnimationMode As Utils.Drawing.ProgressAnimationMode
        Public Property ShowTitle As Boolean
    End Class

    ''' <summary>The lookup list of an editor: its rows come from DataSource, shown by DisplayMember, valued by ValueMember.</summary>
    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItem

        Private _dataSource As Object

        ''' <summary>Raised when DataSource changes, so the editors showing this list bind again.</summary>
        Friend Event DataSourceChanged As EventHandler

        Public ReadOnly Property Buttons As New List(Of Controls.EditorButton)
        Public ReadOnly Property Columns As New List(Of Controls.LookUpColumnInfo)
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Public Property NullText As String
        Public Property ShowHeader As Boolean = True

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                RaiseEvent DataSourceChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

End Namespace
