''' <summary>
''' Carries a header with amounts, exchange rate and Retencion fields, plus a Detalles list of
''' DetalleBE lines that repeat currency, person and amount data for each line. The list starts as
''' Nothing, and no member checks that the lines' Importe values add up to the header Importe.
''' </summary>
Public Class Detalle_Caja_Banco_BE

    Public Property Cheque As Integer
    Public Property Codigo_Banco As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Cuenta_Banco As String
    Public Property Detalles As List(Of Detalle_Caja_Banco_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Flag_Retencion As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdPersona As Integer
    Public Property IdProyecto As Integer
    Public Property idvendedor As Integer
    Public Property IdVoucher As Integer
    Public Property Importe As Decimal
    ''' <summary>
    ''' Importe_Retencion and Porc_Retencion are stored independently. The class derives neither one
    ''' from the other, nor either one from Importe.
    ''' </summary>
    Public Property Importe_Retencion As Decimal
    Public Property Movimiento_Cuenta As Integer
    Public Property Porc_Retencion As Decimal
    Public Property Tipo_Cambio As Decimal
    ''' <summary>
    ''' Integer here but String in DetalleBE.Tipo_Persona, so copying between the two needs an
    ''' explicit conversion.
    ''' </summary>
    Public Property Tipo_Persona As Integer

    Public Class DetalleBE

        Public Property Analitico_Contable As String
        Public Property Centro_Costo As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property codigo_forma_pagoventa As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta As String
        ''' <summary>
        ''' DH is a free String, and no member restricts it to particular values.
        ''' </summary>
        Public Property DH As String
        Public Property Documento As String
        Public Property Fecha_Emision As Date
        Public Property Fecha_Vence As Date
        Public Property Glosa As String
        Public Property IdAnexo As Integer
        Public Property IdPersona As Integer
        Public Property Importe As Decimal
        ''' <summary>
        ''' Each line keeps Importe, Importe_Dolares and Importe_Soles side by side. Nothing
        ''' recomputes one from another using the header's Tipo_Cambio.
        ''' </summary>
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property Item As Integer
        Public Property Partida As String
        Public Property Tipo_Persona As String
    End Class
End Class
