''' <summary>
''' Holds Server, Usuario and PWD as three plain String properties.
''' </summary>
Public Class Sede_Central_BE

    Public Property PWD As String
    Public Property Server As String
    Public Property Usuario As String
End Class
