Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class Tipo_Cambio_BL
    ''' <summary>
    ''' The currency code and date are forwarded as given, time part included.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Moneda As String, ByVal Fecha As DateTime) As Tipo_Cambio_BE
        Return Tipo_Cambio_DAO.Obtener(Codigo_Moneda, Fecha)
    End Function

    ''' <summary>
    ''' The year is forwarded unchanged.
    ''' </summary>
    Public Shared Function Listar_Ultimo_TC(ByVal Anio As Integer) As DataTable
        Return Tipo_Cambio_DAO.Listar_Ultimo_TC(Anio)
    End Function
End Class
