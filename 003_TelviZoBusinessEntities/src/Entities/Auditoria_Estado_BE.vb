Public Class Auditoria_Estado_BE
End Class
