Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class ParametroComercialVenta_BL
    ''' <summary>
    ''' FacturaBoleta calls this with False and reads the document codes it offers from the result.
    ''' </summary>
    Public Shared Function Obtener(ByVal Flag_SC As Boolean) As ParametroComercialVenta_BE
        Return ParametroComercialVenta_DAO.Obtener(Flag_SC)
    End Function
End Class
