Imports TelviZo.BusinessLogic

''' <summary>
''' Gift cards sold between two dates.
''' </summary>
Public Class Tran_GiftCard
    Inherits ListaVentas

    Public Sub New()
        Text = "Gift Card"
    End Sub

    Protected Overrides Function Listar(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date) As DataTable
        Return Gift_Pos_BL.Listar_Todos("", Fecha_Inicio, Fecha_Fin)
    End Function

End Class
