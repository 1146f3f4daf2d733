''' <summary>
''' Plain data holder with no logic: six strings and one integer, and any string left unset reads
''' Nothing rather than empty.
''' </summary>
Public Class Usuario_BE

    Public Property Cargo As String
    Public Property Clave As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Usuario As String
    Public Property Email As String
    Public Property IdAuditoria As Integer
    Public Property Nombre As String
End Class
