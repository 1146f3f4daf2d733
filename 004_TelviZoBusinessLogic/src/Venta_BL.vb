Imports TelviZo.DataAccess

Public Class Venta_BL
    ''' <summary>
    ''' Both arguments are typed Object and are passed on untouched. No conversion happens here.
    ''' </summary>
    Public Shared Function Grabar_Version(ByVal idsucursal As Object, ByVal version As Object) As Boolean
        Return Venta_DAO.Grabar_Version(idsucursal, version)
    End Function
End Class
