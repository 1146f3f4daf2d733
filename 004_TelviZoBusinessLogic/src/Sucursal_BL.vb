Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class Sucursal_BL
    ''' <summary>
    ''' This returns the integer the data layer finds for the branch, unchanged.
    ''' </summary>
    Public Shared Function traerMarcaPorSucursal(ByVal idsucursal As Integer) As Integer
        Return Sucursal_DAO.traerMarcaPorSucursal(idsucursal)
    End Function

    ''' <summary>
    ''' This takes the same branch id but returns the whole Sucursal_BE.
    ''' </summary>
    Public Shared Function traerSucursalPorID(ByVal idsucursal As Integer) As Sucursal_BE
        Return Sucursal_DAO.traerSucursalPorID(idsucursal)
    End Function
End Class
