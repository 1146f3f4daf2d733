''' <summary>
''' Holds three Strings; IdLugarEntrega is text, not a number, so "007" keeps its zeros.
''' </summary>
Public Class LugarEntrega_BE

    Public Property Ciudad As String
    Public Property Direccion As String
    Public Property IdLugarEntrega As String
End Class
