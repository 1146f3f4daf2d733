Imports TelviZo.DataAccess

''' <summary>
''' There are six lookups by branch, and each builds a new DAO. The class holds no state, so the
''' calls can run in any order.
''' </summary>
Public Class ValeAutomatico_BL
    Public Function ValesAutomaticosVigentes(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosVigentes(idsucursal)
    End Function

    ''' <summary>
    ''' The three Aplicacion methods differ only in which DAO query they call. Each time, the branch
    ''' id goes through unchanged.
    ''' </summary>
    Public Function ValesAutomaticosAplicacion(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosAplicacion(idsucursal)
    End Function

    Public Function ValesAutomaticosAplicacionCategoria(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosAplicacionCategoria(idsucursal)
    End Function

    Public Function ValesAutomaticosAplicacionTemporada(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosAplicacionTemporada(idsucursal)
    End Function

    ''' <summary>
    ''' The two Siembra methods follow the same pattern, with one DAO query each.
    ''' </summary>
    Public Function ValesAutomaticosSiembraCategoria(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosSiembraCategoria(idsucursal)
    End Function

    Public Function ValesAutomaticosSiembraTemporada(ByVal idsucursal As Integer) As DataTable
        Return New ValeAutomatico_DAO().ValesAutomaticosSiembraTemporada(idsucursal)
    End Function
End Class
