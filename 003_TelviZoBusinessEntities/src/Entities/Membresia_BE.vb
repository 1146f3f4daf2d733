''' <summary>
''' Holds a header with dates and amounts plus two child lists: Asistencias of AsistenciaBE and
''' Movimientos of MovimientoBE. Every member is an auto-implemented property, so nothing here
''' computes a total, discount or tax.
''' </summary>
Public Class Membresia_BE

    ''' <summary>
    ''' Nothing until assigned, and the same holds for Movimientos.
    ''' </summary>
    Public Property Asistencias As List(Of Membresia_BE.AsistenciaBE)
    Public Property Clases_Mes As Integer
    Public Property Codigo_Admision As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Documento As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Horario As String
    Public Property Codigo_Matricula As String
    Public Property Codigo_Membresia As String
    Public Property Codigo_Moneda As String
    Public Property Cuenta_Banco As String
    Public Property Descripcion_Auxiliar As String
    Public Property Fecha As Date
    Public Property Fecha_Fin As Date
    Public Property Fecha_Inicio As Date
    ''' <summary>
    ''' Flag_DocManual is a Boolean defaulting to False, while Flag_Dscto_Precio is a String.
    ''' </summary>
    Public Property Flag_DocManual As Boolean
    Public Property Flag_Dscto_Precio As String
    ''' <summary>
    ''' Horario_Inicio and Horario_Fin are Dates, so a time of day is stored together with a date
    ''' part; code comparing only times must ignore that part.
    ''' </summary>
    Public Property Horario_Fin As Date
    Public Property Horario_Inicio As Date
    Public Property IdAuditoria As Integer
    Public Property Identidad_Auxiliar As String
    ''' <summary>
    ''' Importe_ACuenta and the discount, tax, subtotal and total amounts are independent Decimals.
    ''' With Importe_SubTotal 100 and Porcentaje_Impuesto 18, Importe_Impuesto stays whatever the
    ''' caller set rather than becoming 18.
    ''' </summary>
    Public Property Importe_ACuenta As Decimal
    Public Property Importe_Descuento As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Motivo_Anulacion As String
    Public Property Movimientos As List(Of Membresia_BE.MovimientoBE)
    Public Property Numero_Documento As Integer
    Public Property Numero_Serie As Integer
    Public Property Porcentaje_Descuento As Decimal
    Public Property Porcentaje_Impuesto As Decimal
    Public Property Tipo_Cambio As Decimal

    ''' <summary>
    ''' One attendance entry. Flag_Asistio and Flag_Reprogramo are Strings, and the
    ''' Fecha_Reprogramo_ dates read as Date.MinValue when unset.
    ''' </summary>
    Public Class AsistenciaBE

        Public Property Clase As String
        Public Property Codigo_Matricula As String
        Public Property Fecha_Fin As Date
        Public Property Fecha_Inicio As Date
        Public Property Fecha_Reprogramo_Fin As Date
        Public Property Fecha_Reprogramo_Inicio As Date
        Public Property Flag_Asistio As String
        Public Property Flag_Reprogramo As String
    End Class

    ''' <summary>
    ''' One payment entry with its own Codigo_Moneda and Tipo_Cambio, set independently of the
    ''' header's.
    ''' </summary>
    Public Class MovimientoBE

        Public Property Codigo_Forma_PagoVenta As String
        Public Property Codigo_Moneda As String
        Public Property Fecha As Date
        Public Property Importe_Total As Decimal
        Public Property Secuencia_Membresia As Integer
        Public Property Tipo_Cambio As Decimal
    End Class
End Class
