Public Class ModuloBE
End Class
