Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Commercial sale parameters of the company.
''' </summary>
Public Class ParametrosComercialVentaEdit
    Inherits Form

    Public Sub New()
        Text = "Parámetros Comerciales de Venta"
    End Sub

    ''' <summary>
    ''' Puts the point-of-sale parameters of the company into the settings that the sale routines
    ''' read. With no parameters row (empty store name) the settings stay as they are.
    ''' </summary>
    Public Sub Pto_Vta()
        Dim BE As ParametroComercialVenta_BE = ParametroComercialVenta_BL.Obtener(False)
        If BE.Nombre_Tienda = "" Then Return

        ConfigurationManager.AppSettings.Set("idlista", BE.Idlista)
        ConfigurationManager.AppSettings.Set("idalmacen", BE.Idalmacen)
        ConfigurationManager.AppSettings.Set("codigo_almacen_pos", BE.Codigo_Almacen)
        ConfigurationManager.AppSettings.Set("puerto_impresion_pos", BE.Puerto_Impresion)
        ConfigurationManager.AppSettings.Set("flag_numerador_caja_pos", BE.Flag_Numerador_Caja)
        ConfigurationManager.AppSettings.Set("flag_central_pos", BE.Flag_Central)
        ConfigurationManager.AppSettings.Set("flag_pago_puntos", BE.flag_pago_puntos)
        ConfigurationManager.AppSettings.Set("doc_ticket_boleta", BE.Doc_ticket_boleta)
        ConfigurationManager.AppSettings.Set("doc_ticket_factura", BE.Doc_ticket_factura)
        ConfigurationManager.AppSettings.Set("doc_ticket_notacredito", BE.Doc_ticket_notacredito)
        ConfigurationManager.AppSettings.Set("doc_notacredito_manual", BE.Doc_notacredito_manual)
    End Sub

End Class
