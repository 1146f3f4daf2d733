''' <summary>
''' Header with a nested DetalleBE line type. detalles is Nothing until a caller assigns a list. The
''' header IMPORTE is not summed from the lines' IMPORTE_TOTAL, so the filler must keep them
''' consistent. Likewise nothing computes IMPORTE_TOTAL from CANTIDAD, PRECIO_UNITARIO and the two
''' discount percentages. Each line also carries CANTIDAD_REGALO separately from CANTIDAD.
''' </summary>
Public Class TicketRecaudacion_BE

    Public Property CODIGO_ESTADO As String
    Public Property detalles As List(Of TicketRecaudacion_BE.DetalleBE)
    Public Property EAN As String
    Public Property IDPERSONA As Integer
    Public Property IDSUCURSAL As Integer
    Public Property IDTICKET As Integer
    Public Property IDTRANSACCION As Integer
    Public Property IDVENDEDOR As Integer
    Public Property IMPORTE As Decimal
    Public Property TIPO As String

    Public Class DetalleBE

        Public Property CANTIDAD As Decimal
        Public Property CANTIDAD_REGALO As Decimal
        Public Property CODIGO_PRODUCTO As String
        Public Property GLOSA_DESCUENTO As String
        Public Property IMPORTE_TOTAL As Decimal
        Public Property PORC_DSCTO1 As Decimal
        Public Property PORC_DSCTO2 As Decimal
        Public Property PRECIO_UNITARIO As Decimal
    End Class
End Class
