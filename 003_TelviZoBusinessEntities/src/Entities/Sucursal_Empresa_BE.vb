''' <summary>
''' Holds five String properties: DB, Server, Usuario, PWD and Sucursal.
''' </summary>
Public Class Sucursal_Empresa_BE

    Public Property DB As String
    Public Property PWD As String
    Public Property Server As String
    Public Property Sucursal As String
    Public Property Usuario As String
End Class
