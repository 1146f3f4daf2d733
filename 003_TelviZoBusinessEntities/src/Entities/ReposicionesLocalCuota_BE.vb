''' <summary>
''' Records a Decimal Importe with its Codigo_Moneda text and a Fecha. It also holds Integer
''' IdCuota, IdLocal and Contribucion, plus the Local text.
''' </summary>
Public Class ReposicionesLocalCuota_BE

    Public Property Codigo_Moneda As String
    Public Property Contribucion As Integer
    Public Property Fecha As Date
    Public Property IdCuota As Integer
    Public Property IdLocal As Integer
    Public Property Importe As Decimal
    Public Property Local As String
End Class
