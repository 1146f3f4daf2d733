Public Class DetalleColaPlanBA_BE
End Class
