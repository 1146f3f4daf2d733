Imports TelviZo.DataAccess

Public Class Documento_BL
    ''' <summary>
    ''' The filter is forwarded unchanged, and the table comes straight back.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Return Documento_DAO.Listar_Todos(Filtro)
    End Function
End Class
