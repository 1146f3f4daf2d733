''' <summary>
''' Holds a Decimal Cantidad keyed by Integer color and local identifiers, plus the Local text.
''' </summary>
Public Class ReposicionesLocalColor_BE

    Public Property Cantidad As Decimal
    Public Property IdColor As Integer
    Public Property IdLocal As Integer
    Public Property IdLocal_Color As Integer
    Public Property Local As String
End Class
