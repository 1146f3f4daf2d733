''' <summary>
''' Holds one configuration row of String codes and twelve String flags, with no logic.
''' </summary>
Public Class Movimiento_Almacen_POS_BE

    Public Property Abreviado As String
    ''' <summary>
    ''' Codigo_Almacen_Espejo, Codigo_Movimiento_Espejo and Codigo_Movimiento_Inverso are plain
    ''' Strings; nothing checks that they name an existing record.
    ''' </summary>
    Public Property Codigo_Almacen_Espejo As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Movimiento As String
    Public Property Codigo_Movimiento_Espejo As String
    Public Property Codigo_Movimiento_Inverso As String
    ''' <summary>
    ''' Each Flag_ field is a String, so any text is accepted and an unset flag reads as Nothing.
    ''' </summary>
    Public Property Flag_Ajuste As String
    Public Property Flag_Automatico As String
    Public Property Flag_Auxiliar As String
    Public Property Flag_Cero As String
    Public Property Flag_Conversion As String
    Public Property Flag_DocRef As String
    Public Property Flag_Empresa_Referencia As String
    Public Property Flag_Inverso_Sucursal As String
    Public Property Flag_Sucursal As String
    Public Property Flag_Transferencia As String
    Public Property Flag_Transformaciones As String
    Public Property Flag_Valorizar As String
    Public Property Movimiento_Almacen As String
    Public Property Tipo_Auxiliar As String
    Public Property Tipo_Movimiento_Almacen As String
End Class
