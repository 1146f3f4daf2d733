''' <summary>
''' Plain record whose abreviado, area_trabajo, descripcion, codigo_estado and both flag fields are
''' unvalidated strings; only idauditoria is an Integer.
''' </summary>
Public Class Area_Trabajo_BE

    Public Property abreviado As String
    Public Property area_trabajo As String
    Public Property codigo_estado As String
    Public Property descripcion As String
    Public Property flag_disponible As String
    Public Property flag_partida_obra As String
    Public Property idauditoria As Integer
End Class
