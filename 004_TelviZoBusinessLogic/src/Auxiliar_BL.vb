Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class Auxiliar_BL
    ''' <summary>
    ''' All five arguments go to the data layer unchanged. Nothing is validated, trimmed or
    ''' converted here, so the data layer must accept the arguments as the caller sends them.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Auxiliar(ByVal Tipo_Auxiliar As String, ByVal Auxiliar As String, ByVal Numero_Identidad As String, ByVal Flag_Multiple As String, ByVal Flag_SC As Boolean) As Integer
        Return Auxiliar_DAO.Obtener_Codigo_Auxiliar(Tipo_Auxiliar, Auxiliar, Numero_Identidad, Flag_Multiple, Flag_SC)
    End Function

    ''' <summary>
    ''' This is the same pass-through for the lookup by code and auxiliary type.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Auxiliar As Integer, ByVal Tipo_Auxiliar As String) As Auxiliar_BE
        Return Auxiliar_DAO.Obtener(Codigo_Auxiliar, Tipo_Auxiliar)
    End Function
End Class
