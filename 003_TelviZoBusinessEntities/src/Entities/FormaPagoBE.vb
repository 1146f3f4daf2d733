Public Class FormaPagoBE
End Class
