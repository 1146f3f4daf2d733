''' <summary>
''' Numero_Serie is an Integer, while the codes, including Codigo_Punto_Emision, are kept as text.
''' </summary>
Public Class Serie_Documento_POS_BE

    Public Property Abreviado As String
    Public Property Codigo_Almacen As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Punto_Emision As String
    Public Property Numero_Serie As Integer
End Class
