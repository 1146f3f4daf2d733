''' <summary>
''' Declares no members, and none of the entity classes alongside it inherits from it.
''' </summary>
Public Class BaseBe
End Class
