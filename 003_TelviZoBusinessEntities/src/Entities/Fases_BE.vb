''' <summary>
''' Holds a workflow phase with its order, its development and production flags, and the ids of its
''' responsible people in detalles. The detalles list is Nothing until assigned.
''' </summary>
Public Class Fases_BE

    Public Property Codigo_Estado As String
    Public Property detalles As List(Of Fases_BE.DetalleBE)
    Public Property Fase As String
    Public Property Flag_Desarrollo As String
    Public Property Flag_Produccion As String
    Public Property IdAuditoria As Integer
    Public Property IdFase As Integer
    Public Property orden As Integer

    Public Class DetalleBE

        Public Property idresponsable As Integer
    End Class

    ''' <summary>
    ''' Phase change record; fecha is a String, not a Date.
    ''' </summary>
    Public Class Fases_Movimientos

        Public Property fecha As String
        Public Property idfase As Integer
        Public Property idfase_anterior As Integer
        Public Property obs As String
    End Class
End Class
