''' <summary>
''' Plain record in which IdTabla and IdItem are Integers, and vcValor, vcAbreviatura, TipoConsulta
''' and bEstado are all strings.
''' </summary>
Public Class Configuracion_BE

    Public Property bEstado As String
    Public Property IdItem As Integer
    Public Property IdTabla As Integer
    Public Property TipoConsulta As String
    Public Property vcAbreviatura As String
    Public Property vcValor As String
End Class
