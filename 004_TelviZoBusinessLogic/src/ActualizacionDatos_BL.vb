Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class ActualizacionDatos_BL
    ''' <summary>
    ''' The form that calls this shows False as "no data-update campaign in force for the brand".
    ''' Nothing is checked here.
    ''' </summary>
    Public Shared Function Actualizar(ByVal BE As ActualizacionDatos_BE) As Boolean
        Return ActualizacionDatos_DAO.Actualizar(BE)
    End Function
End Class
