''' <summary>
''' Plain record of a criterio with its observacion_default, flag_impresion and state strings, plus
''' Integer ids.
''' </summary>
Public Class CriteriosExterior_BE

    Public Property codigo_estado As String
    Public Property criterio As String
    Public Property flag_impresion As String
    Public Property idauditoria As Integer
    Public Property idcriterio As Integer
    Public Property observacion_default As String
End Class
