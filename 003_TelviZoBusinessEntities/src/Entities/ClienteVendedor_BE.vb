''' <summary>
''' Plain record whose Codigo_Vendedor is a String, while Idpersona, idarea, idmodulo and idzona are
''' Integers that default to 0; flag_mayorista is unvalidated text.
''' </summary>
Public Class ClienteVendedor_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Vendedor As String
    Public Property Documento_Identidad As String
    Public Property flag_mayorista As String
    Public Property idarea As Integer
    Public Property idmodulo As Integer
    Public Property Idpersona As Integer
    Public Property idzona As Integer
    Public Property Telefono As String
    Public Property Vendedor As String
End Class
