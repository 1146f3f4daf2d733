Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class CuentaBanco_BL
    ''' <summary>
    ''' The flag and filter are forwarded unchanged to the data layer.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean, ByVal Filtro As String) As DataTable
        Return CuentaBanco_DAO.Lista_CB(Flag_Todos, Filtro)
    End Function

    ''' <summary>
    ''' The insert is done by the data layer. Its Boolean result is passed back as is.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cuenta_Banco_BE) As Boolean
        Return CuentaBanco_DAO.Nuevo(BE)
    End Function
End Class
