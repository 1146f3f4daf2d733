Public Class Area_Trabajo_BE
End Class
