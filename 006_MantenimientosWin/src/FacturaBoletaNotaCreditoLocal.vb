Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Third step of a credit note for a sale of this store: the series and number of the referenced
''' document, looked up among this store's sales. Tag is "1" when the document is found.
''' </summary>
Public Class FacturaBoletaNotaCreditoLocal
    Inherits Form

    Public Property FlagDocManual As String
    ''' <summary>
    ''' The caller must set this before showing the form, because the lookup uses it. On success it
    ''' is overwritten with the code stored on the found document.
    ''' </summary>
    Public Property Codigo_Documento As String
    Public Property serie_documento As Integer
    Public Property Documento As Integer
    Public Property Idtransaccion As Integer
    Public Property tipo_doc_ref As String

    ''' <summary>
    ''' Series can go up to 999 and numbers up to 99999999. The Decimal values are converted to
    ''' Integer for the lookup.
    ''' </summary>
    Private txtSerie As New NumericUpDown With {.Maximum = 999, .Location = New Point(90, 20)}
    Private txtNumero As New NumericUpDown With {.Maximum = 99999999, .Location = New Point(90, 50), .Width = 120}
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Documento de Este Local"
        Size = New Size(320, 170)
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange(New Control() {New Label With {.Text = "Serie", .Location = New Point(20, 22), .AutoSize = True}, txtSerie,
                                         New Label With {.Text = "Número", .Location = New Point(20, 52), .AutoSize = True}, txtNumero, btnAceptar})
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        Try
            ' The number goes before the series, following ObtenerCabecera_Documento's parameter
            ' order, and the filter is empty.
            Dim BE As DocumentoVenta_BE = DocumentoVenta_BL.ObtenerCabecera_Documento(Codigo_Documento, txtNumero.Value, txtSerie.Value, "")
            ' An Idtransaccion of 0 means the document was not found in this store. The form stays
            ' open for another try.
            If BE.Idtransaccion = 0 Then
                MessageBox.Show("No existe el documento en este local", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' These values are taken from the stored document, not from the inputs, so the caller
            ' gets them as recorded.
            serie_documento = BE.Numero_Serie
            Documento = BE.Numero_Documento
            Codigo_Documento = BE.Codigo_Documento
            Idtransaccion = BE.Idtransaccion
            tipo_doc_ref = BE.tipo_doc
            Tag = "1"
            Close()
        Catch ex As Exception
            ' Any error, including a lookup that returns Nothing, is shown and leaves Tag unset.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
