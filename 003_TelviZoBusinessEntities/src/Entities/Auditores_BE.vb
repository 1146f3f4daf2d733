Public Class Auditores_BE
End Class
