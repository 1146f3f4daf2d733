''' <summary>
''' Holds one ticket record in sixteen auto-implemented properties with no logic or validation.
''' Three of the four Date properties have a String counterpart named Descripcion..., and nothing
''' keeps each pair in step. An unset Date reads as Date.MinValue (1/1/0001), not Nothing.
''' </summary>
Public Class IncidenteTicket_BE

    Public Property Codigo_Usuario As String
    Public Property DescripcionAceptacionSolic As String
    Public Property DescripcionFechaEmision As String
    Public Property DescripcionFinTecnico As String
    Public Property Estado As String
    Public Property FechaAceptacionSolic As Date
    Public Property FechaEmision As Date
    Public Property FechaEstimadaFin As Date
    Public Property FechaFinTecnico As Date
    Public Property IdAuditoria As Integer
    Public Property IdEmpresa As Integer
    Public Property IdIncidente As Integer
    Public Property IdPersonaEmpleado As Integer
    Public Property IdSucursal As Integer
    Public Property Tecnico As String
    Public Property Ticket As Integer
End Class
