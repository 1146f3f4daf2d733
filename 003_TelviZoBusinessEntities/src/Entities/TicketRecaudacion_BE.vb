Public Class TicketRecaudacion_BE

    Public Class DetalleBE
    End Class
End Class
