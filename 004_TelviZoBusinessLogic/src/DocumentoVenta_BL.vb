Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class DocumentoVenta_BL
    ''' <summary>
    ''' Note that the number comes before the series. FacturaBoletaNotaCreditoLocal passes an empty
    ''' filter and treats Idtransaccion 0 as "not found". If this returns Nothing, that form shows
    ''' an error message instead.
    ''' </summary>
    Public Shared Function ObtenerCabecera_Documento(ByVal codigo_documento As String, ByVal numero_documento As Integer, ByVal numero_serie As Integer, ByVal Filtro As String) As DocumentoVenta_BE
        Return DocumentoVentaDAO.ObtenerCabecera_Documento(codigo_documento, numero_documento, numero_serie, Filtro)
    End Function

    ''' <summary>
    ''' All six arguments go to the data layer in a single call. The returned String is passed back
    ''' unchanged.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As DocumentoVenta_BE, ByVal BE_Kardex As Kardex_POS_BE, ByVal BE_Mov_CajaVenta As Movimiento_Caja_Venta_BE, ByVal BE_Mov_CajaVenta_Cuotas As List(Of Movimiento_Caja_Venta_Cuotas_BE), ByVal BE_GiftPos As Gift_Pos_BE, ByVal Amortizacion_Sep As Boolean) As String
        Return DocumentoVentaDAO.Nuevo(BE, BE_Kardex, BE_Mov_CajaVenta, BE_Mov_CajaVenta_Cuotas, BE_GiftPos, Amortizacion_Sep)
    End Function

    ''' <summary>
    ''' The credit note goes through the same single-call pass-through.
    ''' </summary>
    Public Shared Function NuevoNotaCredito(ByVal BE As Documento_Caja_BE, ByVal flag_numerador_caja As String, ByVal BE_Kardex As Kardex_POS_BE) As String
        Return DocumentoVentaDAO.NuevoNotaCredito(BE, flag_numerador_caja, BE_Kardex)
    End Function
End Class
