Public Class DDocumentoBE
End Class
