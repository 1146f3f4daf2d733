Public Class Aprobaciones_BE

    Public Class AprobacionCuentaContable_BE
    End Class

    Public Class AprobacionesDetalle_BE
    End Class

    Public Class AprobacionesGrupos_BE
    End Class

    Public Class AprobacionesTipo_BE
    End Class
End Class
