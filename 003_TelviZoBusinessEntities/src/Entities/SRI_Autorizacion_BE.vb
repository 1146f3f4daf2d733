''' <summary>
''' Holds a numbering range as Integer Desde and Hasta, with Numero_Actual beside them. Nothing here
''' keeps Numero_Actual inside that range, so callers must. Establecimiento and Punto_Emision are
''' Integers, while the identity and reference values are text. Both dates stay Date.MinValue until
''' set.
''' </summary>
Public Class SRI_Autorizacion_BE

    Public Property Autorizacion As String
    Public Property Codigo_Documento As String
    Public Property Desde As Integer
    Public Property Establecimiento As Integer
    Public Property Fecha_Caducidad As Date
    Public Property Fecha_Emision As Date
    Public Property Hasta As Integer
    Public Property IdAuditoria As Integer
    Public Property IdPlantilla As Integer
    Public Property IdSucursal As Integer
    Public Property Numero_Actual As Integer
    Public Property Numero_Identidad As String
    Public Property Punto_Emision As Integer
    Public Property Referencia As String
    Public Property Tipo_Identidad As String
End Class
