''' <summary>
''' Holds a Caracteristica with its Identificador and state; nested ItemBE rows carry an
''' idcaracteristicas Integer, because the outer class keeps no list of items.
''' </summary>
Public Class Caracteristicas_BE

    Public Property Caracteristica As String
    Public Property Codigo_estado As String
    Public Property Identificador As String

    Public Class ItemBE

        Public Property abreviado As String
        Public Property Codigo_estado As String
        Public Property idcaracteristicas As Integer
        Public Property iditem As Integer
        Public Property item As String
    End Class
End Class
