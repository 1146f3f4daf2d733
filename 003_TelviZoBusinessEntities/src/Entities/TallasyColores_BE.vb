''' <summary>
''' Holds a Decimal cantidad keyed by Integer idtalla and idcolor.
''' </summary>
Public Class TallasyColores_BE

    Public Property cantidad As Decimal
    Public Property idcolor As Integer
    Public Property idtalla As Integer
End Class
