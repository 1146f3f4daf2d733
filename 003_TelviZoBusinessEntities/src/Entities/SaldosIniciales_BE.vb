Public Class SaldosIniciales_BE
End Class
