Public Class FormaPagoComercial_BE
End Class
