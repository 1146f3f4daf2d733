Public Class TipoEmbarque_BE
End Class
