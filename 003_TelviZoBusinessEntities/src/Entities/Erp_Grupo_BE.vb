''' <summary>
''' Holds a user group with its status and notes, listing members as DetalleBE entries that carry
''' only a user code. GrupoBE holds similar data as a List(Of String).
''' </summary>
Public Class Erp_Grupo_BE

    Public Property Detalles As List(Of Erp_Grupo_BE.DetalleBE)
    Public Property Grupo As String
    Public Property IdAuditoria As Integer
    Public Property IdEstado As Integer
    Public Property IdGrupo As Integer
    Public Property Obs As String

    Public Class DetalleBE

        Public Property Codigo_Usuario As String
    End Class
End Class
