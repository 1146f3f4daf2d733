''' <summary>
''' Holds one row: IDENTIFICADOR text with the Integer IDITEM and IDMOTOR_PARAMETRO.
''' </summary>
Public Class MotorPromocionesParametrosCaracteristicas_BE

    Public Property IDENTIFICADOR As String
    Public Property IDITEM As Integer
    Public Property IDMOTOR_PARAMETRO As Integer
End Class
