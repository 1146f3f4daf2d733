''' <summary>
''' Six string auto-properties and nothing else; any property left unset reads Nothing, not an empty
''' string.
''' </summary>
Public Class Vendedor_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Punto_Emision_Origen As String
    Public Property Codigo_Vendedor As String
    Public Property Documento_Identidad As String
    Public Property Vendedor As String
End Class
