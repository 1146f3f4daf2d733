Public Class MovimientoCajaVenta_BE
End Class
