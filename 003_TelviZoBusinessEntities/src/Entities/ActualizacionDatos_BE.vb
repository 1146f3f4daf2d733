Public Class ActualizacionDatos_BE
End Class
