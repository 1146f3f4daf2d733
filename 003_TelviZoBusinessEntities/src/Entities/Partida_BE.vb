''' <summary>
''' Holds one Partida row with its parent code Partida_Padre and a numeric Nivel; nothing here
''' checks that Nivel matches the depth of Partida_Padre. DetalleBE pairs a Partida code with a
''' Cuenta and an IdPlanContable.
''' </summary>
Public Class Partida_BE

    Public Property Codigo_Equivalente As String
    Public Property Codigo_Estado As String
    Public Property Flag_Detraccion As String
    Public Property Flag_Obra As String
    Public Property Flag_SubContrato As String
    Public Property IdAuditoria As Integer
    Public Property Ingreso_Egreso As String
    Public Property Nivel As Integer
    Public Property Partida As String
    Public Property Partida_Nombre As String
    Public Property Partida_Padre As String

    Public Class DetalleBE

        Public Property Codigo_Estado As String
        Public Property Cuenta As String
        Public Property IdAuditoria As Integer
        Public Property IdPlanContable As Integer
        Public Property Partida As String
    End Class
End Class
