Imports TelviZo.BusinessLogic

''' <summary>
''' Third step of a credit note for a sale of another store: the series and number of the
''' referenced document as printed on it, since that sale is not in this store. Tag is "1" when
''' accepted.
''' </summary>
Public Class FacturaBoletaNotaCreditoRemoto
    Inherits Form

    ''' <summary>
    ''' Not read or written by this form.
    ''' </summary>
    Public Property FlagDocManual As String
    ''' <summary>
    ''' Set by the caller before the form is shown; the click handler uses it to find the referenced
    ''' document's abbreviation among the sale document types.
    ''' </summary>
    Public Property Codigo_Documento As String
    Public Property Numero_Serie As Integer
    Public Property Numero_Documento As Integer
    Public Property idtransaccion As Integer
    Public Property tipo_doc_ref As String

    ''' <summary>
    ''' NumericUpDown starts at its minimum of 0 with no decimals, so a series is a whole number
    ''' from 1 to 999 once entered.
    ''' </summary>
    Private txtSerie As New NumericUpDown With {.Maximum = 999, .Location = New Point(90, 20)}
    Private txtNumero As New NumericUpDown With {.Maximum = 99999999, .Location = New Point(90, 50), .Width = 120}
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Documento de Otro Local"
        Size = New Size(320, 170)
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange(New Control() {New Label With {.Text = "Serie", .Location = New Point(20, 22), .AutoSize = True}, txtSerie,
                                         New Label With {.Text = "Número", .Location = New Point(20, 52), .AutoSize = True}, txtNumero, btnAceptar})
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        ' Zero is the starting value of both boxes, so it is taken to mean "not entered" rather
        ' than a real series or number.
        If txtSerie.Value = 0 OrElse txtNumero.Value = 0 Then
            MessageBox.Show("Ingrese la serie y el número del documento", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' Lists only sale document types, then keeps the one whose code matches
            ' Codigo_Documento; if none matches, tipo_doc_ref becomes an empty string instead of
            ' failing.
            Dim Filas() As DataRow = Documento_BL.Listar_Todos("flag_venta='S'").Select("codigo_documento='" & Codigo_Documento & "'")
            tipo_doc_ref = If(Filas.Length > 0, Filas(0)("abreviado").ToString(), "")
            ' The Decimal values are converted to Integer on assignment; with no decimal places
            ' allowed they are whole numbers already.
            Numero_Serie = txtSerie.Value
            Numero_Documento = txtNumero.Value
            ' All properties are filled before Tag is set, so a caller that sees "1" can read
            ' them.
            Tag = "1"
            Close()
        Catch ex As Exception
            ' On an error the form stays open and Tag is not set, so the user can retry.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
