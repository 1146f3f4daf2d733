''' <summary>
''' Holds three Integer identifiers, IdLinea, IdLocal and IdMarca, each with a text field of
''' matching name. It adds IdLocal_Cubicaje and a Decimal Cantidad.
''' </summary>
Public Class ReposicionesCubicajeLocal_BE

    Public Property Cantidad As Decimal
    Public Property IdLinea As Integer
    Public Property IdLocal As Integer
    Public Property IdLocal_Cubicaje As Integer
    Public Property IdMarca As Integer
    Public Property Linea As String
    Public Property Local As String
    Public Property Marca As String
End Class
