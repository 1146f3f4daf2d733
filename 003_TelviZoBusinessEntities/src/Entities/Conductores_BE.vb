''' <summary>
''' Plain record holding names, identity and licence numbers as strings, plus Integer Idconductor
''' and Idauditoria that default to 0.
''' </summary>
Public Class Conductores_BE

    Public Property Apellido_materno As String
    Public Property Apellido_paterno As String
    Public Property Codigo_estado As String
    Public Property Idauditoria As Integer
    Public Property Idconductor As Integer
    Public Property Nombres As String
    Public Property Numero_identidad As String
    Public Property Numero_licencia As String
End Class
