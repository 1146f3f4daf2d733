''' <summary>
''' Holds a header with Importe_Total and a Detalles list of DetalleBE lines, which is Nothing until
''' assigned. Nothing checks that the lines' Importe values add up to Importe_Total, so lines of 40
''' and 50 under a total of 100 are accepted.
''' </summary>
Public Class Movimiento_Caja_Venta_Cuotas_BE

    Public Property Codigo_Banco As String
    Public Property Cuenta_Banco As String
    Public Property Detalles As List(Of Movimiento_Caja_Venta_Cuotas_BE.DetalleBE)
    Public Property Importe_Total As Decimal

    Public Class DetalleBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Cuota As String
        Public Property Fecha As Date
        Public Property Glosa As String
        Public Property Importe As Decimal
        Public Property Tipo_Cambio As Decimal
    End Class
End Class
