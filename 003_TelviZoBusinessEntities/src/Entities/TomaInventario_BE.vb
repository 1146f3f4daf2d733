''' <summary>
''' Header with a nested DetalleBE line type. Detalles is Nothing until a caller assigns a list.
''' Each line carries its own Integer Secuencia and IdZona with a Decimal Cantidad, while
''' Codigo_Almacen stays on the header as text.
''' </summary>
Public Class TomaInventario_BE

    Public Property Codigo_Almacen As String
    Public Property Codigo_Inventario As String
    Public Property Detalles As List(Of TomaInventario_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property Idauditoria As Integer

    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Codigo_Producto As String
        Public Property IdZona As Integer
        Public Property Secuencia As Integer
    End Class
End Class
