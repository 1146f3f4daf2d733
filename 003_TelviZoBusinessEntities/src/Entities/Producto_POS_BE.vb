''' <summary>
''' Holds a flat product view that pairs codes with their text, such as Codigo_Linea with Linea and
''' Codigo_Color with Color. Nothing here keeps a code and its text consistent. Stock_Minimo and
''' Stock_Maximo are Decimals with no ordering check, and CodigoTemporada is an Integer while
''' Temporada is text.
''' </summary>
Public Class Producto_POS_BE

    Public Property Categoria As String
    Public Property Codigo_Barras As String
    Public Property Codigo_Categoria As String
    Public Property Codigo_Color As String
    Public Property Codigo_Diseno As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Generico As String
    Public Property Codigo_Linea As String
    Public Property Codigo_Marca As Integer
    Public Property Codigo_Producto As String
    Public Property Codigo_SubLinea As String
    Public Property Codigo_Ubicacion As String
    Public Property Codigo_UniMed As String
    Public Property CodigoTemporada As Integer
    Public Property Color As String
    Public Property Diseno As String
    Public Property Flag_Inafecto As String
    Public Property Flag_No_Kardex As String
    Public Property Flag_Percepcion As String
    Public Property Linea As String
    Public Property Marca As String
    Public Property Medida_Peso As Decimal
    Public Property Producto As String
    Public Property Producto2 As String
    Public Property Secuencia_Producto As Integer
    Public Property Stock_Maximo As Decimal
    Public Property Stock_Minimo As Decimal
    Public Property SubLinea As String
    Public Property Temporada As String
    Public Property UniMed As String
End Class
