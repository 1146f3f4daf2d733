Public Class TipoLocalizacion_BE
End Class
