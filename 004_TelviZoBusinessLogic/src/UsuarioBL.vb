Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

Public Class UsuarioBL
    ''' <summary>
    ''' The credentials go to the data layer as given. There is no trimming or transformation here,
    ''' so both must arrive in the form the data layer expects.
    ''' </summary>
    Public Shared Function Verificar(ByVal Usuario As String, ByVal Clave As String) As UsuarioBE
        Return UsuarioDAO.Verificar(Usuario, Clave)
    End Function

    ''' <summary>
    ''' Neither access check takes a user argument, so the data layer decides whose rights are
    ''' checked.
    ''' </summary>
    Public Shared Function EsAccesible(ByVal Programa As General.ePrograma, ByVal Tipo_Acceso As Definiciones.eTipoAcceso) As Boolean
        Return UsuarioDAO.EsAccesible(Programa, Tipo_Acceso)
    End Function

    Public Shared Function EsAccesibleModulo(ByVal Modulo As General.eModulo) As Boolean
        Return UsuarioDAO.EsAccesibleModulo(Modulo)
    End Function

    ''' <summary>
    ''' The user code is forwarded unchanged.
    ''' </summary>
    Public Shared Function empresaPorUsuarios(ByVal codigo_usuario As String) As DataTable
        Return UsuarioDAO.empresaPorUsuarios(codigo_usuario)
    End Function
End Class
