Public Class ValesMotivo_BE
End Class
