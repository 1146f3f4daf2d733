''' <summary>
''' Flat record of twelve auto-properties: two Date fields, seven Integer identifiers and three text
''' fields. Six of the identifiers are IdUbicacion variants. Dates stay Date.MinValue and
''' identifiers 0 until set.
''' </summary>
Public Class RegistroDocumentos_BE

    Public Property Fecha_Registro As Date
    Public Property Fecha_Vencimiento As Date
    Public Property glosa As String
    Public Property IdArchivo As Integer
    Public Property IdArea As Integer
    Public Property IdUbicacion As Integer
    Public Property IdUbicacion_Almacen As Integer
    Public Property IdUbicacion_Area As Integer
    Public Property IdUbicacion_fila As Integer
    Public Property IdUbicacion_Zona As Integer
    Public Property Usuario_Registro As String
    Public Property Usuario_Responsable As String
End Class
