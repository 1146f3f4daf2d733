Public Class Persona_BE

    Public Class AfiliadoBE
    End Class

    Public Class ClienteCanalVenta
    End Class

    Public Class clienteVendedoresBE
    End Class

    Public Class ContactoBE
    End Class

    Public Class CuentaBancoBE
    End Class

    Public Class LegalBE
    End Class

    Public Class LocalesBE
    End Class

    Public Class personas_horarios
    End Class

    Public Class ProveedorBE
    End Class

    Public Class RsBE
    End Class

    Public Class TrabajadorBE

        Public Class LocalBE
        End Class

        Public Class MarcaBE
        End Class
    End Class
End Class
