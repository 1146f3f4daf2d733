Public Class CierreCaja_BE
End Class
