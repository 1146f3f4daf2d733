''' <summary>
''' Links Codigo_Banco and Cuenta_Banco with a document code and series; Numero_Actual and Renglones
''' are Integers that default to 0, and Predeterminado is unvalidated text.
''' </summary>
Public Class Caja_Banco_Documento_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Serie As String
    Public Property Cuenta_Banco As String
    Public Property Numero_Actual As Integer
    Public Property Predeterminado As String
    Public Property Renglones As Integer
    Public Property Serie As String
End Class
