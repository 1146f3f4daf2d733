''' <summary>
''' Pairs an Integer IdCanal with its Canal text.
''' </summary>
Public Class Reposiciones_Canal_BE

    Public Property Canal As String
    Public Property IdCanal As Integer
End Class
