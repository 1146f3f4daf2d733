Imports TelviZo.DataAccess

Public Class Reposiciones_BL
    ''' <summary>
    ''' valor is forwarded unchanged.
    ''' </summary>
    Public Shared Function TraerDataSqlCompact(ByVal valor As String) As DataTable
        Return Reposiciones_DAO.TraerDataSqlCompact(valor)
    End Function

    ''' <summary>
    ''' The data layer's string is returned as is. It is not interpreted here.
    ''' </summary>
    Public Shared Function VerificarCola(ByVal Archivo As String) As String
        Return Reposiciones_DAO.VerificarCola(Archivo)
    End Function

    ''' <summary>
    ''' queue, IDORDER and group go through unchanged. The Boolean is the data layer's result.
    ''' </summary>
    Public Shared Function ActualizaSqlCompact(ByVal queue As String, ByVal IDORDER As String, ByVal group As String) As Boolean
        Return Reposiciones_DAO.ActualizaSqlCompact(queue, IDORDER, group)
    End Function
End Class
