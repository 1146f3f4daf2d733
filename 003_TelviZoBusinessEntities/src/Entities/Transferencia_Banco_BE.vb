Public Class Transferencia_Banco_BE
End Class
