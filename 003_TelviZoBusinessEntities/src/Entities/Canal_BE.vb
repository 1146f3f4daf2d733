''' <summary>
''' Plain record in which Abreviado and Canal are Integers like the ids; only Porc_descuento is a
''' Decimal, and Flag_precio is free text.
''' </summary>
Public Class Canal_BE

    Public Property Abreviado As Integer
    Public Property Canal As Integer
    Public Property Codigo_estado As String
    Public Property Flag_precio As String
    Public Property Idauditoria As Integer
    Public Property Idcanal As Integer
    Public Property Porc_descuento As Decimal
    Public Property Tipo_precios As Integer
End Class
