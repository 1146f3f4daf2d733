Public Class Documento_Separacion_BE
End Class
