''' <summary>
''' Holds Estado, Fecha and a Detalles list that is Nothing until assigned; each DetalleBE row keeps
''' Importe_Soles and Importe_Dolares separately for one Codigo_FormaPago.
''' </summary>
Public Class Cierre_Diario_Pos_BE

    Public Property Detalles As List(Of Cierre_Diario_Pos_BE.DetalleBE)
    Public Property Estado As String
    Public Property Fecha As Date

    Public Class DetalleBE

        Public Property Codigo_FormaPago As String
        Public Property Forma_Pago As String
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property Item As Integer
    End Class
End Class
