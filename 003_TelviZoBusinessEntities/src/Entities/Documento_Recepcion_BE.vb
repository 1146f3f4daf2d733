''' <summary>
''' Holds a received purchase document with its lines. Nearly every amount is kept twice, once in a
''' _Soles property and once in a _Dolares property, beside a single Tipo_Cambio. The
''' auto-properties do no conversion or rounding, so setting Total_Soles leaves Total_Dolares
''' untouched, and whatever fills the object must keep each pair consistent. The percentages for
''' IGV, renta, detraccion and fondo de garantia sit next to the amounts, but this class never
''' applies them.
''' </summary>
Public Class Documento_Recepcion_BE

    Public Property Aplicar_Retencion As String
    Public Property Calculo_Manual As String
    Public Property Centro_Costo As String
    Public Property Codigo_Detraccion As String
    Public Property Codigo_Documento As String
    Public Property Codigo_ForPag As String
    Public Property Codigo_Moneda As String
    Public Property Codigo_Recepcion As String
    ''' <summary>
    ''' Nothing until assigned. Callers can tell an empty list apart from Nothing, so choose one
    ''' convention when building the object.
    ''' </summary>
    Public Property Detalles As List(Of Documento_Recepcion_BE.DetalleBE)
    Public Property Detraccion_Dolares As Decimal
    Public Property Detraccion_Soles As Decimal
    Public Property Documento As String
    Public Property Fecha_Emision As Date
    Public Property Fecha_Programacion As Date
    Public Property Fecha_Recepcion As Date
    Public Property Fecha_Vencimiento As Date
    Public Property Flag_Anulado As String
    Public Property Flag_Cancelado As String
    Public Property Flag_Fondo_Garantia As String
    Public Property Flag_Procesado As String
    Public Property Flag_Programado As String
    Public Property Flag_Rechazado As String
    Public Property Fondo_Garantia_Dolares As Decimal
    Public Property Fondo_Garantia_Soles As Decimal
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdPersona As Integer
    Public Property IdProvision As Integer
    Public Property IdProyecto As Integer
    Public Property IGV_Dolares As Decimal
    Public Property IGV_Soles As Decimal
    Public Property Imp_Renta_Dolares As Decimal
    Public Property Imp_Renta_Soles As Decimal
    Public Property Neto_Pagar_Dolares As Decimal
    Public Property Neto_Pagar_Soles As Decimal
    Public Property No_Afecto_Dolares As Decimal
    Public Property No_Afecto_Soles As Decimal
    Public Property Partida As String
    Public Property Porc_Renta As Decimal
    Public Property Porcentaje_Detraccion As Decimal
    Public Property Porcentaje_Fondo_Garantia As Decimal
    Public Property Porcentaje_IGV As Decimal
    Public Property Tiene_Detraccion As String
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As Integer
    Public Property Total_Dolares As Decimal
    Public Property Total_Soles As Decimal
    Public Property Valor_Venta_Dolares As Decimal
    Public Property Valor_Venta_Soles As Decimal

    ''' <summary>
    ''' Detail line using the same dual-currency pattern for PU_, Importe_ and No_Afecto_. DH and
    ''' Tipo_Calculo are free Strings, and Secuencia orders the lines only as the caller numbers
    ''' them.
    ''' </summary>
    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Centro_Costo As String
        Public Property DH As String
        Public Property Glosa As String
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property No_Afecto_Dolares As Decimal
        Public Property No_Afecto_Soles As Decimal
        Public Property Partida As String
        Public Property PU_Dolares As Decimal
        Public Property PU_Soles As Decimal
        Public Property Secuencia As Integer
        Public Property Tipo_Calculo As String
    End Class
End Class
