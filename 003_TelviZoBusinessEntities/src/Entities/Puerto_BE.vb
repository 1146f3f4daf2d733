''' <summary>
''' Holds five plain auto-properties: text fields default to Nothing and the two Integer identifiers
''' to 0.
''' </summary>
Public Class Puerto_BE

    Public Property abreviado As String
    Public Property codigo_estado As String
    Public Property concepto As String
    Public Property idauditoria As Integer
    Public Property idpuerto As Integer
End Class
