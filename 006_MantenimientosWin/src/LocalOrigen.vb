''' <summary>
''' Second step of a credit note: whether the referenced sale was made at this store ("S") or at
''' another one ("N"). Tag is "1" when accepted.
''' </summary>
Public Class LocalOrigen
    Inherits Form

    Public Property FlagOrigen As String

    Private rbLocal As New RadioButton With {.Text = "Venta realizada en este local", .Checked = True, .AutoSize = True, .Location = New Point(20, 20)}
    Private rbOtroLocal As New RadioButton With {.Text = "Venta realizada en otro local", .AutoSize = True, .Location = New Point(20, 50)}
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Origen del Documento"
        Size = New Size(320, 160)
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange(New Control() {rbLocal, rbOtroLocal, btnAceptar})
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        FlagOrigen = IIf(rbLocal.Checked, "S", "N")
        Tag = "1"
        Close()
    End Sub

End Class
