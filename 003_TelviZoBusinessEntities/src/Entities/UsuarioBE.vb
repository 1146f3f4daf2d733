''' <summary>
''' Holds user data as text fields plus two List(Of Integer) properties, Empresas and Grupos. Both
''' lists are Nothing until a caller assigns them. The two Flag_Elige fields are strings.
''' </summary>
Public Class UsuarioBE

    Public Property Cargo As String
    Public Property Clave As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Usuario As String
    Public Property Email As String
    Public Property Empresas As List(Of Integer)
    Public Property Flag_Elige_Franquiciador As String
    Public Property Flag_Elige_Proyecto As String
    Public Property Grupos As List(Of Integer)
    Public Property Nombre As String
End Class
