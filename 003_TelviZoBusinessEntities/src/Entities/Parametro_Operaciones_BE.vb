''' <summary>
''' Holds three String properties; Cant_Max_Incidentes_Dia is text, so numeric checks must parse it
''' first.
''' </summary>
Public Class Parametro_Operaciones_BE

    Public Property Cant_Max_Incidentes_Dia As String
    Public Property Flag_Cant_Max_Inc_Dia As String
    Public Property IdParametro As String
End Class
