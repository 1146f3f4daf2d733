''' <summary>
''' Pairs an Integer IdEstado with its Estado text, with no logic.
''' </summary>
Public Class Auditoria_Estado_BE

    Public Property Estado As String
    Public Property IdEstado As Integer
End Class
