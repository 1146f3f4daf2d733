''' <summary>
''' Holds a gift card as recorded centrally, with income and expense totals and a list of movements
''' in Detalles, which is Nothing until assigned. Ingresos and Egresos are stored values, not sums
''' of the movements.
''' </summary>
Public Class Gift_Card_Sede_Central_BE

    Public Property centro_costos As String
    Public Property Codigo_Estado As String
    Public Property Detalles As List(Of Gift_Card_Sede_Central_BE.DetalleBE)
    Public Property Egresos As Decimal
    Public Property Fecha_Creacion As Date
    Public Property Gift_Card As String
    Public Property idAuditoria As Integer
    Public Property idpersona As Integer
    Public Property Ingresos As Decimal

    ''' <summary>
    ''' Movement with the members of Gift_Pos_BE.DetalleBE plus Codigo_Gift, idsucursal and
    ''' idtransaccion.
    ''' </summary>
    Public Class DetalleBE

        Public Property Beneficiario As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Gift As Integer
        Public Property Codigo_Moneda As String
        Public Property Codigo_Movimiento_Caja As Integer
        Public Property DocRefer As String
        Public Property Factor As Decimal
        Public Property Fecha As Date
        Public Property idsucursal As Integer
        Public Property idtransaccion As Integer
        Public Property Importe As Decimal
        Public Property Secuencia As Integer
    End Class
End Class
