''' <summary>
''' Holds a point-of-sale payment method with String flags marking its kind (cash, card, cheque,
''' gift card, credit note, vale and others), a cheque day count and an image as bytes. Nothing here
''' ensures that only one kind flag is set.
''' </summary>
Public Class FormaPagoComercial_BE

    Public Property Abreviado As String
    Public Property Cheque_Dias As Integer
    Public Property Codigo_Forma_PagoVenta As String
    Public Property Flag_Canje As String
    Public Property Flag_Cheque As String
    Public Property Flag_Credito As String
    Public Property Flag_Efectivo As String
    Public Property Flag_Gift_Card As String
    Public Property Flag_NotaCredito As String
    Public Property Flag_PagoCredito As String
    Public Property Flag_Solicita_AP As String
    Public Property Flag_Tarjeta_Credito As String
    Public Property Flag_Tarjeta_Debito As String
    Public Property Flag_Vale As String
    Public Property Flag_Venta_Personal As String
    Public Property Forma_PagoVenta As String
    Public Property IdAuditoria As Integer
    Public Property Imagen As Byte()
End Class
