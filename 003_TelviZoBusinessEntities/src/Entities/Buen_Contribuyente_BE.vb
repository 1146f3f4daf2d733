Public Class Buen_Contribuyente_BE
End Class
