''' <summary>
''' Declares an empty class with no members, so nothing here can be called.
''' </summary>
Public Class Puntos_BL
End Class
