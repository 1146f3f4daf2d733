Imports TelviZo.DataAccess

Public Class PromocionesCruzadas_BL
    ''' <summary>
    ''' A new DAO is built on each call. The Boolean is the data layer's answer, unchanged.
    ''' </summary>
    Public Function FlagPromocionesCruzadasVigentes(ByVal idsucursal As Integer) As Boolean
        Return New PromocionesCruzadas_DAO().FlagPromocionesCruzadasVigentes(idsucursal)
    End Function
End Class
