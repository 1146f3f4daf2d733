Imports TelviZo.DataAccess

Public Class ConsultasVentasCaja_BL
    ''' <summary>
    ''' The bank, account and date range are forwarded as given. The range is not checked here, so
    ''' an end date before the start date reaches the data layer unchanged.
    ''' </summary>
    Public Shared Function ListaVentas(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Return Consultas_Ventas_Caja_DAO.ListaVentas(Codigo_Banco, Cuenta_Banco, Fecha_Incio, Fecha_Fin)
    End Function
End Class
