''' <summary>
''' Holds an Integer fase and two String keys, idplan and idplan_ba, and has no behavior.
''' </summary>
Public Class DetalleColaPlanBA_BE

    Public Property fase As Integer
    Public Property idplan As String
    Public Property idplan_ba As String
End Class
