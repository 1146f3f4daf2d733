Imports TelviZo.DataAccess

Public Class Parametro_BL
    ''' <summary>
    ''' The table is forwarded unchanged.
    ''' </summary>
    Public Shared Function Lista_CB_Tasa_IGV() As DataTable
        Return Parametro_DAO.Lista_CB_Tasa_IGV()
    End Function

    ''' <summary>
    ''' The Hashtable is returned just as the data layer builds it.
    ''' </summary>
    Public Shared Function parametrosPorEmpresa() As Hashtable
        Return Parametro_DAO.parametrosPorEmpresa()
    End Function
End Class
