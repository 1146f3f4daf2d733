''' <summary>
''' Flat record: five Integer identifiers, among them Idpersona, Idlinea and Idcategoria, plus four
''' text fields such as Composicion and Descripcion.
''' </summary>
Public Class Telas_BE

    Public Property Codigo_estado As String
    Public Property codigo_insumos_linea_proveedor As String
    Public Property Composicion As String
    Public Property Descripcion As String
    Public Property Idauditoria As Integer
    Public Property Idcategoria As Integer
    Public Property Idlinea As Integer
    Public Property Idpersona As Integer
    Public Property Idtela As Integer
End Class
