''' <summary>
''' Chooses the cash register of this branch when there are several, and applies it to the
''' settings as the point-of-sale window does when there is only one.
''' </summary>
Public Class Man_Caja_Registradora_CB
    Inherits Man_Caja_Registradora

    ''' <summary>
    ''' Replaces the hidden new-register panel as the way to confirm a choice.
    ''' </summary>
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Seleccione la Caja Registradora"
        ' Hidden before Load runs, so the base Load skips the currency query.
        PanelNuevo.Visible = False
        Controls.Add(btnAceptar)
    End Sub

    ''' <summary>
    ''' The base Load catches its own errors, so TBCajas can still be Nothing here; hence the check
    ''' before filtering.
    ''' </summary>
    Protected Overrides Sub Man_Caja_Registradora_Load(sender As Object, e As EventArgs)
        MyBase.Man_Caja_Registradora_Load(sender, e)
        If TBCajas IsNot Nothing Then
            ' Leaves only the registers of the branch named in setting "idsucursal", compared as
            ' text. The grid shows this filtered view.
            TBCajas.DefaultView.RowFilter = "idsucursal = '" & ConfigurationManager.AppSettings("idsucursal") & "'"
        End If
    End Sub

    Private Sub Aceptar() Handles btnAceptar.Click, Grilla.DoubleClick
        If Grilla.CurrentRow Is Nothing Then Return
        ' The grid is bound to the table's DefaultView, so each bound item is a DataRowView
        ' wrapping the table row.
        Dim dr As DataRow = CType(Grilla.CurrentRow.DataBoundItem, DataRowView).Row

        ' AppSettings.Set changes only the in-memory settings of the running program, not the
        ' config file. The sale windows and ListaVentas read these keys later.
        ConfigurationManager.AppSettings.Set("codigo_banco", dr("codigo_banco"))
        ConfigurationManager.AppSettings.Set("cuenta_banco", dr("cuenta_banco"))
        ConfigurationManager.AppSettings.Set("serie_documento", dr("serie_documento"))
        ConfigurationManager.AppSettings.Set("serie_impresora_pos", IIf(IsDBNull(dr("serie_impresora")), "", dr("serie_impresora")))
        ConfigurationManager.AppSettings.Set("observacion_documentos", dr("observacion_documentos"))
        ' The printer port is replaced only when the register has one, so a port set earlier, for
        ' example by Pto_Vta, is kept otherwise.
        If IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion")) <> "" Then
            ConfigurationManager.AppSettings.Set("puerto_impresion_pos", dr("puerto_impresion"))
        End If
        ' The comparison gives a Boolean, stored as the text "True" or "False"; a null flag gives
        ' "False".
        ConfigurationManager.AppSettings.Set("flag_touch_panel", IIf(IsDBNull(dr("flag_touch_panel")), "", dr("flag_touch_panel")) = "S")

        Close()
    End Sub

End Class
