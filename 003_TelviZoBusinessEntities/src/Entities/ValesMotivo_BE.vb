''' <summary>
''' Four auto-properties without logic; unset strings are Nothing and integers 0.
''' </summary>
Public Class ValesMotivo_BE

    Public Property codigo_estado As String
    Public Property idauditoria As Integer
    Public Property idmotivo As Integer
    Public Property motivo As String
End Class
