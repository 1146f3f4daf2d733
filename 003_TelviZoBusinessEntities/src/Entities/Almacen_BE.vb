''' <summary>
''' A warehouse code plus flag_colas, both held as text strings.
''' </summary>
Public Class Almacen_BE

    Public Property codigo_almacen As String
    Public Property flag_colas As String
End Class
