''' <summary>
''' Holds a gift card as issued at a point of sale, with branch, seller, holder name, amount,
''' currency, exchange rate and a list of movements. That list is Nothing until assigned.
''' </summary>
Public Class Gift_Pos_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property detalles As List(Of Gift_Pos_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Gift_Card As String
    Public Property idauditoria As Integer
    Public Property idsucursal As Integer
    Public Property idvendedor As Integer
    Public Property Importe As Decimal
    Public Property Nombre As String
    Public Property Tipo_Cambio As Decimal

    ''' <summary>
    ''' Movement with an amount, a Factor, a referenced document and a beneficiary; Factor is a
    ''' Decimal that this class never applies.
    ''' </summary>
    Public Class DetalleBE

        Public Property Beneficiario As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja As Integer
        Public Property DocRefer As String
        Public Property Factor As Decimal
        Public Property Fecha As Date
        Public Property Importe As Decimal
        Public Property Secuencia As Integer
    End Class
End Class
