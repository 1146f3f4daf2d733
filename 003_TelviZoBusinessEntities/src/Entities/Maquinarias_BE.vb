''' <summary>
''' Holds String descriptors with Integer Idmaquinaria and Idauditoria. Kardex_BE carries
''' Idmaquinaria as an Integer, but its DetalleBE carries it as a String.
''' </summary>
Public Class Maquinarias_BE

    Public Property Codigo As String
    Public Property Codigo_estado As String
    Public Property Descripcion As String
    Public Property Idauditoria As Integer
    Public Property Idmaquinaria As Integer
    Public Property Marca As String
    Public Property Modelo As String
    Public Property Serie As String
End Class
