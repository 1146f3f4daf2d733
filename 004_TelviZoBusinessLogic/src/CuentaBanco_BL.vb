Imports TelviZo.DataAccess

Public Class CuentaBanco_BL
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean, ByVal Filtro As String) As DataTable
        Return CuentaBanco_DAO.Lista_CB(Flag_Todos, Filtro)
    End Function
End Class
