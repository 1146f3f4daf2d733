Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Quick sale window. It receives the tables and parameters the point-of-sale window loaded and
''' records a sale of the cash register in use (DocumentoVentaDAO.Nuevo): the customer by identity
''' number (empty: the generic customer), lines by product code at the price of the branch's price
''' list, one payment form, the stock out of the branch's warehouse.
''' </summary>
Public Class VentaRapidaRetail
    Inherits Form

    Public Property BEParametrosPuntos As ParametrosPuntos_BE
    Public Property TBFormaPagoVenta As DataTable
    Public Property TBPuntosSucursales As DataTable
    Public Property TBPromociones As DataTable
    Public Property TBLiquidaciones As DataTable
    Public Property codigo_marca_sucursal As Integer
    Public Property TBValesAutomaticos As DataTable
    Public Property TBValesXAplicar As DataTable
    Public Property TBValesXAplicarCategoria As DataTable
    Public Property TBValesXAplicarTemporada As DataTable
    Public Property TBTarjeta As DataTable
    Public Property IdModulo As Integer

    Protected txtIdentidad As New TextBox With {.Location = New Point(120, 12), .Width = 160}
    ''' <summary>
    ''' Editable grid whose columns are added in the constructor; the save loop reads them by name.
    ''' </summary>
    Protected Grilla As New DataGridView With {.Location = New Point(12, 44), .Size = New Size(420, 180)}
    Protected cboFormaPago As New ComboBox With {.Location = New Point(120, 234), .Width = 160, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents btnGrabar As New Button With {.Text = "Grabar", .Location = New Point(12, 266)}

    Public Sub New()
        Text = "Venta Rápida"
        Size = New Size(460, 340)
        ' These column names are the keys the save loop uses for each row's code and quantity.
        Grilla.Columns.Add("codigo_producto", "Código")
        Grilla.Columns.Add("cantidad", "Cantidad")
        Controls.AddRange(New Control() {New Label With {.Text = "DNI / RUC", .Location = New Point(12, 15), .AutoSize = True}, txtIdentidad, Grilla,
                                         New Label With {.Text = "Forma de pago", .Location = New Point(12, 237), .AutoSize = True}, cboFormaPago, btnGrabar})
    End Sub

    Private Sub VentaRapidaRetail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Done on Load rather than in the constructor because the caller sets the properties after
        ' creating the form.
        Text = Text & " - Marca " & codigo_marca_sucursal
        cboFormaPago.DisplayMember = "codigo_forma_pagoventa"
        cboFormaPago.ValueMember = "codigo_forma_pagoventa"
        ' DisplayMember and ValueMember are set before binding, so the combo shows and returns the
        ' payment form code from the start.
        cboFormaPago.DataSource = TBFormaPagoVenta
    End Sub

    Private Sub btnGrabar_Click(sender As Object, e As EventArgs) Handles btnGrabar.Click
        Try
            Dim Valor = Function(Clave As String) ConfigurationManager.AppSettings(Clave)
            Dim Identidad As String = txtIdentidad.Text.Trim()
            Dim Codigo_Auxiliar As Integer = Auxiliar_BL.Obtener_Codigo_Auxiliar("01", "", Identidad, IIf(Identidad = "", "S", ""), False)
            ' A code of 0 means no customer matched, and nothing is recorded.
            If Codigo_Auxiliar = 0 Then
                MessageBox.Show("No existe el cliente " & Identidad, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim Cliente As Auxiliar_BE = Auxiliar_BL.Obtener(Codigo_Auxiliar, "01")
            Dim IdPrecio As Integer = Sucursal_BL.traerSucursalPorID(Valor("idsucursal")).idprecio
            ' The tax rate is a percentage, for example 18, and is divided by 100 below.
            Dim Igv As Decimal = CDec(Valor("igv"))

            ' A RUC (11 digits) takes the ticket invoice; any other customer the ticket receipt.
            Dim BE As New DocumentoVenta_BE With {.Fecha = Now, .Codigo_Documento = IIf(Cliente.Numero_Identidad.Length = 11, Valor("doc_ticket_factura"), Valor("doc_ticket_boleta")),
                .Flag_DocManual = "N", .Codigo_Auxiliar = Codigo_Auxiliar, .Descripcion_Auxiliar = Cliente.Auxiliar, .Identidad_Auxiliar = Cliente.Numero_Identidad,
                .Codigo_Moneda = "01", .Porcentaje_Impuesto = Igv, .Codigo_Banco = Valor("codigo_banco"), .Cuenta_Banco = Valor("cuenta_banco"),
                .Tipo_Cambio = CDec(Valor("tipo_cambio_pos")), .Flag_Venta_Personal = "N", .Flag_Dscto_Precio = "N",
                .Detalles = New List(Of DocumentoVenta_BE.DetalleBE), .Movimientos = New List(Of DocumentoVenta_BE.MovimientoBE)}
            ' Tipo_Mov_I_S "S" records goods leaving the branch warehouse, under the sale's
            ' document code and date.
            Dim Kardex As New Kardex_POS_BE With {.Codigo_Almacen = Valor("codigo_almacen_pos"), .Codigo_Documento = BE.Codigo_Documento, .Fecha = BE.Fecha,
                .Codigo_Auxiliar = Codigo_Auxiliar, .Nombre = Cliente.Auxiliar, .Glosa = "VENTA ", .Tipo_Mov_I_S = "S", .Detalles = New List(Of Kardex_POS_BE.DetalleBE)}

            For Each Fila As DataGridViewRow In Grilla.Rows
                ' Skips the grid's empty editing row.
                If Fila.IsNewRow Then Continue For
                Dim Codigo As String = CStr(Fila.Cells("codigo_producto").Value).Trim()
                Dim Precio As Hashtable = ListaPrecio_BL.traerPrecioPorProducto(Valor("idlista"), IdPrecio, Codigo)
                ' An empty currency means the product has no price in the branch's list. The whole
                ' sale is dropped at the first such product, before anything is saved.
                If Precio("codigo_moneda") = "" Then
                    MessageBox.Show("El producto " & Codigo & " no existe en la lista de precios", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' A non-numeric quantity throws here and is reported by the outer Catch.
                Dim Cantidad As Decimal = CDec(Fila.Cells("cantidad").Value)
                ' List prices include the IGV.
                Dim Total As Decimal = Math.Round(Cantidad * CDec(Precio("precio")), 2)
                ' With rate 18, 2 units at 59.00 give a total of 118.00 and a subtotal of 118.00 /
                ' 1.18 = 100.00. The tax is the difference, 18.00, so subtotal plus tax always
                ' equals the line total.
                Dim SubTotal As Decimal = Math.Round(Total / (1 + Igv / 100), 2)
                BE.Detalles.Add(New DocumentoVenta_BE.DetalleBE With {.Codigo_Detalle = BE.Detalles.Count + 1, .Codigo_Producto = Codigo, .Cantidad = Cantidad,
                    .Precio_Unitario = Precio("precio"), .Precio_Unitario_Real = Precio("precio"), .Importe_SubTotal = SubTotal, .Importe_Impuesto = Total - SubTotal, .Importe_Total = Total})
                Kardex.Detalles.Add(New Kardex_POS_BE.DetalleBE With {.Secuencia = Kardex.Detalles.Count + 1, .Codigo_Producto = Codigo, .Cantidad = Cantidad, .Precio_Unitario = Precio("precio")})
                ' Header totals are sums of the rounded line amounts, so they match the lines
                ' exactly.
                BE.Importe_SubTotal += SubTotal
                BE.Importe_Impuesto += Total - SubTotal
                BE.Importe_Total += Total
            Next
            BE.Importe_Afecto = BE.Importe_SubTotal
            BE.Total_Afecto = BE.Importe_Total
            ' One payment row covers the full total with the chosen payment form. SelectedValue is
            ' Nothing if the payment table is empty.
            BE.Movimientos.Add(New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 1, .Fecha = BE.Fecha, .Tipo_Cambio = BE.Tipo_Cambio, .Flag_NC_Otro_Pos = "N",
                .Codigo_Forma_PagoVenta = cboFormaPago.SelectedValue, .Codigo_Moneda = BE.Codigo_Moneda, .Importe_Total = BE.Importe_Total})

            ' Sale, payment and stock exit are sent in a single call. An empty result means
            ' nothing was recorded.
            Dim Numero As String = DocumentoVenta_BL.Nuevo(BE, Kardex, Nothing, Nothing, Nothing, False)
            If Numero = "" Then
                MessageBox.Show("No se grabó la venta", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Venta grabada: " & Numero, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Only the lines are cleared on success; the customer and payment form stay for
                ' the next sale.
                Grilla.Rows.Clear()
            End If
        Catch ex As Exception
            ' After an error the lines stay in the grid so the sale can be retried.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
