Public Class SeparacionStock_BE
End Class
