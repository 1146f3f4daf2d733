''' <summary>
''' Pairs an Integer Idcontrato with Contrato and Documento text.
''' </summary>
Public Class Contratros_BE

    Public Property Contrato As String
    Public Property Documento As String
    Public Property Idcontrato As Integer
End Class
