''' <summary>
''' Holds one status row keyed by Codigo_Libro, Anio and Mes; Cerrado is a String, and Mes has no
''' range check, so 13 is accepted.
''' </summary>
Public Class Libro_Contable_Cierre_Anio_BE

    Public Property Anio As Integer
    Public Property Cerrado As String
    Public Property Codigo_Libro As String
    Public Property IdAuditoria As Integer
    Public Property Mes As Integer
End Class
