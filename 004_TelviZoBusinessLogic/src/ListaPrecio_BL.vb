Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class ListaPrecio_BL
    ''' <summary>
    ''' The list code is forwarded unchanged.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Lista As Integer) As ListaPrecio_BE
        Return ListaPrecio_DAO.Obtener_Cabecera(Codigo_Lista)
    End Function

    ''' <summary>
    ''' The data layer's Hashtable is returned as is. Its keys are set there, so callers must read
    ''' it with those keys.
    ''' </summary>
    Public Shared Function traerPrecioPorProducto(ByVal idlista As Integer, ByVal idprecio As Integer, ByVal codigo_producto As String) As Hashtable
        Return ListaPrecio_DAO.traerPrecioPorProducto(idlista, idprecio, codigo_producto)
    End Function
End Class
