''' <summary>
''' Holds an Integer IdOperador with its String Operador text, unchecked.
''' </summary>
Public Class Operadores_BE

    Public Property IdOperador As Integer
    Public Property Operador As String
End Class
