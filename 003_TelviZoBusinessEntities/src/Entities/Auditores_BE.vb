''' <summary>
''' Plain record of auditor text fields; codigo_auditor and idauditoria are Integers that default to
''' 0.
''' </summary>
Public Class Auditores_BE

    Public Property abreviado As String
    Public Property auditor As String
    Public Property codigo_auditor As Integer
    Public Property codigo_estado As String
    Public Property idauditoria As Integer
End Class
