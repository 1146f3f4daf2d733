''' <summary>
''' Holds fecha_inicio and fecha_fin with a Decimal porc_asegurado; nothing here checks that the
''' start precedes the end or limits the percentage.
''' </summary>
Public Class ConsignacionParametros_BE

    Public Property codigo_estado As String
    Public Property fecha_fin As Date
    Public Property fecha_inicio As Date
    Public Property flag_marca As String
    Public Property idauditoria As Integer
    Public Property idconsignacion_parametro As Integer
    Public Property idpersona As Integer
    Public Property IDTIPO_CONSIGNACION As Integer
    Public Property porc_asegurado As Decimal
End Class
