Public Class Mesa_BE
End Class
