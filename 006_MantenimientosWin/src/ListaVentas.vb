Imports TelviZo.BusinessLogic

''' <summary>
''' Sales of the cash register in use, between two dates.
''' </summary>
Public Class ListaVentas
    Inherits Form

    Public Property idmodulo As Integer
    Public Property TBTarjeta As DataTable

    ''' <summary>
    ''' Both pickers start on today, so the list shown on opening covers only today.
    ''' </summary>
    Protected dtpInicio As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Protected dtpFin As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110}
    Protected WithEvents btnBuscar As New Button With {.Text = "Buscar"}
    Protected Grilla As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

    Public Sub New()
        Text = "Lista de Ventas"
        Size = New Size(900, 550)
        Dim Barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        Barra.Controls.AddRange(New Control() {New Label With {.Text = "Desde", .AutoSize = True}, dtpInicio,
                                               New Label With {.Text = "Hasta", .AutoSize = True}, dtpFin, btnBuscar})
        Controls.Add(Grilla)
        Controls.Add(Barra)
    End Sub

    ''' <summary>
    ''' Subclasses replace only the data source, and the search and grid stay shared. This version
    ''' reads the register from settings "codigo_banco" and "cuenta_banco", which
    ''' Man_Caja_Registradora_CB sets when a register is chosen.
    ''' </summary>
    Protected Overridable Function Listar(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable
        Return ConsultasVentasCaja_BL.ListaVentas(ConfigurationManager.AppSettings("codigo_banco"), ConfigurationManager.AppSettings("cuenta_banco"), Fecha_Inicio, Fecha_Fin)
    End Function

    ''' <summary>
    ''' Handling Load as well as the button fills the grid on opening. The time part is dropped from
    ''' both dates, so only calendar days reach Listar.
    ''' </summary>
    Private Sub Buscar() Handles Me.Load, btnBuscar.Click
        Try
            Grilla.DataSource = Listar(dtpInicio.Value.Date, dtpFin.Value.Date)
        Catch ex As Exception
            ' After an error the grid keeps whatever it showed before.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
