''' <summary>
''' Plain record in which every code, including Codigo_AFP and Codigo_Banco, is a String; only
''' IdAuditoria and IdPlantilla are Integers.
''' </summary>
Public Class Caja_Banco_BE

    Public Property Abreviado As String
    Public Property Caja_Banco As String
    Public Property Codigo_AFP As String
    Public Property Codigo_Banco As String
    Public Property Codigo_Estado As String
    Public Property IdAuditoria As Integer
    Public Property IdPlantilla As Integer
End Class
