''' <summary>
''' Header with a nested DetallesBE line type. Detalles is Nothing until a caller assigns a list.
''' Each line holds only Codigo_producto and a Decimal Cantidad, with no IDSEPARACION of its own. A
''' line is tied to its header only by sitting in that header's list.
''' </summary>
Public Class Separaciones_BE

    Public Property CODIGO_ESTADO As String
    Public Property Detalles As List(Of Separaciones_BE.DetallesBE)
    Public Property FECHA As Date
    Public Property GLOSA As String
    Public Property IDALMACEN As Integer
    Public Property IDAUDITORIA As Integer
    Public Property IDSEPARACION As Integer
    Public Property Responsable As String

    Public Class DetallesBE

        Public Property Cantidad As Decimal
        Public Property Codigo_producto As String
    End Class
End Class
