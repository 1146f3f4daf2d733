Public Class Archivo_Ubicacion_BE
End Class
