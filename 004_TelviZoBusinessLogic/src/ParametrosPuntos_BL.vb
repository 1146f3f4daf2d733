Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class ParametrosPuntos_BL
    ''' <summary>
    ''' Each method builds its own DAO, so the two calls share no object here.
    ''' </summary>
    Public Function traerParametros() As ParametrosPuntos_BE
        Return New ParametrosPuntos_DAO().traerParametros()
    End Function

    Public Function traerSucursales() As DataTable
        Return New ParametrosPuntos_DAO().traerSucursales()
    End Function
End Class
