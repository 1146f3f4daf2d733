''' <summary>
''' Holds one IdProvision record with amounts in paired _Soles and _Dolares properties, a Detalles
''' list of DetalleBE rows and four lists of SriBE rows. Each pair is set independently: nothing
''' here applies Tipo_Cambio, so a caller setting Total_Soles to 370 at Tipo_Cambio 3.70 must set
''' Total_Dolares to 100 itself. Totals, IGV, renta, detraccion and fondo garantia amounts are
''' stored values, not computed from the Porc_ and Porcentaje_ fields or the detail rows.
''' MovimientoBE, SriReferenciaBE and SriRetencionBE are nested here, while the four Sri lists are
''' all typed List(Of SriBE).
''' </summary>
Public Class Provision_BE

    Public Property Anio_Contable As Integer
    Public Property Anulado As String
    Public Property Aplicar_Retencion As String
    Public Property Calculo_Manual As String
    Public Property Cancelado As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Detraccion As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Documento_Ref As String
    Public Property Codigo_Moneda As String
    ''' <summary>
    ''' Codigo_Recepcion is an Integer while Recepcion is a Date; they are separate values.
    ''' </summary>
    Public Property Codigo_Recepcion As Integer
    Public Property Cuenta_Banco As String
    Public Property Detalles As List(Of Provision_BE.DetalleBE)
    Public Property Detraccion_Dolares As Decimal
    Public Property Detraccion_Soles As Decimal
    Public Property Documento As String
    Public Property Fecha As Date
    Public Property Flag_Fondo_Garantia As String
    Public Property Flag_NoIGV As String
    Public Property Fondo_Garantia_Dolares As Decimal
    Public Property Fondo_Garantia_Soles As Decimal
    Public Property Forma_Pago As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdPersona As Integer
    Public Property IdProvision As Integer
    ''' <summary>
    ''' IdProvision_Ref, Codigo_Documento_Ref and Numero_Documento_Ref are independent; an unset
    ''' IdProvision_Ref reads 0 while the Strings read Nothing.
    ''' </summary>
    Public Property IdProvision_Ref As Integer
    Public Property IdProyecto As Integer
    Public Property IdVoucher As Integer
    Public Property IGV_Dolares As Decimal
    Public Property IGV_Soles As Decimal
    Public Property Imp_Renta_Dolares As Decimal
    Public Property Imp_Renta_Soles As Decimal
    Public Property ISC_Dolares As Decimal
    Public Property ISC_Soles As Decimal
    ''' <summary>
    ''' Anio_Contable and Mes_Contable are plain Integers with no range check, so this class accepts
    ''' a Mes_Contable of 0 or 13.
    ''' </summary>
    Public Property Mes_Contable As Integer
    Public Property Moneda As String
    Public Property Neto_Pagar_Dolares As Decimal
    Public Property Neto_Pagar_Soles As Decimal
    Public Property No_Afecto_Dolares As Decimal
    Public Property No_Afecto_Soles As Decimal
    Public Property Numero_Documento_Ref As String
    Public Property Obs_Aprobado As String
    Public Property Porc_Renta As Decimal
    Public Property Porcentaje_Detraccion As Decimal
    Public Property Porcentaje_Fondo_Garantia As Decimal
    Public Property Porcentaje_IGV As Decimal
    Public Property Programado As String
    Public Property Recepcion As Date
    Public Property Secuencia As Integer
    ''' <summary>
    ''' SriIvas, SriReferencias, SriRetenciones and Sris are four independent lists of the same
    ''' SriBE type, and each is Nothing until assigned.
    ''' </summary>
    Public Property SriIvas As List(Of Provision_BE.SriBE)
    Public Property SriReferencias As List(Of Provision_BE.SriBE)
    Public Property SriRetenciones As List(Of Provision_BE.SriBE)
    Public Property Sris As List(Of Provision_BE.SriBE)
    Public Property Tiene_Detraccion As String
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As Integer
    Public Property Total_Dolares As Decimal
    Public Property Total_Soles As Decimal
    Public Property Valor_Venta_Dolares As Decimal
    Public Property Valor_Venta_Soles As Decimal
    Public Property Vencimiento As Date

    ''' <summary>
    ''' One detail row with a String DH; Importe, PU, No_Afecto, ICE and Redondeo each come as
    ''' separate _Soles and _Dolares values with no conversion between them.
    ''' </summary>
    Public Class DetalleBE

        Public Property Adelanto As String
        Public Property Analitico_Contable As String
        Public Property Cantidad As Decimal
        Public Property Centro_Costo As String
        Public Property Codigo_Banco_Ref As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property Cuenta As String
        Public Property Cuenta_Banco_Ref As String
        Public Property DH As String
        Public Property Documento As String
        Public Property Glosa As String
        Public Property ICE_Dolares As Decimal
        Public Property ICE_Soles As Decimal
        Public Property IdAnexo As Integer
        Public Property IdPersona As Integer
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property No_Afecto_Dolares As Decimal
        Public Property No_Afecto_Soles As Decimal
        Public Property Partida As String
        Public Property PU_Dolares As Decimal
        Public Property PU_Soles As Decimal
        Public Property Redondeo_Dolares As Decimal
        Public Property Redondeo_Soles As Decimal
        Public Property Secuencia As Integer
        ''' <summary>
        ''' Tipo_Persona is a String here but an Integer on Provision_BE, so comparing the two needs
        ''' conversion.
        ''' </summary>
        Public Property Tipo_Calculo As String
        Public Property Tipo_Persona As String
        Public Property Transferencia As String
    End Class

    ''' <summary>
    ''' Holds one movement against an IdProvision; Importe, Importe_Soles and Importe_Dolares are
    ''' three separate Decimals, and DTC, Es_Detraccion and Flag_Fondo_Garantia are Strings.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_Banco As String
        Public Property Cuenta_Banco As String
        Public Property DTC As String
        Public Property Es_Detraccion As String
        Public Property Fecha As Date
        Public Property Flag_Fondo_Garantia As String
        Public Property IdAuditoria As Integer
        Public Property IdProvision As Integer
        Public Property Importe As Decimal
        Public Property Importe_Dolares As Decimal
        Public Property Importe_Soles As Decimal
        Public Property Moneda As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        Public Property Tipo_Pago As String
    End Class

    ''' <summary>
    ''' Base_Imponible is a String while every Total_ amount is a Decimal, so summing it with them
    ''' needs parsing; Establecimiento, Punto_Emision and Numero are Integers, so any leading zeros
    ''' are not kept.
    ''' </summary>
    Public Class SriBE

        Public Property Autorizacion As String
        Public Property Base_Imponible As String
        Public Property Codigo_Concepto_Retencion As String
        Public Property Codigo_Documento As String
        Public Property Codigo_Sustento As String
        Public Property Establecimiento As Integer
        Public Property Fecha_Emision As Date
        Public Property IdProvision_Ref As Integer
        Public Property Numero As Integer
        Public Property Parametro As String
        Public Property Porc_IVA As Decimal
        Public Property Porcentaje As Decimal
        Public Property Punto_Emision As Integer
        Public Property Secuencia As Integer
        Public Property Total As Decimal
        Public Property Total_Afecto As Decimal
        Public Property Total_ICE As Decimal
        Public Property Total_IVA As Decimal
        Public Property Total_IVA_Cero As Decimal
        Public Property Total_No_Afecto As Decimal
    End Class

    ''' <summary>
    ''' SriReferenciaBE and SriRetencionBE repeat part of SriBE's identifying fields (Autorizacion,
    ''' Establecimiento, Punto_Emision, Numero) as separate types with no shared base class.
    ''' </summary>
    Public Class SriReferenciaBE

        Public Property Autorizacion As String
        Public Property Codigo_Documento As String
        Public Property Establecimiento As Integer
        Public Property IdProvision_Ref As Integer
        Public Property Numero As Integer
        Public Property Punto_Emision As Integer
    End Class

    Public Class SriRetencionBE

        Public Property Autorizacion As String
        Public Property Establecimiento As Integer
        Public Property Numero As Integer
        Public Property Punto_Emision As Integer
    End Class
End Class
