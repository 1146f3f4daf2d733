Imports TelviZo.BusinessEntities

''' <summary>Small lists for combo boxes that are not read from a table.</summary>
Public Class Varios_DAO

    ''' <summary>The twelve months: id_mes (1 to 12) and mes, the month's name.</summary>
    Public Shared Function Lista_CB_Mes() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("id_mes", GetType(Integer))
        dt.Columns.Add("mes", GetType(String))
        For Each Mes As Definiciones.eMeses In [Enum].GetValues(GetType(Definiciones.eMeses))
            dt.Rows.Add(CInt(Mes), Mes.ToString)
        Next
        dt.AcceptChanges()
        Return dt
    End Function

End Class
