Public Class foto_produccion_be
End Class
