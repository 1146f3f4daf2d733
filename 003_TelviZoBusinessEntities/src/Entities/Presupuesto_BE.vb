''' <summary>
''' Holds a header with Anio_Inicio, Mes_Inicio and Mes_Duracion and a Detalles list of DetalleBE
''' rows, each keyed by Anio, Mes and Partida. Nothing here checks that the rows fall inside the
''' header's span, and Detalles is Nothing until assigned.
''' </summary>
Public Class Presupuesto_BE

    Public Property Anio_Inicio As Integer
    Public Property Codigo_Moneda As String
    Public Property Codigo_Presupuesto As Integer
    Public Property Codigo_Proyecto As Integer
    Public Property Detalles As List(Of Presupuesto_BE.DetalleBE)
    Public Property Mes_Duracion As Integer
    Public Property Mes_Inicio As Integer
    Public Property Version As Integer

    Public Class DetalleBE

        Public Property Anio As Integer
        Public Property Importe As Decimal
        Public Property Mes As Integer
        Public Property Partida As String
    End Class
End Class
