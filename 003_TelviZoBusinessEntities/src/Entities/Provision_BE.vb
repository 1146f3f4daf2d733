Public Class Provision_BE

    Public Class MovimientoBE
    End Class

    Public Class SriBE
    End Class

    Public Class SriReferenciaBE
    End Class

    Public Class SriRetencionBE
    End Class
End Class
