''' <summary>
''' Holds five text fields, Flag_Validacion among them, plus an Integer IdAuditoria.
''' </summary>
Public Class Tipo_Identidad_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Flag_Validacion As String
    Public Property IdAuditoria As Integer
    Public Property Identidad As String
    Public Property Tipo_Identidad As String
End Class
