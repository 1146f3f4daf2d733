''' <summary>
''' Holds a header keyed by the String Codigo_Lista with a Detalles list of DetalleBE lines, each a
''' Codigo_Producto with a Decimal Precio_Publico.
''' </summary>
Public Class Lista_Precio_BE

    Public Property Abreviado As String
    Public Property Codigo_Almacen As String
    Public Property Codigo_Lista As String
    Public Property codigo_moneda As String
    ''' <summary>
    ''' Nothing until assigned; nothing here stops two lines with the same Codigo_Producto.
    ''' </summary>
    Public Property Detalles As List(Of Lista_Precio_BE.DetalleBE)
    Public Property Flag_Descuento_Editable As String
    Public Property Flag_Exportacion As String
    Public Property Flag_Precio_Editable As String
    Public Property Flag_PuntoVenta As String
    Public Property Flag_Vigente As String
    Public Property Lista As String

    Public Class DetalleBE

        Public Property Codigo_Producto As String
        Public Property Precio_Publico As Decimal
    End Class
End Class
