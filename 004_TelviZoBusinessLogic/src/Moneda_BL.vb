Imports TelviZo.DataAccess

Public Class Moneda_BL
    Public Shared Function traerMonedas() As DataTable
        ' The method is Shared, yet it builds a new DAO instance on every call.
        Return New Moneda_Dao().traerMonedas()
    End Function
End Class
