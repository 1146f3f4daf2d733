''' <summary>
''' Pairs an Idpersona with an Iddisenio and keeps its Codigo and Disenio strings.
''' </summary>
Public Class DisenioProveedor_BE

    Public Property Codigo As String
    Public Property Disenio As String
    Public Property Idauditoria As Integer
    Public Property Iddisenio As Integer
    Public Property Idpersona As Integer
End Class
