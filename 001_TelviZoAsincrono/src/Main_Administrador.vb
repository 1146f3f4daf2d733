''' <summary>
''' Window of the security module (module 20), opened from Main_Inicio.
''' </summary>
Public Class Main_Administrador

    Private Sub Main_Administrador_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this window brings back Main_Inicio, as the point-of-sale window does.
        Main_Inicio.Show()
    End Sub

End Class
