Public Class Documento_Serie_BE
End Class
