Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class ListaPrecio_BL
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Lista As Integer) As ListaPrecio_BE
        Return ListaPrecio_DAO.Obtener_Cabecera(Codigo_Lista)
    End Function
End Class
