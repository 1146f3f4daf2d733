''' <summary>
''' Carries a header plus three child lists, avances, criterios and Detalles, and each DetalleBE row
''' has its own Distribuciones list; all four are Nothing until assigned. No member computes
''' anything: header totals such as Importe_SubTotal, Importe_Impuesto and Importe_Total are stored
''' as given. On a row, setting Cantidad to 10 and Precio_Unitario to 5 leaves Precio_Total at 0
''' until a caller writes 50. Incluye_Impuesto and every flag are free strings. Distribution rows
''' have their own Centro_Costo, Partida and IdProyecto beside the row's, and nothing keeps them
''' equal. Unset dates read as 1/1/0001.
''' </summary>
Public Class Compra_Orden_BE

    Public Property Aprobador_multiple As String
    Public Property area_trabajo As String
    Public Property avances As List(Of Compra_Orden_BE.Avance_BE)
    Public Property Codigo_documento As String
    Public Property Codigo_Estado As String
    Public Property Codigo_ForPag As String
    Public Property Codigo_Moneda As String
    Public Property Condicion_Pago As String
    Public Property criterios As List(Of Compra_Orden_BE.CriteriosExterior_BE)
    Public Property Detalles As List(Of Compra_Orden_BE.DetalleBE)
    Public Property Direccion_Entrega As String
    Public Property Fecha_Emision As Date
    Public Property Fecha_Entrega As Date
    Public Property Fecha_Vencimiento As Date
    Public Property Flag_Aprobado As String
    Public Property Flag_comparativo As String
    Public Property flag_complementaria As String
    Public Property flag_enviado_dinet As String
    Public Property Flag_PreDistribuida As String
    Public Property flag_sin_interface As String
    Public Property idadjuntar As Integer
    Public Property IdAuditoria As Integer
    Public Property Idbandeja As Integer
    Public Property IdOrden As Integer
    Public Property IdOrden_Origen As Integer
    Public Property IdPersona As Integer
    Public Property Idproyecto As Integer
    Public Property IdTipo_Costeo_Importacion As Integer
    Public Property IdTipo_Embarque As Integer
    Public Property Importe_Descuento As Decimal
    Public Property Importe_descuento_global As Decimal
    Public Property Importe_Impuesto As Decimal
    Public Property Importe_Inafecto As Decimal
    Public Property importe_percepcion As Decimal
    Public Property importe_retencion As Decimal
    Public Property Importe_SubTotal As Decimal
    Public Property Importe_Total As Decimal
    Public Property Incluye_Impuesto As String
    Public Property Local_Exterior As String
    Public Property Mes_gasto As Integer
    Public Property NroOrdenOrigen As String
    Public Property Numero_Orden As Integer
    Public Property Observacion As String
    Public Property Porc_Impuesto As Decimal
    Public Property porc_retencion As Decimal
    Public Property Porcentaje As Decimal
    Public Property referencia As String
    Public Property Solicitante As String
    Public Property Tipo_Cambio As Decimal
    Public Property Tipo_Persona As Integer
    Public Property titulo_uso As String
    Public Property usuario_aprobacion As String
    Public Property Usuario_aprobador As String
    Public Property Usuario_creador As String

    Public Class Avance_BE

        Public Property fecha As Date
        Public Property importe_total As Decimal
        Public Property obs As String
        Public Property porcentaje As Decimal
    End Class

    Public Class CriteriosExterior_BE

        Public Property flag_impresion As String
        Public Property idcriterio As Integer
        Public Property observacion As String
    End Class

    Public Class DetalleBE

        Public Property Cantidad As Decimal
        Public Property Cantidad_Atendida As Decimal
        Public Property Cantidad_Atendida_Proforma As Decimal
        Public Property Cantidad_Atendida_Solicitud As Decimal
        Public Property Centro_costo As String
        Public Property Codigo_Producto As String
        Public Property Codigo_UniMed As String
        Public Property Cuenta As String
        Public Property Descripcion_Articulo As String
        Public Property Distribuciones As List(Of Compra_Orden_BE.DetalleBE.DetalleDistribucionBE)
        Public Property fecha_entrega As Date
        Public Property Flag_acuerdo As String
        Public Property Flag_complementario As String
        Public Property Flag_Inafecto As String
        Public Property flag_inventario As String
        Public Property idalmacen As Integer
        Public Property Idmquinaria As Integer
        Public Property IdProforma As Integer
        Public Property idproyecto As Integer
        Public Property IdSolicitud As Integer
        Public Property Marca As String
        Public Property Numero_solicitud As Integer
        Public Property Obs As String
        Public Property Partida As String
        Public Property Porc_Descuento As Decimal
        Public Property Precio_Total As Decimal
        Public Property Precio_Unitario As Decimal

        Public Class DetalleDistribucionBE

            Public Property Cantidad_Solicitada As Decimal
            Public Property Centro_Costo As String
            Public Property Fecha_Entrega As Date
            Public Property IdAlmacen As Integer
            Public Property IdCentroGestion As String
            Public Property IdProyecto As Integer
            Public Property Partida As String
            Public Property Secuencia As Integer
        End Class
    End Class
End Class
