Public Class PackingList_BE
End Class
