''' <summary>
''' Links Codigo_producto to Sku_cliente under an Integer Idempresa and the Ruc_cliente text.
''' </summary>
Public Class SkuCliente_BE

    Public Property Codigo_producto As String
    Public Property Idempresa As Integer
    Public Property Ruc_cliente As String
    Public Property Sku_cliente As String
End Class
