Public Class GrupoBE
End Class
