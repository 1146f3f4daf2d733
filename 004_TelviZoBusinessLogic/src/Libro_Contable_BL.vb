Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class Libro_Contable_BL
    ''' <summary>
    ''' This returns the nested DetalleBE type of Libro_Contable_BE, built entirely by the data
    ''' layer.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal Concepto As String) As Libro_Contable_BE.DetalleBE
        Return Libro_Contable_DAO.Obtener_Detalles(Concepto)
    End Function
End Class
