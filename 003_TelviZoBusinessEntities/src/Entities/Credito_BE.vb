''' <summary>
''' Holds Codigo_Moneda, Fecha, Glosa, a Decimal Tipo_Cambio and Integer ids, with Tipo_Persona kept
''' as a String.
''' </summary>
Public Class Credito_BE

    Public Property Codigo_Moneda As String
    Public Property Fecha As Date
    Public Property Glosa As String
    Public Property IdPersona As Integer
    Public Property IdProyecto As Integer
    Public Property IdVoucher As Integer
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As String
End Class
