''' <summary>
''' Quick sale window for e-commerce orders, with the same tables and parameters.
''' </summary>
Public Class VentaRapidaRetailEC
    Inherits VentaRapidaRetail

    Public Sub New()
        Text = "Venta Rápida E-Commerce"
    End Sub

End Class
