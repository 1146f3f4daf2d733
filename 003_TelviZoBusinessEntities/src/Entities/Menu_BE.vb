Public Class Menu_BE
End Class
