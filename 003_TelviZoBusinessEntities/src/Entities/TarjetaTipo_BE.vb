''' <summary>
''' Color is held as an Integer, Importe and Porc_descuento are Decimals, and
''' Flag_dscto_primera_compra is text.
''' </summary>
Public Class TarjetaTipo_BE

    Public Property Codigo_estado As String
    Public Property Color As Integer
    Public Property Flag_dscto_primera_compra As String
    Public Property idauditoria As Integer
    Public Property Idtipotarjeta As Integer
    Public Property Importe As Decimal
    Public Property Nombre As String
    Public Property Porc_descuento As Decimal
End Class
