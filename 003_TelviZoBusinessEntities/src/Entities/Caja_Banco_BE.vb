Public Class Caja_Banco_BE
End Class
