''' <summary>
''' Holds an Integer key and two String texts, none of them validated.
''' </summary>
Public Class Interfaces_BE

    Public Property Abreviado As String
    Public Property IdInterfaces As Integer
    Public Property Interfaces As String
End Class
