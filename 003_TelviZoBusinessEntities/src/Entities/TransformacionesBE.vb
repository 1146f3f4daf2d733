''' <summary>
''' Header with a nested DetalleBE line type. Detalles is Nothing until a caller assigns a list.
''' Flag_aprobacion is an Integer, unlike the text flags elsewhere, and the header holds a Decimal
''' Tipo_cambio. Each line marks direction through the Entrada_salida text and carries a Decimal
''' Costo_unitario, a Fecha_entrada and a Flag_servicio string.
''' </summary>
Public Class TransformacionesBE

    Public Property Codigo_estado As String
    Public Property Detalles As List(Of TransformacionesBE.DetalleBE)
    Public Property Fecha_emision As Date
    Public Property Flag_aprobacion As Integer
    Public Property Idalmacen As Integer
    Public Property Idauditoria As Integer
    Public Property Idtransformacion As Integer
    Public Property Obs As String
    Public Property Tipo_cambio As Decimal

    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Codigo_producto As String
        Public Property Costo_unitario As Decimal
        Public Property Entrada_salida As String
        Public Property Fecha_entrada As Date
        Public Property Flag_servicio As String
        Public Property Idorden As Integer
        Public Property Secuencia As Integer
    End Class
End Class
