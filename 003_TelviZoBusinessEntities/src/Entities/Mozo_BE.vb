''' <summary>
''' Holds one record keyed by the Integer Codigo_Mozo, which Mesa_BE also carries; Clave is a plain
''' String.
''' </summary>
Public Class Mozo_BE

    Public Property Clave As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Mozo As Integer
    Public Property Documento_Identidad As String
    Public Property Mozo As String
End Class
