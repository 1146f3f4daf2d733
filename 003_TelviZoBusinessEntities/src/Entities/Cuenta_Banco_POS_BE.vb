''' <summary>
''' Holds one configuration record as auto-properties with no validation. Numero_Actual is the only
''' numeric member and starts at 0; the string members read Nothing until set.
''' </summary>
Public Class Cuenta_Banco_POS_BE

    Public Property Codigo_Estado As String
    Public Property Cuenta_Banco As String
    Public Property Descripcion As String
    Public Property Flag_Touch_Panel As String
    Public Property Nombre_PC_Caja As String
    Public Property Numero_Actual As Integer
    Public Property Puerto_Impresion As String
    Public Property Serie_Documento As String
    Public Property Serie_Impresora As String
End Class
