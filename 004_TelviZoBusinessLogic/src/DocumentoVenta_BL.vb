Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class DocumentoVenta_BL
    Public Shared Function ObtenerCabecera_Documento(ByVal codigo_documento As String, ByVal numero_documento As Integer, ByVal numero_serie As Integer, ByVal Filtro As String) As DocumentoVenta_BE
        Return DocumentoVentaDAO.ObtenerCabecera_Documento(codigo_documento, numero_documento, numero_serie, Filtro)
    End Function
End Class
