''' <summary>
''' Holds agency and identity data as six plain properties with no validation.
''' </summary>
Public Class Pedido_Agencia_BE

    Public Property agencia As String
    Public Property direccion As String
    Public Property glosa As String
    Public Property idagencia As Integer
    Public Property identificado As String
    Public Property numero_identidad As String
End Class
