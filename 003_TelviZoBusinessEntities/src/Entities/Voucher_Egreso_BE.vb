''' <summary>
''' Auto-properties only; when unset, Fecha_Giro reads Date.MinValue and the three integers read 0,
''' so a real 0 cannot be told from unset.
''' </summary>
Public Class Voucher_Egreso_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Voucher_Egreso As Integer
    Public Property Cuenta_Banco As String
    Public Property Fecha_Giro As Date
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdProyecto As Integer
    Public Property Numeracion_Proyecto As String
End Class
