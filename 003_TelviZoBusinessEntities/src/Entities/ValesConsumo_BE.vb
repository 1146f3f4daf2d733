''' <summary>
''' Flat holder of one record with no logic or child lists. Amounts and counts are Decimal, ids
''' Integer, and flags and codes String; unset dates read Date.MinValue and unset ids read 0, so
''' neither can be checked with Is Nothing.
''' </summary>
Public Class ValesConsumo_BE

    Public Property acreedor As String
    Public Property cantidad_vales As Decimal
    Public Property codigo_estado As String
    Public Property codigo_moneda As String
    Public Property fecha_caducidad As Date
    Public Property fecha_emision As Date
    Public Property flag_aplicado As String
    Public Property flag_automatico As String
    Public Property idauditoria As Integer
    Public Property idmotivo As Integer
    Public Property idpersona As Integer
    Public Property idpromocion_cruzada As Integer
    Public Property idtransaccion As Integer
    Public Property idtransaccion_aplicacion As Integer
    Public Property idvale As Integer
    Public Property importe As Decimal
    Public Property importe_aplicado As Decimal
    Public Property numero_vale As String
    Public Property porc_vale As Decimal
End Class
