Imports TelviZo.DataAccess

Public Class FormaPagoComercial_BL
    ''' <summary>
    ''' An omitted filter reaches the data layer as an empty string. A new DAO is built on every
    ''' call.
    ''' </summary>
    Public Function Listar_Todos_Tarjetas_Credito(ByVal flag_imagen As String, Optional ByVal filtro As String = "") As DataTable
        Return New FormaPagoComercial_DAO().Listar_Todos_Tarjetas_Credito(flag_imagen, filtro)
    End Function

    Public Function ListarTodosPos() As DataTable
        Return New FormaPagoComercial_DAO().ListarTodosPos()
    End Function
End Class
