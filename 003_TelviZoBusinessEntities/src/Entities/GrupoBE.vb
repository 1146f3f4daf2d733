''' <summary>
''' Holds a user group whose members are plain user-code Strings.
''' </summary>
Public Class GrupoBE

    Public Property Grupo As String
    Public Property IDEstado As Integer
    Public Property IDGrupo As Integer
    Public Property Obs As String
    Public Property Usuarios As List(Of String)
End Class
