Imports TelviZo.DataAccess

Public Class General_BL
    ''' <summary>
    ''' This takes no arguments and returns the table just as the data layer builds it.
    ''' </summary>
    Public Shared Function Lista_CB_Modulos() As DataTable
        Return General_DAO.Lista_CB_Modulos()
    End Function
End Class
