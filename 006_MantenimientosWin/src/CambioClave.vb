''' <summary>
''' Password change window. The point-of-sale window only creates it.
''' </summary>
Public Class CambioClave
    Inherits Form

    Public Sub New()
        Text = "Cambio de Clave"
    End Sub

End Class
