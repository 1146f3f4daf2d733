''' <summary>
''' Holds a header and its lines, with Detalles holding DetalleBE items; the class runs no code.
''' </summary>
Public Class Inventario_BE

    Public Property Codigo_Almacen As String
    Public Property Codigo_Inventario As String
    ''' <summary>
    ''' Starts as Nothing, not an empty list, so a caller must assign a List before adding lines.
    ''' </summary>
    Public Property Detalles As List(Of Inventario_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Glosa As String

    Public Class DetalleBE

        ''' <summary>
        ''' Cantidad and Secuencia are Strings, so arithmetic or ordering needs parsing first;
        ''' compared as text, "10" sorts before "9".
        ''' </summary>
        Public Property Cantidad As String
        Public Property Codigo_Producto As String
        Public Property Secuencia As String
    End Class
End Class
