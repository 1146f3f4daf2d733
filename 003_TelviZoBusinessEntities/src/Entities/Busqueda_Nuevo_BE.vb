''' <summary>
''' Holds DisplayMember, ValueMember and NombreFormulario strings, with no logic.
''' </summary>
Public Class Busqueda_Nuevo_BE

    Public Property DisplayMember As String
    Public Property NombreFormulario As String
    Public Property ValueMember As String
End Class
