''' <summary>
''' Holds per-product, per-IdLocal limits; ParametroMinimo is a String while ParametroMaximo is an
''' Integer.
''' </summary>
Public Class ParametroMaximo_BE

    Public Property Codigo_Producto As String
    Public Property IdLocal As Integer
    Public Property ParametroMaximo As Integer
    Public Property ParametroMinimo As String
End Class
