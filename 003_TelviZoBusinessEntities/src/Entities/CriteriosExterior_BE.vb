Public Class CriteriosExterior_BE
End Class
