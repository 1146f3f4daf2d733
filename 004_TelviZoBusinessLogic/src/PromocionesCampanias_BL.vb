Imports TelviZo.DataAccess

Public Class PromocionesCampanias_BL
    ''' <summary>
    ''' This is a Shared pass-through that returns the table exactly as the data layer gives it.
    ''' </summary>
    Public Shared Function traerCampanias() As DataTable
        Return PromocionesCampanias_DAO.traerCampanias()
    End Function
End Class
