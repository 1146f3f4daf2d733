''' <summary>
''' Holds a financing operation for a person and a project: a header total, retention and exchange
''' rate, an installment schedule in Cuotas, and accounting lines in Detalles. Each line carries its
''' own Codigo_Moneda, Tipo_Cambio and amounts in soles and dollars, independent of the header.
''' Nothing here sums the lines or installments into Total or Retencion. Both lists are Nothing
''' until assigned.
''' </summary>
Public Class Financiamiento_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Cuotas As List(Of Financiamiento_BE.CuotaBE)
    Public Property Detalles As List(Of Financiamiento_BE.DetalleBE)
    Public Property Fecha As Date
    Public Property Flag_Retencion As String
    Public Property Glosa As String
    Public Property IdAuditoria As Integer
    Public Property IdFinanciamiento As Integer
    Public Property IdPersona As Integer
    Public Property IdProyecto As Integer
    Public Property IdVoucher As Integer
    Public Property Retencion As Decimal
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As Integer
    Public Property Total As Decimal

    ''' <summary>
    ''' Installment with its document, issue and due dates and amount; Cuota is a String label.
    ''' </summary>
    Public Class CuotaBE

        Public Property Cuota As String
        Public Property Documento As String
        Public Property Fecha_Emision As Date
        Public Property Fecha_Vence As Date
        Public Property Importe As Decimal
    End Class

    Public Class DetalleBE

        Public Property Analitico As String
        Public Property Centro_Costo As String
        Public Property Codigo_Concepto As Integer
        Public Property Codigo_Documento As String
        Public Property Codigo_Moneda As String
        Public Property Cuenta As String
        ''' <summary>
        ''' DH is a free String; this class does not restrict its values.
        ''' </summary>
        Public Property DH As String
        Public Property Documento As String
        Public Property DTC As String
        Public Property Fecha_Emision As Date
        Public Property Glosa As String
        Public Property IdAnexo As Integer
        Public Property IdPersona As Integer
        Public Property IdProvision As Integer
        Public Property IdTransaccion As Integer
        Public Property Importe As Decimal
        Public Property No_Registrado As String
        Public Property Partida As String
        Public Property Retencion_Dolares As Decimal
        Public Property Retencion_Soles As Decimal
        Public Property Secuencia As Integer
        Public Property Tipo_Cambio As Decimal
        ''' <summary>
        ''' String here while the header Tipo_Persona is an Integer.
        ''' </summary>
        Public Property Tipo_Persona As String
        Public Property Total_Dolares As Decimal
        Public Property Total_Soles As Decimal
    End Class
End Class
