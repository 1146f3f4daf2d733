''' <summary>
''' Holds a header with a Detalles list of DetalleBE lines that is Nothing until assigned, and each
''' line has its own Distribuciones list. DetalleDistribucionBE declares no properties, so entries
''' added there hold no data. Nothing computes line values: with Cantidad_Solicitada 4 and
''' Precio_Referencial 2.5, Importe_total stays 0 until a caller stores 10. Flag_Aprobado,
''' Flag_Recepcionado and Flag_Rechazado are independent strings, so nothing here stops a header
''' from being marked both approved and rejected. Unset dates read as 1/1/0001.
''' </summary>
Public Class Compra_Solicitud_BE

    Public Property Area_trabajo As String
    Public Property Codigo_Estado As String
    Public Property Codigo_moneda As String
    Public Property Detalles As List(Of Compra_Solicitud_BE.DetalleBE)
    Public Property Fecha_entrega As Date
    Public Property Fecha_Solicitud As Date
    Public Property Flag_Aprobado As String
    Public Property Flag_Recepcionado As String
    Public Property Flag_Rechazado As String
    Public Property IdAuditoria As Integer
    Public Property Idmodulo As Integer
    Public Property IdPersona As Integer
    Public Property Idproyecto As Integer
    Public Property IdSolicitud As Integer
    Public Property Numero_Solicitud As Integer
    Public Property Observacion As String
    Public Property Tipo_cambio As Decimal
    Public Property Tipo_Persona As Integer
    Public Property Titulo_uso As String
    Public Property Usuario_aprobador As String
    Public Property Usuario_creacion As String

    Public Class DetalleBE

        Public Property Cantidad_Solicitada As Decimal
        Public Property Centro_costo As String
        Public Property Codigo_estado As String
        Public Property Codigo_Producto As String
        Public Property Codigo_UniMed As String
        Public Property Cuenta As String
        Public Property Descripcion_Articulo As String
        Public Property Distribuciones As List(Of Compra_Solicitud_BE.DetalleBE.DetalleDistribucionBE)
        Public Property Fecha_Entrega As Date
        Public Property Flag_InAfecto As String
        Public Property IdAlmacen As Integer
        Public Property Importe_total As Decimal
        Public Property Marca As String
        Public Property Obs_Item As String
        Public Property Partida As String
        Public Property Precio_Referencial As Decimal
        Public Property Tipo_compra As String

        Public Class DetalleDistribucionBE
        End Class
    End Class
End Class
