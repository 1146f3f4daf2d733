''' <summary>
''' Holds a status entry with its code, name, abbreviation and an Integer color id.
''' </summary>
Public Class Estado_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Estado As String
    Public Property Id_Color As Integer
    Public Property IdAuditoria As Integer
End Class
