''' <summary>
''' Holds three Decimal rates for a currency pair on one Fecha. The class only stores them and
''' converts nothing.
''' </summary>
Public Class Tipo_Cambio_BE

    Public Property Codigo_Moneda As String
    Public Property Codigo_Moneda_Cambio As String
    Public Property Fecha As Date
    Public Property TC_Compra As Decimal
    Public Property TC_Venta As Decimal
    Public Property Tipo_Cambio_Comercial As Decimal
End Class
