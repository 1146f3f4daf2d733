''' <summary>
''' Pairs a Razon_Social name with an RUC, both kept as plain strings.
''' </summary>
Public Class Buen_Contribuyente_BE

    Public Property Razon_Social As String
    Public Property RUC As String
End Class
