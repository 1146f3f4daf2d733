Public Class SRI_Autorizacion_BE
End Class
