''' <summary>
''' Holds a phase responsible person by Integer id and name.
''' </summary>
Public Class Fase_Responsable_BE

    Public Property codigo_estado As String
    Public Property idauditoria As Integer
    Public Property idresponsable As Integer
    Public Property responsable As String
End Class
