Public Class Caja_Banco_Documento_BE
End Class
