Public Class Sucursal_BE

    Public Class Sucursales_Ubicacion_BE
    End Class

    Public Class SucursalesTipo_BE
    End Class
End Class
