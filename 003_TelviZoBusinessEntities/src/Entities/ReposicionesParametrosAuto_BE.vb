''' <summary>
''' Max and Min are held as text, not numbers, so any numeric comparison must parse them first.
''' </summary>
Public Class ReposicionesParametrosAuto_BE

    Public Property Codigo_Producto As String
    Public Property IdLocal As Integer
    Public Property Max As String
    Public Property Metodo As String
    Public Property Min As String
    Public Property Observaciones As String
End Class
