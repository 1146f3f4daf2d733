''' <summary>
''' Holds three values with no validation; Dias_estimados is an Integer, so an unassigned one reads
''' as 0 rather than as missing.
''' </summary>
Public Class Incidentes_BE

    Public Property Dias_estimados As Integer
    Public Property IdIncidentes As Integer
    Public Property Tipo_incidente As String
End Class
