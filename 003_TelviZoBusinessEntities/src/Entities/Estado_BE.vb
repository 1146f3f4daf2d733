Public Class Estado_BE
End Class
