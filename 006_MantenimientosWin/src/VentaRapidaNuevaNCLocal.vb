''' <summary>
''' Last step of a credit note: the new note with the document it refers to.
''' </summary>
Public Class VentaRapidaNuevaNCLocal
    Inherits Form

    Public Property serie_Ref As Integer
    Public Property Documento_Ref As Integer
    Public Property Codigo_Documento_Ref As String
    Public Property Flag_DocManual_Ref As String
    Public Property Idtransaccion As Integer
    Public Property tipo_doc_Ref As String
    Public Property Flag_Origen_NC As String
    Public Property Origen_NC As String
    Public Property Codigo_Doc As String

    Private lblReferencia As New Label With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 10)}

    Public Sub New()
        Text = "Nota de Crédito"
        Size = New Size(480, 240)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(lblReferencia)
    End Sub

    Private Sub VentaRapidaNuevaNCLocal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblReferencia.Text = "Documento de referencia: " & tipo_doc_Ref & " " & serie_Ref.ToString("000") & "-" & Documento_Ref.ToString("0000000") & vbCrLf &
                             "Código de documento: " & Codigo_Documento_Ref & IIf(Flag_DocManual_Ref = "S", " (manual)", "") & vbCrLf &
                             "Transacción: " & Idtransaccion & vbCrLf &
                             "Origen: " & Origen_NC & " (" & Flag_Origen_NC & ")" & vbCrLf &
                             "Documento a emitir: " & Codigo_Doc
    End Sub

End Class
