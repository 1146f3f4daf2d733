Public Class Serie_Documento_POS_BE
End Class
