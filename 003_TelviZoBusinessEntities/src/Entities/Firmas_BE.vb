''' <summary>
''' Holds a stored signature image for each user and company as raw bytes.
''' </summary>
Public Class Firmas_BE

    Public Property Codigo_usuario As String
    Public Property Idauditoria As Integer
    Public Property Idempresa As Integer
    Public Property Idfirma As Integer
    Public Property Imagen As Byte()
End Class
