Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class Empresa_BL
    Public Shared Function Lista_CB(ByVal Filtro As String) As DataTable
        Return Empresa_DAO.Lista_CB(Filtro)
    End Function

    ''' <summary>
    ''' Flag_Certificado defaults to False and is always passed on. Omitting it gives the same
    ''' lookup as passing False.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdEmpresa As Integer, ByVal Flag_SC As Boolean, Optional ByVal Flag_Certificado As Boolean = False) As Empresa_BE
        Return Empresa_DAO.Obtener(IdEmpresa, Flag_SC, Flag_Certificado)
    End Function
End Class
