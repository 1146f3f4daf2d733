''' <summary>
''' Holds four Strings keyed by Codigo_moneda; Moneda_reporte is set separately from Moneda.
''' </summary>
Public Class Moneda_BE

    Public Property Abreviado As String
    Public Property Codigo_moneda As String
    Public Property Moneda As String
    Public Property Moneda_reporte As String
End Class
