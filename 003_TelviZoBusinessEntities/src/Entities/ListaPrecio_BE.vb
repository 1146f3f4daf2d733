''' <summary>
''' Holds one list header with String flags and an Integer IdLista; unlike Lista_Precio_BE it has no
''' detail lines, and it keys by Integer rather than by a String Codigo_Lista.
''' </summary>
Public Class ListaPrecio_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Flag_Descuento_Editable As String
    Public Property Flag_Maestro As String
    Public Property Flag_Precio_Editable As String
    Public Property Idauditoria As Integer
    Public Property IdLista As Integer
    Public Property Lista As String
    Public Property Obs As String
End Class
