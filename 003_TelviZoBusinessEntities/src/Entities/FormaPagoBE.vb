''' <summary>
''' Holds a payment term with its code, name, status and an Integer day count.
''' </summary>
Public Class FormaPagoBE

    Public Property Codigo_estado As String
    Public Property codigo_forpag As String
    Public Property forma_pago As String
    Public Property Idauditoria As Integer
    Public Property Nro_dias As Integer
End Class
