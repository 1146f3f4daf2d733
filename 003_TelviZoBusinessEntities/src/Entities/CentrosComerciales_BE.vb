''' <summary>
''' Pairs an Integer Idcentro_comercial with its Centro_comercial text.
''' </summary>
Public Class CentrosComerciales_BE

    Public Property Centro_comercial As String
    Public Property Idcentro_comercial As Integer
End Class
