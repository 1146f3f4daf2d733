Public Class Familia_SegmentoSUNAT_BE
End Class
