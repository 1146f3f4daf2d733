''' <summary>
''' Holds a header's String codes and flags and declares a nested DetalleBE type. No header property
''' holds DetalleBE items, so details travel separately and link only through their own
''' Codigo_Libro.
''' </summary>
Public Class Libro_Contable_BE

    Public Property Abreviado As String
    Public Property Aplica_Relleno As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Libro As String
    Public Property Descripcion As String
    ''' <summary>
    ''' The Flag_ fields are Strings, so any text is accepted and an unset flag reads as Nothing.
    ''' </summary>
    Public Property Flag_Compras As String
    Public Property Flag_NoExtorno As String
    Public Property Flag_Omite_Amarre As String
    Public Property Flag_Ventas As String
    Public Property IdAuditoria As Integer

    Public Class DetalleBE

        Public Property Codigo_Estado As String
        Public Property Codigo_Libro As String
        Public Property Concepto As String
        Public Property IdAuditoria As Integer
    End Class
End Class
