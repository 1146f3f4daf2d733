''' <summary>
''' Holds a product group placed under a category, a line and a sub-line by String ids, with a
''' sequence number and a buyer user code.
''' </summary>
Public Class Familia_Grupo_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Grupo As String
    Public Property IdAuditoria As Integer
    Public Property Idcategoria As String
    Public Property Idgrupo As String
    Public Property Idlinea As String
    Public Property IdsubLinea As String
    Public Property Secuencia_grupo As Integer
    Public Property Usuario_comprador As String
End Class
