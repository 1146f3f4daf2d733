''' <summary>
''' Holds a printer with its code, brand, path and column count; Observaciones and Uso are Integers.
''' </summary>
Public Class Impresoras_BE

    Public Property Cantidad_columnas As Decimal
    Public Property Codigo As String
    Public Property Idauditoria As Integer
    Public Property Idimpresora As Integer
    Public Property Marca As String
    Public Property Observaciones As Integer
    Public Property Ruta As String
    Public Property Uso As Integer
End Class
