Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' The company's point-of-sale cash registers; a new one is set up with the fields below the list.
''' </summary>
Public Class Man_Caja_Registradora
    Inherits Form

    ''' <summary>
    ''' One full row at a time, so CurrentRow is the register a subclass acts on.
    ''' </summary>
    Protected WithEvents Grilla As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    ''' <summary>
    ''' Each Listar call replaces this with a new table, so a DefaultView filter holds only on the
    ''' table it was set on.
    ''' </summary>
    Protected TBCajas As DataTable
    ''' <summary>
    ''' Protected so a subclass can hide it; Load checks its Visible to decide whether to load
    ''' currencies.
    ''' </summary>
    Protected PanelNuevo As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 120}
    ''' <summary>
    ''' The current number starts at "0" unless changed, and the PC name defaults to this machine's
    ''' name.
    ''' </summary>
    Private txtDescripcion As New TextBox, txtSerie As New TextBox, txtNumero As New TextBox With {.Text = "0"}
    Private txtSerieImpresora As New TextBox, txtPuerto As New TextBox, txtNombrePC As New TextBox With {.Text = Environment.MachineName}
    Private txtObservacion As New TextBox With {.Width = 300}
    Private chkTouch As New CheckBox With {.Text = "Panel Tactil"}, chkTicket As New CheckBox With {.Text = "Ticket", .Checked = True}
    Private cboMoneda As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents btnGrabar As New Button With {.Text = "Grabar"}

    Public Sub New()
        Text = "Cajas Registradoras"
        Size = New Size(800, 450)
        Controls.Add(Grilla)
        ' Etiquetas and Campos are parallel arrays: index i pairs a caption with its field, so a
        ' new field needs an entry in both at the same position.
        Dim Etiquetas As String() = {"Descripcion", "Serie", "Numero Actual", "Serie Impresora", "Puerto Impresion", "Nombre PC", "Moneda", "Nota Documentos"}
        Dim Campos As Control() = {txtDescripcion, txtSerie, txtNumero, txtSerieImpresora, txtPuerto, txtNombrePC, cboMoneda, txtObservacion}
        For i As Integer = 0 To Campos.Length - 1
            PanelNuevo.Controls.Add(New Label With {.Text = Etiquetas(i), .AutoSize = True, .Margin = New Padding(3, 6, 0, 0)})
            PanelNuevo.Controls.Add(Campos(i))
        Next
        ' Added after the caption and field pairs, so the check boxes and the save button come
        ' last in the flow.
        PanelNuevo.Controls.AddRange({chkTouch, chkTicket, btnGrabar})
        Controls.Add(PanelNuevo)
    End Sub

    Private Sub Listar()
        ' Only cash registers flagged as point of sale (flag_pos = 'S') are listed.
        TBCajas = CuentaBanco_BL.Lista_CB(False, "a.flag_pos='S'")
        Grilla.DataSource = TBCajas
    End Sub

    ''' <summary>
    ''' The Handles clause on this Overridable method wires Load to whichever version the object
    ''' has, so an override runs on Load without its own Handles clause.
    ''' </summary>
    Protected Overridable Sub Man_Caja_Registradora_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Listar()
            ' A hidden panel, as in the selection subclass, means nothing new can be set up, so
            ' the currency query is skipped.
            If PanelNuevo.Visible Then
                cboMoneda.DataSource = Moneda_BL.traerMonedas()
                cboMoneda.DisplayMember = "moneda"
                cboMoneda.ValueMember = "codigo_moneda"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnGrabar_Click(sender As Object, e As EventArgs) Handles btnGrabar.Click
        ' A description is required, and the series and current number must be numeric before CInt
        ' converts them below.
        If txtDescripcion.Text.Trim() = "" OrElse Not IsNumeric(txtSerie.Text) OrElse Not IsNumeric(txtNumero.Text) Then
            MessageBox.Show("Ingrese la descripcion, la serie y el numero actual de la caja", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Every new register gets state "01". The check boxes become "S" or "N". The currency is
        ' the combo's SelectedValue, which is Nothing if no currencies were loaded.
        Dim BE As New Cuenta_Banco_BE With {.Descripcion = txtDescripcion.Text.Trim(), .Numero_serie = CInt(txtSerie.Text), .Numero_actual = CInt(txtNumero.Text),
            .Serie_Impresora = txtSerieImpresora.Text, .Puerto_Impresion = txtPuerto.Text, .Nombre_PC_Caja = txtNombrePC.Text,
            .Codigo_Moneda = cboMoneda.SelectedValue, .observacion_documentos = txtObservacion.Text, .Codigo_Estado = "01",
            .Flag_Touch_Panel = IIf(chkTouch.Checked, "S", "N"), .Flag_ticket = IIf(chkTicket.Checked, "S", "N")}
        Try
            CuentaBanco_BL.Nuevo(BE)
            ' Reloads so the new register appears. The fields are not cleared, so another click
            ' sends the same data again.
            Listar()
        Catch ex As Exception
            ' On failure the list is not reloaded and the typed values stay for a retry.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
