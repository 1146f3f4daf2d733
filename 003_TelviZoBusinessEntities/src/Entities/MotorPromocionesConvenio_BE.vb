''' <summary>
''' Holds one row keyed by the String RUC, with DESCUENTO and TOPEMAXIMO as Decimals that nothing
''' compares.
''' </summary>
Public Class MotorPromocionesConvenio_BE

    Public Property DESCUENTO As Decimal
    Public Property NOMBRE As String
    Public Property RUC As String
    Public Property SECUENCIA As Integer
    Public Property TOPEMAXIMO As Decimal
End Class
