''' <summary>
''' Line record whose Cantidad is text, while the four other quantities (Asignada, Atendida,
''' Despachada, Entregada) are Decimal. Cantidad must be parsed before it can be compared with them.
''' </summary>
Public Class ReposicionesDetalle_BE

    Public Property Cantidad As String
    Public Property Cantidad_Asignada As Decimal
    Public Property Cantidad_Atendida As Decimal
    Public Property Cantidad_Despachada As Decimal
    Public Property Cantidad_Entregada As Decimal
    Public Property Codigo_Producto As String
    Public Property IdItem As Integer
    Public Property IdReposicion As Integer
End Class
