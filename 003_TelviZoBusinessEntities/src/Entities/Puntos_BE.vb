''' <summary>
''' Declares a class with no members, so an instance carries no data.
''' </summary>
Public Class Puntos_BE
End Class
