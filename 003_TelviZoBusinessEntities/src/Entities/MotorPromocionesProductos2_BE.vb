''' <summary>
''' Has the same four fields as MotorPromocionesProductos_BE but is a distinct type, so a list of
''' one cannot be assigned to a property typed as a list of the other.
''' </summary>
Public Class MotorPromocionesProductos2_BE

    Public Property CODIGO_PRODUCTO As String
    Public Property DESCUENTO As Decimal
    Public Property FLAG_LISTA_NEGRA As String
    Public Property PRECIO_OFERTA As Decimal
End Class
