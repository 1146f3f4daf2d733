''' <summary>
''' Holds a period between fecha_inicio and fecha_fin. Nothing checks that the start precedes the
''' end, and an unset date reads as Date.MinValue.
''' </summary>
Public Class Liquidaciones_BE

    Public Property abreviado As String
    Public Property codigo_estado As String
    Public Property descripcion As String
    Public Property fecha_fin As Date
    Public Property fecha_inicio As Date
    Public Property idauditoria As Integer
    Public Property idliquidacion As Integer
End Class
