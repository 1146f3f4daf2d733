Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Last step of a credit note: the new note with the document it refers to. Emitir issues it
''' (DocumentoVentaDAO.NuevoNotaCredito) with the referenced sale's lines returned whole, numbered
''' as the document its caller passes in Codigo_Doc, and the stock back into the branch's warehouse.
''' </summary>
Public Class VentaRapidaNuevaNCLocal
    Inherits Form

    Public Property serie_Ref As Integer
    Public Property Documento_Ref As Integer
    Public Property Codigo_Documento_Ref As String
    Public Property Flag_DocManual_Ref As String
    Public Property Idtransaccion As Integer
    Public Property tipo_doc_Ref As String
    ''' <summary>
    ''' "S" when the referenced sale was made at this store, as chosen in LocalOrigen; Emitir turns
    ''' it into Flag_OtroLocal with the opposite value.
    ''' </summary>
    Public Property Flag_Origen_NC As String
    Public Property Origen_NC As String
    ''' <summary>
    ''' The document code the note is issued as, used for both the note and its stock entry.
    ''' </summary>
    Public Property Codigo_Doc As String

    Private lblReferencia As New Label With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 10)}
    Private WithEvents btnGrabar As New Button With {.Text = "Emitir", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Nota de Crédito"
        Size = New Size(480, 240)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(lblReferencia)
        Controls.Add(btnGrabar)
    End Sub

    Private Sub VentaRapidaNuevaNCLocal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Series and number are zero-padded, so series 5 and number 123 show as 005-0000123, the
        ' same text Emitir stores in Documento_Ref.
        lblReferencia.Text = "Documento de referencia: " & tipo_doc_Ref & " " & serie_Ref.ToString("000") & "-" & Documento_Ref.ToString("0000000") & vbCrLf &
                             "Código de documento: " & Codigo_Documento_Ref & IIf(Flag_DocManual_Ref = "S", " (manual)", "") & vbCrLf &
                             "Transacción: " & Idtransaccion & vbCrLf &
                             "Origen: " & Origen_NC & " (" & Flag_Origen_NC & ")" & vbCrLf &
                             "Documento a emitir: " & Codigo_Doc
    End Sub

    Private Sub btnGrabar_Click(sender As Object, e As EventArgs) Handles btnGrabar.Click
        Try
            ' Settings are read at click time, so values set earlier by the register choice and by
            ' Pto_Vta apply.
            Dim Valor = Function(Clave As String) ConfigurationManager.AppSettings(Clave)
            ' Loads the referenced sale with its lines by transaction id. Customer, currency, tax
            ' rate and exchange rate are copied from it, so the note keeps the original's terms.
            Dim Venta As DocumentoVentaAsincrono_BE = New DocumentoVentaAsincrono_BL().ListarVentasLocalesDetalladas(Idtransaccion)
            ' The note itself is never manual ("N"), whatever Flag_DocManual_Ref says. A local
            ' origin "S" gives Flag_OtroLocal "N", and the reverse.
            Dim BE As New Documento_Caja_BE With {.Fecha = Now, .Codigo_Documento = Codigo_Doc, .Codigo_Banco = Valor("codigo_banco"), .Cuenta_Banco = Valor("cuenta_banco"),
                .Codigo_Transaccion_Ref = Idtransaccion, .Codigo_Documento_Ref = Codigo_Documento_Ref, .Documento_Ref = serie_Ref.ToString("000") & "-" & Documento_Ref.ToString("0000000"),
                .Codigo_Auxiliar = Venta.Idpersona, .Descripcion_Auxiliar = Venta.Nombre, .Identidad_Auxiliar = Venta.Identidad, .Codigo_Moneda = Venta.Codigo_Moneda,
                .Porcentaje_Impuesto = Venta.Porc_impuesto, .Tipo_Cambio = Venta.Tipo_Cambio, .Flag_OtroLocal = IIf(Flag_Origen_NC = "S", "N", "S"), .Flag_DocManual = "N",
                .Flag_Venta_Personal = "N", .Detalles = New List(Of Documento_Caja_BE.DetalleBE)}
            ' Tipo_Mov_I_S "I" records an entry, returning the goods to the warehouse in
            ' "codigo_almacen_pos" on the note's date.
            Dim Kardex As New Kardex_POS_BE With {.Codigo_Almacen = Valor("codigo_almacen_pos"), .Codigo_Documento = Codigo_Doc, .Fecha = BE.Fecha, .Codigo_Auxiliar = Venta.Idpersona,
                .Nombre = Venta.Nombre, .Glosa = "NOTA DE CREDITO ", .Tipo_Mov_I_S = "I", .Detalles = New List(Of Kardex_POS_BE.DetalleBE)}
            ' Each line is copied whole and numbered 1, 2, … from the count before adding. The
            ' header totals are sums of the copied amounts, not recalculated, so lines of 10.00
            ' and 5.50 give a total of 15.50.
            For Each Linea As DocumentoVentaAsincrono_BE.DetalleDocumentoBE In Venta.DetallesDocumento
                BE.Detalles.Add(New Documento_Caja_BE.DetalleBE With {.Codigo_Detalle = BE.Detalles.Count + 1, .Codigo_Producto = Linea.Codigo_Producto, .Cantidad = Linea.Cantidad,
                    .Precio_Unitario = Linea.Precio_Unitario, .Porcentaje_Descuento = Linea.Porcentaje_Descuento, .Importe_SubTotal = Linea.Importe_SubTotal,
                    .Importe_Impuesto = Linea.Importe_Impuesto, .Importe_Total = Linea.Importe_Total, .Precio_Unitario_Real = Linea.Precio_Unitario_Real, .Porc_Descuento_Real = Linea.Porc_Descuento_Real})
                Kardex.Detalles.Add(New Kardex_POS_BE.DetalleBE With {.Secuencia = Kardex.Detalles.Count + 1, .Codigo_Producto = Linea.Codigo_Producto, .Cantidad = Linea.Cantidad, .Precio_Unitario = Linea.Precio_Unitario})
                BE.Importe_SubTotal += Linea.Importe_SubTotal
                BE.Importe_Impuesto += Linea.Importe_Impuesto
                BE.Importe_Total += Linea.Importe_Total
            Next
            ' The whole amount is treated as taxable.
            BE.Importe_Afecto = BE.Importe_SubTotal
            BE.Total_Afecto = BE.Importe_Total

            ' The numbering flag is passed as the setting's text. An empty result means no note
            ' was issued.
            Dim Numero As String = DocumentoVenta_BL.NuevoNotaCredito(BE, Valor("flag_numerador_caja_pos"), Kardex)
            If Numero = "" Then
                MessageBox.Show("No se emitió la nota de crédito", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Nota de crédito emitida: " & Numero, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The form closes only on success; after a failure it stays open for another try.
                Close()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
