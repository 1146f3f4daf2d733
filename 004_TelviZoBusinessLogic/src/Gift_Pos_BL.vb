Imports TelviZo.DataAccess

Public Class Gift_Pos_BL
    ''' <summary>
    ''' The flag and date range go through unchanged. Nothing checks that the start date comes
    ''' before the end date.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_Enviado As String, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        Return Gift_Pos_DAO.Listar_Todos(Flag_Enviado, Fecha_Incio, Fecha_Fin)
    End Function
End Class
