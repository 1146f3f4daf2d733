''' <summary>
''' Importe is Decimal but Importe_documento is text, and Idmovimiento is a String while the other
''' identifiers are Integers. Numero_establecimiento, Punto_emision and Numero_documento are
''' Integers, so any zero padding must be added when they are formatted.
''' </summary>
Public Class Retencion_BE

    Public Property Autorizacion As String
    Public Property Idmovimiento As String
    Public Property Idretencion As Integer
    Public Property Idtransaccion As Integer
    Public Property Importe As Decimal
    Public Property Importe_documento As String
    Public Property Numero_documento As Integer
    Public Property Numero_establecimiento As Integer
    Public Property Porcentaje As Decimal
    Public Property Punto_emision As Integer
    Public Property Rubro As String
End Class
