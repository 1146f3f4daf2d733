''' <summary>
''' Holds settings for one Cuenta_Banco: Flag_ members for caja chica, cheques, recibos, tickets,
''' touch panel and POS use, all free strings, plus printer and PC names. Numero_actual and
''' Numero_actual_electronico are plain Integer counters that nothing here increments, kept beside
''' Numero_serie and Serie_documento_electronico. The nested DetalleBE has no list on the outer
''' class and relates to it only through matching Codigo_Banco and Cuenta_Banco values, adding
''' Cuenta, Cuenta_ME and an IdPlanContable.
''' </summary>
Public Class Cuenta_Banco_BE

    Public Property Codigo_Banco As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Moneda As String
    Public Property Cuenta_Banco As String
    Public Property Descripcion As String
    Public Property Flag_Caja_Chica As String
    Public Property Flag_Cheque_Gerencia As String
    Public Property Flag_Chequera As String
    Public Property Flag_Pago_Masivo As String
    Public Property Flag_Pos As String
    Public Property Flag_Recibo As String
    Public Property Flag_ticket As String
    Public Property Flag_Touch_Panel As String
    Public Property IdAuditoria As Integer
    Public Property Idsucursal As Integer
    Public Property Nombre_PC_Caja As String
    Public Property Numero_actual As Integer
    Public Property Numero_actual_electronico As Integer
    Public Property Numero_serie As Integer
    Public Property observacion_documentos As String
    Public Property Puerto_Impresion As String
    Public Property Serie_documento_electronico As Integer
    Public Property Serie_Impresora As String

    Public Class DetalleBE

        Public Property Codigo_Banco As String
        Public Property Codigo_Estado As String
        Public Property Cuenta As String
        Public Property Cuenta_Banco As String
        Public Property Cuenta_ME As String
        Public Property IdAuditoria As Integer
        Public Property IdPlanContable As Integer
    End Class
End Class
