Public Class RegistroDocumentos_BE
End Class
