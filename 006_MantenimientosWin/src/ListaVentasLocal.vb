Imports TelviZo.BusinessLogic

''' <summary>
''' Sales held in the local store that are still waiting to reach the central, between two dates.
''' </summary>
Public Class ListaVentasLocal
    Inherits ListaVentas

    Public Sub New()
        Text = "Lista de Ventas Local"
    End Sub

    Protected Overrides Function Listar(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Vista As New DataView(New DocumentoVentaAsincrono_BL().TraerDataSqlExpress("NO"))
        Vista.RowFilter = "fecha >= #" & Fecha_Inicio.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# AND fecha < #" & Fecha_Fin.AddDays(1).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
        Return Vista.ToTable()
    End Function

End Class
