Imports TelviZo.DataAccess

Public Class Liquidaciones_BL
    ''' <summary>
    ''' A fresh DAO is built on each call. The branch id is forwarded without any checks.
    ''' </summary>
    Public Function traerLiquidacionesAbiertasPorMarca(ByVal idsucursal As Integer) As DataTable
        Return New Liquidaciones_DAO().traerLiquidacionesAbiertasPorMarca(idsucursal)
    End Function
End Class
