''' <summary>
''' Flat record holding idOrden, sku, box, a Decimal cantidad, and origin and destination almacen
''' and local ids, with no logic.
''' </summary>
Public Class Compra_Orden_Dist_Tienda_BE

    Public Property box As String
    Public Property cantidad As Decimal
    Public Property documento_referencia As String
    Public Property idAlmacen_Destino As Integer
    Public Property idAlmacen_Origen As Integer
    Public Property idlocal_destino As Integer
    Public Property idOrden As Integer
    Public Property sku As String
End Class
