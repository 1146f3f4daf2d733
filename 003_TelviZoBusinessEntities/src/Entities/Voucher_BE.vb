''' <summary>
''' Holds one header record whose Detalles list holds DetalleBE lines; Detalles is Nothing until
''' assigned, so it must be created before lines are added. Nothing ties header and lines together:
''' each line has its own Fecha, Glosa, Codigo_Moneda, Moneda and Tipo_Cambio, and Anio and Mes are
''' separate integers not derived from Fecha, so keeping them consistent is up to the code that
''' fills the object. Importe_Soles and Importe_Dolares are Double while both Tipo_Cambio fields are
''' Decimal, so multiplying an amount by a rate gives a Double with binary rounding.
''' </summary>
Public Class Voucher_BE

    Public Property Anio As Integer
    Public Property Asiento_Descuadrado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Libro As String
    Public Property Codigo_Moneda As String
    Public Property Detalles As List(Of Voucher_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Flag_Automatico As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdVoucher As Integer
    Public Property Mes As Integer
    Public Property Moneda As String
    Public Property Tipo_Cambio As Decimal
    Public Property Voucher As Integer

    Public Class DetalleBE

        Public Property Analitico As String
        Public Property Area_trabajo As Integer
        Public Property Area_Trabajo_Gasto_Aprobacion As Integer
        Public Property Centro_Costo As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Codigo_producto As String
        Public Property Codigo_Usuario_Gasto_Aprobacion As String
        Public Property Cuenta As String
        Public Property DH As String
        Public Property Documento As String
        Public Property Fecha As Date
        Public Property Fecha_Vencimiento As Date
        Public Property Flag_Afecto As String
        Public Property Flag_Inafecto As String
        Public Property Glosa As String
        Public Property IdAnexo As Integer
        Public Property IdPersona As Integer
        Public Property IdProyecto As Integer
        Public Property Importe_Dolares As Double
        Public Property Importe_Soles As Double
        Public Property Moneda As String
        Public Property Partida As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Persona As Integer
    End Class
End Class
