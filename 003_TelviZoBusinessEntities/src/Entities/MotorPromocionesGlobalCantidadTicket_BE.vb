''' <summary>
''' Holds a CANTIDAD_TICKET and CANTIDAD_TICKET_MAXIMO pair per IDMOTOR; nothing checks that the
''' first is at most the second.
''' </summary>
Public Class MotorPromocionesGlobalCantidadTicket_BE

    Public Property CANTIDAD_TICKET As Integer
    Public Property CANTIDAD_TICKET_MAXIMO As Integer
    Public Property IDMOTOR As Integer
End Class
