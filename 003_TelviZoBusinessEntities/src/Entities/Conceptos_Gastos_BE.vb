''' <summary>
''' Pairs an Integer IdConcepto with its Concepto text, with no logic.
''' </summary>
Public Class Conceptos_Gastos_BE

    Public Property Concepto As String
    Public Property IdConcepto As Integer
End Class
