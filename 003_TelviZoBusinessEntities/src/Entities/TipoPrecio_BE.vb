''' <summary>
''' Impuesto is stored as text alongside Integer Idprecio and Idauditoria.
''' </summary>
Public Class TipoPrecio_BE

    Public Property Descripcion As String
    Public Property Idauditoria As Integer
    Public Property Identificador As String
    Public Property Idprecio As Integer
    Public Property Impuesto As String
End Class
