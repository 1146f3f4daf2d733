''' <summary>
''' Holds two Integer characteristic identifiers, IdParametro and three lists of nested types. The
''' lists are Categorias, Lineas and Marcas, and all are Nothing until assigned. All three nested
''' types carry an Integer CODIGO_MARCA. Categoria and Linea both carry IdCategoria, and Linea adds
''' IdLinea, so entries in different lists share these key values. Categoria and Linea each hold
''' five Decimal percentages, Porc_s0 through Porc_s4, with no logic relating them.
''' </summary>
Public Class ReposicionesParametros_BE

    Public Property Categorias As List(Of ReposicionesParametros_BE.Categoria)
    Public Property IdCaracteristica_Color As Integer
    Public Property IdCaracteristica_Talla As Integer
    Public Property IdParametro As Integer
    Public Property Lineas As List(Of ReposicionesParametros_BE.Linea)
    Public Property Marcas As List(Of ReposicionesParametros_BE.Marca)

    Public Class Categoria

        Public Property CODIGO_MARCA As Integer
        Public Property IdCategoria As Integer
        Public Property Porc_s0 As Decimal
        Public Property Porc_s1 As Decimal
        Public Property Porc_s2 As Decimal
        Public Property Porc_s3 As Decimal
        Public Property Porc_s4 As Decimal
    End Class

    Public Class Linea

        Public Property CODIGO_MARCA As Integer
        Public Property IdCategoria As Integer
        Public Property IdLinea As Integer
        Public Property Porc_s0 As Decimal
        Public Property Porc_s1 As Decimal
        Public Property Porc_s2 As Decimal
        Public Property Porc_s3 As Decimal
        Public Property Porc_s4 As Decimal
    End Class

    Public Class Marca

        Public Property CODIGO_MARCA As Integer
    End Class
End Class
