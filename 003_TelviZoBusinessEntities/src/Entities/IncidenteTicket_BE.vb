Public Class IncidenteTicket_BE
End Class
