''' <summary>
''' Has the same shape as Concepto_BE: a header with a Detalles list, Nothing until assigned, whose
''' rows repeat Anio and Codigo_Concepto beside each Cuenta.
''' </summary>
Public Class Concepto_Contable_BE

    Public Property Anio As Integer
    Public Property Codigo_Concepto As String
    Public Property Codigo_Estado As String
    Public Property Descripcion As String
    Public Property Detalles As List(Of Concepto_Contable_BE.DetalleBE)

    Public Class DetalleBE

        Public Property Anio As Integer
        Public Property Codigo_Concepto As String
        Public Property Cuenta As String
    End Class
End Class
