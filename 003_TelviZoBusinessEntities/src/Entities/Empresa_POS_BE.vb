''' <summary>
''' Holds the four company fields also found on Empresa_BE, with matching names and types.
''' </summary>
Public Class Empresa_POS_BE

    Public Property Cabecera_Reporte As String
    Public Property Direccion As String
    Public Property RUC As String
    Public Property Telefono As String
End Class
