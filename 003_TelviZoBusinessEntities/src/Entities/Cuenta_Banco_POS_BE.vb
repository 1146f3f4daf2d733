Public Class Cuenta_Banco_POS_BE
End Class
