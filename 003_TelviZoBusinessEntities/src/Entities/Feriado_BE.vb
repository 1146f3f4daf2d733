''' <summary>
''' Holds a holiday by Integer day and month, with no year and no range check.
''' </summary>
Public Class Feriado_BE

    Public Property Codigo_Estado As String
    Public Property Dia As Integer
    Public Property Feriado As String
    Public Property IdAuditoria As Integer
    Public Property Mes As Integer
End Class
