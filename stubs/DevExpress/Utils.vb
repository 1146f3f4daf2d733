' Stand-in for DevExpress WinForms (Utils, LookAndFeel, Skins, UserSkins), written for this program:
' only the types and members its forms use. Appearance, look-and-feel and skins are accepted and do nothing.

Namespace DevExpress.Utils

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseFont As Boolean
    End Class

    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions
    End Class

    Public Class StateAppearances
        Public ReadOnly Property Normal As New AppearanceObject
    End Class

    Public Enum Locations
        [Default]
        Left
    End Enum

    Public Enum GroupElementLocation
        AfterText
    End Enum

    Public Enum FormatType
        None
    End Enum

    Public Enum HorzAlignment
        [Default]
    End Enum

End Namespace

Namespace DevExpress.Utils.Drawing

    Public Enum ProgressAnimationMode
        Cycle
        PingPong
    End Enum

End Namespace

Namespace DevExpress.LookAndFeel

    Public Class UserLookAndFeel
        Public Property SkinName As String
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class

End Namespace

Namespace DevExpress.Skins

    ''' <summary>Skins are not drawn here: registering them is accepted and does nothing.</summary>
    Public Class SkinManager
        Public Shared ReadOnly Property [Default] As New SkinManager

        Public Sub RegisterAssembly(ByVal assembly As System.Reflection.Assembly)
        End Sub

        Public Shared Sub EnableFormSkins()
        End Sub
    End Class

End Namespace

Namespace DevExpress.UserSkins

    Public Class BonusSkins
    End Class

End Namespace
