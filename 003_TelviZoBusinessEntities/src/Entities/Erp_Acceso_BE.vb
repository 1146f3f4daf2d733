''' <summary>
''' Links a user code and a group to access details, each naming a module id, a code and a String
''' access type. Detalles is Nothing until assigned.
''' </summary>
Public Class Erp_Acceso_BE

    Public Property Codigo_Usuario As String
    Public Property Detalles As List(Of Erp_Acceso_BE.DetalleBE)
    Public Property IdAcceso As Integer
    Public Property IdAuditoria As Integer
    Public Property IdGrupo As Integer

    Public Class DetalleBE

        Public Property Codigo As String
        Public Property IdModulo As Integer
        Public Property TipoAcceso As String
    End Class
End Class
