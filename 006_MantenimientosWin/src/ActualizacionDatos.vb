Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Data-update campaign: the customer's details are saved and the customer is enrolled in the
''' brand's active data-update promotion.
''' </summary>
Public Class ActualizacionDatos
    Inherits Form

    ''' <summary>
    ''' Each name is used three ways: as the label text, as the TextBox key, and as an
    ''' ActualizacionDatos_BE property set through CallByName. Adding a name needs a matching
    ''' writable property, or saving fails.
    ''' </summary>
    Private ReadOnly Campos As String() = {"MARCA", "NUMERO_IDENTIDAD", "NOMBRES", "APELLIDO_PATERNO", "APELLIDO_MATERNO",
                                           "DIRECCION", "UBIGEO", "MOVIL", "EMAIL1", "FECHA_NACIMIENTO"}
    ''' <summary>
    ''' Filled in the constructor with one TextBox per entry of Campos, and read back by name when
    ''' saving.
    ''' </summary>
    Private ReadOnly Textos As New Dictionary(Of String, TextBox)
    Private WithEvents btnGrabar As New Button With {.Text = "Grabar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Campaña de Actualización de Datos"
        Size = New Size(420, 380)
        StartPosition = FormStartPosition.CenterParent
        Dim Tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        ' The table has two columns, so each label and textbox pair takes one row. For example,
        ' FECHA_NACIMIENTO is labelled "FECHA NACIMIENTO".
        For Each Campo As String In Campos
            Textos(Campo) = New TextBox With {.Width = 220}
            Tabla.Controls.Add(New Label With {.Text = Campo.Replace("_", " "), .AutoSize = True})
            Tabla.Controls.Add(Textos(Campo))
        Next
        Controls.Add(Tabla)
        Controls.Add(btnGrabar)
    End Sub

    Private Sub btnGrabar_Click(sender As Object, e As EventArgs) Handles btnGrabar.Click
        Dim BE As New ActualizacionDatos_BE
        For Each Campo As String In Campos
            ' This is a late-bound set. Every value goes in as trimmed text, and a property of
            ' another type receives it through late-bound conversion.
            CallByName(BE, Campo, CallType.Let, Textos(Campo).Text.Trim())
        Next
        ' The name is built as surnames first, then given names, skipping blanks. For example,
        ' "PEREZ", "", "ANA" gives "PEREZ ANA".
        BE.PERSONA = String.Join(" ", New String() {BE.APELLIDO_PATERNO, BE.APELLIDO_MATERNO, BE.NOMBRES}.Where(Function(s) s <> ""))
        Try
            ' On False the window stays open, so the data can be corrected and saved again.
            If ActualizacionDatos_BL.Actualizar(BE) Then
                MessageBox.Show("Datos actualizados", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Close()
            Else
                MessageBox.Show("No hay campaña de actualización de datos vigente para la marca", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' Any failure, including a value a property rejects, is shown, and the form stays
            ' open.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
