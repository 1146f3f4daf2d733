''' <summary>
''' Holds a Cuenta_Automatica header and a nested DetalleBE shape with no list between them, so rows
''' relate to the header only by sharing IdCuentaAuto and IdAuditoria.
''' </summary>
Public Class Cuenta_Automatica_BE

    Public Property Cuenta_Automatica As String
    Public Property IdAuditoria As Integer
    Public Property IdCuentaAuto As Integer

    Public Class DetalleBE

        Public Property Codigo_Estado As String
        Public Property Cuenta As String
        Public Property IdAuditoria As Integer
        Public Property IdCuentaAuto As Integer
        Public Property IdPlanContable As Integer
    End Class
End Class
