Public Class HDocumentoBE
End Class
