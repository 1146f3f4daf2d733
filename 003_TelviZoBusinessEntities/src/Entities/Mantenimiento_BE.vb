Public Class Mantenimiento_BE

    Public Class AreaBE
    End Class

    Public Class CargoBE
    End Class

    Public Class DivisionBE
    End Class

    Public Class GerenciaBE
    End Class

    Public Class ModalidadBE
    End Class
End Class
