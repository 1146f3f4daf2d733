''' <summary>
''' Describes a program whose Codigo and IdModulo are typed as General.ePrograma and General.eModulo
''' rather than Integer, plus a list of access ids.
''' </summary>
Public Class Erp_Programa_BE

    Public Property Codigo As General.ePrograma
    Public Property Detalles As List(Of Erp_Programa_BE.DetalleBE)
    Public Property IdModulo As General.eModulo
    Public Property IdPrograma As Integer
    Public Property Programa As String

    Public Class DetalleBE

        Public Property IdAcceso As Integer
    End Class
End Class
