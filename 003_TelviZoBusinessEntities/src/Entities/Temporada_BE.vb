''' <summary>
''' Holds an Integer CodigoTemporada with four text fields, one of them Flag_Reposicion.
''' </summary>
Public Class Temporada_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property CodigoTemporada As Integer
    Public Property Flag_Reposicion As String
    Public Property Temporada As String
End Class
