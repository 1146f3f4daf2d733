''' <summary>
''' Groups configuration values in one flat object with no behaviour. Percentages and bases use
''' Decimal, so values keep exact base-10 precision. The many Flag_ properties are Strings, so
''' callers compare text rather than Booleans. Unset Decimals read 0 and Fecha_Bloqueo_Almacen reads
''' Date.MinValue, and callers can't tell these apart from values explicitly set to those defaults.
''' </summary>
Public Class Parametro_POS_BE

    ''' <summary>
    ''' Base_Percepcion and Base_Retencion are plain stored amounts; no code here compares them with
    ''' an amount or applies the Porc_ rates to them.
    ''' </summary>
    Public Property Base_Percepcion As Decimal
    Public Property Base_Retencion As Decimal
    Public Property Codigo_Almacen As String
    Public Property Codigo_Almacen_Consignaciones As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Lista As Integer
    Public Property Cuenta_Banco As String
    Public Property Fecha_Bloqueo_Almacen As Date
    Public Property Flag_AsientoAutoCxC As String
    Public Property Flag_GeneraNumero_Impresion As String
    Public Property Flag_Mostrar_Cantidad As String
    Public Property Flag_Mostrar_Fondo_Garantia As String
    Public Property Flag_NoEditar_Almacenes As String
    Public Property Flag_replicar_clientes_sedecentral As String
    Public Property Flag_Requiere_Proyecto As String
    Public Property Flag_Salidas_Sin_Stock As String
    Public Property Flag_Stock_Cero_Consultas As String
    Public Property Flag_StockCero As String
    Public Property Flag_Utilizar_Concepto As String
    Public Property Flag_Utilizar_Cuenta As String
    Public Property Flag_Utilizar_Partida As String
    Public Property IdAuditoria As Integer
    Public Property Movimiento_Consignaciones As String
    Public Property Movimiento_Devolucion As String
    Public Property Movimiento_Devolucion_Consignacion As String
    Public Property Movimiento_Venta As String
    Public Property Porc_IGV As Decimal
    Public Property Porc_Percepcion_Agente As Decimal
    Public Property Porc_Percepcion_Normal As Decimal
    Public Property Porc_Retencion As Decimal
    Public Property Redondea_IGV As String
End Class
