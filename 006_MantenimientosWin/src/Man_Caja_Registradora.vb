Imports TelviZo.BusinessLogic

''' <summary>
''' The company's point-of-sale cash registers.
''' </summary>
Public Class Man_Caja_Registradora
    Inherits Form

    Protected WithEvents Grilla As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Protected TBCajas As DataTable

    Public Sub New()
        Text = "Cajas Registradoras"
        Size = New Size(800, 450)
        Controls.Add(Grilla)
    End Sub

    Protected Overridable Sub Man_Caja_Registradora_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            TBCajas = CuentaBanco_BL.Lista_CB(False, "a.flag_pos='S'")
            Grilla.DataSource = TBCajas
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
