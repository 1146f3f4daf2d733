Public Class ClienteVendedor_BE
End Class
