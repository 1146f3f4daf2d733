''' <summary>
''' Holds one packing record as plain auto-properties; unset Integers read 0 and Fecha_Emision reads
''' Date.MinValue.
''' </summary>
Public Class PackingList_BE

    Public Property Codigo_estado As String
    Public Property Fecha_Emision As Date
    Public Property glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdEmpresa As Integer
    Public Property IdPacking As Integer
    Public Property IdPersona As Integer
End Class
