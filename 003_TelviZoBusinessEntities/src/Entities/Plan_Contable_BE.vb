Public Class Plan_Contable_BE

    Public Class AnexoBE
    End Class

    Public Class TipoAnexoBE
    End Class
End Class
