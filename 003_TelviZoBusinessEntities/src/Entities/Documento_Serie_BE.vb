''' <summary>
''' Holds the settings of a document numbering series for a company and branch, such as series,
''' current number, items per document and print type. NumeroActual is only stored here; nothing in
''' this class increments it.
''' </summary>
Public Class Documento_Serie_BE

    Public Property Abreviado As String
    Public Property Codigo_banco As String
    Public Property Codigo_documento As String
    Public Property CodigoEstado As String
    Public Property cuenta_banco As String
    Public Property Flag_predeterminado As String
    Public Property IdAuditoria As Integer
    Public Property Idempresa As Integer
    Public Property Idplantilla As Integer
    Public Property Idsucursal As Integer
    Public Property NumeroActual As Integer
    Public Property NumeroItems As Integer
    Public Property NumeroSerie As Integer
    Public Property Tipo_impresion As String
End Class
