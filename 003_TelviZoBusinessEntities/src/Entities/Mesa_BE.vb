''' <summary>
''' Holds one record; Codigo_Mesa is a String while Codigo_Mozo is an Integer, the same type as
''' Mozo_BE.Codigo_Mozo.
''' </summary>
Public Class Mesa_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Mesa As String
    Public Property Codigo_Mozo As Integer
    Public Property Mesa As String
End Class
