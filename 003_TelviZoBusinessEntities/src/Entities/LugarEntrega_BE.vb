Public Class LugarEntrega_BE
End Class
