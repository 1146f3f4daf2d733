''' <summary>
''' Holds a name with the Integer ids IdModulo, IdArea and IdZona, none of them checked.
''' </summary>
Public Class Modulo_Comercial_BE

    Public Property IdArea As Integer
    Public Property IdModulo As Integer
    Public Property IdZona As Integer
    Public Property Modulo As String
End Class
